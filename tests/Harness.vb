Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: one UI thread that runs the forms, as each program's own thread does, and
' one receiver Form1 for the whole run, since it holds port 50000 until its process ends.
Module Harness
    Private ReadOnly ui As Control = StartUi()
    Private started As Form1

    Function Receiver() As Form1
        If started Is Nothing Then started = OnUi(Function() Shown(New Form1()))
        Return started
    End Function

    Private Function StartUi() As Control
        Dim made As New ManualResetEvent(False)
        Dim c As Control = Nothing
        Dim t As New Thread(Sub()
                                c = New Control()
                                c.CreateControl()
                                made.Set()
                                Application.Run()
                            End Sub)
        t.IsBackground = True
        t.Start()
        made.WaitOne()
        Return c
    End Function

    Function OnUi(Of T)(f As Func(Of T)) As T
        Return DirectCast(ui.Invoke(f), T)
    End Function

    Sub OnUi(a As Action)
        ui.Invoke(a)
    End Sub

    Private Function Shown(Of T As Form)(f As T) As T
        f.Show()
        Return f
    End Function

    ' Waits up to 20 seconds for the condition, then asserts it.
    Sub WaitFor(condition As Func(Of Boolean))
        Dim limit = Date.Now.AddSeconds(20)
        Do Until condition() OrElse Date.Now > limit
            Thread.Sleep(50)
        Loop
        Assert.True(condition())
    End Sub

    ' True when the other end closes the connection within 20 seconds, with nothing more to read.
    Function Ends(s As Net.Sockets.Socket) As Boolean
        Return s.Poll(20000000, Net.Sockets.SelectMode.SelectRead) AndAlso s.Receive(New Byte(0) {}) = 0
    End Function

    Function Lines(list As ListBox) As String()
        Return OnUi(Function() list.Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToArray())
    End Function

    ' The address the receiver shows, as a user reads it off its window.
    Function ReceiverAddress() As String
        Return OnUi(Function() Receiver.lblIPAddress.Text).Split(" "c).Last()
    End Function

    ' The sender's settings file, in the working folder, with the receiver's address (or another) first.
    Sub WriteSettings(Optional address As String = Nothing)
        File.WriteAllLines("C:\Sent\RobotSettings.txt", {If(address, ReceiverAddress()), "only the first line is read"})
    End Sub

    Function NewSender(Optional address As String = Nothing) As frmMain
        WriteSettings(address)
        Return OnUi(Function() Shown(New frmMain()))
    End Function

    ' Presses Connect once the receiver waits, and waits until both sides can send.
    Sub Connect(sender As frmMain)
        WaitFor(AddressOf Waiting)
        OnUi(Sub() sender.btnConnect.PerformClick())
        WaitFor(Function() Lines(sender.lstData).Contains("Connection Successful") AndAlso Not OnUi(Function() Receiver.txtInput.ReadOnly))
    End Sub

    Function Waiting() As Boolean
        Return Lines(Receiver.lstData).LastOrDefault() = "Waiting for connection"
    End Function

    ' Writes a raw message to the connected sender on the receiver's own stream.
    Sub ReceiverWrites(message As String)
        DirectCast(Member(Receiver, "writer"), BinaryWriter).Write(message)
    End Sub

    ' Ends the receiver's connection: on TERM the sender closes its streams, and the receiver
    ' goes back to waiting.
    Sub HangUp()
        ReceiverWrites("TERM")
        WaitFor(AddressOf Waiting)
    End Sub

    Function Member(form As Object, name As String) As Object
        Return form.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    ' Types the text in the form's text box and sends it with the button or, without one, with
    ' Enter through the form's own KeyDown handler.
    Sub Typed(form As Form, text As String, Optional button As Button = Nothing)
        OnUi(Sub()
                 form.Controls("txtInput").Text = text
                 If button IsNot Nothing Then
                     button.PerformClick()
                 Else
                     form.GetType().GetMethod("txtInput_KeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, New KeyEventArgs(Keys.Enter)})
                 End If
             End Sub)
    End Sub

    ' Answers the next dialog that a form opens (the file dialog, an alert box) with its default
    ' button, or with Cancel; the event is set once it is answered.
    Function AnswerNextDialog(accept As Boolean) As ManualResetEvent
        Dim answered As New ManualResetEvent(False)
        Dim known = OnUi(Function() Application.OpenForms.Cast(Of Form)().ToList())
        ThreadPool.QueueUserWorkItem(
            Sub(state)
                Dim dialog As Form = Nothing
                Do Until dialog IsNot Nothing
                    Thread.Sleep(50)
                    dialog = OnUi(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso Not known.Contains(f)))
                Loop
                OnUi(Sub() If accept Then dialog.AcceptButton.PerformClick() Else dialog.CancelButton.PerformClick())
                answered.Set()
            End Sub)
        Return answered
    End Function
End Module
