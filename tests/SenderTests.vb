' The sender's jobs, through frmMain as its start shows it, against the receiver's Form1.
Public Class SenderTests

    <Fact>
    Public Sub StartShowsTheFirstLineOfTheSettingsFile()
        Dim sender = NewSender()
        Assert.Equal(ReceiverAddress(), OnUi(Function() sender.lblIPtest.Text))
    End Sub

    <Fact>
    Public Sub ConnectShowsTheStreamsThenOneConnectionSuccessful()
        Dim sender = NewSender()
        Connect(sender)
        HangUp()
        Assert.Equal({"Got I/O streams", "Connection Successful"}, Lines(sender.lstData))
        ' A controller that closes its end without TERM: the sender stops reading and closes too.
        Dim controller As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.2"), 50000)
        controller.Start()
        Dim other = NewSender("127.0.0.2")
        OnUi(Sub() other.btnConnect.PerformClick())
        Using s = controller.AcceptSocket()
            ' Should it never stop reading, its thread must not hold the test run open.
            CType(Member(other, "readThread"), Threading.Thread).IsBackground = True
            controller.Stop()
            s.Shutdown(Net.Sockets.SocketShutdown.Send)
            Assert.True(Ends(s))
        End Using
    End Sub

    ' Jobs 3 and 9: the Send button and Enter; before Connect nothing goes, and nothing fails.
    <Fact>
    Public Sub MessagesGoToTheReceiverByButtonAndEnter()
        Dim sender = NewSender()
        Typed(sender, "too early", sender.btnSend)
        Connect(sender)
        Typed(sender, "by button", sender.btnSend)
        Typed(sender, "by enter")
        WaitFor(Function() Lines(Receiver.lstData).Contains("by enter"))
        HangUp()
        Assert.Contains("by button", Lines(Receiver.lstData))
        Assert.DoesNotContain("too early", Lines(Receiver.lstData))
        Assert.Equal({"Got I/O streams", "Connection Successful", "by button", "by enter"}, Lines(sender.lstData))
        Assert.Equal("", OnUi(Function() sender.txtInput.Text))
    End Sub

    ' Jobs 4 and 10: the receiver's messages by button and Enter, an alert, and progress, each
    ' shown once and progress as no line.
    <Fact>
    Public Sub WhatTheReceiverSendsShows()
        Dim sender = NewSender()
        Connect(sender)
        Typed(Receiver, "by button", Receiver.cmdSend)
        Typed(Receiver, "by enter")
        Dim alert = AnswerNextDialog(True)
        ReceiverWrites("MSGBalert")
        ReceiverWrites("PRG#40")
        Assert.True(alert.WaitOne(20000))
        WaitFor(Function() OnUi(Function() sender.prgStatus.Value) = 40)
        HangUp()
        Assert.Equal({"Got I/O streams", "Connection Successful", "by button", "by enter", "alert"}, Lines(sender.lstData))
    End Sub

    ' Jobs 5 and 11: files of several blocks and of a few bytes arrive whole in the receiver's
    ' program folder, and the bar ends at their size; Cancel sends nothing.
    <Fact>
    Public Sub SendFileDeliversTheWholeFile()
        Dim sender = NewSender()
        Connect(sender)
        For Each size In {50000, 5}
            Dim bytes(size - 1) As Byte
            Call New Random().NextBytes(bytes)
            Dim path = IO.Path.GetTempFileName()
            File.WriteAllBytes(path, bytes)
            Dim received = IO.Path.Combine(Application.StartupPath, IO.Path.GetFileName(path))
            OnUi(Sub() sender.OFD1.FileName = path)
            AnswerNextDialog(True)
            OnUi(Sub() sender.btnSendFile.PerformClick())
            WaitFor(Function()
                        Try
                            Return File.ReadAllBytes(received).SequenceEqual(bytes)
                        Catch ex As IOException ' not there yet, or still being written
                            Return False
                        End Try
                    End Function)
            File.Delete(received)
            WaitFor(Function() OnUi(Function() sender.prgStatus.Value = size AndAlso sender.prgStatus.Maximum = size))
            ' Once the file is sent, the sender closes the transfer, and a reader sees its end.
            Using client As New Net.Sockets.TcpClient("127.0.0.1", New FileTransferSend(path).GetPortNumber)
                Assert.Equal(bytes, New BinaryReader(client.GetStream()).ReadBytes(size))
                Assert.True(Ends(client.Client))
            End Using
        Next
        Dim cancelled = IO.Path.GetTempFileName()
        OnUi(Sub() sender.OFD1.FileName = cancelled)
        AnswerNextDialog(False)
        OnUi(Sub() sender.btnSendFile.PerformClick())
        Typed(sender, "after cancel", sender.btnSend)
        WaitFor(Function() Lines(Receiver.lstData).Contains("after cancel"))
        HangUp()
        Assert.False(File.Exists(IO.Path.Combine(Application.StartupPath, IO.Path.GetFileName(cancelled))))
        Assert.Equal({"Got I/O streams", "Connection Successful", "after cancel"}, Lines(sender.lstData))
    End Sub

End Class
