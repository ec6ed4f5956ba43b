' Shows the log of a running backup in a rich text box, colouring each appended line by its
' content, and runs the pause, stop and close buttons that signal back to the main form. Text
' enters through AppendStatus (split and classified line by line), AppendStatus with an explicit
' kind, AppendLink for one clickable folder path, and ShowTotals. All of these end in WriteRun,
' which appends at the end of the text with its own colour and font. Classify keeps state: once
' the failure-list heading appears, every later line is treated as a list item until ClearStatus
' resets it. The buttons follow a three-state machine set through SetButtonState, and closing is
' refused while the main form reports that copying is in progress.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO

Public Class frmCopyProcess
    ''' <summary>
    ''' Only New(main) sets this. The handlers dereference it without a check, so the form has to be
    ''' created through that constructor.
    ''' </summary>
    Private ReadOnly _main As frmMain

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(main As frmMain)
        Me.New()
        _main = main
    End Sub

    ' 한 줄(LogKind) -> 글자색. 배경은 전부 하얗고 색깔은 글자에만 쓴다.
    Public Enum LogKind
        Normal      ' 일반 본문
        Title       ' >> 폴더 백업, ==== 헤더
        Success     ' 백업 완료
        Warning     ' 중지됨
        ErrorTitle  ' [오류] ... / 복사 실패 목록
        ErrorItem   ' 실패 목록의 항목(경로/메시지)
        Info        ' [계정 확인] 같은 안내
        KeyValue    ' "라벨 : 값" 형태(폴더, 압축 파일 등)
    End Enum

    Private Shared ReadOnly ColNormal As Color = Color.FromArgb(31, 41, 55)
    Private Shared ReadOnly ColTitle As Color = Color.FromArgb(30, 64, 175)
    Private Shared ReadOnly ColSuccess As Color = Color.FromArgb(21, 128, 61)
    Private Shared ReadOnly ColWarning As Color = Color.FromArgb(180, 83, 9)
    Private Shared ReadOnly ColError As Color = Color.FromArgb(185, 28, 28)
    Private Shared ReadOnly ColInfo As Color = Color.FromArgb(100, 116, 139)
    Private Shared ReadOnly ColKey As Color = Color.FromArgb(71, 85, 105)

    ' 볼드 폰트는 줄마다 새로 만들면 GDI 핸들이 새므로 한 번만 만들어 두고 닫을 때 해제한다.
    Private _fontBold As Font
    ' 실패 목록 제목(**) 이후 줄은 목록 항목으로 본다.
    Private _inFailList As Boolean

    ' 폴더가 미리 없을 때 "폴더 생성 : 경로"를 클릭하면 탐색기로 연다. 경로를 기억해 두었다가 열어 준다.
    Private _fontLink As Font
    ''' <summary>
    ''' -1 means there is no link. Only one link is remembered, so a later AppendLink replaces the
    ''' earlier one and only the newest link is clickable.
    ''' </summary>
    Private _linkStart As Integer = -1
    Private _linkLength As Integer
    Private _linkPath As String

    ' 클릭 가능한 텍스트(폴더 생성 : 경로)를 따로 덧붙인다. 이후의 본문은 일반으로 돌아온다.
    Public Sub AppendLink(text As String, folderPath As String)
        If String.IsNullOrEmpty(text) Then Return
        ' Forces the link onto its own line when the current line already has text.
        If txtStatus.TextLength > 0 AndAlso Not txtStatus.Text.EndsWith(vbLf, StringComparison.Ordinal) Then
            WriteRun(vbLf, ColNormal, False)
        End If
        If _fontLink Is Nothing Then _fontLink = New Font(txtStatus.Font, FontStyle.Underline)
        ' TextLength is read before appending, so it is the index of the link's first character.
        _linkStart = txtStatus.TextLength
        _linkLength = text.Length
        _linkPath = folderPath
        txtStatus.SelectionStart = txtStatus.TextLength
        txtStatus.SelectionLength = 0
        txtStatus.SelectionColor = Color.FromArgb(37, 99, 235)
        txtStatus.SelectionFont = _fontLink
        txtStatus.AppendText(text)
        txtStatus.SelectionStart = txtStatus.TextLength
        txtStatus.ScrollToCaret()
    End Sub

    ' 마우스 위치가 링크 글자 위인지 — 링크 끝 근처를 가로질러 멀리 떨어져 보면 아니다.
    Private Function IsOverLink(pt As Point) As Boolean
        If _linkStart < 0 OrElse _linkLength <= 0 Then Return False
        ' GetCharIndexFromPosition returns the nearest character even for a point far to the right
        ' of the line's end. The index test alone would therefore accept empty space, which is why
        ' the position box is also checked below.
        Dim ci As Integer = txtStatus.GetCharIndexFromPosition(pt)
        If ci < _linkStart OrElse ci >= _linkStart + _linkLength Then Return False
        ' For example, if the last link character is at (200, 40), one Hangul syllable is 12 px
        ' wide and the font is 15 px high, points with X ≤ 212 and Y from 40 to 57 count as over
        ' the link.
        Dim endPos As Point = txtStatus.GetPositionFromCharIndex(_linkStart + _linkLength - 1)
        Dim en As Integer = TextRenderer.MeasureText("가", txtStatus.Font).Width
        Return pt.X <= endPos.X + en AndAlso pt.Y >= endPos.Y AndAlso pt.Y <= endPos.Y + txtStatus.Font.Height + 2
    End Function

    Private Sub txtStatus_MouseMove(sender As Object, e As MouseEventArgs) Handles txtStatus.MouseMove
        txtStatus.Cursor = If(IsOverLink(e.Location), Cursors.Hand, Cursors.IBeam)
    End Sub

    Private Sub txtStatus_MouseUp(sender As Object, e As MouseEventArgs) Handles txtStatus.MouseUp
        ' A left-drag that selects text and ends on the link must not open Explorer.
        If e.Button <> MouseButtons.Left OrElse txtStatus.SelectionLength > 0 Then Return
        If IsOverLink(e.Location) Then
            Try
                ' The link is shown for a folder that did not exist yet, so it is created first.
                ' IO and access errors are swallowed so that Explorer is still asked to open the
                ' path.
                Directory.CreateDirectory(_linkPath)
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try
            ShellHelper.RunExplorer(_linkPath)
        End If
    End Sub

    ' 로그 파일용: 줄바꿈을 CRLF로 돌려 둔다.
    Public ReadOnly Property StatusText() As String
        Get
            ' Carriage returns are removed before LF is expanded, so existing CRLF pairs do not
            ' become CR CR LF. For example, "a\r\nb" becomes "a\nb" and then "a\r\nb".
            Return txtStatus.Text.Replace(vbCr, "").Replace(vbLf, vbCrLf)
        End Get
    End Property

    Public Sub ClearStatus()
        txtStatus.Clear()
        _inFailList = False
        ' 이전 링크 위치는 더 이상 가리키지 않도록 지운다.
        _linkStart = -1
    End Sub

    Public Sub AppendStatus(text As String)
        If String.IsNullOrEmpty(text) Then Return
        ' Normalising CRLF first leaves no stray CR at line ends. A trailing break gives a final
        ' empty element, so "A\nB\n" writes A, a break, B and a break. This overload adds no
        ' leading break, so the text continues the current line.
        Dim lines = text.Replace(vbCrLf, vbLf).Split(vbLf)
        For i As Integer = 0 To lines.Length - 1
            If i > 0 Then WriteRun(vbLf, ColNormal, False)
            Dim line As String = lines(i)
            If line.Length > 0 Then WriteLine(line, Classify(line))
        Next
        txtStatus.SelectionStart = txtStatus.TextLength
        txtStatus.ScrollToCaret()
    End Sub

    Public Sub AppendStatus(text As String, kind As LogKind)
        ' Unlike the other overload, this one always starts a new line when the box is not empty.
        If txtStatus.TextLength > 0 Then WriteRun(vbLf, ColNormal, False)
        WriteLine(text, kind)
        txtStatus.SelectionStart = txtStatus.TextLength
        txtStatus.ScrollToCaret()
    End Sub

    ' 메인이 메시지 내용을 몰라도 되도록 줄 단위 분류는 여기서 한다.
    Private Function Classify(line As String) As LogKind
        ' Order matters. The failure-list check runs first, so inside the list even "[오류]" lines
        ' become items. "[오류]" is tested before the bracket rule, so only fully bracketed lines
        ' such as "[계정 확인]" become Info. "백업 완료" with "중지" is a Warning, and "폴더 : D:\x" becomes
        ' KeyValue.
        Dim t As String = line.Trim()
        If t.StartsWith("** 복사 실패 목록", StringComparison.Ordinal) Then
            _inFailList = True
            Return LogKind.ErrorTitle
        End If
        If _inFailList Then Return LogKind.ErrorItem
        If t.StartsWith("[오류]", StringComparison.Ordinal) Then Return LogKind.ErrorTitle
        If t.StartsWith(">>", StringComparison.Ordinal) Then Return LogKind.Title
        If t.StartsWith("====", StringComparison.Ordinal) Then Return LogKind.Title
        If t.StartsWith("[", StringComparison.Ordinal) AndAlso t.EndsWith("]", StringComparison.Ordinal) Then Return LogKind.Info
        If t.StartsWith("백업 완료", StringComparison.Ordinal) Then Return If(t.Contains("중지"), LogKind.Warning, LogKind.Success)
        If t.Contains("중지") OrElse t.Contains("부족") Then Return LogKind.Warning
        If t.Contains(" : ") Then Return LogKind.KeyValue
        Return LogKind.Normal
    End Function

    Private Sub WriteLine(line As String, kind As LogKind)
        Select Case kind
            Case LogKind.Title : WriteRun(line, ColTitle, True)
            Case LogKind.Success : WriteRun(line, ColSuccess, True)
            Case LogKind.Warning : WriteRun(line, ColWarning, True)
            Case LogKind.ErrorTitle : WriteRun(line, ColError, True)
            Case LogKind.ErrorItem : WriteRun(line, ColError, False)
            Case LogKind.Info : WriteRun(line, ColInfo, False)
            Case LogKind.KeyValue
                ' For example, with "폴더 : D:\Backup", i is 2. The label run "폴더 : " (i+3 = 5
                ' characters) gets the key colour and "D:\Backup" is written bold.
                Dim i As Integer = line.IndexOf(" : ", StringComparison.Ordinal)
                If i < 0 Then
                    WriteRun(line, ColNormal, False)
                Else
                    WriteRun(line.Substring(0, i + 3), ColKey, False)
                    WriteRun(line.Substring(i + 3), ColNormal, True)
                End If
            Case Else : WriteRun(line, ColNormal, False)
        End Select
    End Sub

    ' 현재 줄 끝에 글자를 지정한 색과 굵기로 덧붙인다.
    Private Sub WriteRun(s As String, col As Color, bold As Boolean)
        ' Created lazily from the box's font the first time anything is written.
        If _fontBold Is Nothing Then _fontBold = New Font(txtStatus.Font, FontStyle.Bold)
        ' A zero-length selection at the end makes the colour and font apply only to the text
        ' inserted next.
        txtStatus.SelectionStart = txtStatus.TextLength
        txtStatus.SelectionLength = 0
        txtStatus.SelectionColor = col
        txtStatus.SelectionFont = If(bold, _fontBold, txtStatus.Font)
        txtStatus.AppendText(s)
    End Sub

    Private Sub frmCopyProcess_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = UiHelper.LoadIcon("App.ico", 0)

        ' Icon sizes scale with DPI, so 16 px at 96 DPI becomes 24 px at 144 DPI.
        cmdExplorer.Image = UiHelper.LoadBitmap("btn_explorer.ico", CInt(16 * Me.DeviceDpi / 96))
        imgHome.Image = UiHelper.LoadBitmap("img_lanvibex.ico", CInt(32 * Me.DeviceDpi / 96))

        ' 홈페이지 안내 링크 — 마우스를 올리면 손가락 모양으로.
        Dim handCursor As Cursor = UiHelper.LoadCursor("hand.cur")
        imgHome.Cursor = handCursor
        lblHome.Cursor = handCursor

        ' Centred over the main form that opened it.
        UiHelper.SetFormCenter(Me, _main)

        lblLogTitle.Text = $"작업 기록  (백업 결과는 {AppGlobals.AppPath}\Log 폴더에 자동 저장됨)"

        ' 처음에는 실행 중(중지 가능) 상태로 시작한다.
        SetButtonState(ButtonState.Running)

        Win11Theme.Apply(Me)
    End Sub

    ' 버튼 상태 — 버튼의 글자(중지/닫기)와 활성화를 함께 다룬다.
    ' state: 실행 중(중지 가능) / 중지 중(버튼 회색, 누를 수 없음) / 끝(닫기)
    Private Enum ButtonState
        Running
        Stopping
        Finished
    End Enum

    ''' <summary>
    ''' Read by cmdCancel_Click to decide whether the button closes the form or stops the work.
    ''' </summary>
    Private _state As ButtonState

    Private Sub SetButtonState(state As ButtonState)
        _state = state
        Select Case state
            Case ButtonState.Running
                cmdCancel.Text = "중지"
                cmdCancel.Enabled = True
                ToolTip1.SetToolTip(cmdCancel, "백업 작업을 중지합니다. 복사가 끝난 파일은 그대로 남습니다.")
                ToolTip1.SetToolTip(cmdPause, "복사를 잠시 멈춥니다.")
            Case ButtonState.Stopping
                cmdCancel.Text = "중지 중..."
                cmdCancel.Enabled = False
                ToolTip1.SetToolTip(cmdCancel, "복사 중인 파일을 마무리하고 작업을 멈추는 중입니다.")
                cmdPause.Enabled = False
            Case ButtonState.Finished
                cmdCancel.Text = "닫기"
                cmdCancel.Enabled = True
                ToolTip1.SetToolTip(cmdCancel, "백업 상태 창을 닫습니다.")
                cmdPause.Enabled = False
                ToolTip1.SetToolTip(cmdPause, "작업이 끝나 사용할 수 없습니다.")
        End Select
    End Sub

    Private Sub cmdPause_Click(sender As Object, e As EventArgs) Handles cmdPause.Click
        ' Tag is the toggle flag. An unset Tag converts to an empty string, so the first click
        ' pauses. The form only sets the main form's PauseSign and does not itself stop the
        ' copying.
        If CStr(cmdPause.Tag) = "pause" Then
            cmdPause.Tag = ""
            cmdPause.Text = "일시정지"
            ToolTip1.SetToolTip(cmdPause, "복사를 잠시 멈춥니다.")
            _main.PauseSign = False
        Else
            cmdPause.Tag = "pause"
            cmdPause.Text = "다시시작"
            ToolTip1.SetToolTip(cmdPause, "멈춘 복사를 이어서 진행합니다.")
            _main.PauseSign = True
        End If
    End Sub

    ''' <summary>
    ''' The click proceeds without asking if cancel was already requested; otherwise any answer
    ''' other than No proceeds. RequestCancel is called at most once, and while copying still runs
    ''' the button stays in Stopping until ShowFinished sets Finished.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        If _state = ButtonState.Finished Then
            ' 작업이 끝나면 버튼은 "닫기" — 묻지 않고 창을 닫는다.
            Me.Close()
        ElseIf _main.CancelSign OrElse MessageBox.Show(Me, "작업을 중단하시겠습니까?", AppGlobals.AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.No Then
            If Not _main.CancelSign Then _main.RequestCancel()
            If _main.OnCopy Then
                SetButtonState(ButtonState.Stopping)    ' 중지는 즉시. 중지 중에는 회색으로 비활성화
            Else
                SetButtonState(ButtonState.Finished)
            End If
        End If
    End Sub

    Private Sub cmdExplorer_Click(sender As Object, e As EventArgs) Handles cmdExplorer.Click
        ShellHelper.RunExplorer(_main.txtDest.Text)
    End Sub

    Private Sub frmCopyProcess_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing is blocked while copying, except during a Windows shutdown. Otherwise the main
        ' form is re-enabled.
        If _main.OnCopy AndAlso e.CloseReason <> CloseReason.WindowsShutDown Then
            ' 복사 중에 상태 창을 닫아 버리면 진행 상황을 알 수 없으니, 종료를 막고 둔다.
            MessageBox.Show(Me, "백업 중입니다. 작업을 멈추거나 완료 된 후 닫으십시오.", AppGlobals.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
        Else
            _main.Enabled = True
        End If
    End Sub

    ' 백업이 끝나면(또는 중지되면) 헤더와 제목을 바꾸고 창을 열어 둔다.
    Public Sub ShowFinished(cancelled As Boolean)
        lblTitle.Text = If(cancelled, "백업 중지됨", "백업 완료")
        ' The header colours are the same as ColWarning and ColSuccess.
        pnlHeader.BackColor = If(cancelled, Color.FromArgb(180, 83, 9), Color.FromArgb(21, 128, 61))
        lblSubtitle.Text = If(cancelled,
            "작업을 중지했습니다. 다음 백업 때 남은 파일을 이어서 복사합니다.",
            "모든 작업을 마쳤습니다. 아래 작업 기록을 확인하세요.")
        SetButtonState(ButtonState.Finished)
    End Sub

    Private Sub pnlLog_Paint(sender As Object, e As PaintEventArgs) Handles pnlLog.Paint
        Using pen As New Pen(Color.FromArgb(203, 213, 225))
            ' Width and Height minus 1 keep the one-pixel border inside the panel's client area.
            e.Graphics.DrawRectangle(pen, 0, 0, pnlLog.Width - 1, pnlLog.Height - 1)
        End Using
    End Sub

    Private Sub frmCopyProcess_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Either font may never have been created, hence the null-conditional calls.
        _fontBold?.Dispose()
        _fontBold = Nothing
        _fontLink?.Dispose()
        _fontLink = Nothing
    End Sub

    ' 전체 검사(스캔)가 끝나면 백업할 폴더·파일 수와 전체 용량을 작업 기록에 보인다.
    Public Sub ShowTotals(folderCount As Long, fileCount As Long, totalBytes As Long)
        ' 1048576 is the number of bytes in a MiB, so 5,368,709,120 bytes shows as 5,120.0 MB. The
        ' double literal keeps the fraction.
        AppendStatus(String.Format("검사 완료 : 폴더 {0:#,##0}개 · 파일 {1:#,##0}개 · {2:#,##0.0} MB", folderCount, fileCount, totalBytes / 1048576.0), LogKind.KeyValue)
    End Sub

    ' Control.DeviceDpi 가 없는 런타임(Mono)에서도 화면 배율을 읽는다.
    Private Shadows ReadOnly Property DeviceDpi As Integer
        Get
            ' This property shadows the inherited DeviceDpi, so the icon scaling in Load reads the
            ' helper's value.
            Return UiHelper.DeviceDpiOf(Me)
        End Get
    End Property

    Private Sub lblHome_Click(sender As Object, e As EventArgs) Handles imgHome.Click, lblHome.Click
        WebHelper.NavigateUrl("https://www.nurijangbu.example/", "")
    End Sub

End Class
