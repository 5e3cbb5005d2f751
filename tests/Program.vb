Imports System.Threading

' Started by the closing tests in a process of its own: runs one program as its start does and,
' once it is busy (the sender connected, the receiver waiting), closes its window as a user does.
Module Program
    Sub Main(args As String())
        Dim sender = args(0) = "sender"
        Dim closer As New Thread(
            Sub()
                Dim form As Form = Nothing
                Do Until form IsNot Nothing AndAlso form.IsHandleCreated
                    Thread.Sleep(100)
                    form = Application.OpenForms.Cast(Of Form)().FirstOrDefault()
                Loop
                If sender Then form.Invoke(Sub() CType(form, frmMain).btnConnect.PerformClick())
                Dim busy = If(sender, "Connection Successful", "Waiting for connection")
                Dim list = CType(form.Controls("lstData"), ListBox)
                Do Until CBool(form.Invoke(Function() list.Items.Contains(busy)))
                    Thread.Sleep(100)
                Loop
                form.Invoke(Sub() form.Close())
            End Sub)
        closer.IsBackground = True
        closer.Start()
        AppDomain.CurrentDomain.ExecuteAssembly(If(sender, GetType(frmMain), GetType(Form1)).Assembly.Location)
    End Sub

    ' Runs the above in a child process (with ownNetwork, in a loopback-only network namespace of
    ' its own); True when it ends by itself, and without error.
    Function ClosedByUser(program As String, Optional ownNetwork As Boolean = False) As Boolean
        Dim start As New ProcessStartInfo("mono", "'" & New Uri(GetType(Program).Assembly.CodeBase).LocalPath & "' " & program) With {.UseShellExecute = False}
        If ownNetwork Then start = New ProcessStartInfo("unshare", "-n sh -c ""ip link set lo up && exec mono " & start.Arguments & """") With {.UseShellExecute = False}
        Using child = Process.Start(start)
            Dim ended = child.WaitForExit(20000)
            If Not ended Then child.Kill()
            Return ended AndAlso child.ExitCode = 0
        End Using
    End Function
End Module
