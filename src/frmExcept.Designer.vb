<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExcept
    Inherits System.Windows.Forms.Form

    'Form은 Dispose를 재정의하여 구성 요소 목록을 정리합니다.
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

    'Windows Form 디자이너에 필요합니다.
    Private components As System.ComponentModel.IContainer

    '참고: 다음 프로시저는 Windows Form 디자이너에 필요합니다.
    '수정하려면 Windows Form 디자이너를 사용하십시오.  
    '코드 편집기를 사용하여 수정하지 마십시오.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraFolder = New System.Windows.Forms.GroupBox
        Me.lvFolder = New System.Windows.Forms.ListView
        Me.colFolder = New System.Windows.Forms.ColumnHeader
        Me.cmdAddFolder = New System.Windows.Forms.Button
        Me.cmdDelFolder = New System.Windows.Forms.Button
        Me.lblFolderHelp = New System.Windows.Forms.Label
        Me.lvFolderStr = New System.Windows.Forms.ListView
        Me.colFolderStr = New System.Windows.Forms.ColumnHeader
        Me.cmdAddFolderStr = New System.Windows.Forms.Button
        Me.cmdDelFolderStr = New System.Windows.Forms.Button
        Me.lblFEx0 = New System.Windows.Forms.Label
        Me.lblFEx1 = New System.Windows.Forms.Label
        Me.lblFEx2 = New System.Windows.Forms.Label
        Me.lblFEx3 = New System.Windows.Forms.Label
        Me.fraFile = New System.Windows.Forms.GroupBox
        Me.lvFile = New System.Windows.Forms.ListView
        Me.colFile = New System.Windows.Forms.ColumnHeader
        Me.cmdAddFile = New System.Windows.Forms.Button
        Me.cmdDelFile = New System.Windows.Forms.Button
        Me.lblEx0 = New System.Windows.Forms.Label
        Me.lblEx1 = New System.Windows.Forms.Label
        Me.lblEx2 = New System.Windows.Forms.Label
        Me.lblEx3 = New System.Windows.Forms.Label
        Me.lblEx4 = New System.Windows.Forms.Label
        Me.lblTip = New System.Windows.Forms.Label
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip
        Me.fraFolder.SuspendLayout()
        Me.fraFile.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraFolder
        '
        Me.fraFolder.Controls.Add(Me.lvFolder)
        Me.fraFolder.Controls.Add(Me.cmdAddFolder)
        Me.fraFolder.Controls.Add(Me.cmdDelFolder)
        Me.fraFolder.Controls.Add(Me.lblFolderHelp)
        Me.fraFolder.Controls.Add(Me.lvFolderStr)
        Me.fraFolder.Controls.Add(Me.cmdAddFolderStr)
        Me.fraFolder.Controls.Add(Me.cmdDelFolderStr)
        Me.fraFolder.Controls.Add(Me.lblFEx0)
        Me.fraFolder.Controls.Add(Me.lblFEx1)
        Me.fraFolder.Controls.Add(Me.lblFEx2)
        Me.fraFolder.Controls.Add(Me.lblFEx3)
        Me.fraFolder.Location = New System.Drawing.Point(12, 12)
        Me.fraFolder.Name = "fraFolder"
        Me.fraFolder.Size = New System.Drawing.Size(640, 276)
        Me.fraFolder.Text = "예외 폴더 : 아래 폴더, 또는 폴더 문자열과 맞는 폴더와 그 하위 폴더는 백업하지 않습니다. "
        '
        'lvFolder
        '
        Me.lvFolder.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFolder})
        Me.lvFolder.FullRowSelect = True
        Me.lvFolder.HideSelection = False
        Me.lvFolder.Location = New System.Drawing.Point(15, 22)
        Me.lvFolder.Name = "lvFolder"
        Me.lvFolder.Size = New System.Drawing.Size(490, 100)
        Me.lvFolder.TabIndex = 0
        Me.lvFolder.UseCompatibleStateImageBehavior = False
        Me.lvFolder.View = System.Windows.Forms.View.Details
        '
        'colFolder
        '
        Me.colFolder.Text = "예외 폴더"
        Me.colFolder.Width = 465
        '
        'cmdAddFolder
        '
        Me.cmdAddFolder.Location = New System.Drawing.Point(516, 22)
        Me.cmdAddFolder.Name = "cmdAddFolder"
        Me.cmdAddFolder.Size = New System.Drawing.Size(110, 27)
        Me.cmdAddFolder.TabIndex = 1
        Me.cmdAddFolder.Text = "폴더추가.."
        Me.ToolTip1.SetToolTip(Me.cmdAddFolder, "예외 폴더를 추가합니다.")
        Me.cmdAddFolder.UseVisualStyleBackColor = True
        '
        'cmdDelFolder
        '
        Me.cmdDelFolder.Location = New System.Drawing.Point(516, 52)
        Me.cmdDelFolder.Name = "cmdDelFolder"
        Me.cmdDelFolder.Size = New System.Drawing.Size(110, 27)
        Me.cmdDelFolder.TabIndex = 2
        Me.cmdDelFolder.Text = "삭제"
        Me.ToolTip1.SetToolTip(Me.cmdDelFolder, "예외 목록에서 제거합니다.")
        Me.cmdDelFolder.UseVisualStyleBackColor = True
        '
        'lblFolderHelp
        '
        Me.lblFolderHelp.Location = New System.Drawing.Point(513, 84)
        Me.lblFolderHelp.Name = "lblFolderHelp"
        Me.lblFolderHelp.Size = New System.Drawing.Size(124, 38)
        Me.lblFolderHelp.Text = "하위 폴더까지 모두 제외합니다."
        '
        'lvFolderStr
        '
        Me.lvFolderStr.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFolderStr})
        Me.lvFolderStr.FullRowSelect = True
        Me.lvFolderStr.HideSelection = False
        Me.lvFolderStr.Location = New System.Drawing.Point(15, 132)
        Me.lvFolderStr.Name = "lvFolderStr"
        Me.lvFolderStr.Size = New System.Drawing.Size(310, 132)
        Me.lvFolderStr.TabIndex = 3
        Me.lvFolderStr.UseCompatibleStateImageBehavior = False
        Me.lvFolderStr.View = System.Windows.Forms.View.Details
        '
        'colFolderStr
        '
        Me.colFolderStr.Text = "예외 폴더 문자열"
        Me.colFolderStr.Width = 285
        '
        'cmdAddFolderStr
        '
        Me.cmdAddFolderStr.Location = New System.Drawing.Point(336, 132)
        Me.cmdAddFolderStr.Name = "cmdAddFolderStr"
        Me.cmdAddFolderStr.Size = New System.Drawing.Size(110, 27)
        Me.cmdAddFolderStr.TabIndex = 4
        Me.cmdAddFolderStr.Text = "문자열 추가.."
        Me.ToolTip1.SetToolTip(Me.cmdAddFolderStr, "위치에 상관없이 제외할 폴더 문자열을 추가합니다. 쉼표로 여러 개 입력 가능.")
        Me.cmdAddFolderStr.UseVisualStyleBackColor = True
        '
        'cmdDelFolderStr
        '
        Me.cmdDelFolderStr.Location = New System.Drawing.Point(336, 162)
        Me.cmdDelFolderStr.Name = "cmdDelFolderStr"
        Me.cmdDelFolderStr.Size = New System.Drawing.Size(110, 27)
        Me.cmdDelFolderStr.TabIndex = 5
        Me.cmdDelFolderStr.Text = "삭제"
        Me.ToolTip1.SetToolTip(Me.cmdDelFolderStr, "폴더 문자열을 목록에서 제거합니다.")
        Me.cmdDelFolderStr.UseVisualStyleBackColor = True
        '
        'lblFEx0
        '
        Me.lblFEx0.AutoSize = True
        Me.lblFEx0.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblFEx0.Location = New System.Drawing.Point(342, 196)
        Me.lblFEx0.Name = "lblFEx0"
        Me.lblFEx0.Text = "입력 예)"
        '
        'lblFEx1
        '
        Me.lblFEx1.AutoSize = True
        Me.lblFEx1.Location = New System.Drawing.Point(342, 214)
        Me.lblFEx1.Name = "lblFEx1"
        Me.lblFEx1.Text = "\obj\  : 어느 위치든 이름이 obj 인 폴더 제외"
        '
        'lblFEx2
        '
        Me.lblFEx2.AutoSize = True
        Me.lblFEx2.Location = New System.Drawing.Point(342, 232)
        Me.lblFEx2.Name = "lblFEx2"
        Me.lblFEx2.Text = "\temp*\  : 이름이 temp 로 시작하는 폴더 제외"
        '
        'lblFEx3
        '
        Me.lblFEx3.AutoSize = True
        Me.lblFEx3.Location = New System.Drawing.Point(342, 250)
        Me.lblFEx3.Name = "lblFEx3"
        Me.lblFEx3.Text = "\src\bin\  : src 바로 아래의 bin 폴더만 제외"
        '
        'fraFile
        '
        Me.fraFile.Controls.Add(Me.lvFile)
        Me.fraFile.Controls.Add(Me.cmdAddFile)
        Me.fraFile.Controls.Add(Me.cmdDelFile)
        Me.fraFile.Controls.Add(Me.lblEx0)
        Me.fraFile.Controls.Add(Me.lblEx1)
        Me.fraFile.Controls.Add(Me.lblEx2)
        Me.fraFile.Controls.Add(Me.lblEx3)
        Me.fraFile.Controls.Add(Me.lblEx4)
        Me.fraFile.Location = New System.Drawing.Point(12, 300)
        Me.fraFile.Name = "fraFile"
        Me.fraFile.Size = New System.Drawing.Size(640, 229)
        Me.fraFile.Text = "예외 파일 : 파일 이름이 아래 문자열과 맞는 파일은 백업하지 않습니다. "
        '
        'lvFile
        '
        Me.lvFile.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFile})
        Me.lvFile.FullRowSelect = True
        Me.lvFile.HideSelection = False
        Me.lvFile.Location = New System.Drawing.Point(15, 22)
        Me.lvFile.Name = "lvFile"
        Me.lvFile.Size = New System.Drawing.Size(310, 196)
        Me.lvFile.TabIndex = 0
        Me.lvFile.UseCompatibleStateImageBehavior = False
        Me.lvFile.View = System.Windows.Forms.View.Details
        '
        'colFile
        '
        Me.colFile.Text = "예외 문자열"
        Me.colFile.Width = 285
        '
        'cmdAddFile
        '
        Me.cmdAddFile.Location = New System.Drawing.Point(336, 22)
        Me.cmdAddFile.Name = "cmdAddFile"
        Me.cmdAddFile.Size = New System.Drawing.Size(110, 27)
        Me.cmdAddFile.TabIndex = 1
        Me.cmdAddFile.Text = "문자열 추가.."
        Me.ToolTip1.SetToolTip(Me.cmdAddFile, "백업되지 않을 예외 파일 문자열을 추가합니다. 쉼표로 여러 개 입력 가능.")
        Me.cmdAddFile.UseVisualStyleBackColor = True
        '
        'cmdDelFile
        '
        Me.cmdDelFile.Location = New System.Drawing.Point(336, 52)
        Me.cmdDelFile.Name = "cmdDelFile"
        Me.cmdDelFile.Size = New System.Drawing.Size(110, 27)
        Me.cmdDelFile.TabIndex = 2
        Me.cmdDelFile.Text = "삭제"
        Me.ToolTip1.SetToolTip(Me.cmdDelFile, "예외 문자열을 목록에서 제거합니다.")
        Me.cmdDelFile.UseVisualStyleBackColor = True
        '
        'lblEx0
        '
        Me.lblEx0.AutoSize = True
        Me.lblEx0.Font = New System.Drawing.Font("맑은 고딕", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblEx0.Location = New System.Drawing.Point(342, 92)
        Me.lblEx0.Name = "lblEx0"
        Me.lblEx0.Text = "입력 예)"
        '
        'lblEx1
        '
        Me.lblEx1.AutoSize = True
        Me.lblEx1.Location = New System.Drawing.Point(342, 112)
        Me.lblEx1.Name = "lblEx1"
        Me.lblEx1.Text = "*.bak  : 확장자가 bak 인 파일 제외"
        '
        'lblEx2
        '
        Me.lblEx2.AutoSize = True
        Me.lblEx2.Location = New System.Drawing.Point(342, 130)
        Me.lblEx2.Name = "lblEx2"
        Me.lblEx2.Text = "abc*.*  : 이름이 abc 로 시작하는 파일 제외"
        '
        'lblEx3
        '
        Me.lblEx3.Location = New System.Drawing.Point(342, 148)
        Me.lblEx3.Name = "lblEx3"
        Me.lblEx3.Size = New System.Drawing.Size(290, 34)
        Me.lblEx3.Text = "*abc.def  : 이름이 abc 로 끝나고 확장자가 def 인 파일 제외"
        '
        'lblEx4
        '
        Me.lblEx4.ForeColor = System.Drawing.Color.DimGray
        Me.lblEx4.Location = New System.Drawing.Point(342, 184)
        Me.lblEx4.Name = "lblEx4"
        Me.lblEx4.Size = New System.Drawing.Size(290, 36)
        Me.lblEx4.Text = "* 는 여러 글자, ? 는 한 글자. 와일드카드 없이 .tmp 처럼 쓰면 그 문자열로 끝나는 파일 제외"
        '
        'lblTip
        '
        Me.lblTip.ForeColor = System.Drawing.Color.Red
        Me.lblTip.Location = New System.Drawing.Point(15, 544)
        Me.lblTip.Name = "lblTip"
        Me.lblTip.Size = New System.Drawing.Size(440, 36)
        Me.lblTip.Text = "메인화면에서 마우스 오른쪽 단추를 눌러 폴더나 확장자를 바로 추가할 수 있습니다."
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(471, 546)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(88, 30)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "확인(&O)"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(564, 546)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(88, 30)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "취소(&C)"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'frmExcept
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(666, 590)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblTip)
        Me.Controls.Add(Me.fraFile)
        Me.Controls.Add(Me.fraFolder)
        Me.Font = New System.Drawing.Font("맑은 고딕", 9.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmExcept"
        Me.ShowInTaskbar = False
        Me.Text = "예외 설정"
        Me.fraFolder.ResumeLayout(False)
        Me.fraFolder.PerformLayout()
        Me.fraFile.ResumeLayout(False)
        Me.fraFile.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents fraFolder As System.Windows.Forms.GroupBox
    Friend WithEvents lvFolder As System.Windows.Forms.ListView
    Friend WithEvents colFolder As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdAddFolder As System.Windows.Forms.Button
    Friend WithEvents cmdDelFolder As System.Windows.Forms.Button
    Friend WithEvents lblFolderHelp As System.Windows.Forms.Label
    Friend WithEvents lvFolderStr As System.Windows.Forms.ListView
    Friend WithEvents colFolderStr As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdAddFolderStr As System.Windows.Forms.Button
    Friend WithEvents cmdDelFolderStr As System.Windows.Forms.Button
    Friend WithEvents lblFEx0 As System.Windows.Forms.Label
    Friend WithEvents lblFEx1 As System.Windows.Forms.Label
    Friend WithEvents lblFEx2 As System.Windows.Forms.Label
    Friend WithEvents lblFEx3 As System.Windows.Forms.Label
    Friend WithEvents fraFile As System.Windows.Forms.GroupBox
    Friend WithEvents lvFile As System.Windows.Forms.ListView
    Friend WithEvents colFile As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdAddFile As System.Windows.Forms.Button
    Friend WithEvents cmdDelFile As System.Windows.Forms.Button
    Friend WithEvents lblEx0 As System.Windows.Forms.Label
    Friend WithEvents lblEx1 As System.Windows.Forms.Label
    Friend WithEvents lblEx2 As System.Windows.Forms.Label
    Friend WithEvents lblEx3 As System.Windows.Forms.Label
    Friend WithEvents lblEx4 As System.Windows.Forms.Label
    Friend WithEvents lblTip As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
