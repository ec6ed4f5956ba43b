Partial Class frmMain
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpMenu = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblCompany = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblHomeUrl = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.tabFolder = New System.Windows.Forms.TabPage()
        Me.tbMain = New System.Windows.Forms.ToolStrip()
        Me.tbAddFolder = New System.Windows.Forms.ToolStripButton()
        Me.tbDelFolder = New System.Windows.Forms.ToolStripButton()
        Me.tbExcept = New System.Windows.Forms.ToolStripButton()
        Me.tbSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.tbBackUp = New System.Windows.Forms.ToolStripButton()
        Me.splitMain = New System.Windows.Forms.SplitContainer()
        Me.tvFolder = New ABackup.NoCheckTreeView()
        Me.tabRight = New System.Windows.Forms.TabControl()
        Me.tabFiles = New System.Windows.Forms.TabPage()
        Me.tabHowTo = New System.Windows.Forms.TabPage()
        Me.pnlHowTo = New System.Windows.Forms.Panel()
        Me.tabNews = New System.Windows.Forms.TabPage()
        Me.pnlNews = New System.Windows.Forms.Panel()
        Me.lvFile = New System.Windows.Forms.ListView()
        Me.colName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colExt = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colSize = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDate = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.fraDest = New System.Windows.Forms.GroupBox()
        Me.txtDest = New System.Windows.Forms.TextBox()
        Me.cmdDest = New System.Windows.Forms.Button()
        Me.cmdExplorer = New System.Windows.Forms.Button()
        Me.cmdBackUp = New System.Windows.Forms.Button()
        Me.lblFreeDisk = New System.Windows.Forms.Label()
        Me.lblLastBackup = New System.Windows.Forms.Label()
        Me.picBanner = New ABackup.ShineBanner()
        Me.bnFolderPop = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAddExceptFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelExceptFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPopSep = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExplorer = New System.Windows.Forms.ToolStripMenuItem()
        Me.bnFilePop = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAddExceptFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelExceptFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.uiTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.mnuMain.SuspendLayout()
        Me.StatusBar.SuspendLayout()
        Me.tabMain.SuspendLayout()
        Me.tabFolder.SuspendLayout()
        Me.tbMain.SuspendLayout()
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        Me.tabRight.SuspendLayout()
        Me.tabFiles.SuspendLayout()
        Me.tabHowTo.SuspendLayout()
        Me.tabNews.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.fraDest.SuspendLayout()
        Me.bnFolderPop.SuspendLayout()
        Me.bnFilePop.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuUpdate, Me.mnuHelp, Me.mnuHelpMenu})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(1000, 24)
        Me.mnuMain.TabIndex = 0
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Text = "파일(&F)"
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Text = "종료(&X)"
        '
        'mnuUpdate
        '
        Me.mnuUpdate.Name = "mnuUpdate"
        Me.mnuUpdate.Text = "업데이트 확인(&U)"
        Me.mnuUpdate.ToolTipText = "새 버전이 있는지 확인하고, 있으면 바뀐 파일만 받아 업데이트합니다."
        '
        'mnuHelp
        '
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Text = "질문과 답변(&Q)"
        Me.mnuHelp.ToolTipText = "앗!백업 관련 질문과 답변을 할 수 있는 공식 카페를 엽니다."
        '
        'mnuHelpMenu
        '
        Me.mnuHelpMenu.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAbout})
        Me.mnuHelpMenu.Name = "mnuHelpMenu"
        Me.mnuHelpMenu.Text = "도움말(&H)"
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Text = "앗!백업 정보..."
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblCompany, Me.lblHomeUrl})
        Me.StatusBar.Location = New System.Drawing.Point(0, 618)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Size = New System.Drawing.Size(1000, 22)
        Me.StatusBar.ShowItemToolTips = True
        Me.StatusBar.TabIndex = 3
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Spring = True
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblStatus.Text = "앗!백업 - 아무리 강조해도 지나치지 않습니다 !!"
        '
        'lblCompany
        '
        Me.lblCompany.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.lblCompany.IsLink = True
        Me.lblCompany.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lblCompany.Name = "lblCompany"
        Me.lblCompany.Text = "샘플컴퍼니"
        '
        'lblHomeUrl
        '
        Me.lblHomeUrl.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.lblHomeUrl.IsLink = True
        Me.lblHomeUrl.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.lblHomeUrl.Name = "lblHomeUrl"
        Me.lblHomeUrl.Text = "https://www.example-soft.example"
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.tabFolder)
        Me.tabMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabMain.Location = New System.Drawing.Point(0, 24)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(1000, 594)
        Me.tabMain.TabIndex = 1
        '
        'tabFolder
        '
        Me.tabFolder.Controls.Add(Me.splitMain)
        Me.tabFolder.Controls.Add(Me.pnlBottom)
        Me.tabFolder.Controls.Add(Me.tbMain)
        Me.tabFolder.Location = New System.Drawing.Point(4, 24)
        Me.tabFolder.Name = "tabFolder"
        Me.tabFolder.Padding = New System.Windows.Forms.Padding(3)
        Me.tabFolder.Size = New System.Drawing.Size(992, 566)
        Me.tabFolder.TabIndex = 0
        Me.tabFolder.Text = "폴더 백업"
        Me.tabFolder.UseVisualStyleBackColor = True
        '
        'tbMain
        '
        Me.tbMain.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tbMain.ImageScalingSize = New System.Drawing.Size(16, 16)
        Me.tbMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbAddFolder, Me.tbDelFolder, Me.tbExcept, Me.tbSep1, Me.tbBackUp})
        Me.tbMain.Location = New System.Drawing.Point(3, 3)
        Me.tbMain.Name = "tbMain"
        Me.tbMain.Size = New System.Drawing.Size(986, 25)
        Me.tbMain.TabIndex = 0
        '
        'tbAddFolder
        '
        Me.tbAddFolder.Name = "tbAddFolder"
        Me.tbAddFolder.Text = "폴더추가..."
        Me.tbAddFolder.ToolTipText = "백업할 폴더(업무용 데이터 폴더 등)를 추가합니다."
        '
        'tbDelFolder
        '
        Me.tbDelFolder.Name = "tbDelFolder"
        Me.tbDelFolder.Text = "폴더제거..."
        Me.tbDelFolder.ToolTipText = "선택된 폴더를 백업 목록에서 제거합니다."
        '
        'tbExcept
        '
        Me.tbExcept.Name = "tbExcept"
        Me.tbExcept.Text = "예외설정..."
        Me.tbExcept.ToolTipText = "백업하지 않을 폴더나 파일을 설정합니다."
        '
        'tbSep1
        '
        Me.tbSep1.Name = "tbSep1"
        '
        'tbBackUp
        '
        Me.tbBackUp.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Bold)
        Me.tbBackUp.Name = "tbBackUp"
        Me.tbBackUp.Text = "백업시작"
        Me.tbBackUp.ToolTipText = "백업 시작"
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitMain.Location = New System.Drawing.Point(3, 28)
        Me.splitMain.Name = "splitMain"
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.tvFolder)
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.tabRight)
        Me.splitMain.Size = New System.Drawing.Size(986, 415)
        Me.splitMain.SplitterDistance = 300
        Me.splitMain.SplitterWidth = 5
        Me.splitMain.TabIndex = 1
        '
        'tvFolder
        '
        Me.tvFolder.CheckBoxes = True
        Me.tvFolder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvFolder.HideSelection = False
        Me.tvFolder.Indent = 19
        Me.tvFolder.Location = New System.Drawing.Point(0, 0)
        Me.tvFolder.Name = "tvFolder"
        Me.tvFolder.Size = New System.Drawing.Size(300, 415)
        Me.tvFolder.ShowLines = True
        Me.tvFolder.ShowRootLines = True
        Me.tvFolder.TabIndex = 0
        '
        'tabRight
        '
        Me.tabRight.Controls.Add(Me.tabFiles)
        Me.tabRight.Controls.Add(Me.tabHowTo)
        Me.tabRight.Controls.Add(Me.tabNews)
        Me.tabRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabRight.Location = New System.Drawing.Point(0, 0)
        Me.tabRight.Name = "tabRight"
        Me.tabRight.Padding = New System.Drawing.Point(12, 4)
        Me.tabRight.SelectedIndex = 0
        Me.tabRight.Size = New System.Drawing.Size(681, 415)
        Me.tabRight.TabIndex = 1
        '
        'tabFiles
        '
        Me.tabFiles.Controls.Add(Me.lvFile)
        Me.tabFiles.Location = New System.Drawing.Point(4, 26)
        Me.tabFiles.Name = "tabFiles"
        Me.tabFiles.Size = New System.Drawing.Size(673, 385)
        Me.tabFiles.TabIndex = 0
        Me.tabFiles.Text = "파일목록"
        Me.tabFiles.UseVisualStyleBackColor = True
        '
        'tabHowTo
        '
        Me.tabHowTo.BackColor = System.Drawing.Color.White
        Me.tabHowTo.Controls.Add(Me.pnlHowTo)
        Me.tabHowTo.Location = New System.Drawing.Point(4, 26)
        Me.tabHowTo.Name = "tabHowTo"
        Me.tabHowTo.Padding = New System.Windows.Forms.Padding(0)
        Me.tabHowTo.Size = New System.Drawing.Size(673, 385)
        Me.tabHowTo.TabIndex = 1
        Me.tabHowTo.Text = "사용방법"
        '
        'pnlHowTo
        '
        Me.pnlHowTo.AutoScroll = True
        Me.pnlHowTo.BackColor = System.Drawing.Color.White
        Me.pnlHowTo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlHowTo.Location = New System.Drawing.Point(0, 0)
        Me.pnlHowTo.Name = "pnlHowTo"
        Me.pnlHowTo.Size = New System.Drawing.Size(673, 385)
        Me.pnlHowTo.TabIndex = 0
        '
        'tabNews
        '
        Me.tabNews.BackColor = System.Drawing.Color.White
        Me.tabNews.Controls.Add(Me.pnlNews)
        Me.tabNews.Location = New System.Drawing.Point(4, 26)
        Me.tabNews.Name = "tabNews"
        Me.tabNews.Padding = New System.Windows.Forms.Padding(0)
        Me.tabNews.Size = New System.Drawing.Size(673, 385)
        Me.tabNews.TabIndex = 2
        Me.tabNews.Text = "새로운 기능"
        '
        'pnlNews
        '
        Me.pnlNews.AutoScroll = True
        Me.pnlNews.BackColor = System.Drawing.Color.White
        Me.pnlNews.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlNews.Location = New System.Drawing.Point(0, 0)
        Me.pnlNews.Name = "pnlNews"
        Me.pnlNews.Size = New System.Drawing.Size(673, 385)
        Me.pnlNews.TabIndex = 0
        '
        'lvFile
        '
        Me.lvFile.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colName, Me.colExt, Me.colSize, Me.colDate})
        Me.lvFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvFile.Font = New System.Drawing.Font("굴림", 9.75!)
        Me.lvFile.HideSelection = False
        Me.lvFile.Location = New System.Drawing.Point(0, 0)
        Me.lvFile.Name = "lvFile"
        Me.lvFile.Size = New System.Drawing.Size(673, 385)
        Me.lvFile.TabIndex = 1
        Me.lvFile.UseCompatibleStateImageBehavior = False
        Me.lvFile.View = System.Windows.Forms.View.Details
        '
        'colName
        '
        Me.colName.Text = "파일명"
        Me.colName.Width = 250
        '
        'colExt
        '
        Me.colExt.Text = "확장자"
        Me.colExt.Width = 80
        '
        'colSize
        '
        Me.colSize.Tag = "NUM"
        Me.colSize.Text = "크기"
        Me.colSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.colSize.Width = 110
        '
        'colDate
        '
        Me.colDate.Tag = "DATE"
        Me.colDate.Text = "수정일자"
        Me.colDate.Width = 190
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.picBanner)
        Me.pnlBottom.Controls.Add(Me.fraDest)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(3, 443)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.pnlBottom.Size = New System.Drawing.Size(986, 120)
        Me.pnlBottom.TabIndex = 2
        '
        'fraDest
        '
        Me.fraDest.Controls.Add(Me.txtDest)
        Me.fraDest.Controls.Add(Me.cmdDest)
        Me.fraDest.Controls.Add(Me.cmdExplorer)
        Me.fraDest.Controls.Add(Me.cmdBackUp)
        Me.fraDest.Controls.Add(Me.lblFreeDisk)
        Me.fraDest.Controls.Add(Me.lblLastBackup)
        Me.fraDest.Dock = System.Windows.Forms.DockStyle.Left
        Me.fraDest.Location = New System.Drawing.Point(0, 4)
        Me.fraDest.Name = "fraDest"
        Me.fraDest.Size = New System.Drawing.Size(400, 116)
        Me.fraDest.TabIndex = 0
        Me.fraDest.TabStop = False
        Me.fraDest.Text = "체크된 폴더들을 다음 경로에 백업합니다."
        '
        'txtDest
        '
        Me.txtDest.Location = New System.Drawing.Point(9, 31)
        Me.txtDest.Name = "txtDest"
        Me.txtDest.ReadOnly = True
        Me.txtDest.Size = New System.Drawing.Size(166, 23)
        Me.txtDest.TabIndex = 0
        '
        'cmdDest
        '
        Me.cmdDest.Location = New System.Drawing.Point(180, 28)
        Me.cmdDest.Name = "cmdDest"
        Me.cmdDest.Size = New System.Drawing.Size(80, 30)
        Me.cmdDest.TabIndex = 1
        Me.cmdDest.Text = "백업경로.."
        Me.cmdDest.UseVisualStyleBackColor = True
        '
        'cmdExplorer
        '
        Me.cmdExplorer.Location = New System.Drawing.Point(264, 28)
        Me.cmdExplorer.Name = "cmdExplorer"
        Me.cmdExplorer.Size = New System.Drawing.Size(30, 30)
        Me.cmdExplorer.TabIndex = 2
        Me.cmdExplorer.UseVisualStyleBackColor = True
        '
        'cmdBackUp
        '
        Me.cmdBackUp.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Bold)
        Me.cmdBackUp.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdBackUp.Location = New System.Drawing.Point(298, 28)
        Me.cmdBackUp.Name = "cmdBackUp"
        Me.cmdBackUp.Size = New System.Drawing.Size(96, 30)
        Me.cmdBackUp.TabIndex = 3
        Me.cmdBackUp.Text = "백업시작"
        Me.cmdBackUp.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdBackUp.UseVisualStyleBackColor = True
        '
        'lblFreeDisk
        '
        Me.lblFreeDisk.AutoSize = True
        Me.lblFreeDisk.Location = New System.Drawing.Point(12, 65)
        Me.lblFreeDisk.Name = "lblFreeDisk"
        Me.lblFreeDisk.Size = New System.Drawing.Size(120, 15)
        Me.lblFreeDisk.Text = "드라이브 남은 공간"
        '
        'lblLastBackup
        '
        Me.lblLastBackup.AutoSize = True
        Me.lblLastBackup.Location = New System.Drawing.Point(12, 87)
        Me.lblLastBackup.Name = "lblLastBackup"
        Me.lblLastBackup.Size = New System.Drawing.Size(120, 15)
        Me.lblLastBackup.Text = "마지막 백업일자 : "
        '
        'picBanner
        '
        Me.picBanner.BackColor = System.Drawing.Color.White
        Me.picBanner.Dock = System.Windows.Forms.DockStyle.Fill
        Me.picBanner.Location = New System.Drawing.Point(400, 4)
        Me.picBanner.Name = "picBanner"
        Me.picBanner.Size = New System.Drawing.Size(586, 116)
        Me.picBanner.TabIndex = 1
        '
        'bnFolderPop
        '
        Me.bnFolderPop.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddExceptFolder, Me.mnuDelExceptFolder, Me.mnuPopSep, Me.mnuExplorer})
        Me.bnFolderPop.Name = "bnFolderPop"
        Me.bnFolderPop.Size = New System.Drawing.Size(200, 76)
        '
        'mnuAddExceptFolder
        '
        Me.mnuAddExceptFolder.Name = "mnuAddExceptFolder"
        Me.mnuAddExceptFolder.Text = "예외 폴더 목록에 추가"
        Me.mnuAddExceptFolder.ToolTipText = "예외 폴더 목록에 추가하여 백업시 복사되지 않도록 합니다."
        '
        'mnuDelExceptFolder
        '
        Me.mnuDelExceptFolder.Name = "mnuDelExceptFolder"
        Me.mnuDelExceptFolder.Text = "예외 폴더 목록에서 제거"
        Me.mnuDelExceptFolder.ToolTipText = "예외 폴더 목록에서 제거하여 백업시 복사되도록 합니다."
        '
        'mnuPopSep
        '
        Me.mnuPopSep.Name = "mnuPopSep"
        '
        'mnuExplorer
        '
        Me.mnuExplorer.Name = "mnuExplorer"
        Me.mnuExplorer.Text = "탐색기로 열기..."
        Me.mnuExplorer.ToolTipText = "탐색기로 현재 폴더를 엽니다."
        '
        'bnFilePop
        '
        Me.bnFilePop.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddExceptFile, Me.mnuDelExceptFile})
        Me.bnFilePop.Name = "bnFilePop"
        Me.bnFilePop.Size = New System.Drawing.Size(240, 48)
        '
        'mnuAddExceptFile
        '
        Me.mnuAddExceptFile.Name = "mnuAddExceptFile"
        Me.mnuAddExceptFile.Text = "이 확장자를 예외 파일 목록에 추가"
        '
        'mnuDelExceptFile
        '
        Me.mnuDelExceptFile.Name = "mnuDelExceptFile"
        Me.mnuDelExceptFile.Text = "이 확장자를 예외 파일 목록에서 제거"
        '
        'uiTimer
        '
        Me.uiTimer.Interval = 100
        '
        'ToolTip1
        '
        Me.ToolTip1.SetToolTip(Me.cmdDest, "백업파일이 복사될 경로를 지정합니다.")
        Me.ToolTip1.SetToolTip(Me.cmdBackUp, "체크된 폴더를 백업합니다.")
        Me.ToolTip1.SetToolTip(Me.cmdExplorer, "백업폴더 탐색...")
        Me.ToolTip1.SetToolTip(Me.picBanner, "예제소프트 홈페이지 열기")
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1000, 640)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.mnuMain)
        Me.Font = New System.Drawing.Font("맑은 고딕", 9.0!)
        Me.MainMenuStrip = Me.mnuMain
        Me.MinimumSize = New System.Drawing.Size(760, 480)
        Me.Name = "frmMain"
        Me.Text = "앗!백업"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        Me.tbMain.ResumeLayout(False)
        Me.tbMain.PerformLayout()
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.ResumeLayout(False)
        Me.tabFiles.ResumeLayout(False)
        Me.tabHowTo.ResumeLayout(False)
        Me.tabNews.ResumeLayout(False)
        Me.tabRight.ResumeLayout(False)
        Me.fraDest.ResumeLayout(False)
        Me.fraDest.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.tabFolder.ResumeLayout(False)
        Me.tabFolder.PerformLayout()
        Me.tabMain.ResumeLayout(False)
        Me.bnFolderPop.ResumeLayout(False)
        Me.bnFilePop.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelpMenu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblCompany As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblHomeUrl As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents tabFolder As System.Windows.Forms.TabPage
    Friend WithEvents tbMain As System.Windows.Forms.ToolStrip

End Class
