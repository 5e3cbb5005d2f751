<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnSendFile = New System.Windows.Forms.Button
        Me.lstData = New System.Windows.Forms.ListBox
        Me.txtInput = New System.Windows.Forms.TextBox
        Me.lblIPtest = New System.Windows.Forms.Label
        Me.btnConnect = New System.Windows.Forms.Button
        Me.btnSend = New System.Windows.Forms.Button
        Me.OFD1 = New System.Windows.Forms.OpenFileDialog
        Me.prgStatus = New System.Windows.Forms.ProgressBar
        Me.SuspendLayout()
        '
        'btnSendFile
        '
        Me.btnSendFile.Location = New System.Drawing.Point(155, 186)
        Me.btnSendFile.Name = "btnSendFile"
        Me.btnSendFile.Size = New System.Drawing.Size(125, 50)
        Me.btnSendFile.TabIndex = 0
        Me.btnSendFile.Text = "Send File"
        Me.btnSendFile.UseVisualStyleBackColor = True
        '
        'lstData
        '
        Me.lstData.FormattingEnabled = True
        Me.lstData.Location = New System.Drawing.Point(12, 12)
        Me.lstData.Name = "lstData"
        Me.lstData.Size = New System.Drawing.Size(268, 108)
        Me.lstData.TabIndex = 1
        '
        'txtInput
        '
        Me.txtInput.Location = New System.Drawing.Point(12, 146)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(125, 20)
        Me.txtInput.TabIndex = 2
        '
        'lblIPtest
        '
        Me.lblIPtest.Location = New System.Drawing.Point(9, 239)
        Me.lblIPtest.Name = "lblIPtest"
        Me.lblIPtest.Size = New System.Drawing.Size(283, 25)
        Me.lblIPtest.TabIndex = 3
        Me.lblIPtest.Text = "Label1"
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(12, 186)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(125, 50)
        Me.btnConnect.TabIndex = 4
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(155, 130)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(125, 50)
        Me.btnSend.TabIndex = 5
        Me.btnSend.Text = "Send"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'OFD1
        '
        Me.OFD1.FileName = "OpenFileDialog1"
        '
        'prgStatus
        '
        Me.prgStatus.Location = New System.Drawing.Point(12, 267)
        Me.prgStatus.Name = "prgStatus"
        Me.prgStatus.Size = New System.Drawing.Size(268, 23)
        Me.prgStatus.TabIndex = 6
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 297)
        Me.Controls.Add(Me.prgStatus)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.lblIPtest)
        Me.Controls.Add(Me.txtInput)
        Me.Controls.Add(Me.lstData)
        Me.Controls.Add(Me.btnSendFile)
        Me.Name = "Form1"
        Me.Text = "File Transfer Send"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnSendFile As System.Windows.Forms.Button
    Friend WithEvents lstData As System.Windows.Forms.ListBox
    Friend WithEvents txtInput As System.Windows.Forms.TextBox
    Friend WithEvents lblIPtest As System.Windows.Forms.Label
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents OFD1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents prgStatus As System.Windows.Forms.ProgressBar

End Class
