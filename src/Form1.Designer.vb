Partial Class Form1
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.cbDelOnly = New System.Windows.Forms.CheckBox()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.ProgressRecovery = New System.Windows.Forms.ProgressBar()
        Me.lstFiles = New ctrsNF.ListViewFF()
        Me.chFilename = New System.Windows.Forms.ColumnHeader()
        Me.chFT = New System.Windows.Forms.ColumnHeader()
        Me.chFS = New System.Windows.Forms.ColumnHeader()
        Me.cbSelAll = New System.Windows.Forms.CheckBox()
        Me.btnRecover = New System.Windows.Forms.Button()
        Me.recoveryStatus = New System.Windows.Forms.StatusStrip()
        Me.recStatusDescr = New System.Windows.Forms.ToolStripStatusLabel()
        Me.bwThread = New System.ComponentModel.BackgroundWorker()
        Me.bwRecover = New System.ComponentModel.BackgroundWorker()
        Me.targetFolderDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.recoveryStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.ListView1.FullRowSelect = True
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(12, 12)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(160, 120)
        Me.ListView1.TabIndex = 0
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Drive"
        Me.ColumnHeader1.Width = 140
        '
        'cbDelOnly
        '
        Me.cbDelOnly.AutoSize = True
        Me.cbDelOnly.Location = New System.Drawing.Point(184, 12)
        Me.cbDelOnly.Name = "cbDelOnly"
        Me.cbDelOnly.Size = New System.Drawing.Size(160, 17)
        Me.cbDelOnly.TabIndex = 1
        Me.cbDelOnly.Text = "Deleted files only (free space)"
        Me.cbDelOnly.UseVisualStyleBackColor = True
        '
        'btnNext
        '
        Me.btnNext.Location = New System.Drawing.Point(184, 40)
        Me.btnNext.Name = "btnNext"
        Me.btnNext.Size = New System.Drawing.Size(100, 26)
        Me.btnNext.TabIndex = 2
        Me.btnNext.Text = "Scan"
        Me.btnNext.UseVisualStyleBackColor = True
        '
        'ProgressRecovery
        '
        Me.ProgressRecovery.Location = New System.Drawing.Point(184, 76)
        Me.ProgressRecovery.Name = "ProgressRecovery"
        Me.ProgressRecovery.Size = New System.Drawing.Size(388, 20)
        Me.ProgressRecovery.TabIndex = 3
        '
        'lstFiles
        '
        Me.lstFiles.CheckBoxes = True
        Me.lstFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.chFilename, Me.chFT, Me.chFS})
        Me.lstFiles.FullRowSelect = True
        Me.lstFiles.Location = New System.Drawing.Point(12, 144)
        Me.lstFiles.Name = "lstFiles"
        Me.lstFiles.Size = New System.Drawing.Size(560, 240)
        Me.lstFiles.TabIndex = 4
        Me.lstFiles.UseCompatibleStateImageBehavior = False
        Me.lstFiles.View = System.Windows.Forms.View.Details
        '
        'chFilename
        '
        Me.chFilename.Text = "File"
        Me.chFilename.Width = 260
        '
        'chFT
        '
        Me.chFT.Text = "Type"
        Me.chFT.Width = 100
        '
        'chFS
        '
        Me.chFS.Text = "Size"
        Me.chFS.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.chFS.Width = 120
        '
        'cbSelAll
        '
        Me.cbSelAll.AutoSize = True
        Me.cbSelAll.Location = New System.Drawing.Point(12, 394)
        Me.cbSelAll.Name = "cbSelAll"
        Me.cbSelAll.Size = New System.Drawing.Size(80, 17)
        Me.cbSelAll.TabIndex = 5
        Me.cbSelAll.Text = "Select all"
        Me.cbSelAll.UseVisualStyleBackColor = True
        '
        'btnRecover
        '
        Me.btnRecover.Location = New System.Drawing.Point(472, 390)
        Me.btnRecover.Name = "btnRecover"
        Me.btnRecover.Size = New System.Drawing.Size(100, 26)
        Me.btnRecover.TabIndex = 6
        Me.btnRecover.Text = "Recover"
        Me.btnRecover.UseVisualStyleBackColor = True
        '
        'recoveryStatus
        '
        Me.recoveryStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.recStatusDescr})
        Me.recoveryStatus.Location = New System.Drawing.Point(0, 428)
        Me.recoveryStatus.Name = "recoveryStatus"
        Me.recoveryStatus.Size = New System.Drawing.Size(584, 22)
        Me.recoveryStatus.TabIndex = 7
        '
        'recStatusDescr
        '
        Me.recStatusDescr.Name = "recStatusDescr"
        Me.recStatusDescr.Size = New System.Drawing.Size(0, 17)
        '
        'bwThread
        '
        Me.bwThread.WorkerReportsProgress = True
        Me.bwThread.WorkerSupportsCancellation = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(584, 450)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.cbDelOnly)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.ProgressRecovery)
        Me.Controls.Add(Me.lstFiles)
        Me.Controls.Add(Me.cbSelAll)
        Me.Controls.Add(Me.btnRecover)
        Me.Controls.Add(Me.recoveryStatus)
        Me.Name = "Form1"
        Me.Text = "xPhoto"
        Me.recoveryStatus.ResumeLayout(False)
        Me.recoveryStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents panelMediaChooser As System.Windows.Forms.Panel
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnPrevious As System.Windows.Forms.Button
    Friend WithEvents panelResult As System.Windows.Forms.Panel
    Friend WithEvents treeFldr As ctrsNF.TreeViewFF
    Friend WithEvents ProgressRecovery As System.Windows.Forms.ProgressBar
    Friend WithEvents recoveryStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents recStatusDescr As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents clockTimer As System.Windows.Forms.Timer
    Public WithEvents bwThread As System.ComponentModel.BackgroundWorker
    Friend WithEvents fldrImgList As System.Windows.Forms.ImageList
    Friend WithEvents chFilename As System.Windows.Forms.ColumnHeader
    Friend WithEvents chFT As System.Windows.Forms.ColumnHeader
    Friend WithEvents chFS As System.Windows.Forms.ColumnHeader
    Friend WithEvents targetFolderDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnRecover As System.Windows.Forms.Button
    Friend WithEvents cbSelAll As System.Windows.Forms.CheckBox
    Friend WithEvents imgLstthumbNail As System.Windows.Forms.ImageList
    Friend WithEvents bwRecover As System.ComponentModel.BackgroundWorker
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblStep As System.Windows.Forms.Label
    Friend WithEvents lblStepDescription As System.Windows.Forms.Label
    Friend WithEvents imgLstDisk As System.Windows.Forms.ImageList
    Friend WithEvents lstFiles As ctrsNF.ListViewFF
    Friend WithEvents bwGetTime As System.ComponentModel.BackgroundWorker
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents panelMode As System.Windows.Forms.Panel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents gbRecMod As System.Windows.Forms.GroupBox
    Friend WithEvents cbDelOnly As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents radioDeep As System.Windows.Forms.RadioButton
    Friend WithEvents radioQuick As System.Windows.Forms.RadioButton
    Friend WithEvents panelQuick As System.Windows.Forms.Panel
    Friend WithEvents lvFilelist_quick As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents tvFldr_quick As ctrsNF.TreeViewFF
    Friend WithEvents progressBar_quick As System.Windows.Forms.ProgressBar
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents bwGetMachineCode As System.ComponentModel.BackgroundWorker
    Friend WithEvents bwShowFileList As System.ComponentModel.BackgroundWorker
    Friend WithEvents lblShowFileProgress As System.Windows.Forms.Label
    Friend WithEvents bwShowThumbnail As System.ComponentModel.BackgroundWorker
    Friend WithEvents timerShowFiles As System.Windows.Forms.Timer
    Friend WithEvents bwXDweb As System.ComponentModel.BackgroundWorker
    Friend WithEvents sysIconList As System.Windows.Forms.ImageList

    Private WithEvents deepScanner As deepScan
    Private WithEvents quickScanner As clsFATNTFS
End Class
