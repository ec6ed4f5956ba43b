''' <summary>도움말 > 앗!백업 정보: 이름, 버전, 홈페이지.</summary>
Partial Public Class frmAbout
    Inherits Form

    ''' <summary>
    ''' The layout is written in 96 DPI pixels, and AutoScaleDimensions of 96 with AutoScaleMode.Dpi
    ''' scales every position and size to the screen's DPI. Layout is suspended until all controls
    ''' are added, so it runs once at the end.
    ''' </summary>
    Public Sub New()
        SuspendLayout()

        Font = New Font("맑은 고딕", 9.0F)
        Text = AppGlobals.AppTitle & " 정보"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(360, 170)

        picIcon.SetBounds(24, 24, 32, 32)
        picIcon.SizeMode = PictureBoxSizeMode.Zoom

        lblTitle.AutoSize = True
        lblTitle.Text = AppGlobals.AppTitle
        lblTitle.Font = New Font("맑은 고딕", 14.0F, FontStyle.Bold)
        lblTitle.ForeColor = Color.FromArgb(30, 64, 124)
        lblTitle.Location = New Point(72, 20)

        lblVersion.AutoSize = True
        lblVersion.Text = "버전 " & AppGlobals.GetVersionString()
        lblVersion.ForeColor = Color.FromArgb(96, 104, 116)
        lblVersion.Location = New Point(74, 56)

        lnkHome.AutoSize = True
        lnkHome.Text = AppGlobals.AppHome
        lnkHome.Location = New Point(74, 82)

        cmdClose.Text = "닫기"
        cmdClose.SetBounds(244, 124, 100, 32)
        ' Close is both AcceptButton and CancelButton with a Cancel result, so Enter, Esc and a
        ' click all end ShowDialog the same way.
        cmdClose.DialogResult = DialogResult.Cancel
        AcceptButton = cmdClose
        CancelButton = cmdClose

        Controls.AddRange(New Control() {picIcon, lblTitle, lblVersion, lnkHome, cmdClose})
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        ResumeLayout(False)
        PerformLayout()
    End Sub

    ''' <summary>
    ''' Icons are loaded here, not in the constructor. ShowDialog(Me) sets Owner, and TryCast gives
    ''' Nothing when the owner is not a Form. The theme is applied last, after every control exists.
    ''' </summary>
    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles Me.Load
        Icon = UiHelper.LoadIcon("App.ico", 0)
        picIcon.Image = UiHelper.LoadBitmap("App.ico", 32)
        UiHelper.SetFormCenter(Me, TryCast(Owner, Form))
        Win11Theme.Apply(Me)
    End Sub

    Private Sub lnkHome_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkHome.LinkClicked
        WebHelper.NavigateUrl(AppGlobals.AppHome)
    End Sub
End Class
