Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading

Public Class Form1

    Private connection As Socket
    Private readThread As Thread
    Private socketStream As NetworkStream
    Private writer As BinaryWriter
    Private reader As BinaryReader
    Private active_connection As Boolean
    Private ip_address As String = "127.0.0.1"
    Private connecting As Boolean
    Private connected As Boolean
    Dim FromIPAddress As IPAddress

    Private Sub Form1_Load(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles MyBase.Load

        connected = True

        Dim strHostName As String
        strHostName = Dns.GetHostName
        ip_address = Dns.GetHostByName(strHostName).AddressList(0).ToString

        lblIPAddress.Text = "Host Name: " + strHostName + "; IP Address: " + ip_address

        connecting = False

        connected = True

        ' create new thread to input data
        readThread = New Thread(AddressOf Me.RunServer)

        readThread.Start()

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, _
            ByVal e As System.Windows.Forms.FormClosingEventArgs) _
            Handles Me.FormClosing
        Environment.Exit(Environment.ExitCode)
    End Sub

    ' delegate for cross-threaded calls
    Private Delegate Sub DisplayDelegate(ByVal message As String)

    ' Display the message in the data window. 
    Private Sub DisplayMessage(ByVal message As String)

        ' If thread changing comes in, delat with it
        Dim msg_type As String
        ' Calls from the server thread are marshalled onto the UI thread through Invoke, and this
        ' method runs again there, so the list box and the file transfer start are only touched on
        ' the UI thread.
        If Me.lstData.InvokeRequired Then
            Me.Invoke(New DisplayDelegate(AddressOf DisplayMessage), New Object() {message})
        Else
            ' The first four characters are the message type and the rest is the payload, so
            ' "MSG#hello" becomes type "MSG#" and text "hello"; a type that matches no case is
            ' dropped without any output.
            msg_type = Mid(message, 1, 4)
            message = Mid(message, 5, message.Length - 4)
            Select Case msg_type
                Case "MSG#"
                    lstData.Items.Add(message)
                    ' Selecting and then deselecting the newest item scrolls it into view without
                    ' leaving it highlighted.
                    lstData.SetSelected(lstData.Items.Count() - 1, True)
                    lstData.SetSelected(lstData.Items.Count() - 1, False)


                ' Because this runs on the UI thread, the blocking connect in the
                ' FileTransferReceive constructor holds up the form until it finishes.
                Case "FLE#"
                    Start_File_Transfer(message)


            End Select
        End If

    End Sub

    ' delegate for cross-threaded calls
    Private Delegate Sub DisableInputDelegate(ByVal value As Boolean)

    ' disable the input text box
    Private Sub DisableInput(ByVal value As Boolean)

        ' determines if thread is in different state than the
        ' one called DisableInput
        If Me.txtInput.InvokeRequired Then
            ' Same marshalling as DisplayMessage; RunServer calls this from its own thread to lock
            ' the input box between clients and unlock it while one is connected.
            Me.Invoke(New DisableInputDelegate(AddressOf DisableInput), _
                      New Object() {value})
        Else
            txtInput.ReadOnly = value
        End If
        Return

    End Sub

    Private Sub txtInput_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtInput.KeyDown

        Try
            ' Enter only sends while the box is writable, which RunServer allows only while a
            ' client is connected.
            If e.KeyCode = Keys.Enter And txtInput.ReadOnly = False Then
                send_to_console(txtInput.Text, "message")
                txtInput.Clear()
            End If
        Catch ex As IOException
            ' An IOException from the BinaryWriter, such as a dropped client, is reported in the
            ' list instead of escaping the key handler.
            lstData.Items.Add("Error writing object")
        End Try
    End Sub

    Private Function Start_File_Transfer(ByVal message As String) As Integer
        Dim read_ip_address As String
        Dim read_port As String
        Dim read_file As String
        Dim read_file_length As String

        ' The payload must hold four comma-separated fields (address, port, file path, length), so
        ' a comma inside the file path would shift every later field.
        Dim first_comma_location As Integer = InStr(message, ",")
        Dim second_comma_location As Integer = InStr(first_comma_location + 1, message, ",")
        Dim third_comma_location As Integer = InStr(second_comma_location + 1, message, ",")


        read_ip_address = Mid(message, 1, first_comma_location - 1)

        Dim FromIPAddress As IPAddress

        read_port = Mid(message, first_comma_location + 1, second_comma_location - first_comma_location - 1)
        read_file = Mid(message, second_comma_location + 1, third_comma_location - second_comma_location - 1)

        read_file_length = Mid(message, third_comma_location + 1)

        ' The data socket is opened to the address of the peer on the control connection, together
        ' with the port from the message.
        FromIPAddress = CType(connection.RemoteEndPoint(), IPEndPoint).Address


        Dim ftr As New FileTransferReceive(FromIPAddress, CInt(read_port), read_file, CLng(read_file_length))

    End Function

    Private Function send_to_console(ByVal message As String, ByVal type As String) As Integer
        Dim send_message As String = ""

        ' Nothing is written until RunServer has created the writer, and while the connected flag
        ' is False.
        If connected AndAlso writer IsNot Nothing Then
            ' Each type adds its own four-character prefix; a type not listed leaves send_message
            ' empty and an empty string is still written.
            Select Case type
                Case "message"
                    send_message = "MSG#" & message
                Case "AMP1"
                    send_message = "AMP1" & message
                Case "AMP2"
                    send_message = "AMP2" & message
                Case "main_battery"
                    send_message = "MBAT" & message
                Case "logic_battery"
                    send_message = "LBAT" & message
                Case "left_heat"
                    send_message = "LHET" & message
                Case "right_heat"
                    send_message = "RHET" & message
            End Select

            ' BinaryWriter.Write(String) sends a length-prefixed string, which matches the
            ' ReadString call that this server uses on its own side.
            writer.Write(send_message)
        End If
    End Function

    Public Sub RunServer()

        Dim counter As Integer = 1

        Try
            ' The listener binds to the address that Form1_Load found, on fixed port 50000, and
            ' serves one client at a time.
            Dim ip_add As IPAddress = IPAddress.Parse(ip_address)

            Dim server As New TcpListener(ip_add, 50000)

            ' 2 - start listening for client requests
            server.Start()

            ' enter into an infinite loop to receive multiple connections
            While (True)

                ' 1 - wait for client connection
                DisplayMessage("MSG#Waiting for connection")
                ' AcceptSocket blocks this thread until a client connects, and each new client
                ' gets fresh stream, writer and reader objects.
                connection = server.AcceptSocket() ' accept an incoming connection

                socketStream = New NetworkStream(connection)
                writer = New BinaryWriter(socketStream)
                reader = New BinaryReader(socketStream)

                ' 3 - display connection confirmation
                DisplayMessage("MSG#Connection " & counter & " received.")

                ' 4 - send special connect word, telling client that the connection has completed
                ' so the user can interact with the client now
                writer.Write("CON#")

                ' The send path is opened for this client and the input box is unlocked just
                ' below.
                connecting = True ' the socket is connected
                connected = True

                ' give user access to send messages
                DisableInput(False)

                Dim text As String = ""

                ' 5 - process the text being sent by the client
                Do
                    Try
                        ' Each ReadString returns one length-prefixed message, which
                        ' DisplayMessage sorts by its prefix; a read error such as a closed socket
                        ' ends the loop.
                        text = reader.ReadString()
                        DisplayMessage(text)

                    Catch exception As Exception
                        Exit Do
                    End Try
                Loop While (text <> "TERM" And connection.Connected)

                DisplayMessage("MSG#User terminated connection")

                ' 6 - close streams
                writer.Close()
                ' The streams and then the socket are closed and input is locked again before
                ' AcceptSocket waits for the next client.
                reader.Close()
                socketStream.Close()
                connection.Close()
                connected = False

                ' make it so the user can no longer send messages
                DisableInput(True)

                counter = counter + 1
            End While

        Catch exception As Exception

            ' Any exception outside the per-client read loop, such as a failed bind, shows a
            ' message box and ends the server thread for good.
            MessageBox.Show(exception.ToString())

        End Try

        connected = True

    End Sub


    Private Sub cmdSend_Click(sender As Object, e As EventArgs) Handles cmdSend.Click
        send_to_console(txtInput.Text, "message")
        txtInput.Clear()
    End Sub

End Class


Public Class FileTransferReceive

    Private m_client As Socket
    Private m_file As String
    Private m_fileLength As Long
    Private m_thread As Thread
    Private BUFFER_SIZE As Integer = 8192

    Public Event TransferFinished(ByVal sender As FileTransferReceive, ByVal file As String)
    Public Event TransferFailed(ByVal sender As FileTransferReceive, ByVal file As String)

    ''' <summary>
    ''' The constructor connects synchronously, so an unreachable address throws back to the caller,
    ''' and only then starts the background thread that reads the file.
    ''' </summary>
    Public Sub New(ByVal address As IPAddress, ByVal port As Integer, ByVal file As String, ByVal length As Long)
        m_file = file
        m_fileLength = length

        m_client = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        m_client.Connect(address, port)

        m_thread = New Thread(AddressOf doRead)
        ' As a background thread it will not keep the process alive if the form closes during a
        ' transfer.
        m_thread.IsBackground = True
        m_thread.Start()
    End Sub

    Private Sub doRead()

        Dim buf(BUFFER_SIZE - 1) As Byte
        Dim cnt As Integer = 0
        Dim total As Long = 0

        Dim fs As FileStream = Nothing
        Dim failure As Boolean = False

        Try
            ' Only the file name part of the sender's path is kept, and the file is created or
            ' overwritten in the application's startup folder.
            fs = New FileStream(IO.Path.Combine(Application.StartupPath, IO.Path.GetFileName(m_file)), FileMode.Create)
            Do
                ' Each Receive returns up to 8192 bytes, so a 20000-byte file arrives in at least
                ' three writes of 8192, 8192 and 3616 bytes.
                cnt = m_client.Receive(buf, BUFFER_SIZE, SocketFlags.None)
                If cnt > 0 Then
                    fs.Write(buf, 0, cnt)
                    total += cnt
                Else
                    ' A zero-byte Receive means the peer closed the connection before the
                    ' announced length arrived, so the transfer counts as failed.
                    failure = True
                    Exit Do
                End If
            Loop While total <> m_fileLength
        Catch
            failure = True
        Finally
            ' The file and socket are closed whether or not the transfer worked, and both events
            ' are raised afterwards on this worker thread.
            If fs IsNot Nothing Then fs.Close()
            m_client.Close()
        End Try

        If failure Then
            RaiseEvent TransferFailed(Me, m_file)
        Else
            RaiseEvent TransferFinished(Me, m_file)
        End If

    End Sub

End Class
