Imports System.Net
Imports System.Net.Sockets

' The receiver's jobs, through Form1 as its start shows it; the closing tests run each program in
' a process of its own.
Public Class ReceiverTests

    <Fact>
    Public Sub StartShowsItsAddressAndListensThere()
        Assert.StartsWith("Host Name: " & Dns.GetHostName() & "; IP Address: ", OnUi(Function() Receiver.lblIPAddress.Text))
        WaitFor(AddressOf Waiting)
        Assert.Equal("Waiting for connection", Lines(Receiver.lstData)(0))
        Using client As New TcpClient(ReceiverAddress(), 50000)
            Assert.Equal("CON#", New BinaryReader(client.GetStream()).ReadString())
        End Using
    End Sub

    ' Jobs 8 and 6: a sender that connects and is closed by its user ends its process, the
    ' receiver sees it go, and the next connection can be sent to.
    <Fact>
    Public Sub ConnectionsComeOneAfterAnother()
        WaitFor(AddressOf Waiting)
        Dim n = Lines(Receiver.lstData).Count(Function(l) l.StartsWith("Connection "))
        WriteSettings()
        Assert.True(ClosedByUser("sender"))
        WaitFor(AddressOf Waiting)
        Dim shown = Lines(Receiver.lstData)
        Assert.Equal({"Connection " & (n + 1) & " received.", "User terminated connection", "Waiting for connection"}, shown.Skip(shown.Length - 3))
        Dim sender = NewSender()
        Connect(sender)
        Assert.Equal("Connection " & (n + 2) & " received.", Lines(Receiver.lstData).Last())
        Typed(Receiver, "to the next sender", Receiver.cmdSend)
        WaitFor(Function() Lines(sender.lstData).Contains("to the next sender"))
        HangUp()
    End Sub

    <Fact>
    Public Sub ClosingTheReceiverEndsItsProcess()
        Assert.True(ClosedByUser("receiver", ownNetwork:=True))
    End Sub

End Class
