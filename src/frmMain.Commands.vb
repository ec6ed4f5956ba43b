' Runs the main window's startup and shutdown, its menu, toolbar and status-bar commands, and the
' owner-drawn share item, tab icons and badges. On Shown the form restores the splitter and focus,
' then starts a quiet update check unless it runs from the development folder or another process
' runs the same executable. An update held in _pendingUpdate is applied either by
' ApplyPendingUpdate when no backup is copying or, at the latest, in FormClosing. FormClosing
' postpones closing while a copy or a restart wait is in progress by setting a close-after flag
' and cancelling the close. RoundRect, StarPath and HeartPath return new GraphicsPath objects that
' callers dispose.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' --- "지인에게 앗백업 소개하기" 메뉴 ---
    Private WithEvents mnuShare As System.Windows.Forms.ToolStripMenuItem

    ' =========================================================================
    ' 폼이 화면에 뜬 뒤, 분할 위치를 복원하고 포커스를 설정한 다음 업데이트를 확인한다.
    '   * 개발 환경: 업데이트 확인을 건너뛴다.
    '   * 같은 폴더의 앗!백업이 이미 실행 중이면 확인하지 않는다.
    ' =========================================================================
    Private Sub frmMain_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown

        ' 아이콘을 만든 뒤 DPI 가 바뀌었으면 다시 만든다.
        If Me.DeviceDpi <> _imagesDpi Then RefreshForDpi()
        ' Runs after the DPI refresh so the stored 96-DPI splitter value is scaled with the
        ' DeviceDpi the form finally ended up with.
        RestoreSplitterPos()
        ' SelectedIndexChanged does not fire for the tab that is selected at startup, so the
        ' handler is called by hand once.
        tabRight_SelectedIndexChanged(tabRight, System.EventArgs.Empty)   ' 최초 버튼 상태 반영

        ' 처음 포커스는 폴더 트리에 둔다.
        tvFolder.Focus()

        ' 업데이트 후 재시작된 경우 안내
        If Not String.IsNullOrEmpty(Program.UpdatedToVersion) Then
            ' The 8000 ms delay makes _noticeTimer_Tick put the normal status text back after
            ' eight seconds.
            ShowUpdateNotice(String.Format("새 버전 {0} 로 업데이트했습니다.", Program.UpdatedToVersion), 8000)
        End If

        '개발환경에서의 업데이트
        If AppGlobals.IsDevFolder Then
            AutoUpdate.WriteLog("건너뜀: 개발 환경")
            Return
        ElseIf IsPrevInstance() Then
            AutoUpdate.WriteLog("건너뜀: 같은 폴더의 앗!백업이 이미 실행 중")
            Return
        End If

        ' 조용히 업데이트를 확인한다. 받아 둔 업데이트는 종료 시(FormClosing) 적용된다.
        RunUpdate(False)

    End Sub

    ' 같은 실행 파일로 띄운 다른 프로세스가 있는지 확인한다.
    Private Shared Function IsPrevInstance() As Boolean
        ' GetCurrentProcess hands back a Process object that holds a handle, hence the Using
        ' block.
        Using current As Process = Process.GetCurrentProcess()
            ' Matching by process name alone would also count a copy started from another folder,
            ' so the loop below compares full executable paths as well.
            Dim procs As Process() = Process.GetProcessesByName(current.ProcessName)
            Try
                Dim myPath As String = Application.ExecutablePath
                For Each p As Process In procs
                    ' The current process appears in its own name list and must not count as a
                    ' previous instance.
                    If p.Id <> current.Id Then
                        Try
                            ' Reading MainModule can throw for processes of another user, for
                            ' elevated processes or for processes that have just exited; those
                            ' cases are handled in the Catch below.
                            If String.Equals(p.MainModule.FileName, myPath, StringComparison.OrdinalIgnoreCase) Then
                                Return True
                            End If
                        Catch ex As Exception When TypeOf ex Is System.ComponentModel.Win32Exception OrElse TypeOf ex Is InvalidOperationException
                            ' 경로를 읽을 수 없어도 아직 실행 중이면 실행 중으로 본다.
                            If Not p.HasExited Then
                                ' When the path cannot be read, the answer leans toward "already
                                ' running", so a same-named live process suppresses the update
                                ' check.
                                Return True
                            End If
                        End Try
                    End If
                Next
                ' Reached only when no other live process with this name runs from the same path.
                Return False
            Finally
                ' Every Process from GetProcessesByName is disposed here, including on the early
                ' Return True paths.
                For Each p As Process In procs
                    p.Dispose()
                Next
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The checks run in order: a running copy first, then a restart wait, and only then the update
    ''' and the saving of settings, which are skipped whenever the close is cancelled.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' 백업 중이면 취소를 요청하고, 백업이 끝난 뒤 닫는다.
        If OnCopy Then
            ' Setting e.Cancel keeps the window open. _closeAfterCopy records that the user asked
            ' to close, so the close can happen once the copy stops.
            RequestCancel()
            _closeAfterCopy = True
            e.Cancel = True
            Return
        End If
        ' 새 버전의 시작을 기다리는 중이면, 시작 확인이나 되돌리기가 끝난 뒤 닫는다.
        If _restartWaiting Then
            ' Same deferral as for a copy: the close request is remembered and the window stays
            ' open for now.
            _closeAfterRestart = True
            e.Cancel = True
            Return
        End If

        ' The field is read and cleared before applying, so a second FormClosing pass cannot apply
        ' the same update twice.
        Dim pending As AutoUpdate.UpdateInfo = _pendingUpdate
        _pendingUpdate = Nothing
        ' No update is applied when one is already restarting through the update path, or when
        ' Windows itself is shutting down.
        If pending IsNot Nothing AndAlso Not _updateRestarting AndAlso e.CloseReason <> System.Windows.Forms.CloseReason.WindowsShutDown Then
            AutoUpdate.Apply(pending)
        End If

        ' The timer is stopped before the form position and splitter are saved, so it does not
        ' fire while the form is being torn down.
        uiTimer.Enabled = False
        UiHelper.SaveFormPos(Me, Me.Name)
        SaveSplitterPos()
    End Sub

    ' =========================================================================
    ' 좌우 분할 위치 저장 및 복원 (96 DPI 기준 값으로 저장)
    ' =========================================================================
    Private Sub SaveSplitterPos()
        ' A minimized window does not show its normal layout, so its splitter distance is not
        ' saved. Example: at 144 DPI a distance of 300 is stored as 300 * 96 / 144 = 200.
        If WindowState <> FormWindowState.Minimized Then
            SettingsStore.SetConfig("FormPostion", SplitKey, CLng(splitMain.SplitterDistance * 96.0 / CurrentDpi()))
        End If
    End Sub

    Private Sub RestoreSplitterPos()
        Dim XPosition As Long = SettingsStore.GetConfigLong("FormPostion", SplitKey, 0L)
        ' A value of 0 (the default when nothing is stored) or less leaves the designer's splitter
        ' position as it is.
        If XPosition <= 0 Then Return
        ' Converts back from 96 DPI. Example: a stored 200 at 144 DPI gives 200 * 144 / 96 = 300
        ' pixels.
        Dim XDistance As Integer = CInt(XPosition * CurrentDpi() / 96.0)
        Dim XHalf As Integer = Math.Max(splitMain.Panel1MinSize, splitMain.Width \ 2)
        ' Clamps the distance between Panel1MinSize and half the width. Example: width 800 and
        ' stored distance 500 give min(400, 500) = 400. If half the width is smaller than
        ' Panel1MinSize, XHalf becomes Panel1MinSize.
        splitMain.SplitterDistance = Math.Max(splitMain.Panel1MinSize, Math.Min(XHalf, XDistance))
    End Sub

    Private Function CurrentDpi() As Double
        Return Me.DeviceDpi
    End Function

    ' =========================================================================
    ' 업데이트 안내문구를 상태바에 표시한다. 시간이 지나면 상태바 문구는 원래대로 된다.
    ' =========================================================================

    ' mSec 가 0보다 크면 그 시간이 지난 뒤 안내문구를 지운다.
    Private Sub ShowUpdateNotice(ByVal text As String, Optional ByVal mSec As Integer = 0)
        If Me.IsDisposed Then Return
        _updateNotice = text
        ' The timer from an earlier notice is stopped first, so it cannot clear this newer text
        ' early.
        _noticeTimer.Stop()
        SetMainStatus()
        ' With mSec 0 the notice stays until another notice or tick replaces it.
        If mSec > 0 Then
            _noticeTimer.Interval = mSec
            _noticeTimer.Start()
        End If
    End Sub

    ' 안내문구 정리 타이머
    Private Sub _noticeTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _noticeTimer.Tick
        _noticeTimer.Stop()
        ' The notice is cleared before the disposed check, so SetMainStatus falls back to
        ' DefaultStatus once the form is live again.
        _updateNotice = Nothing
        If Me.IsDisposed Then Return
        SetMainStatus()
    End Sub

    ' =========================================================================
    ' 백업 중이 아닐 때 받아 둔 업데이트를 적용하고 재시작한다.
    ' =========================================================================
    Private Sub ApplyPendingUpdate()
        Dim pending As AutoUpdate.UpdateInfo = _pendingUpdate
        ' While a copy runs, the update stays in _pendingUpdate, so a later call or FormClosing
        ' can still apply it.
        If pending Is Nothing OrElse OnCopy OrElse Me.IsDisposed Then Return
        ' The field is cleared before ApplyAndRestart, so FormClosing does not apply the same
        ' update again.
        _pendingUpdate = Nothing
        ApplyAndRestart(pending, False)
    End Sub

    ' =========================================================================
    ' 툴바/메뉴
    ' =========================================================================
    Private Sub mnuUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUpdate.Click
        ' This is the same IsDevFolder gate that makes frmMain_Shown skip the check. Here the user is
        ' told instead.
        If AppGlobals.IsDevFolder Then
            Info("개발 환경에서는 업데이트를 적용하지 않습니다.")
            Return
        End If
        ' Passes True, where frmMain_Shown passes False for its quiet check.
        RunUpdate(True)
    End Sub

    Private Sub mnuExit_Click(sender As System.Object, e As System.EventArgs) Handles mnuExit.Click
        Close()
    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click
        WebHelper.NavigateUrl("https://www.vendor.example", "")
    End Sub

    ' =========================================================================
    ' '지인에게 앗백업 소개하기' 메뉴
    '   * 메뉴줄 오른쪽 끝에 캡슐 모양으로 직접 그리고, 마우스를 올리면 색이 바뀐다.
    '   * 클릭하면 소개 창을 연다.
    ' =========================================================================
    Private Sub SetupShareMenu()
        ' Right alignment places the item at the right end of mnuMain, apart from the normal
        ' menus.
        mnuShare = New ToolStripMenuItem("지인에게 앗백업 소개하기") With {
            .Alignment = ToolStripItemAlignment.Right,
            .Name = "mnuShare",
            .ToolTipText = "소개 글을 복사해 카카오톡·문자로 보내거나 QR 코드로 알려 주세요."}
        mnuMain.Items.Add(mnuShare)
        ' Sizes depend on DpiPx, so this also runs whenever DPI-dependent metrics need rebuilding.
        UpdateShareMenuSize()
    End Sub

    Private Sub UpdateShareMenuSize()
        If mnuShare IsNot Nothing Then
            mnuShare.Font = New Font(mnuMain.Font, FontStyle.Bold)
            ' The 26-pixel left padding reserves room for the heart drawn at x = 10 with size 12
            ' (ending at 22). mnuShare_Paint starts its text rectangle at the same DpiPx(26).
            mnuShare.Padding = New Padding(DpiPx(26), 0, DpiPx(10), 0)
            mnuShare.Margin = New Padding(0, DpiPx(1), DpiPx(6), DpiPx(1))
        End If
    End Sub

    Private Sub mnuShare_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShare.MouseEnter
        ' Invalidate forces mnuShare_Paint to run again with the hover color.
        _shareHot = True
        mnuShare.Invalidate()
    End Sub

    Private Sub mnuShare_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShare.MouseLeave
        _shareHot = False
        mnuShare.Invalidate()
    End Sub

    Private Sub mnuShare_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles mnuShare.Paint
        Dim g As Graphics = e.Graphics
        ' Half-pixel offsets put the anti-aliased edges on pixel centres. Subtracting 3 from the
        ' height leaves 1.5 px above and below the capsule.
        Dim r As New RectangleF(0.5F, 1.5F, mnuShare.Width - 1.0F, mnuShare.Height - 3.0F)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

        ' 배경을 메뉴줄 색으로 지운다.
        Using bg As New SolidBrush(mnuMain.BackColor)
            ' The whole item is filled with the menu strip's own back color, covering whatever was
            ' drawn for the item before this handler.
            g.FillRectangle(bg, 0, 0, mnuShare.Width, mnuShare.Height)
        End Using

        ' 캡슐
        Dim fill As Color = If(_shareHot, Color.FromArgb(48, 92, 170), _guideNavy)
        ' A radius of half the height turns both short ends into semicircles. RoundRect clamps the
        ' diameter to the shorter side, so the corners never overlap.
        Using capsule As Drawing2D.GraphicsPath = RoundRect(r, r.Height / 2.0F)
            Using capsuleBrush As New SolidBrush(fill)
                g.FillPath(capsuleBrush, capsule)
            End Using
        End Using

        ' 하트
        Dim heartSize As Single = DpiPx(12)
        Dim heartX As Single = DpiPx(10)
        ' Centres the heart vertically. Example: item height 24 and heartSize 12 give heartY = 6.
        Dim heartY As Single = (mnuShare.Height - heartSize) / 2.0F
        Using heart As Drawing2D.GraphicsPath = HeartPath(heartX, heartY, heartSize)
            Using heartBrush As New SolidBrush(Color.FromArgb(255, 120, 150))
                g.FillPath(heartBrush, heart)
            End Using
        End Using

        ' 글자
        Dim textRect As New Rectangle(DpiPx(26), 0, mnuShare.Width - DpiPx(26) - DpiPx(8), mnuShare.Height)
        ' NoPrefix stops an ampersand from being taken as a mnemonic. VerticalCenter lines the
        ' text up with the heart.
        TextRenderer.DrawText(g, mnuShare.Text, mnuShare.Font, textRect, Color.White,
                              TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)
    End Sub

    ' 하트 모양 경로 (x, y 에서 시작하는 s 크기)
    Private Shared Function HeartPath(ByVal x As Single, ByVal y As Single, ByVal s As Single) As Drawing2D.GraphicsPath
        ' Two arcs of diameter s/2, side by side, form the lobes, and two lines meet at the bottom
        ' tip. Example: s = 12 gives h = 6, lobes at x and x + 6, and the tip at (x + 6, y + 12).
        Dim gp As New Drawing2D.GraphicsPath()
        Dim h As Single = s / 2.0F
        gp.AddArc(x, y, h, h, 135, 225)            ' 왼쪽 둥근 부분
        gp.AddArc(x + h, y, h, h, 180, 225)        ' 오른쪽 둥근 부분
        ' The right side starts at 0.6 of a lobe height, so the sides meet the lobes slightly
        ' below their middle.
        gp.AddLine(x + s, y + h * 0.6F, x + h, y + s)
        gp.AddLine(x + h, y + s, x, y + h * 0.6F)
        gp.CloseFigure()
        Return gp
    End Function

    Private Sub mnuShare_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShare.Click
        ' The dialog is modal to this form and is disposed by Using once it closes.
        Using frm As New frmShare()
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAbout.Click
        Using frm As New frmAbout()
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub tbAddFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbAddFolder.Click
        AddFolder()
    End Sub

    Private Sub tbDelFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbDelFolder.Click
        RemoveFolder()
    End Sub

    Private Sub tbExcept_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbExcept.Click
        ' The list view's image list is handed to the dialog, which shares those icons.
        Using frm As New frmExcept(imlLV)
            frm.ShowDialog(Me)
            If frm.IsChanged Then
                ' Icons are re-applied only when the dialog reports a change to the exclusions.
                ApplyExceptIcon(False)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The toolbar button and cmdBackUp share one handler, so both start the same backup.
    ''' </summary>
    Private Sub tbBackUp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tbBackUp.Click, cmdBackUp.Click
        RunBackup()
    End Sub

    Private Sub mnuExplorer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExplorer.Click
        If tvFolder.SelectedNode IsNot Nothing Then
            ' The node's Name holds the folder path that Explorer opens.
            ShellHelper.RunExplorer(tvFolder.SelectedNode.Name)
        End If
    End Sub

    Private Sub mnuAddExceptFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddExceptFolder.Click
        AddExceptFolder()
    End Sub

    Private Sub mnuDelExceptFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDelExceptFolder.Click
        DelExceptFolder()
    End Sub

    Private Sub mnuAddExceptFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAddExceptFile.Click
        AddExceptFile()
    End Sub

    Private Sub mnuDelExceptFile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDelExceptFile.Click
        DelExceptFile()
    End Sub

    ' 툴바/메뉴 항목에 마우스를 올리면 설명을 상태바에 보인다.
    Private Sub ToolItem_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.MouseEnter, mnuUpdate.MouseEnter, mnuHelp.MouseEnter, mnuAbout.MouseEnter, tbAddFolder.MouseEnter, tbDelFolder.MouseEnter, tbExcept.MouseEnter, tbBackUp.MouseEnter, mnuAddExceptFolder.MouseEnter, mnuDelExceptFolder.MouseEnter, mnuExplorer.MouseEnter, mnuAddExceptFile.MouseEnter, mnuDelExceptFile.MouseEnter
        Dim item As ToolStripItem = CType(sender, ToolStripItem)
        ' The tooltip is preferred as the status description; an item without one shows its
        ' caption.
        SetMainStatus(If(String.IsNullOrEmpty(item.ToolTipText), item.Text, item.ToolTipText))
    End Sub

    Private Sub ToolItem_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles mnuExit.MouseLeave, mnuUpdate.MouseLeave, mnuHelp.MouseLeave, mnuAbout.MouseLeave, tbAddFolder.MouseLeave, tbDelFolder.MouseLeave, tbExcept.MouseLeave, tbBackUp.MouseLeave, mnuAddExceptFolder.MouseLeave, mnuDelExceptFolder.MouseLeave, mnuExplorer.MouseLeave, mnuAddExceptFile.MouseLeave, mnuDelExceptFile.MouseLeave
        SetMainStatus()
    End Sub

    Private Sub SetMainStatus(Optional description As String = Nothing)
        ' Priority order: a hover description first, then any update notice, then DefaultStatus.
        lblStatus.Text = If(description, If(_updateNotice, DefaultStatus))
    End Sub

    Private Sub StatusLink_Click(sender As System.Object, e As System.EventArgs) Handles lblCompany.Click, lblHomeUrl.Click
        ' The status-bar company and home-page labels share this handler and open the same page as
        ' picBanner.
        WebHelper.NavigateUrl(AppGlobals.AppHome, "")

    End Sub

    Private Sub picBanner_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picBanner.Click
        WebHelper.NavigateUrl(AppGlobals.AppHome, "")
    End Sub

    ' =========================================================================
    ' 백업 경로
    ' =========================================================================
    Private Sub cmdDest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDest.Click
        ChooseDest()
    End Sub

    Private Sub ChooseDest()
        Dim XPath As String = txtDest.Text

        ' With no destination yet, the browser starts at d:\ if that drive exists, otherwise at
        ' c:\.
        If XPath.Length = 0 Then
            If Directory.Exists("d:\") Then
                XPath = "d:\"
            Else
                XPath = "c:\"
            End If
        End If

        Dim XDrive As String = ShellHelper.BrowseForFolder(Me, "백업 파일이 복사될 폴더를 선택하세요. 대용량 외장하드나 공간이 넉넉한 데이터 드라이브를 선택하시기 바랍니다.", XPath)
        ' An empty result means no folder was chosen, and nothing changes.
        If XDrive.Length > 0 Then
            ' A rejected folder leaves txtDest and the saved DestPath setting untouched.
            Dim conflict As TreeNode = FindDestConflict(XDrive)
            If conflict IsNot Nothing Then
                Info("이 폴더는 백업할 항목 '" & conflict.Text & "' 와 겹쳐서 백업 경로로 쓸 수 없습니다." & ControlChars.NewLine & _
                     "백업본이 다시 백업되어 끝없이 늘어나기 때문입니다." & ControlChars.NewLine & ControlChars.NewLine & _
                     "다른 드라이브의 폴더를 골라 주십시오. 자료의 안전을 위해 외장하드(USB) 장치를 권장합니다.")
                Return
            End If
            ' Setting Text raises txtDest_TextChanged, which rebuilds the backup button's caption.
            txtDest.Text = XDrive
            CalcDiskSpace(XDrive)
            ' The chosen path is persisted under FullBackup/DestPath.
            SettingsStore.SetConfig("FullBackup", "DestPath", XDrive)
        End If
    End Sub

    Private Sub cmdExplorer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExplorer.Click
        ShellHelper.RunExplorer(txtDest.Text)
    End Sub

    Private Sub txtDest_TextChanged(sender As Object, e As System.EventArgs) Handles txtDest.TextChanged
        ' Rebuilt on every change, so the toolbar always names the current destination.
        tbBackUp.Text = "[" & txtDest.Text & "] 폴더로 백업시작"
        tbBackUp.ToolTipText = "[" & txtDest.Text & "] 폴더로 백업시작 (경로 변경은 하단의 [백업경로] 단추 누름)"
        ToolTip1.SetToolTip(txtDest, txtDest.Text)
    End Sub

    Private Sub txtDest_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDest.Enter
        txtDest.SelectAll()
    End Sub

    ' =========================================================================
    ' 백업 경로 드라이브의 남은 공간
    ' =========================================================================
    Private Sub CalcDiskSpace(ByVal xDrive As String)       'xDrive = 백업 경로
        ' The first character is the drive letter for a path such as "d:\Backup", or a backslash
        ' for a network path such as "\\server\share".
        Dim drv As String = If(String.IsNullOrEmpty(xDrive), String.Empty, xDrive.Substring(0, 1))

        If drv.Length = 0 Then
            lblFreeDisk.Text = "드라이브 남은 공간"
            lblFreeDisk.ForeColor = Color.Black
        ElseIf drv = "\" Then
            lblFreeDisk.Text = "드라이브 남은 공간 (네트워크)"
            lblFreeDisk.ForeColor = Color.Black
        Else
            ' The MB value is divided by 1024. Example: 15360 MB gives 15.00 GB, which is above 10
            ' and is shown in blue; 8 GB would be shown in red.
            Dim XFreeGB As Double = SystemInfo.FreeDiskSpaceMB(drv) / 1024.0
            DriveProbe.ClearCache()            ' 사용자가 경로를 바꿨으므로 '드라이브 종류' 캐시를 새로 읽게 한다.
            ' The drive root is rebuilt as, for example, "D:\" for the drive-kind lookup.
            Dim XKind As String = DriveProbe.GetDisplayKind(drv.ToUpperInvariant() & ":\")

            ' The "#,##0.00" format adds group separators and two decimals, so 1234.5 GB shows as
            ' "1,234.50".
            lblFreeDisk.Text = drv.ToUpperInvariant() & " 드라이브 남은 공간 : " & XFreeGB.ToString("#,##0.00") & " GB (" & XKind & ")"
            lblFreeDisk.ForeColor = If(XFreeGB > 10, Color.Blue, Color.Red)
        End If

    End Sub

    ' 안내 화면용 글꼴 (pt 를 현재 DPI 의 픽셀 크기로)
    Private Function GuideFont(ByVal pt As Single, Optional ByVal style As FontStyle = FontStyle.Regular) As Font
        ' One point is 1/72 inch. Example: 9 pt at 96 DPI gives 12 px, and at 144 DPI gives 18 px.
        ' The size is in pixel units, so the current DPI is already included.
        Return New Font("맑은 고딕", pt * Me.DeviceDpi / 72.0F, style, GraphicsUnit.Pixel)
    End Function

    ' =========================================================================
    ' 깜박임 줄이기
    '   * 목록, 안내 패널, 탭에 DoubleBuffered 를 켠다.
    ' =========================================================================
    Private Sub EnableSmoothDrawing()
        ' For this tree-view message, wParam is the mask of styles to change and lParam is their
        ' new values. Passing the flag in both turns on only double buffering.
        Const TVM_SETEXTENDEDSTYLE As Integer = &H112C
        Const TVS_EX_DOUBLEBUFFER As Integer = &H4

        SetDoubleBuffered(lvFile)
        SetDoubleBuffered(pnlHowTo)
        SetDoubleBuffered(pnlNews)
        SetDoubleBuffered(tabRight)

        ' 트리뷰는 확장 스타일로 이중 버퍼링을 켠다 (핸들이 다시 만들어질 때도).
        Dim setTreeDouble As Action = Sub()
            Try
                ' If the native call is missing, the exceptions are swallowed and the tree simply
                ' draws without double buffering.
                SendMessagePtr(tvFolder.Handle, TVM_SETEXTENDEDSTYLE,
                               New IntPtr(TVS_EX_DOUBLEBUFFER), New IntPtr(TVS_EX_DOUBLEBUFFER))
            Catch ex As DllNotFoundException
            Catch ex As EntryPointNotFoundException
            End Try
        End Sub
        If tvFolder.IsHandleCreated Then setTreeDouble()
        ' The extended style belongs to the native window and is lost when the handle is
        ' recreated, so it is applied again on each HandleCreated.
        AddHandler tvFolder.HandleCreated, Sub(s As Object, ev As EventArgs) setTreeDouble()
    End Sub

    ' DoubleBuffered 는 Protected 속성이므로 리플렉션으로 설정한다.
    Private Shared Sub SetDoubleBuffered(ByVal c As Control)
        ' The property is looked up on Control itself with NonPublic binding. If the lookup fails,
        ' pi is Nothing and the control is left as it was.
        Dim pi As System.Reflection.PropertyInfo = GetType(Control).GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
        If pi IsNot Nothing Then pi.SetValue(c, True, Nothing)
    End Sub

    ' 둥근 사각형 경로
    Private Shared Function RoundRect(ByVal r As RectangleF, ByVal radius As Single) As Drawing2D.GraphicsPath
        Dim gp As New Drawing2D.GraphicsPath()
        ' d is the corner diameter, clamped to the shorter side. Example: for a 100x20 rectangle,
        ' radius 10 gives d = 20 (a full capsule), and radius 15 is also clamped to 20.
        Dim d As Single = Math.Min(radius * 2, Math.Min(r.Width, r.Height))
        ' The four quarter-arcs go clockwise from top-left, and CloseFigure adds the straight
        ' edges between them.
        gp.AddArc(r.X, r.Y, d, d, 180, 90)
        gp.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        gp.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        gp.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        gp.CloseFigure()
        Return gp
    End Function

    ' 바깥 꼭짓점 4개와 안쪽 점 4개로 된 별 경로
    Private Shared Function StarPath(ByVal cx As Single, ByVal cy As Single, ByVal outer As Single, ByVal inner As Single) As Drawing2D.GraphicsPath
        Dim px(7) As PointF
        For i As Integer = 0 To 7
            ' The points sit 45 degrees apart, starting at -90 degrees. Because screen y grows
            ' downward, i = 0 is the top tip: (cx, cy - outer).
            Dim ang As Double = Math.PI / 4 * i - Math.PI / 2
            ' Even indices take the outer radius and odd indices the inner one, which alternates
            ' tips and notches into a four-pointed star.
            Dim r As Single = If(i Mod 2 = 0, outer, inner)
            px(i) = New PointF(cx + CSng(Math.Cos(ang) * r), cy + CSng(Math.Sin(ang) * r))
        Next
        Dim gp As New Drawing2D.GraphicsPath()
        gp.AddPolygon(px)
        Return gp
    End Function

#Region "탭 아이콘과 배지"
    ' 탭 아이콘: 종류별 색의 둥근 사각형 위에 흰 그림을 그린다.
    Private Shared Function MakeTabIcon(ByVal kind As String, ByVal size As Integer) As Bitmap
        Dim bmp As New Bitmap(size, size)
        Dim topColor, bottomColor As Color
        ' Any kind other than "files" or "howto", such as "news", gets the purple colors and the
        ' star drawing.
        Select Case kind
            Case "files"
                topColor = Color.FromArgb(56, 132, 255)
                bottomColor = Color.FromArgb(30, 86, 200)
            Case "howto"
                topColor = Color.FromArgb(38, 190, 140)
                bottomColor = Color.FromArgb(16, 140, 104)
            Case Else
                topColor = Color.FromArgb(178, 102, 255)
                bottomColor = Color.FromArgb(124, 58, 220)
        End Select

        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            Dim r As New RectangleF(0.5F, 0.5F, size - 1.0F, size - 1.0F)
            Using bgPath As Drawing2D.GraphicsPath = RoundRect(r, size * 0.26F)
                ' An angle of 90 degrees runs the gradient from topColor at the top to bottomColor
                ' at the bottom.
                Using bgBrush As New Drawing2D.LinearGradientBrush(r, topColor, bottomColor, 90.0F)
                    g.FillPath(bgBrush, bgPath)
                End Using
            End Using

            ' Shapes are laid out on a 16-unit grid scaled by u. Example: an 18 px icon gives u =
            ' 1.125.
            Dim u As Single = size / 16.0F
            Using white As New SolidBrush(Color.White)
                ' The pen width never drops below 1.2 px, so lines stay visible on small icons.
                Using pen As New Pen(Color.White, Math.Max(1.2F, 1.4F * u))
                    pen.StartCap = Drawing2D.LineCap.Round
                    pen.EndCap = Drawing2D.LineCap.Round
                    Select Case kind
                        Case "files"
                            ' 목록: 점과 줄 3개
                            For i As Integer = 0 To 2
                                ' The three rows sit at 5, 8.2 and 11.4 units.
                                Dim y As Single = (5.0F + i * 3.2F) * u
                                g.FillEllipse(white, 3.6F * u, y - 0.9F * u, 1.8F * u, 1.8F * u)
                                g.DrawLine(pen, 7.0F * u, y, 12.4F * u, y)
                            Next
                        Case "howto"
                            ' 펼친 책
                            Dim leftPage As New RectangleF(3.0F * u, 4.4F * u, 4.6F * u, 7.4F * u)
                            Dim rightPage As New RectangleF(8.4F * u, 4.4F * u, 4.6F * u, 7.4F * u)
                            Using leftPath As Drawing2D.GraphicsPath = RoundRect(leftPage, 0.8F * u)
                                Using rightPath As Drawing2D.GraphicsPath = RoundRect(rightPage, 0.8F * u)
                                    g.FillPath(white, leftPath)
                                    g.FillPath(white, rightPath)
                                End Using
                            End Using
                            ' Lines in bottomColor across the white pages stand for text.
                            Using linePen As New Pen(bottomColor, Math.Max(0.8F, 0.8F * u))
                                g.DrawLine(linePen, 4.2F * u, 6.6F * u, 6.6F * u, 6.6F * u)
                                g.DrawLine(linePen, 4.2F * u, 8.6F * u, 6.6F * u, 8.6F * u)
                                g.DrawLine(linePen, 9.4F * u, 6.6F * u, 11.8F * u, 6.6F * u)
                                g.DrawLine(linePen, 9.4F * u, 8.6F * u, 11.8F * u, 8.6F * u)
                            End Using
                        Case Else
                            ' 새 소식: 큰 별과 작은 별
                            Using bigStar As Drawing2D.GraphicsPath = StarPath(7.0F * u, 8.8F * u, 5.2F * u, 1.5F * u)
                                Using smallStar As Drawing2D.GraphicsPath = StarPath(11.9F * u, 4.4F * u, 2.6F * u, 0.8F * u)
                                    g.FillPath(white, bigStar)
                                    g.FillPath(white, smallStar)
                                End Using
                            End Using
                    End Select
                End Using
            End Using
        End Using
        Return bmp
    End Function

    ' 배지: 종류별 색의 원 위에 별, 점 또는 글자를 그린다.
    Private Shared Function MakeBadge(ByVal kind As String, ByVal size As Integer) As Bitmap
        Dim bmp As New Bitmap(size, size)
        Dim topColor, bottomColor As Color
        ' mark defaults to the kind itself, so a kind outside the listed cases draws its own
        ' string as the glyph. "tip" draws "!", and "new" and "old" draw a shape instead of text.
        Dim mark As String = kind
        Select Case kind
            Case "tip"
                topColor = Color.FromArgb(255, 196, 64)
                bottomColor = Color.FromArgb(240, 150, 20)
                mark = "!"
            Case "new"
                topColor = Color.FromArgb(178, 102, 255)
                bottomColor = Color.FromArgb(124, 58, 220)
                mark = ""
            Case "old"
                topColor = Color.FromArgb(206, 212, 222)
                bottomColor = Color.FromArgb(176, 184, 198)
                mark = ""
            Case Else
                topColor = Color.FromArgb(70, 120, 230)
                bottomColor = Color.FromArgb(30, 64, 160)
        End Select

        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            Dim r As New RectangleF(0.5F, 0.5F, size - 1.0F, size - 1.0F)
            Using bgBrush As New Drawing2D.LinearGradientBrush(r, topColor, bottomColor, 90.0F)
                g.FillEllipse(bgBrush, r)
            End Using

            If kind = "new" Then
                Using white As New SolidBrush(Color.White)
                    Using star As Drawing2D.GraphicsPath = StarPath(size / 2.0F, size / 2.0F, size * 0.3F, size * 0.09F)
                        g.FillPath(white, star)
                    End Using
                End Using
            ElseIf kind = "old" Then
                Using white As New SolidBrush(Color.White)
                    Dim dot As Single = size * 0.28F
                    g.FillEllipse(white, (size - dot) / 2.0F, (size - dot) / 2.0F, dot, dot)
                End Using
            Else
                ' The glyph height is 42% of the badge. The drawing rectangle below is shifted
                ' down 2% to centre the glyph visually.
                Using markFont As New Font("맑은 고딕", size * 0.42F, FontStyle.Bold, GraphicsUnit.Pixel)
                    Using white As New SolidBrush(Color.White)
                        Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                            g.DrawString(mark, markFont, white, New RectangleF(0.0F, size * 0.02F, size, size), sf)
                        End Using
                    End Using
                End Using
            End If
        End Using
        Return bmp
    End Function

    Private Sub SetupTabIcons()
        ' The icon is never smaller than 16 px, even when DpiPx(18) comes out smaller.
        Dim iconSize As Integer = Math.Max(16, DpiPx(18))
        ' A 32-bit depth keeps the alpha channel, so the anti-aliased edges of the icons stay
        ' smooth.
        Dim iml As New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit, .ImageSize = New Size(iconSize, iconSize)}
        iml.Images.Add("files", MakeTabIcon("files", iconSize))
        iml.Images.Add("howto", MakeTabIcon("howto", iconSize))
        iml.Images.Add("news", MakeTabIcon("news", iconSize))
        tabRight.ImageList = iml
        ' These ImageKeys must match the keys added to the image list just above, or the tabs show
        ' no icon.
        tabFiles.ImageKey = "files"
        tabHowTo.ImageKey = "howto"
        tabNews.ImageKey = "news"
        tabRight.Padding = New Point(DpiPx(10), DpiPx(5))
    End Sub
#End Region

    Private Sub BuildGuideTabs()
        ' Both guide tabs are built by the same routine from their own header and item lists.
        BuildGuidePanel(pnlHowTo, HowToHeader, HowToItems)
        BuildGuidePanel(pnlNews, NewsHeader, NewsItems)
    End Sub

End Class
