Imports System.Runtime.CompilerServices

' The tests drive the program's own forms and modules (Friend in VB) as the start joins them.
<Assembly: InternalsVisibleTo("VATGenerator.Tests")>
