Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Serves one file to a single TCP client. The constructor binds a listening socket to any local
''' address on a port the system picks, then starts a background thread. That thread waits for one
''' connection, streams the file in fixed-size chunks and then closes both sockets. The receiver
''' must be told the port, which GetPortNumber returns once construction finishes. Progress,
''' completion and failure events are raised on that background thread, not on the caller's thread.
''' </summary>
Public Class FileTransferSend
    Private m_listener As Socket
    Private m_Thread As Threading.Thread
    Private m_file As String
    Private m_port As Integer

    ' Using 8K buffers.  This is a good, generic size. You can use
    ' buffers of different sizes or make the buffer size a parameter
    ' The FileStream class buffers its I/O also (Default: 8K), so it
    ' may not be necessary to double buffer; however, the Socket class
    ' does not.
    Const BUFFER_SIZE As Integer = 8192

    Public Event TransferFinished(ByVal sender As FileTransferSend, ByVal file As String)
    Public Event TransferFailed(ByVal sender As FileTransferSend, ByVal file As String)
    Public Event TransferProgressChanged(ByVal sender As FileTransferSend, ByVal current As Long, ByVal maximum As Long)

    Sub New(ByVal file As String)

        m_file = file
        m_listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        ' Port 0 lets the system choose a free port, and its number is read back from
        ' LocalEndPoint afterwards.
        m_listener.Bind(New IPEndPoint(IPAddress.Any, 0))
        m_listener.Listen(1)
        m_Thread = New Threading.Thread(AddressOf Me.doListen)
        m_Thread.IsBackground = True
        m_Thread.Start()
        m_port = CType(m_listener.LocalEndPoint, IPEndPoint).Port

    End Sub

    Private Sub doListen()
        Dim readBytes As Integer = 0
        Dim s As Socket
        Dim data(BUFFER_SIZE - 1) As Byte
        Dim bytesSent As Long = 0
        Dim isError As Boolean = False
        Dim fs As FileStream = Nothing

        ' Blocks until the one allowed client connects, so each instance serves exactly one
        ' transfer.
        s = m_listener.Accept()
        If (IO.File.Exists(m_file)) Then
            Try
                fs = New FileStream(m_file, FileMode.Open, FileAccess.Read, FileShare.Read)

                Do
                    readBytes = fs.Read(data, 0, BUFFER_SIZE)
                    If readBytes > 0 Then
                        s.Send(data, readBytes, SocketFlags.None)
                        bytesSent += readBytes
                        ' Reports the running total against the file length; a 20000-byte file
                        ' reports 8192, then 16384, then 20000.
                        RaiseEvent TransferProgressChanged(Me, bytesSent, fs.Length)
                    End If
                Loop While readBytes > 0
            Catch
                ' A read or send exception marks the transfer failed, but the sockets below are
                ' still closed.
                isError = True
            Finally
                If Not fs Is Nothing Then
                    fs.Close()
                End If
            End Try
        Else
            ' A missing file still closes the accepted connection without sending data before
            ' TransferFailed is raised.
            isError = True
        End If
        s.Close()
        m_listener.Close()

        If isError Then
            RaiseEvent TransferFailed(Me, m_file)
        Else
            RaiseEvent TransferFinished(Me, m_file)
        End If
    End Sub

    Public ReadOnly Property GetPortNumber() As Integer
        Get
            Return m_port
        End Get
    End Property
End Class
