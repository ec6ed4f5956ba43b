<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCopyProcess
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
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

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.lblSubtitle = New System.Windows.Forms.Label()
        Me.lblRoot = New System.Windows.Forms.Label()
        Me.pbFolder = New ABackup.ModernProgressBar()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.pbFile = New ABackup.ModernProgressBar()
        Me.pnlInfo = New System.Windows.Forms.Panel()
        Me.lblCapSpeed = New System.Windows.Forms.Label()
        Me.lblSpeed = New System.Windows.Forms.Label()
        Me.lblCapCount = New System.Windows.Forms.Label()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.lblCapRemain = New System.Windows.Forms.Label()
        Me.lblRemain = New System.Windows.Forms.Label()
        Me.chkShutDown = New System.Windows.Forms.CheckBox()
        Me.cmdExplorer = New System.Windows.Forms.Button()
        Me.cmdPause = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblLogTitle = New System.Windows.Forms.Label()
        Me.pnlLog = New System.Windows.Forms.Panel()
        Me.txtStatus = New System.Windows.Forms.RichTextBox()
        Me.lblFooterLine = New System.Windows.Forms.Label()
        Me.imgHome = New System.Windows.Forms.PictureBox()
        Me.lblHomeNote = New System.Windows.Forms.Label()
        Me.lblHome = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlHeader.SuspendLayout()
        Me.pnlInfo.SuspendLayout()
        Me.pnlLog.SuspendLayout()
        CType(Me.imgHome, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.pnlHeader.Controls.Add(Me.lblTitle)
        Me.pnlHeader.Controls.Add(Me.lblSubtitle)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(714, 62)
        Me.pnlHeader.TabIndex = 0
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("맑은 고딕", 13.0!, System.Drawing.FontStyle.Bold)
        Me.lblTitle.ForeColor = System.Drawing.Color.White
        Me.lblTitle.Location = New System.Drawing.Point(18, 8)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(117, 25)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "백업 진행 중"
        '
        'lblSubtitle
        '
        Me.lblSubtitle.AutoSize = True
        Me.lblSubtitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(220, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.lblSubtitle.Location = New System.Drawing.Point(20, 37)
        Me.lblSubtitle.Name = "lblSubtitle"
        Me.lblSubtitle.Size = New System.Drawing.Size(420, 15)
        Me.lblSubtitle.TabIndex = 1
        Me.lblSubtitle.Text = "각 폴더의 첫 백업은 느리지만 이후부터는 변경된 것만 복사하므로 빠르게 완료됩니다."
        '
        'lblRoot
        '
        Me.lblRoot.AutoEllipsis = True
        Me.lblRoot.Font = New System.Drawing.Font("맑은 고딕", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblRoot.ForeColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(59, Byte), Integer))
        Me.lblRoot.Location = New System.Drawing.Point(20, 74)
        Me.lblRoot.Name = "lblRoot"
        Me.lblRoot.Size = New System.Drawing.Size(674, 20)
        Me.lblRoot.TabIndex = 1
        Me.lblRoot.Text = "전체 작업"
        '
        'pbFolder
        '
        Me.pbFolder.BarColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.pbFolder.Location = New System.Drawing.Point(20, 98)
        Me.pbFolder.Name = "pbFolder"
        Me.pbFolder.Size = New System.Drawing.Size(674, 8)
        Me.pbFolder.TabIndex = 2
        '
        'lblFile
        '
        Me.lblFile.AutoEllipsis = True
        Me.lblFile.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.lblFile.Location = New System.Drawing.Point(20, 116)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(674, 18)
        Me.lblFile.TabIndex = 3
        Me.lblFile.Text = "복사 중..."
        '
        'pbFile
        '
        Me.pbFile.BarColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(163, Byte), Integer), CType(CType(74, Byte), Integer))
        Me.pbFile.Location = New System.Drawing.Point(20, 138)
        Me.pbFile.Name = "pbFile"
        Me.pbFile.Size = New System.Drawing.Size(674, 8)
        Me.pbFile.TabIndex = 4
        '
        'pnlInfo
        '
        Me.pnlInfo.BackColor = System.Drawing.Color.FromArgb(CType(CType(244, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.pnlInfo.Controls.Add(Me.lblCapSpeed)
        Me.pnlInfo.Controls.Add(Me.lblSpeed)
        Me.pnlInfo.Controls.Add(Me.lblCapCount)
        Me.pnlInfo.Controls.Add(Me.lblCount)
        Me.pnlInfo.Controls.Add(Me.lblCapRemain)
        Me.pnlInfo.Controls.Add(Me.lblRemain)
        Me.pnlInfo.Location = New System.Drawing.Point(20, 160)
        Me.pnlInfo.Name = "pnlInfo"
        Me.pnlInfo.Size = New System.Drawing.Size(674, 58)
        Me.pnlInfo.TabIndex = 5
        '
        'lblCapSpeed
        '
        Me.lblCapSpeed.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.lblCapSpeed.Location = New System.Drawing.Point(14, 8)
        Me.lblCapSpeed.Name = "lblCapSpeed"
        Me.lblCapSpeed.Size = New System.Drawing.Size(210, 16)
        Me.lblCapSpeed.TabIndex = 0
        Me.lblCapSpeed.Text = "복사 속도"
        '
        'lblSpeed
        '
        Me.lblSpeed.AutoEllipsis = True
        Me.lblSpeed.Font = New System.Drawing.Font("맑은 고딕", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblSpeed.ForeColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(59, Byte), Integer))
        Me.lblSpeed.Location = New System.Drawing.Point(14, 27)
        Me.lblSpeed.Name = "lblSpeed"
        Me.lblSpeed.Size = New System.Drawing.Size(210, 22)
        Me.lblSpeed.TabIndex = 1
        Me.lblSpeed.Text = "계산 중"
        '
        'lblCapCount
        '
        Me.lblCapCount.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.lblCapCount.Location = New System.Drawing.Point(238, 8)
        Me.lblCapCount.Name = "lblCapCount"
        Me.lblCapCount.Size = New System.Drawing.Size(210, 16)
        Me.lblCapCount.TabIndex = 2
        Me.lblCapCount.Text = "처리한 파일"
        '
        'lblCount
        '
        Me.lblCount.AutoEllipsis = True
        Me.lblCount.Font = New System.Drawing.Font("맑은 고딕", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblCount.ForeColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(59, Byte), Integer))
        Me.lblCount.Location = New System.Drawing.Point(238, 27)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(210, 22)
        Me.lblCount.TabIndex = 3
        Me.lblCount.Text = "-"
        '
        'lblCapRemain
        '
        Me.lblCapRemain.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.lblCapRemain.Location = New System.Drawing.Point(462, 8)
        Me.lblCapRemain.Name = "lblCapRemain"
        Me.lblCapRemain.Size = New System.Drawing.Size(200, 16)
        Me.lblCapRemain.TabIndex = 4
        Me.lblCapRemain.Text = "남은 시간"
        '
        'lblRemain
        '
        Me.lblRemain.AutoEllipsis = True
        Me.lblRemain.Font = New System.Drawing.Font("맑은 고딕", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblRemain.ForeColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(41, Byte), Integer), CType(CType(59, Byte), Integer))
        Me.lblRemain.Location = New System.Drawing.Point(462, 27)
        Me.lblRemain.Name = "lblRemain"
        Me.lblRemain.Size = New System.Drawing.Size(200, 22)
        Me.lblRemain.TabIndex = 5
        Me.lblRemain.Text = "계산 중"
        '
        'chkShutDown
        '
        Me.chkShutDown.AutoSize = True
        Me.chkShutDown.Location = New System.Drawing.Point(22, 238)
        Me.chkShutDown.Name = "chkShutDown"
        Me.chkShutDown.Size = New System.Drawing.Size(162, 19)
        Me.chkShutDown.TabIndex = 6
        Me.chkShutDown.Text = "복사 완료 후 컴퓨터 끄기"
        Me.chkShutDown.UseVisualStyleBackColor = True
        '
        'cmdExplorer
        '
        Me.cmdExplorer.BackColor = System.Drawing.Color.White
        Me.cmdExplorer.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.cmdExplorer.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.cmdExplorer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdExplorer.Location = New System.Drawing.Point(476, 231)
        Me.cmdExplorer.Name = "cmdExplorer"
        Me.cmdExplorer.Size = New System.Drawing.Size(34, 32)
        Me.cmdExplorer.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.cmdExplorer, "백업 폴더 탐색...")
        Me.cmdExplorer.UseVisualStyleBackColor = False
        '
        'cmdPause
        '
        Me.cmdPause.BackColor = System.Drawing.Color.White
        Me.cmdPause.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(203, Byte), Integer), CType(CType(213, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.cmdPause.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(244, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.cmdPause.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPause.Location = New System.Drawing.Point(516, 231)
        Me.cmdPause.Name = "cmdPause"
        Me.cmdPause.Size = New System.Drawing.Size(86, 32)
        Me.cmdPause.TabIndex = 8
        Me.cmdPause.Text = "일시정지"
        Me.cmdPause.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.cmdCancel.FlatAppearance.BorderSize = 0
        Me.cmdCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(155, Byte), Integer))
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Bold)
        Me.cmdCancel.ForeColor = System.Drawing.Color.White
        Me.cmdCancel.Location = New System.Drawing.Point(608, 231)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(86, 32)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "중지"
        Me.ToolTip1.SetToolTip(Me.cmdCancel, "백업 작업을 중지합니다.")
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'lblLogTitle
        '
        Me.lblLogTitle.AutoEllipsis = True
        Me.lblLogTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(116, Byte), Integer), CType(CType(139, Byte), Integer))
        Me.lblLogTitle.Location = New System.Drawing.Point(20, 276)
        Me.lblLogTitle.Name = "lblLogTitle"
        Me.lblLogTitle.Size = New System.Drawing.Size(674, 18)
        Me.lblLogTitle.TabIndex = 10
        Me.lblLogTitle.Text = "작업 기록"
        '
        'pnlLog
        '
        Me.pnlLog.BackColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlLog.Controls.Add(Me.txtStatus)
        Me.pnlLog.Location = New System.Drawing.Point(20, 296)
        Me.pnlLog.Name = "pnlLog"
        Me.pnlLog.Padding = New System.Windows.Forms.Padding(8, 6, 1, 1)
        Me.pnlLog.Size = New System.Drawing.Size(674, 238)
        Me.pnlLog.TabIndex = 11
        '
        'txtStatus
        '
        Me.txtStatus.BackColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(251, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.txtStatus.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtStatus.DetectUrls = False
        Me.txtStatus.Font = New System.Drawing.Font("맑은 고딕", 9.0!)
        Me.txtStatus.HideSelection = False
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Both
        Me.txtStatus.TabIndex = 0
        Me.txtStatus.WordWrap = False
        '
        'lblFooterLine
        '
        Me.lblFooterLine.BackColor = System.Drawing.Color.FromArgb(CType(CType(226, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.lblFooterLine.Location = New System.Drawing.Point(0, 548)
        Me.lblFooterLine.Name = "lblFooterLine"
        Me.lblFooterLine.Size = New System.Drawing.Size(714, 1)
        Me.lblFooterLine.TabIndex = 12
        '
        'imgHome
        '
        Me.imgHome.Location = New System.Drawing.Point(20, 558)
        Me.imgHome.Name = "imgHome"
        Me.imgHome.Size = New System.Drawing.Size(32, 32)
        Me.imgHome.TabIndex = 13
        Me.imgHome.TabStop = False
        '
        'lblHomeNote
        '
        Me.lblHomeNote.AutoSize = True
        Me.lblHomeNote.ForeColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(85, Byte), Integer), CType(CType(105, Byte), Integer))
        Me.lblHomeNote.Location = New System.Drawing.Point(60, 557)
        Me.lblHomeNote.Name = "lblHomeNote"
        Me.lblHomeNote.Size = New System.Drawing.Size(470, 15)
        Me.lblHomeNote.TabIndex = 14
        Me.lblHomeNote.Text = "누리솔루션은 대한민국 사업자 필수품, 최고의 경리프로그램 - 누리장부 개발사입니다."
        '
        'lblHome
        '
        Me.lblHome.AutoSize = True
        Me.lblHome.ForeColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.lblHome.Location = New System.Drawing.Point(60, 575)
        Me.lblHome.Name = "lblHome"
        Me.lblHome.Size = New System.Drawing.Size(225, 15)
        Me.lblHome.TabIndex = 15
        Me.lblHome.Text = "누리장부 홈페이지 https://www.nurijangbu.example"
        '
        'frmCopyProcess
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(714, 601)
        Me.Controls.Add(Me.lblHome)
        Me.Controls.Add(Me.lblHomeNote)
        Me.Controls.Add(Me.imgHome)
        Me.Controls.Add(Me.lblFooterLine)
        Me.Controls.Add(Me.pnlLog)
        Me.Controls.Add(Me.lblLogTitle)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdPause)
        Me.Controls.Add(Me.cmdExplorer)
        Me.Controls.Add(Me.chkShutDown)
        Me.Controls.Add(Me.pnlInfo)
        Me.Controls.Add(Me.pbFile)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.pbFolder)
        Me.Controls.Add(Me.lblRoot)
        Me.Controls.Add(Me.pnlHeader)
        Me.Font = New System.Drawing.Font("맑은 고딕", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "frmCopyProcess"
        Me.Text = "백업 상태"
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlInfo.ResumeLayout(False)
        Me.pnlLog.ResumeLayout(False)
        CType(Me.imgHome, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlHeader As Panel
    Friend WithEvents lblTitle As Label
    Friend WithEvents lblSubtitle As Label
    Friend WithEvents lblRoot As Label
    Friend WithEvents pbFolder As ModernProgressBar
    Friend WithEvents lblFile As Label
    Friend WithEvents pbFile As ModernProgressBar
    Friend WithEvents pnlInfo As Panel
    Friend WithEvents lblCapSpeed As Label
    Friend WithEvents lblSpeed As Label
    Friend WithEvents lblCapCount As Label
    Friend WithEvents lblCount As Label
    Friend WithEvents lblCapRemain As Label
    Friend WithEvents lblRemain As Label
    Friend WithEvents chkShutDown As CheckBox
    Friend WithEvents cmdExplorer As Button
    Friend WithEvents cmdPause As Button
    Friend WithEvents cmdCancel As Button
    Friend WithEvents lblLogTitle As Label
    Friend WithEvents pnlLog As Panel
    Friend WithEvents txtStatus As RichTextBox
    Friend WithEvents lblFooterLine As Label
    Friend WithEvents imgHome As PictureBox
    Friend WithEvents lblHomeNote As Label
    Friend WithEvents lblHome As Label
    Friend WithEvents ToolTip1 As ToolTip

End Class
