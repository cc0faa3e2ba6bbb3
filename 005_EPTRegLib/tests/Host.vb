Imports System.Collections.Generic
Imports System.IO
Imports System.Threading

' The tests share ComEPT's module state: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the printers of the PowerPacks stand-in, a design folder, and a way to run a
' host call that opens modal windows (a timer on the calling thread hands each window that opens,
' message boxes included, to the test, which closes it).
Public Module Host
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ept_tests")
    Private started As Boolean

    Public Sub Init()
        If Not started AndAlso Directory.Exists(Root) Then Directory.Delete(Root, True)
        started = True
        Environment.SetEnvironmentVariable("VB6_PRINTERS", "EPT Printer;Office Printer")
        Environment.SetEnvironmentVariable("VB6_PRINTER_DIR", Path.Combine(Root, "printers"))
        Directory.CreateDirectory(Path.Combine(Root, "design"))
    End Sub

    Public Function NewEPT() As Object
        Dim ept = CreateObject("EPTRegLib.ComEPT")
        Assert.True(ept.connectCn("medishopdb", Path.Combine(Root, "design")))
        Return ept
    End Function

    Public Function PrinterFiles(printer As String) As String()
        Dim folder = Path.Combine(Root, "printers", printer)
        Return If(Directory.Exists(folder), Directory.GetFiles(folder, "*.png"), New String() {})
    End Function

    ' The text of a message box (its caption for other windows).
    Public Function MessageText(f As Form) As String
        Dim field = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return If(field Is Nothing, f.Text, CStr(field.GetValue(f)))
    End Function

    Public Function Find(Of T As Control)(f As Form, name As String) As T
        Return DirectCast(f.Controls.Find(name, True)(0), T)
    End Function

    ' Runs call on a UI thread; onWindow gets each window that opens and closes it (by default it just
    ' closes it). Returns the texts of the windows seen, in order.
    Public Function WithWindows(call_ As Action, Optional onWindow As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim failure As Exception = Nothing
        Dim t As New Thread(
            Sub()
                Dim handled As New HashSet(Of Form)
                Dim timer As New System.Windows.Forms.Timer With {.Interval = 150}
                AddHandler timer.Tick,
                    Sub()
                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                            If f.Visible AndAlso handled.Add(f) Then
                                seen.Add(MessageText(f))
                                Try
                                    If onWindow IsNot Nothing AndAlso f.GetType().Namespace = "EPTRegLib" Then onWindow(f)
                                Catch ex As Exception
                                    failure = ex
                                End Try
                                f.Close()
                            End If
                        Next
                    End Sub
                timer.Start()
                Try
                    call_()
                Catch ex As Exception
                    failure = ex
                End Try
                timer.Stop()
            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Assert.True(t.Join(60000), "the host call did not return")
        If failure IsNot Nothing Then Throw New Exception("failed in the UI thread", failure)
        Return seen
    End Function
End Module
