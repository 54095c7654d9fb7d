<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        lblPort = New Label()
        nudPort = New NumericUpDown()
        btnStartListening = New Button()
        btnStopListening = New Button()
        lblDestination = New Label()
        txtDestination = New TextBox()
        btnBrowseDestination = New Button()
        chkAutoExtract = New CheckBox()
        lblReceivedFile = New Label()
        txtReceivedFile = New TextBox()
        progressTransfer = New ProgressBar()
        lblStatus = New Label()
        lblTransferInfo = New Label()
        CType(nudPort, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblPort
        ' 
        lblPort.AutoSize = True
        lblPort.Location = New Point(81, 51)
        lblPort.Name = "lblPort"
        lblPort.Size = New Size(123, 25)
        lblPort.TabIndex = 0
        lblPort.Text = "Listening Port:"
        ' 
        ' nudPort
        ' 
        nudPort.Location = New Point(241, 49)
        nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        nudPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        nudPort.Name = "nudPort"
        nudPort.Size = New Size(180, 31)
        nudPort.TabIndex = 1
        nudPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' btnStartListening
        ' 
        btnStartListening.Location = New Point(84, 120)
        btnStartListening.Name = "btnStartListening"
        btnStartListening.Size = New Size(112, 34)
        btnStartListening.TabIndex = 2
        btnStartListening.Text = "Start Listening"
        btnStartListening.UseVisualStyleBackColor = True
        ' 
        ' btnStopListening
        ' 
        btnStopListening.Location = New Point(266, 120)
        btnStopListening.Name = "btnStopListening"
        btnStopListening.Size = New Size(112, 34)
        btnStopListening.TabIndex = 3
        btnStopListening.Text = "Stop Listening"
        btnStopListening.UseVisualStyleBackColor = True
        ' 
        ' lblDestination
        ' 
        lblDestination.AutoSize = True
        lblDestination.Location = New Point(86, 223)
        lblDestination.Name = "lblDestination"
        lblDestination.Size = New Size(161, 25)
        lblDestination.TabIndex = 4
        lblDestination.Text = "Destination Folder:"
        ' 
        ' txtDestination
        ' 
        txtDestination.Location = New Point(280, 223)
        txtDestination.Name = "txtDestination"
        txtDestination.Size = New Size(150, 31)
        txtDestination.TabIndex = 5
        ' 
        ' btnBrowseDestination
        ' 
        btnBrowseDestination.Location = New Point(207, 297)
        btnBrowseDestination.Name = "btnBrowseDestination"
        btnBrowseDestination.Size = New Size(112, 34)
        btnBrowseDestination.TabIndex = 6
        btnBrowseDestination.Text = "Browse"
        btnBrowseDestination.UseVisualStyleBackColor = True
        ' 
        ' chkAutoExtract
        ' 
        chkAutoExtract.AutoSize = True
        chkAutoExtract.Location = New Point(99, 366)
        chkAutoExtract.Name = "chkAutoExtract"
        chkAutoExtract.Size = New Size(346, 29)
        chkAutoExtract.TabIndex = 7
        chkAutoExtract.Text = "Extract ZIP automatically after receiving"
        chkAutoExtract.UseVisualStyleBackColor = True
        ' 
        ' lblReceivedFile
        ' 
        lblReceivedFile.AutoSize = True
        lblReceivedFile.Location = New Point(103, 441)
        lblReceivedFile.Name = "lblReceivedFile"
        lblReceivedFile.Size = New Size(116, 25)
        lblReceivedFile.TabIndex = 8
        lblReceivedFile.Text = "Received File:"
        ' 
        ' txtReceivedFile
        ' 
        txtReceivedFile.Location = New Point(266, 435)
        txtReceivedFile.Name = "txtReceivedFile"
        txtReceivedFile.ReadOnly = True
        txtReceivedFile.Size = New Size(150, 31)
        txtReceivedFile.TabIndex = 9
        ' 
        ' progressTransfer
        ' 
        progressTransfer.Location = New Point(100, 494)
        progressTransfer.Name = "progressTransfer"
        progressTransfer.Size = New Size(150, 34)
        progressTransfer.TabIndex = 10
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = True
        lblStatus.Location = New Point(99, 563)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(117, 25)
        lblStatus.TabIndex = 11
        lblStatus.Text = "Not Listening"
        ' 
        ' lblTransferInfo
        ' 
        lblTransferInfo.AutoSize = True
        lblTransferInfo.Location = New Point(99, 622)
        lblTransferInfo.Name = "lblTransferInfo"
        lblTransferInfo.Size = New Size(171, 25)
        lblTransferInfo.TabIndex = 12
        lblTransferInfo.Text = "Transfer information"
        ' 
        ' FrmMain
        ' 
        AutoScaleDimensions = New SizeF(10F, 25F)
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(828, 656)
        Controls.Add(lblTransferInfo)
        Controls.Add(lblStatus)
        Controls.Add(progressTransfer)
        Controls.Add(txtReceivedFile)
        Controls.Add(lblReceivedFile)
        Controls.Add(chkAutoExtract)
        Controls.Add(btnBrowseDestination)
        Controls.Add(txtDestination)
        Controls.Add(lblDestination)
        Controls.Add(btnStopListening)
        Controls.Add(btnStartListening)
        Controls.Add(nudPort)
        Controls.Add(lblPort)
        Name = "FrmMain"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Flash Memory Transfer - Receiver"
        CType(nudPort, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblPort As Label
    Friend WithEvents nudPort As NumericUpDown
    Friend WithEvents btnStartListening As Button
    Friend WithEvents btnStopListening As Button
    Friend WithEvents lblDestination As Label
    Friend WithEvents txtDestination As TextBox
    Friend WithEvents btnBrowseDestination As Button
    Friend WithEvents chkAutoExtract As CheckBox
    Friend WithEvents lblReceivedFile As Label
    Friend WithEvents txtReceivedFile As TextBox
    Friend WithEvents progressTransfer As ProgressBar
    Friend WithEvents lblStatus As Label
    Friend WithEvents lblTransferInfo As Label
End Class
