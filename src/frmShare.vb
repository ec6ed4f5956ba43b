''' <summary>
''' 프로그램을 지인에게 소개하는 창. 소개 문구는 클립보드로 복사하고, 프로그램을 내려받는
''' QR 코드는 <see cref="QrCode"/>로 즉석 생성해 보여준다(재배포 파일·외부 이미지 불필요).
''' </summary>
Partial Public Class frmShare
    Inherits Form

    ''' <summary>
    ''' The QR code and the end of ShareText both come from this value, but the address shown in
    ''' lblUrl is a separate literal, so that label must be edited by hand when this changes.
    ''' </summary>
    Public Const ShareUrl As String = "https://www.backup-vendor.example/m/oopsbackup/"
    ''' <summary>
    ''' Built from constants joined with vbCrLf, so the read-only box shows three lines and the
    ''' clipboard gets the same three-line text.
    ''' </summary>
    Public Const ShareText As String =
        "무료 백업 프로그램 '앗!백업'을 소개합니다." & vbCrLf &
        "백업할 폴더를 체크하고 [백업시작] 한 번이면, 바뀐 파일만 골라 빠르게 외장하드에 백업해 줍니다." & vbCrLf &
        "다운로드 : " & ShareUrl

    ''' <summary>
    ''' Used for the title and, in Load, passed to Win11Theme as the copy button's accent colour.
    ''' </summary>
    Private ReadOnly _navy As Color = Color.FromArgb(30, 64, 124)

    Public Sub New()
        ' Both the form and the card are suspended so the many bounds set below cause no layout
        ' passes; they are resumed together at the end.
        SuspendLayout()
        _card.SuspendLayout()

        Font = New Font("맑은 고딕", 9.0F)
        Text = "지인에게 앗백업 소개하기"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        KeyPreview = True
        ClientSize = New Size(640, 352)

        ' 카드 패널(둥근 모서리).
        _card.SetBounds(16, 16, 608, 276)

        ' ── 제목 라벨 ──
        lblTitle.AutoSize = True
        lblTitle.Text = "♥  지인에게 앗!백업 소개하기"
        lblTitle.Font = New Font("맑은 고딕", 14.0F, FontStyle.Bold)
        lblTitle.ForeColor = _navy
        lblTitle.BackColor = Color.Transparent
        lblTitle.Location = New Point(20, 16)

        ' ── 보조 안내 라벨 ──
        lblSub.AutoSize = True
        ' Height 0 leaves height unlimited, so the auto-sized label wraps at 372 pixels (the text
        ' box's width) and grows downward; Load reuses this width for FitLabel.
        lblSub.MaximumSize = New Size(372, 0)
        lblSub.Text = "아래 글을 복사해 카카오톡·문자에 붙여 넣거나, 오른쪽 QR 코드를 휴대폰 카메라로 찍게 해 주세요."
        lblSub.ForeColor = Color.FromArgb(96, 104, 116)
        lblSub.BackColor = Color.Transparent
        lblSub.Location = New Point(22, 52)

        ' ── 소개 문구 박스(읽기 전용, 직접 복사해도 됨) ──
        txtIntro.Multiline = True
        txtIntro.ReadOnly = True
        txtIntro.BackColor = Color.FromArgb(246, 248, 252)
        txtIntro.BorderStyle = BorderStyle.FixedSingle
        txtIntro.ScrollBars = ScrollBars.None
        txtIntro.WordWrap = True
        txtIntro.Text = ShareText
        txtIntro.SetBounds(22, 96, 372, 96)
        txtIntro.TabStop = False

        ' ── [소개 글 복사] ──
        cmdCopy.Text = "소개 글 복사"
        cmdCopy.SetBounds(22, 204, 150, 34)
        cmdCopy.ForeColor = Color.White
        cmdCopy.TabIndex = 0

        ' ── 복사 결과 안내 ──
        lblCopied.AutoSize = True
        lblCopied.MaximumSize = New Size(560, 0)
        lblCopied.ForeColor = Color.FromArgb(21, 128, 61)
        lblCopied.BackColor = Color.Transparent
        lblCopied.Location = New Point(22, 246)
        lblCopied.Text = ""

        ' ── QR 코드 영역(코드는 생성 후 배치) ──
        picQr.SetBounds(418, 22, 168, 168)
        picQr.SizeMode = PictureBoxSizeMode.CenterImage
        picQr.BackColor = Color.White
        lblQr.AutoSize = False
        lblQr.SetBounds(404, 196, 196, 22)
        lblQr.TextAlign = ContentAlignment.MiddleCenter
        lblQr.Text = "휴대폰 카메라로 찍어 보세요"
        lblQr.Font = New Font("맑은 고딕", 9.0F, FontStyle.Bold)
        lblQr.ForeColor = Color.FromArgb(40, 48, 64)
        lblQr.BackColor = Color.Transparent
        lblUrl.AutoSize = False
        lblUrl.SetBounds(404, 218, 196, 20)
        lblUrl.TextAlign = ContentAlignment.MiddleCenter
        lblUrl.Text = "backup-vendor.example/m/oopsbackup"
        lblUrl.Font = New Font("맑은 고딕", 8.25F)
        lblUrl.ForeColor = Color.FromArgb(110, 118, 130)
        lblUrl.BackColor = Color.Transparent

        ' 카드 안에 콘텐츠 배치.
        _card.Controls.AddRange(New Control() {lblTitle, lblSub, txtIntro, cmdCopy, lblCopied, picQr, lblQr, lblUrl})

        ' ── [닫기] ──
        cmdClose.Text = "닫기"
        cmdClose.SetBounds(524, 306, 100, 32)
        ' Together with CancelButton, Esc or this button ends a modal ShowDialog with Cancel.
        cmdClose.DialogResult = DialogResult.Cancel
        cmdClose.TabIndex = 1
        CancelButton = cmdClose

        Controls.Add(_card)
        Controls.Add(cmdClose)
        ' Every coordinate above is written for 96 DPI; Dpi mode rescales them to the monitor's
        ' actual DPI.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        _card.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Private Sub frmShare_Load(sender As Object, e As EventArgs) Handles Me.Load
        Icon = UiHelper.LoadIcon("App.ico", 0)
        UiHelper.OnDpiChanged(Me, Sub() frmShare_DpiChanged(Me, EventArgs.Empty))
        Win11Theme.MarkAccent(cmdCopy, _navy)
        Win11Theme.Apply(Me)
        UiHelper.FitLabel(lblSub, lblSub.MaximumSize.Width)
        ' Runs in Load, after scaling, so the QR code is sized from picQr's scaled client area.
        MakeQr()
        ActiveControl = cmdCopy
    End Sub

    ''' <summary>QR 코드를 현재 PictureBox 크기에 맞춰 다시 그린다(모듈 정수배로 선명하게).</summary>
    Private Sub MakeQr()
        Dim qr = QrCode.Encode(ShareUrl)
        ' With a 25-module code, for example, this gives 33 modules; 168 \ 33 = 5 pixels per
        ' module, about 165 pixels, and CenterImage centres it.
        Dim totalModules = qr.Size + 8  ' 양쪽 4모듈씩의 여백(quiet zone) 포함
        ' Integer division keeps each module a whole number of pixels so edges stay sharp; the
        ' minimum of 2 keeps modules readable.
        Dim scale = Math.Max(2, Math.Min(picQr.ClientSize.Width, picQr.ClientSize.Height) \ totalModules)
        Dim old = picQr.Image
        picQr.Image = qr.ToBitmap(scale, Color.FromArgb(20, 28, 48))
        ' The old bitmap is disposed only after the new one is assigned, so the box never shows a
        ' disposed image and repeated DPI changes don't pile up bitmaps.
        old?.Dispose()
    End Sub

    Private Sub frmShare_DpiChanged(sender As Object, e As EventArgs)
        ' Posting the call lets the DPI rescale finish before MakeQr reads picQr's new size;
        ' BeginInvoke needs a window handle, hence the guard.
        If IsHandleCreated Then BeginInvoke(New Action(AddressOf MakeQr))
    End Sub

    Private Sub cmdCopy_Click(sender As Object, e As EventArgs) Handles cmdCopy.Click
        Try
            ' True keeps the text on the clipboard after the program exits; if another process
            ' holds the clipboard, it retries up to 10 times, 100 ms apart.
            Clipboard.SetDataObject(ShareText, True, 10, 100)
            ' The failure branch turns the label red, so success resets it to green.
            lblCopied.ForeColor = Color.FromArgb(21, 128, 61)
            lblCopied.Text = "✓ 복사했습니다. 카카오톡이나 문자 창에 붙여넣기(Ctrl+V) 하세요."
        Catch ex As Exception When TypeOf ex Is Runtime.InteropServices.ExternalException OrElse TypeOf ex Is Threading.ThreadStateException
            lblCopied.ForeColor = Color.FromArgb(185, 28, 28)
            lblCopied.Text = "복사하지 못했습니다. 잠시 뒤 다시 눌러 주세요."
        End Try
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub
End Class
