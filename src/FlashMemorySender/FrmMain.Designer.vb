<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblListFile = New Label()
        txtListFile = New TextBox()
        btnBrowseList = New Button()
        lstFolders = New ListBox()
        lblIPAddress = New Label()
        txtIPAddress = New TextBox()
        lblPort = New Label()
        nudPort = New NumericUpDown()
        btnCompress = New Button()
        btnSend = New Button()
        progressTransfer = New ProgressBar()
        lblStatus = New Label()
        btnCollectFiles = New Button()
        lblFileCount = New Label()
        lstFiles = New ListBox()
        btnCancelSend = New Button()
        btnBrowseZip = New Button()
        CType(nudPort, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblListFile
        ' 
        lblListFile.AutoSize = True
        lblListFile.Location = New Point(114, 60)
        lblListFile.Name = "lblListFile"
        lblListFile.Size = New Size(128, 25)
        lblListFile.TabIndex = 0
        lblListFile.Text = "Folder List File:"
        ' 
        ' txtListFile
        ' 
        txtListFile.Location = New Point(292, 60)
        txtListFile.Name = "txtListFile"
        txtListFile.Size = New Size(150, 31)
        txtListFile.TabIndex = 1
        ' 
        ' btnBrowseList
        ' 
        btnBrowseList.Location = New Point(207, 131)
        btnBrowseList.Name = "btnBrowseList"
        btnBrowseList.Size = New Size(112, 34)
        btnBrowseList.TabIndex = 2
        btnBrowseList.Text = "Browse"
        btnBrowseList.UseVisualStyleBackColor = True
        ' 
        ' lstFolders
        ' 
        lstFolders.FormattingEnabled = True
        lstFolders.ItemHeight = 25
        lstFolders.Location = New Point(114, 208)
        lstFolders.Name = "lstFolders"
        lstFolders.Size = New Size(319, 129)
        lstFolders.TabIndex = 3
        ' 
        ' lblIPAddress
        ' 
        lblIPAddress.AutoSize = True
        lblIPAddress.Location = New Point(117, 395)
        lblIPAddress.Name = "lblIPAddress"
        lblIPAddress.Size = New Size(126, 25)
        lblIPAddress.TabIndex = 4
        lblIPAddress.Text = "Destination IP:"
        ' 
        ' txtIPAddress
        ' 
        txtIPAddress.Location = New Point(274, 398)
        txtIPAddress.Name = "txtIPAddress"
        txtIPAddress.Size = New Size(150, 31)
        txtIPAddress.TabIndex = 5
        ' 
        ' lblPort
        ' 
        lblPort.AutoSize = True
        lblPort.Location = New Point(126, 459)
        lblPort.Name = "lblPort"
        lblPort.Size = New Size(48, 25)
        lblPort.TabIndex = 6
        lblPort.Text = "Port:"
        ' 
        ' nudPort
        ' 
        nudPort.Location = New Point(274, 459)
        nudPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        nudPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        nudPort.Name = "nudPort"
        nudPort.Size = New Size(180, 31)
        nudPort.TabIndex = 7
        nudPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' btnCompress
        ' 
        btnCompress.Location = New Point(128, 528)
        btnCompress.Name = "btnCompress"
        btnCompress.Size = New Size(112, 34)
        btnCompress.TabIndex = 8
        btnCompress.Text = "Compress Files"
        btnCompress.UseVisualStyleBackColor = True
        ' 
        ' btnSend
        ' 
        btnSend.Location = New Point(292, 528)
        btnSend.Name = "btnSend"
        btnSend.Size = New Size(112, 34)
        btnSend.TabIndex = 9
        btnSend.Text = "Send ZIP"
        btnSend.UseVisualStyleBackColor = True
        ' 
        ' progressTransfer
        ' 
        progressTransfer.Location = New Point(454, 528)
        progressTransfer.Name = "progressTransfer"
        progressTransfer.Size = New Size(150, 34)
        progressTransfer.TabIndex = 10
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = True
        lblStatus.Location = New Point(136, 597)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(60, 25)
        lblStatus.TabIndex = 11
        lblStatus.Text = "Ready"
        ' 
        ' btnCollectFiles
        ' 
        btnCollectFiles.Location = New Point(145, 688)
        btnCollectFiles.Name = "btnCollectFiles"
        btnCollectFiles.Size = New Size(112, 34)
        btnCollectFiles.TabIndex = 12
        btnCollectFiles.Text = "Collect Files"
        btnCollectFiles.UseVisualStyleBackColor = True
        ' 
        ' lblFileCount
        ' 
        lblFileCount.AutoSize = True
        lblFileCount.Location = New Point(136, 757)
        lblFileCount.Name = "lblFileCount"
        lblFileCount.Size = New Size(121, 25)
        lblFileCount.TabIndex = 13
        lblFileCount.Text = "Files Found: 0"
        ' 
        ' lstFiles
        ' 
        lstFiles.FormattingEnabled = True
        lstFiles.ItemHeight = 25
        lstFiles.Location = New Point(274, 757)
        lstFiles.Name = "lstFiles"
        lstFiles.Size = New Size(341, 129)
        lstFiles.TabIndex = 14
        ' 
        ' btnCancelSend
        ' 
        btnCancelSend.Enabled = False
        btnCancelSend.Location = New Point(286, 688)
        btnCancelSend.Name = "btnCancelSend"
        btnCancelSend.Size = New Size(147, 34)
        btnCancelSend.TabIndex = 16
        btnCancelSend.Text = "Cancel Transfer"
        btnCancelSend.UseVisualStyleBackColor = True
        ' 
        ' btnBrowseZip
        ' 
        btnBrowseZip.Location = New Point(454, 688)
        btnBrowseZip.Name = "btnBrowseZip"
        btnBrowseZip.Size = New Size(112, 34)
        btnBrowseZip.TabIndex = 17
        btnBrowseZip.Text = "Browse ZIP"
        btnBrowseZip.UseVisualStyleBackColor = True
        ' 
        ' FrmMain
        ' 
        AutoScaleDimensions = New SizeF(10F, 25F)
        AutoScaleMode = AutoScaleMode.None
        ClientSize = New Size(878, 910)
        Controls.Add(btnBrowseZip)
        Controls.Add(btnCancelSend)
        Controls.Add(lstFiles)
        Controls.Add(lblFileCount)
        Controls.Add(btnCollectFiles)
        Controls.Add(lblStatus)
        Controls.Add(progressTransfer)
        Controls.Add(btnSend)
        Controls.Add(btnCompress)
        Controls.Add(nudPort)
        Controls.Add(lblPort)
        Controls.Add(txtIPAddress)
        Controls.Add(lblIPAddress)
        Controls.Add(lstFolders)
        Controls.Add(btnBrowseList)
        Controls.Add(txtListFile)
        Controls.Add(lblListFile)
        Name = "FrmMain"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Flash Memory Transfer - Sender"
        CType(nudPort, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblListFile As Label
    Friend WithEvents txtListFile As TextBox
    Friend WithEvents btnBrowseList As Button
    Friend WithEvents lstFolders As ListBox
    Friend WithEvents lblIPAddress As Label
    Friend WithEvents txtIPAddress As TextBox
    Friend WithEvents lblPort As Label
    Friend WithEvents nudPort As NumericUpDown
    Friend WithEvents btnCompress As Button
    Friend WithEvents btnSend As Button
    Friend WithEvents progressTransfer As ProgressBar
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnCollectFiles As Button
    Friend WithEvents lblFileCount As Label
    Friend WithEvents lstFiles As ListBox
    Friend WithEvents btnCancelSend As Button
    Friend WithEvents btnBrowseZip As Button

End Class
