' Runs a Windows Forms TCP client that reads a controller address from a settings file, connects
' on a background thread to port 50000 and exchanges strings whose first four characters select a
' command. RunClient sets the shared writer and reader, then passes every received string to
' DisplayMessage, which marshals it to the UI thread and acts on its prefix. send_to_robot adds
' the matching prefix to outgoing text, and writes nothing until RunClient has set the writer.
' File sends announce this host's address, a FileTransferSend port, the file name and the size,
' and progress events reach the bar through the same prefix dispatch.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' One stream serves both directions: BinaryWriter.Write(String) writes a length-prefixed
    ''' string, which is the format BinaryReader.ReadString expects back.
    ''' </summary>
    Private output As NetworkStream
    Private writer As BinaryWriter
    Private reader As BinaryReader
    Private readThread As Thread
    ''' <summary>
    ''' Holds the most recent received string, which the read loop tests for "TERM".
    ''' </summary>
    Private message As String = ""
    ''' <summary>
    ''' send_to_robot writes only while this is True, and FormClosing clears it.
    ''' </summary>
    Private connected As Boolean = True
    Private connecting As Boolean = False
    Private sLine As String = ""
    Public IP_ADDRESS As String

    Private Delegate Sub DisplayDelegate(ByVal message As String)
    Private Delegate Sub DisableInputDelegate(ByVal value As Boolean)

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Only the first line becomes IP_ADDRESS; later lines are read and discarded, and an empty
        ' file leaves it Nothing.
        Dim objReader As New System.IO.StreamReader("C:\Sent\RobotSettings.txt")
        Dim iCtr As Integer = 0

        Do
            iCtr = iCtr + 1
            sLine = objReader.ReadLine()
            If Not (sLine Is Nothing) Then
                If iCtr = 1 Then
                    IP_ADDRESS = sLine
                End If
            End If
        Loop Until sLine Is Nothing

        ' Reset the incrementer 
        iCtr = 0
        'Clean up 
        objReader.Close()
        lblIPtest.Text = IP_ADDRESS

    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        connected = False
        ' Ending the process also stops the reader thread, which may be blocked inside ReadString.
        Environment.Exit(Environment.ExitCode)
    End Sub
    Private Sub DisplayMessage(ByVal message As String)
        ' Called from the reader thread, so it re-enters itself on the UI thread; Invoke waits
        ' until that call finishes.
        If lstData.InvokeRequired = True Then
            Me.Invoke(New DisplayDelegate(AddressOf DisplayMessage), New Object() {message})
        Else

            ' Splits off a four-character command, so "PRG#1024" gives command "PRG#" and payload
            ' "1024", which sets the bar to 1024. "TERM" leaves an empty payload and matches no
            ' case.
            Dim command As String = Mid$(message, 1, 4)
            message = Mid$(message, 5, message.Length - 4)
            Select Case command
                Case "MSG#"
                    lstData.Items.Add(message)
                Case "MSGB"
                    MsgBox(message, MsgBoxStyle.Critical, "Message")
                    lstData.Items.Add(message)
                    ' Selecting and then clearing the newest item brings it into view without
                    ' leaving it highlighted.
                    lstData.SetSelected(lstData.Items.Count - 1, True)
                    lstData.SetSelected(lstData.Items.Count - 1, False)
                Case "CON#"
                    connecting = True
                    lstData.Items.Add("Connection Successful")
                    lstData.SetSelected(lstData.Items.Count - 1, True)
                    lstData.SetSelected(lstData.Items.Count - 1, False)
                Case "PRG#"
                    ' The value must lie within the bar's range, whose Maximum is set in
                    ' btnSendFile_Click, or the assignment throws.
                    prgStatus.Value = CInt(message)


            End Select
        End If
    End Sub

    Private Sub DisableInput(ByVal value As Boolean)
        If Me.txtInput.InvokeRequired = True Then
            Me.Invoke(New DisableInputDelegate(AddressOf DisableInput), New Object() {value})
        Else
            Me.txtInput.ReadOnly = value
        End If
    End Sub

    Private Sub txtInput_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtInput.KeyDown
        Try
            ' Enter sends only while the box is not read-only, a state RunClient sets through
            ' DisableInput(False) once the streams exist.
            If (e.KeyCode = Keys.Enter And Me.txtInput.ReadOnly = False) Then
                send_to_robot(txtInput.Text, "MSG#")
                Me.txtInput.Clear()
            End If
        Catch ex As IOException
            lstData.Items.Add("Error writing object")


        End Try
    End Sub

    Public Sub RunClient()

        Dim client As New TcpClient
        Try

            ' Connect blocks only this background thread, and a failure drops to the outer Catch,
            ' which shows the exception.
            client.Connect(IP_ADDRESS, 50000)

            output = client.GetStream()

            writer = New BinaryWriter(output)
            reader = New BinaryReader(output)
            DisplayMessage("MSG#Got I/O streams")
            DisableInput(False)
            ' The exact message "TERM" ends this loop, and so does a failed read, as when the
            ' controller closes the connection.
            Do
                Try
                    message = reader.ReadString()
                    DisplayMessage(message)
                Catch ex As Exception
                    Exit Do
                End Try
            Loop Until (message = "TERM")
            writer.Close()
            reader.Close()
            output.Close()
            client.Close()

        Catch ex As Exception
            client.Close()
            MessageBox.Show(ex.ToString, "Connection Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub
    ''' <summary>
    ''' Maps a type to its wire prefix, so "drive_control" sends "DRV#" plus the text and "TEST"
    ''' ignores the text. Unknown types write nothing, and the return value is never set, so callers
    ''' get 0.
    ''' </summary>
    Private Function send_to_robot(ByVal message As String, ByVal type As String) As Integer

        If connected = True AndAlso writer IsNot Nothing Then

            Select Case type
                Case "MSG#"
                    writer.Write("MSG#" + message)
                    ' Only chat messages are also echoed into the local list.
                    lstData.Items.Add(message)
                Case "TEST"
                    writer.Write("TESTtest")
                Case "drive_control"
                    writer.Write("DRV#" + message)
                Case "TERM"
                    writer.Write("TERM")
                Case "FLE#"
                    writer.Write("FLE#" + message)
            End Select
        End If


    End Function

    Private Sub btnSendFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendFile.Click

        If OFD1.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        End If

        Dim path, name As String

        path = OFD1.FileName
        name = OFD1.SafeFileName

        Dim ftsend As New FileTransferSend(path)

        AddHandler ftsend.TransferFailed, AddressOf TransferFailedHandler
        AddHandler ftsend.TransferProgressChanged, AddressOf TransferProgressChangedHandler

        Dim strTempname As String = System.Net.Dns.GetHostName()
        ' The announced payload reads address, port, name and size in order, such as the host
        ' address, then the port, then "a.txt,2048".
        Dim strTempAddress As String = _
             System.Net.Dns.GetHostByName(strTempname).AddressList(0).ToString()

        ' The bar holds an Integer, so files larger than Integer.MaxValue bytes fill it at that size.
        prgStatus.Maximum = CInt(Math.Min(GetFileSize(path), Integer.MaxValue))
        send_to_robot(strTempAddress & "," & ftsend.GetPortNumber & "," & name & "," & GetFileSize(path), "FLE#")

    End Sub

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        ' Each click starts another reader thread, and each RunClient replaces the shared writer
        ' and reader.
        readThread = New Thread(AddressOf RunClient)
        readThread.Start()
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        send_to_robot(txtInput.Text, "MSG#")
        Me.txtInput.Clear()
    End Sub

    ''' <summary>
    ''' Returns the length in bytes; FileInfo.Length throws if the file no longer exists.
    ''' </summary>
    Public Function GetFileSize(ByVal MyFilePath As String) As Long

        Dim MyFile As New FileInfo(MyFilePath)

        GetFileSize = MyFile.Length

    End Function

    Private Sub TransferFailedHandler(ByVal sender As FileTransferSend, ByVal file As String)
    End Sub

    Private Sub TransferProgressChangedHandler(ByVal sender As FileTransferSend, ByVal current As Long, ByVal maximum As Long)
        ' Progress goes through DisplayMessage so it reaches the UI thread; 5000 bytes sent
        ' becomes "PRG#5000", clamped like the bar's Maximum.
        DisplayMessage("PRG#" & Math.Min(current, Integer.MaxValue))
    End Sub

End Class
