/* Stand-in for kernel32's GetPrivateProfileString (Windows DLLs are not to be had here).
 * Built with gcc as libkernel32.so, which Mono loads for `Declare ... Lib "kernel32"`.
 * Reads an INI file: section and key match without regard to case; the value is trimmed;
 * the default is copied when the file, section or key is missing; at most nSize-1 characters
 * are written; returns the number of characters written. Strings are UTF-8, as Mono marshals
 * them on Linux; the Windows path's backslashes are read as slashes. */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = '\0';
    return s;
}

static int copy_out(const char *value, char *ret, int size)
{
    int n;
    if (size <= 0) return 0;
    n = (int)strlen(value);
    if (n > size - 1) n = size - 1;
    memcpy(ret, value, n);
    ret[n] = '\0';
    return n;
}

int GetPrivateProfileString(const char *app, const char *key, const char *def,
                            char *ret, int size, const char *file)
{
    char line[4096], path[4096], *p, *eq, *end;
    int in_section = 0;
    FILE *f = NULL;
    if (file && strlen(file) < sizeof path) {
        for (p = strcpy(path, file); *p; p++)
            if (*p == '\\') *p = '/';
        f = fopen(path, "r");
    }
    if (!def) def = "";
    if (!f) return copy_out(def, ret, size);
    while (fgets(line, sizeof line, f)) {
        p = trim(line);
        if (*p == '[') {
            end = strchr(p, ']');
            if (end) *end = '\0';
            in_section = app && strcasecmp(trim(p + 1), app) == 0;
        } else if (in_section && *p != ';' && (eq = strchr(p, '=')) != NULL) {
            *eq = '\0';
            if (key && strcasecmp(trim(p), key) == 0) {
                fclose(f);
                return copy_out(trim(eq + 1), ret, size);
            }
        }
    }
    fclose(f);
    return copy_out(def, ret, size);
}

int GetPrivateProfileStringA(const char *app, const char *key, const char *def,
                             char *ret, int size, const char *file)
{
    return GetPrivateProfileString(app, key, def, ret, size, file);
}
