' Builds and lays out the guide tabs, the "last backup" summary card and the folder tree of backup
' candidates. BuildGuidePanel creates the controls for a panel and stores a layout action and its
' item blocks in the panel's Tag. The resize, paint and tab-change handlers read that Tag to
' re-run the layout or draw the lines between badges. SaveLastBackupSummary writes a run's results
' to the summary settings section, which BuildLastBackupCard reads back with invariant-culture
' parsing. LoadFolder fills tvFolder through AddNode, which keeps _nodeByKey and _nodeOrder in
' step with the tree, and ForgetTree undoes that bookkeeping.
Imports System.IO
Imports System.Text.RegularExpressions
Partial Public Class frmMain
    Inherits Form
    ''' <summary>
    ''' Rebuilds the panel from scratch on every call, so it can be called again with new items.
    ''' Each item array is read by index: 0 is the badge text, 1 an optional icon path, 2 the title
    ''' and 3 the body. Each header array uses 0 as the title and 1 as the subtitle.
    ''' </summary>
    Private Sub BuildGuidePanel(pnl As Panel, header As String(), items As String()())
        pnl.SuspendLayout()
        ' The controls are copied to a list first because disposing a control removes it from
        ' pnl.Controls, which would change the collection while it is being enumerated.
        For Each c As Control In pnl.Controls.Cast(Of Control).ToList()
            c.Dispose()
        Next
        Dim blocks As New List(Of GuideBlock)()
        Dim titleLabel As New Label() With {.AutoSize = True, .Text = header(0), .ForeColor = _guideNavy, .Font = GuideFont(18.0F, FontStyle.Bold)}
        Dim subtitleLabel As New Label() With {.AutoSize = True, .Text = header(1), .ForeColor = _guideGray, .Font = GuideFont(10.5F, FontStyle.Regular)}
        pnl.Controls.Add(titleLabel)
        pnl.Controls.Add(subtitleLabel)
        Dim LastBackupCard As Panel = Nothing
        ' Only the how-to panel gets the last-backup card, so LastBackupCard stays Nothing for any
        ' other panel and the layout closure skips it.
        If pnl Is pnlHowTo Then
            LastBackupCard = BuildLastBackupCard()
            pnl.Controls.Add(LastBackupCard)
        End If
        Dim RowHeight As Integer = DpiPx(30)
        Dim IconSize As Integer = DpiPx(20)
        For Each it As String() In items
            Dim gb As GuideBlock = New GuideBlock()
            gb.Badge = New PictureBox() With {.Image = MakeBadge(it(0), RowHeight), .Size = New Size(RowHeight, RowHeight), .SizeMode = PictureBoxSizeMode.Normal, .BackColor = Color.Transparent}
            pnl.Controls.Add(gb.Badge)
            If Not String.IsNullOrEmpty(it(1)) Then
                ' The bitmap is requested at no more than 48 pixels, and a failed load leaves
                ' gb.Icon as Nothing, which LayoutGuidePanel and the title offset both allow for.
                Dim bmp As Bitmap = UiHelper.LoadBitmap(it(1), Math.Min(48, IconSize))
                If bmp IsNot Nothing Then
                    gb.Icon = New PictureBox() With {.Image = bmp, .SizeMode = PictureBoxSizeMode.Zoom, .Size = New Size(IconSize, IconSize), .BackColor = Color.Transparent}
                    pnl.Controls.Add(gb.Icon)
                End If
            End If
            gb.Title = New Label() With {.AutoSize = True, .Text = it(2), .ForeColor = Color.FromArgb(28, 36, 52), .Font = GuideFont(12.5F, FontStyle.Bold)}
            gb.Body = New Label() With {.AutoSize = True, .Text = it(3), .ForeColor = _guideGray, .Font = GuideFont(10.0F, FontStyle.Regular)}
            pnl.Controls.Add(gb.Title) : pnl.Controls.Add(gb.Body)
            blocks.Add(gb)
        Next
        ' The closure captures the labels, the blocks and the card, so the resize handlers can
        ' re-run the exact layout later without rebuilding. The width LayoutGuidePanel returns is
        ' passed on so the card matches the content column.
        Dim layout As New Action(
            Sub()
                Dim cardWidth = LayoutGuidePanel(pnl, titleLabel, subtitleLabel, blocks)
                If LastBackupCard IsNot Nothing Then
                    LayoutLastBackupCard(LastBackupCard, cardWidth)
                End If
            End Sub)
        ' Each handler is removed before it is added, so rebuilding the same panel several times
        ' leaves exactly one subscription per event instead of stacking duplicates.
        RemoveHandler pnl.Resize, AddressOf GuidePanel_Resize
        AddHandler pnl.Resize, AddressOf GuidePanel_Resize
        RemoveHandler pnl.ClientSizeChanged, AddressOf GuidePanel_Resize
        AddHandler pnl.ClientSizeChanged, AddressOf GuidePanel_Resize
        RemoveHandler pnl.VisibleChanged, AddressOf GuidePanel_Resize
        AddHandler pnl.VisibleChanged, AddressOf GuidePanel_Resize
        RemoveHandler pnl.Paint, AddressOf GuidePanel_Paint
        AddHandler pnl.Paint, AddressOf GuidePanel_Paint
        RemoveHandler pnl.Scroll, AddressOf GuidePanel_Scroll
        AddHandler pnl.Scroll, AddressOf GuidePanel_Scroll
        ' Tag contract: element 0 is the layout Action, read by GuidePanel_Resize, and element 1
        ' is the block list, read by GuidePanel_Paint.
        pnl.Tag = New Object() {layout, blocks}
        ' The first layout runs directly while layout is suspended, so controls get positions
        ' before ResumeLayout(True) performs a single layout pass.
        layout()
        pnl.ResumeLayout(True)
    End Sub
    ''' <summary>
    ''' Draws a vertical connector line between each pair of consecutive badges, centred on the
    ''' first badge, so the items read as numbered steps.
    ''' </summary>
    Private Sub GuidePanel_Paint(sender As Object, e As PaintEventArgs)
        Dim tag = TryCast(DirectCast(sender, Panel).Tag, Object())
        If tag Is Nothing Then
            Exit Sub
        End If
        Dim blocks = TryCast(tag(1), List(Of GuideBlock))
        ' With zero or one block there is no pair to connect.
        If blocks Is Nothing OrElse blocks.Count < 2 Then
            Exit Sub
        End If
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using pen As New Pen(_guideLine, Math.Max(2, DpiPx(2)))
            For k As Integer = 0 To blocks.Count - 2
                Dim b1 = blocks(k).Badge
                Dim b2 = blocks(k + 1).Badge
                Dim cx As Integer = b1.Left + b1.Width \ 2
                ' The line is inset by DpiPx(4) at each end. For example, with badges at 0–30 and
                ' 60–90 and DpiPx returning its argument, the line runs from y=34 to y=56.
                e.Graphics.DrawLine(pen, cx, b1.Bottom + DpiPx(4), cx, b2.Top - DpiPx(4))
            Next
        End Using
    End Sub
    ''' <summary>
    ''' The connector lines are painted on the panel surface rather than being controls, so
    ''' scrolling has to repaint the whole panel or stale line fragments would remain.
    ''' </summary>
    Private Sub GuidePanel_Scroll(sender As Object, e As ScrollEventArgs)
        DirectCast(sender, Control).Invalidate()
    End Sub
    ''' <summary>
    ''' Persists one run's figures to SummarySection so the card can show them on the next launch.
    ''' The time strings use SummaryTimeFormat with the invariant culture because
    ''' BuildLastBackupCard parses them back with TryParseExact in the same format.
    ''' </summary>
    Private Sub SaveLastBackupSummary(finishTime As Date, totalSeconds As Double, failCount As Integer)
        Dim inv = Globalization.CultureInfo.InvariantCulture
        ' Precedence: a non-empty _backupError marks the run as an error even if it was also
        ' cancelled, and cancellation wins over completion.
        Dim result As String = If(_backupError.Length > 0, "오류", If(_cancelSign, "중지", "완료"))
        SettingsStore.SetConfig(SummarySection, "Start", _backupStart.ToString(SummaryTimeFormat, inv))
        SettingsStore.SetConfig(SummarySection, "Finish", finishTime.ToString(SummaryTimeFormat, inv))
        ' Seconds are rounded and clamped at zero before storing as Long; for example, 125.6
        ' becomes 126 and a negative value becomes 0.
        SettingsStore.SetConfig(SummarySection, "Seconds", CLng(Math.Max(0, Math.Round(totalSeconds))))
        SettingsStore.SetConfig(SummarySection, "Dest", txtDest.Text)
        SettingsStore.SetConfig(SummarySection, "Roots", CLng(_sumRoots))
        SettingsStore.SetConfig(SummarySection, "Checked", _sumCheckedFiles)
        SettingsStore.SetConfig(SummarySection, "Copied", _sumCopiedFiles)
        SettingsStore.SetConfig(SummarySection, "CopiedBytes", _sumCopiedBytes)
        SettingsStore.SetConfig(SummarySection, "Failed", CLng(failCount))
        SettingsStore.SetConfig(SummarySection, "Result", result)
        SettingsStore.SetConfig(SummarySection, "Error", _backupError)
    End Sub
    ''' <summary>
    ''' Chooses the largest unit that applies, with negatives clamped to zero. For example, 3725
    ''' seconds gives 1 hour 2 minutes, 125 gives 2 minutes 5 seconds and 42 gives 42 seconds.
    ''' </summary>
    Private Shared Function FormatDuration(seconds As Long) As String
        Dim ts As TimeSpan = TimeSpan.FromSeconds(Math.Max(0L, seconds))
        If ts.TotalHours >= 1 Then
            ' TotalHours is floored instead of using ts.Hours, so durations of a day or more still
            ' show the full hour count, such as 26 hours, not 2.
            Return String.Format("{0}시간 {1}분", CLng(Math.Floor(ts.TotalHours)), ts.Minutes)
        End If
        If ts.TotalMinutes >= 1 Then
            Return String.Format("{0}분 {1}초", ts.Minutes, ts.Seconds)
        End If
        Return String.Format("{0}초", ts.Seconds)
    End Function
    ''' <summary>
    ''' Uses binary thresholds (1024-based). For example, 1,572,864 bytes gives "1.5 MB" and
    ''' 3,221,225,472 gives "3.0 GB".
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        If bytes >= 1073741824L Then
            Return (bytes / 1073741824.0).ToString("#,##0.0") & " GB"
        End If
        If bytes >= 1048576L Then
            Return (bytes / 1048576.0).ToString("#,##0.0") & " MB"
        End If
        If bytes >= 1024L Then
            ' Kilobytes are shown without a decimal, so 1536 bytes rounds to "2 KB".
            Return (bytes / 1024.0).ToString("#,##0") & " KB"
        End If
        Return bytes.ToString("#,##0") & " 바이트"
    End Function
    ''' <summary>
    ''' Builds the card's controls from one of three sources, in order: the summary section written
    ''' by SaveLastBackupSummary, the older FullBackup keys plus the newest log file, or a first-use
    ''' hint. The line list goes into the card's Tag for later layout.
    ''' </summary>
    Private Function BuildLastBackupCard() As Panel
        Dim card = New Panel() With {.BackColor = Color.White}
        SetDoubleBuffered(card)
        AddHandler card.Paint, Sub(s As Object, e As PaintEventArgs)
                                         Dim pn = DirectCast(s, Panel)
                                         ' The coloured top band is 2 pixels on a short card, up
                                         ' to DpiPx(80) high, and 3 pixels on a taller one.
                                         Dim pady As Integer = If(pn.Height <= DpiPx(80), 2, 3)
                                         ' The rectangle is one pixel smaller than the panel
                                         ' because DrawRectangle's right and bottom edges would
                                         ' otherwise fall outside the client area.
                                         Dim rc As New Rectangle(0, 0, pn.Width - 1, pn.Height - 1)
                                         Using b As New SolidBrush(Color.FromArgb(245, 247, 250))
                                             e.Graphics.FillRectangle(b, pn.ClientRectangle)
                                         End Using
                                         e.Graphics.FillRectangle(HeaderBrush(), 0, 0, pn.Width, pady)
                                         Using p As New Pen(Color.FromArgb(216, 224, 236))
                                             e.Graphics.DrawRectangle(p, rc)
                                         End Using
                                     End Sub
        ' Its order is the display order, and index 0 must stay the heading because
        ' LayoutLastBackupCard adds extra space before index 1.
        Dim lines As New List(Of Control)()
        Dim heading = New Label() With {.AutoSize = True, .Text = "지난 백업", .ForeColor = _guideNavy, .Font = GuideFont(13.0F, FontStyle.Bold), .BackColor = Color.Transparent}
        lines.Add(heading)
        ' Appends a wrapping label to lines; nothing is added to the card until the loop at the
        ' end, so display order is exactly list order.
        Dim addLine = Sub(text As String, fore As Color, bold As Boolean)
                          Dim lb = New Label() With {.AutoSize = True, .Text = text, .ForeColor = fore, .Font = GuideFont(10.5F, If(bold, FontStyle.Bold, FontStyle.Regular)), .BackColor = Color.Transparent}
                          lines.Add(lb)
                      End Sub
        Dim bodyFore As Color = Color.FromArgb(50, 50, 50)
        Dim errFore As Color = Color.FromArgb(200, 30, 30)
        Dim anySummary As Boolean = False
        Dim smStart As String = SettingsStore.GetConfig(SummarySection, "Start", "")
        Dim legacyLast As String = SettingsStore.GetConfig("FullBackup", "LastBackup", "")
        ' A non-empty Start key is the only test for the summary format; the older keys are
        ' consulted only when it is missing.
        If smStart.Length > 0 Then
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim result As String = SettingsStore.GetConfig(SummarySection, "Result", "완료")
            Dim dtStart As Date
            Dim dtFinish As Date
            Dim whenText As String = smStart
            ' If Start cannot be parsed, the raw stored text is shown as is, and the finish time
            ' is not attempted.
            If Date.TryParseExact(smStart, SummaryTimeFormat, inv, Globalization.DateTimeStyles.None, dtStart) Then
                whenText = dtStart.ToString("yyyy-MM-dd (ddd) HH:mm", Globalization.CultureInfo.GetCultureInfo("ko-KR"))
                If Date.TryParseExact(SettingsStore.GetConfig(SummarySection, "Finish", ""), SummaryTimeFormat, inv, Globalization.DateTimeStyles.None, dtFinish) Then
                    ' A finish on the same day shows only the time, for example "… 14:05 ~ 15:20";
                    ' a run that crosses midnight shows month and day as well, "~ 06-02 01:10".
                    whenText &= " ~ " & dtFinish.ToString(If(dtFinish.Date = dtStart.Date, "HH:mm", "MM-dd HH:mm"), inv)
                End If
            End If
            whenText &= "   (" & FormatDuration(SettingsStore.GetConfigLong(SummarySection, "Seconds", 0L)) & ")"
            ' Any stored result other than the two special markers, including a missing key that
            ' defaults to the completed marker, shows as completed in the default heading colour.
            Select Case result
                Case "오류"
                    heading.Text = "지난 백업  ·  오류로 멈춤"
                    heading.ForeColor = errFore
                Case "중지"
                    heading.Text = "지난 백업  ·  중간에 중지함"
                    heading.ForeColor = Color.FromArgb(190, 110, 0)
                Case Else
                    heading.Text = "지난 백업  ·  완료"
            End Select
            addLine("언제     " & whenText, bodyFore, False)
            Dim dest As String = SettingsStore.GetConfig(SummarySection, "Dest", "")
            If dest.Length > 0 Then
                addLine("어디로   " & dest, bodyFore, False)
            End If
            addLine(
                String.Format("결과     항목 {0:#,##0}개 · 파일 {1:#,##0}개 확인 · ", SettingsStore.GetConfigLong(SummarySection, "Roots", 0L),
                    SettingsStore.GetConfigLong(SummarySection, "Checked", 0L)) &
                    String.Format("바뀐 파일 {0:#,##0}개 복사 ({1})", SettingsStore.GetConfigLong(SummarySection, "Copied", 0L),
                    FormatBytes(SettingsStore.GetConfigLong(SummarySection, "CopiedBytes", 0L))), bodyFore, False)
            ' The failure line is added only for a positive count and points the user to the log,
            ' which holds the file list.
            Dim failN As Long = SettingsStore.GetConfigLong(SummarySection, "Failed", 0L)
            If failN > 0 Then
                addLine(String.Format("복사하지 못한 파일 {0:#,##0}개  ·  로그에서 목록을 확인하세요.", failN), errFore, True)
            End If
            Dim errMsg As String = SettingsStore.GetConfig(SummarySection, "Error", "")
            If errMsg.Length > 0 Then
                addLine("오류 : " & errMsg, errFore, True)
            End If
            anySummary = True
        ElseIf legacyLast.Length > 0 Then
            addLine("언제     " & legacyLast, bodyFore, False)
            Dim legacyDest As String = SettingsStore.GetConfig("FullBackup", "DestPath", "")
            If legacyDest.Length > 0 Then
                addLine("어디로   " & legacyDest, bodyFore, False)
            End If
            ' In the legacy branch the duration and failure hint come from scanning the newest
            ' log's text instead of from stored numbers.
            Dim logText As String = ReadLatestLog()
            If logText.Length > 0 Then
                ' The capture stops at the first line break, so only the rest of that single log
                ' line is shown.
                Dim m As Match = Regex.Match(logText, "총 작업 시간 : ([^\r\n]+)")
                If m.Success Then
                    addLine("걸린 시간  " & m.Groups(1).Value.Trim(), bodyFore, False)
                End If
                If logText.Contains("복사 실패 목록") Then
                    addLine("복사하지 못한 파일이 있습니다  ·  로그에서 목록을 확인하세요.", errFore, True)
                End If
                ' anySummary is set in this branch only when a log was found, so without a log the
                ' link to the log folder is not offered.
                anySummary = True
            End If
        Else
            addLine("아직 백업 기록이 없습니다.", bodyFore, False)
            addLine("폴더를 체크하고 [백업시작]을 눌러 첫 백업을 해 보세요.", bodyFore, False)
        End If
        ' The log-folder link goes last in the list, which LayoutLastBackupCard detects by type to
        ' add extra space above it.
        If anySummary Then
            Dim logLink As New LinkLabel() With {.AutoSize = True, .Text = "로그폴더 열기", .BackColor = Color.Transparent, .Font = GuideFont(10.5F, FontStyle.Regular), .LinkColor = Color.FromArgb(37, 99, 235), .ActiveLinkColor = Color.FromArgb(37, 99, 235), .LinkBehavior = LinkBehavior.HoverUnderline}
            AddHandler logLink.LinkClicked, Sub() ShellHelper.RunExplorer(Path.Combine(AppGlobals.AppPath, "Log"))
            lines.Add(logLink)
        End If
        For Each ln As Control In lines
            card.Controls.Add(ln)
        Next
        ' LayoutGuidePanel finds the card by this Tag being a List(Of Control), so the Tag must
        ' keep that type.
        card.Tag = lines
        Return card
    End Function
    ''' <summary>
    ''' Stacks the card's lines from the Tag list at a 24-pixel side margin, then sizes the card to
    ''' fit. For example, with width 500 and DpiPx returning its argument, each line wraps at 452
    ''' and the first line sits at y=16.
    ''' </summary>
    Private Sub LayoutLastBackupCard(card As Panel, width As Integer)
        Dim lines = TryCast(card.Tag, List(Of Control))
        If lines Is Nothing Then
            Exit Sub
        End If
        Dim padX As Integer = DpiPx(24)
        Dim y As Integer = DpiPx(16)
        For idx As Integer = 0 To lines.Count - 1
            Dim ln As Control = lines(idx)
            ' A MaximumSize height of 0 leaves the height unlimited, so an AutoSize label wraps at
            ' the given width and grows downward.
            ln.MaximumSize = New Size(width - padX * 2, 0)
            If idx = 1 Then
                y += DpiPx(6)
            End If
            If TypeOf ln Is LinkLabel Then
                y += DpiPx(6)
            End If
            ln.Location = New Point(padX, y)
            y += ln.Height + DpiPx(5)
        Next
        ' The final height adds a 14-pixel bottom margin after the last line's 5-pixel gap. The
        ' card is invalidated because its painted band and border depend on the new size.
        card.Size = New Size(width, y + DpiPx(14))
        card.Invalidate()
    End Sub
    ''' <summary>
    ''' Returns the text of the most recently written .txt file in the Log folder under the
    ''' application path, or an empty string when the folder or files are missing. IO and access
    ''' errors also return an empty string, while any other exception propagates.
    ''' </summary>
    Private Shared Function ReadLatestLog() As String
        Try
            Dim logDir As String = Path.Combine(AppGlobals.AppPath, "Log")
            If Not Directory.Exists(logDir) Then
                Return String.Empty
            End If
            Dim newest As FileInfo = New DirectoryInfo(logDir).GetFiles("*.txt").OrderByDescending(Function(f) f.LastWriteTimeUtc).FirstOrDefault()
            If newest Is Nothing Then
                Return String.Empty
            End If
            Return TextFileHelper.GetTextFileString(newest.FullName)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Only the how-to and news tabs have guide panels; switching to any other tab does nothing.
    ''' </summary>
    Private Sub tabRight_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabRight.SelectedIndexChanged
        Dim GuidePanel As Panel
        If tabRight.SelectedTab Is tabHowTo Then
            GuidePanel = pnlHowTo
        ElseIf tabRight.SelectedTab Is tabNews Then
            GuidePanel = pnlNews
        Else
            GuidePanel = Nothing
        End If
        If GuidePanel Is Nothing Then
            Exit Sub
        End If
        If Me.IsHandleCreated Then
            ' The layout is posted with BeginInvoke so it runs after the tab switch finishes and
            ' the newly shown panel has its final client size.
            Me.BeginInvoke(New Action(Sub() GuidePanel_Resize(GuidePanel, EventArgs.Empty)))
        Else
            GuidePanel_Resize(GuidePanel, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Shared handler for Resize, ClientSizeChanged and VisibleChanged, and also called directly on
    ''' tab changes. It re-runs the layout action stored in the panel's Tag.
    ''' </summary>
    Private Sub GuidePanel_Resize(sender As Object, e As EventArgs)
        ' Layout moves controls, which can change the scroll range and raise these events again;
        ' the flag stops that re-entry.
        If _guideLayouting Then
            Exit Sub
        End If
        Dim ctrl As Control = DirectCast(sender, Control)
        Dim tag = TryCast(ctrl.Tag, Object())
        Dim layout As Action = If(tag Is Nothing, Nothing, TryCast(tag(0), Action))
        If layout Is Nothing Then
            Exit Sub
        End If
        _guideLayouting = True
        Try
            Dim w0 As Integer = ctrl.ClientSize.Width
            layout()
            ' A second pass runs when the first one changed the client width, for example when a
            ' vertical scroll bar appears or disappears, so text wraps to the width actually
            ' available.
            If ctrl.ClientSize.Width <> w0 Then
                layout()
            End If
        Finally
            _guideLayouting = False
        End Try
    End Sub
    ''' <summary>
    ''' Opens the news tab when the version differs from the one stored at the last run, and the
    ''' how-to tab otherwise. The current version is then saved for the next comparison.
    ''' </summary>
    Private Sub SelectStartTab()
        Dim ver As String = AutoUpdate.CurrentVersion()
        Dim lastRunVersion As String = SettingsStore.GetConfig("Settings", GuideLastVersionKey, "")
        Dim showNews As Boolean
        ' With no stored version, existing settings or a backup list means the user ran a build
        ' from before this key existed, so they see the news; a truly new user sees the how-to
        ' tab.
        If lastRunVersion.Length = 0 Then
            showNews = HasUserHistory()
        Else
            showNews = Not lastRunVersion.Equals(ver, StringComparison.OrdinalIgnoreCase)
        End If
        tabRight.SelectedTab = If(showNews, tabNews, tabHowTo)
        ' This comparison is case-sensitive while the one above ignores case, so a version
        ' differing only in case is stored again but does not show the news.
        If lastRunVersion <> ver Then
            SettingsStore.SetConfig("Settings", GuideLastVersionKey, ver)
        End If
    End Sub
    ''' <summary>
    ''' True when destination or last-backup settings exist, or when the backup list file has at
    ''' least one non-blank line.
    ''' </summary>
    Private Function HasUserHistory() As Boolean
        If SettingsStore.GetConfig("FullBackup", "DestPath", "").Length > 0 OrElse SettingsStore.GetConfig("FullBackup", "LastBackup", "").Length > 0 Then
            Return True
        End If
        Return TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.BackupListFile)) _
            .Any(Function(x) x.Trim().Length > 0)
    End Function
    ''' <summary>
    ''' Adds a node and records it in _nodeByKey under its key and in _nodeOrder. It returns Nothing
    ''' without adding anything when a non-empty key is already registered, so callers must allow
    ''' for a Nothing result.
    ''' </summary>
    Private Function AddNode(parent As TreeNodeCollection, key As String, text As String, imageKey As String, Optional selectedImageKey As String = Nothing) As TreeNode
        If key.Length > 0 AndAlso _nodeByKey.ContainsKey(key) Then
            Return Nothing
        End If
        Dim n As New TreeNode(text)
        n.Name = key : n.ImageKey = imageKey : n.SelectedImageKey = If(selectedImageKey, imageKey)
        parent.Add(n)
        If key.Length > 0 Then
            _nodeByKey(key) = n
        End If
        ' Nodes with an empty key, such as the add-folder hint, are not indexed by key but are
        ' still tracked in _nodeOrder.
        _nodeOrder.Add(n)
        Return n
    End Function
    ''' <summary>
    ''' Removes a node and all its descendants from the key index and the order list, children
    ''' first. It does not detach the node from its parent collection, so the caller still has to
    ''' remove it from the tree.
    ''' </summary>
    Private Sub ForgetTree(n As TreeNode)
        For Each ch As TreeNode In n.Nodes
            ForgetTree(ch)
        Next
        If n.Name.Length > 0 Then
            _nodeByKey.Remove(n.Name)
        End If
        _nodeOrder.Remove(n)
        tvFolder.ForgetNode(n)
    End Sub
    ''' <summary>
    ''' Fills the tree in a fixed order: the user-files parent with its default folders, the
    ''' add-folder hint, then the saved backup list. Saved paths already added as defaults are
    ''' skipped through _nodeByKey. All of this runs inside BeginUpdate/EndUpdate so the tree
    ''' redraws once.
    ''' </summary>
    Private Sub LoadFolder()
        tvFolder.BeginUpdate()
        Try
            Dim ParentNode = AddNode(tvFolder.Nodes, UserFilesKey, "Windows 기본 사용자 파일들", "app", "app")
            tvFolder.HideCheckBox(ParentNode)
            ' This set is used only for its count in PersistChecks; the saved list is read again
            ' further down to build the nodes.
            Dim ExistingPaths As New HashSet(Of String)(TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.BackupListFile)).Select(Function(x) AppGlobals.TrimEndBackslash(x.Trim())).Where(Function(x) x.Length > 0), StringComparer.OrdinalIgnoreCase)
            Dim FirstBuild As Boolean = Not SettingsStore.GetConfigBool(DefaultsAddedSection, DefaultsAddedKey, False)
            ' True only on the first build for someone who already has a backup list or backup
            ' settings. Such a user gets newly introduced default folders stored unchecked instead
            ' of silently added to their backup.
            Dim PersistChecks As Boolean = FirstBuild AndAlso (ExistingPaths.Count > 0 OrElse SettingsStore.GetConfig("FullBackup", "DestPath", "").Length > 0 OrElse SettingsStore.GetConfig("FullBackup", "LastBackup", "").Length > 0) ' 여기부터 OS 의 기본 폴더들
            Dim addDefault = Sub(key As String, Title As String, Chk As Boolean, BookMark As Boolean)
                                 ' Missing or empty folders are skipped, as are keys already under
                                 ' the parent. The check state is read from a settings section
                                 ' named by the path, with Chk as the default. For a user of an
                                 ' earlier version a new item is stored unchecked first.
                                 If key.Length = 0 OrElse Not Directory.Exists(key) OrElse ParentNode.Nodes.ContainsKey(key) Then
                                     Exit Sub
                                 End If
                                 Dim c As TreeNode = AddNode(ParentNode.Nodes, key, Title, "closedfolder", "openfolder")
                                 If PersistChecks AndAlso SettingsStore.GetConfig(key, "Check", "").Length = 0 Then SettingsStore.SetConfig(key, "Check", False)
                                 c.Checked = SettingsStore.GetConfigBool(key, "Check", Chk)
                                 If BookMark Then
                                     c.ForeColor = Color.CornflowerBlue
                                     Dim bmIcon As String = PathIconKey(key, "closedfolder")
                                     c.ImageKey = bmIcon
                                     c.SelectedImageKey = bmIcon
                                 End If
                             End Sub
            Dim userHome As String = SystemInfo.GetSpecialFolder(Environment.SpecialFolder.Personal)
            AddUserFolder(ParentNode, userHome, "내 문서", True)
            addDefault(SystemInfo.GetSpecialFolder(Environment.SpecialFolder.DesktopDirectory), "바탕화면", True, False)
            addDefault(SystemInfo.GetSpecialFolder(Environment.SpecialFolder.MyPictures), "사진", False, False)
            addDefault(SystemInfo.GetSpecialFolder(Environment.SpecialFolder.MyVideos), "동영상", False, False)
            If userHome.Length > 0 Then
                addDefault(userHome & "카카오톡 받은 파일\", "카카오톡 받은 파일", True, False)
            End If
            AddUserFolder(ParentNode, SystemInfo.GetSpecialFolder(Environment.SpecialFolder.Favorites), "IE 즐겨찾기", True)
            Dim appData As String = SystemInfo.GetSpecialFolder(Environment.SpecialFolder.LocalApplicationData)
            If appData.Length > 0 Then		'Google
                ' Each pair returned holds the folder path as the key and its display title as the
                ' value. Both browser sources are shown as bookmarks with the bookmark colour and
                ' icon.
                For Each bm As KeyValuePair(Of String, String) In FindBookmarkFiles(appData & "Google\Chrome\User Data\", "크롬 북마크")
                    addDefault(bm.Key, bm.Value, True, True)
                Next		'Edge
                For Each bm As KeyValuePair(Of String, String) In FindBookmarkFiles(appData & "Microsoft\Edge\User Data\", "엣지 북마크")
                    addDefault(bm.Key, bm.Value, True, True)
                Next
            End If
            ' The defaults-added flag is set after the addDefault calls, so PersistChecks applies
            ' only to those items. The AddUserFolder entries below read their check state directly
            ' from settings with their own default.
            If FirstBuild Then
                SettingsStore.SetConfig(DefaultsAddedSection, DefaultsAddedKey, True)
            End If
            AddUserFolder(ParentNode, SystemInfo.GetSpecialFolder(Environment.SpecialFolder.SendTo), "탐색기 보내기 메뉴 항목", True)
            AddUserFolder(ParentNode, SystemInfo.GetSpecialFolder(Environment.SpecialFolder.ApplicationData), "Application Data", False)
            AddUserFolder(ParentNode, SystemInfo.GetSpecialFolder(Environment.SpecialFolder.LocalApplicationData), "Local Application Data", False)
            AddUserFolder(ParentNode, SystemInfo.GetSpecialFolder(Environment.SpecialFolder.CommonApplicationData), "All Users Application Data", False)
            AddUserFolder(ParentNode, SystemInfo.GetSpecialFolder(Environment.SpecialFolder.Fonts), "Windows Font", False)
            ' Removing " (x86)" turns the 32-bit Program Files path into the non-x86 one before
            ' the folder name is appended.
            AddUserFolder(ParentNode, SystemInfo.GetSpecialFolder(Environment.SpecialFolder.ProgramFiles).Replace(" (x86)", "") & "NPKI", "(공인인증서)Program Files.NPKI", True)
            ' 여기까지 OS 의 기본 폴더들
            Dim addFolderBtn As TreeNode = AddNode(tvFolder.Nodes, "", "[폴더추가]를 눌러 백업할 폴더를 추가하세요", "addfolder")
            tvFolder.HideCheckBox(addFolderBtn)
            addFolderBtn.ForeColor = Color.Blue
            Dim savedNodes As String() = TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.BackupListFile)) ' 저장된 폴더들
            ' Each non-blank, unregistered line becomes a top-level node whose title comes from
            ' the setting named by the path, falling back to the path itself.
            For i = 0 To savedNodes.Length - 1
                Dim fullpath = savedNodes(i).Trim()
                If fullpath.Length = 0 OrElse _nodeByKey.ContainsKey(fullpath) Then
                    Continue For
                End If
                Dim tit = SettingsStore.GetConfig(fullpath, "Title", "")
                If tit.Length = 0 Then
                    tit = fullpath
                End If
                Dim ListNode As TreeNode = AddNode(tvFolder.Nodes, fullpath, tit, "closedfolder", "openfolder")
                ' A drive root is never checked on load, whatever its stored check state, and is
                ' shown in gray with a drive icon.
                ListNode.Checked = SettingsStore.GetConfigBool(fullpath, "Check", True) AndAlso Not IsDriveRoot(fullpath)
                If IsDriveRoot(fullpath) Then
                    ListNode.ForeColor = Color.Gray
                    Dim dri As String = PathIconKey(AppGlobals.TrimEndBackslash(fullpath) & "\", "closedfolder")
                    ListNode.ImageKey = dri
                    ListNode.SelectedImageKey = dri
                    If dri <> "closedfolder" Then
                        ' Icons other than the plain folder icon are recorded in _normalIcon under
                        ' the path.
                        _normalIcon(fullpath) = dri
                    End If
                End If
            Next
            ApplyExceptIcon(False)
            tvFolder.SelectedNode = FirstNode
        Finally
            tvFolder.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Unlike addDefault, this adds the node even if the folder does not exist. For the default
    ''' folder icon it asks PathIconKey for a path-specific one and records any non-default result
    ''' in _normalIcon.
    ''' </summary>
    Private Sub AddUserFolder(parent As TreeNode, key As String, text As String, defaultChecked As Boolean, Optional imageKey As String = "closedfolder")
        If imageKey = "closedfolder" AndAlso Not String.IsNullOrEmpty(key) Then
            imageKey = PathIconKey(key, "closedfolder")
        End If
        ' A path-specific icon is used for both states, while the plain folder switches to the
        ' open-folder icon when selected.
        Dim n As TreeNode = AddNode(parent.Nodes, key, text, imageKey, If(imageKey = "closedfolder", "openfolder", imageKey))
        If n IsNot Nothing Then
            n.Checked = SettingsStore.GetConfigBool(key, "Check", defaultChecked)
            If imageKey <> "closedfolder" Then
                _normalIcon(key) = imageKey
            End If
        End If
    End Sub
    ''' <summary>
    ''' 안내 탭을 위에서 아래로 놓는다: 제목, 부제목, (사용방법 탭이면) 지난 백업 카드, 그리고 항목마다
    ''' 배지, 아이콘, 제목, 본문. 글은 패널 폭에 맞춰 줄을 바꾸고, 카드 폭을 돌려준다.
    ''' </summary>
    Private Function LayoutGuidePanel(pnl As Panel, titleLabel As Label, subtitleLabel As Label, blocks As List(Of GuideBlock)) As Integer
        ' Example with DpiPx returning its argument: a 600-wide client area gives a 544-wide
        ' column starting at x=28, and the column never drops below 260 even on a narrow panel.
        Dim padX As Integer = DpiPx(28)
        ' Locations are offset by the scroll position, so a scrolled panel still lays out from its top.
        Dim top As Integer = pnl.AutoScrollPosition.Y
        Dim width As Integer = Math.Max(DpiPx(260), pnl.ClientSize.Width - padX * 2)
        Dim y As Integer = top + DpiPx(24)
        titleLabel.MaximumSize = New Size(width, 0)
        titleLabel.Location = New Point(padX, y)
        y += titleLabel.Height + DpiPx(4)
        subtitleLabel.MaximumSize = New Size(width, 0)
        subtitleLabel.Location = New Point(padX + DpiPx(2), y)
        y += subtitleLabel.Height + DpiPx(20)

        ' 지난 백업 카드: BuildLastBackupCard 가 줄 목록을 Tag 에 둔 패널.
        Dim card As Panel = pnl.Controls.OfType(Of Panel)().FirstOrDefault(Function(p) TypeOf p.Tag Is List(Of Control))
        If card IsNot Nothing Then
            ' 카드 안의 줄은 LayoutLastBackupCard 의 좌우 여백(24)을 뺀 폭에서 줄을 바꾼다.
            For Each ln As Label In CType(card.Tag, List(Of Control)).OfType(Of Label)()
                ' Labels are fitted to the card's inner width (column width minus two 24-pixel
                ' margins) before the card is stacked, so their heights are final when
                ' LayoutLastBackupCard sums them.
                UiHelper.FitLabel(ln, width - DpiPx(24) * 2)
            Next
            LayoutLastBackupCard(card, width)
            card.Location = New Point(padX, y)
            y += card.Height + DpiPx(24)
        End If

        For Each gb As GuideBlock In blocks
            ' 본문은 배지 오른쪽, 제목은 아이콘이 있으면 그 오른쪽에서 시작한다.
            Dim bodyX As Integer = padX + gb.Badge.Width + DpiPx(14)
            Dim titleX As Integer = bodyX
            gb.Badge.Location = New Point(padX, y)
            If gb.Icon IsNot Nothing Then
                ' The icon is centred vertically on the badge; for example, a 20-pixel icon beside
                ' a 30-pixel badge sits 5 pixels below the badge top.
                gb.Icon.Location = New Point(bodyX, y + (gb.Badge.Height - gb.Icon.Height) \ 2)
                titleX += gb.Icon.Width + DpiPx(8)
            End If
            ' The title wraps at the column's right edge minus its own start offset, but never
            ' narrower than 80, so a very narrow panel still shows some text.
            gb.Title.MaximumSize = New Size(Math.Max(DpiPx(80), padX + width - titleX), 0)
            gb.Title.Location = New Point(titleX, y + Math.Max(0, (gb.Badge.Height - gb.Title.Height) \ 2))
            UiHelper.FitLabel(gb.Body, Math.Max(DpiPx(80), padX + width - bodyX))
            ' The body starts 4 pixels below the lower of the title's bottom and the badge's
            ' bottom minus 4, so a short title does not pull the body up into the badge.
            gb.Body.Location = New Point(bodyX, Math.Max(gb.Title.Bottom, gb.Badge.Bottom - DpiPx(4)) + DpiPx(4))
            ' The next block starts 22 pixels below whichever is lower, the badge or the body, so
            ' tall bodies push later items down.
            y = Math.Max(gb.Badge.Bottom, gb.Body.Bottom) + DpiPx(22)
        Next
        ' The scroll margin keeps a small gap below the last control when the panel scrolls to its
        ' end.
        pnl.AutoScrollMargin = New Size(0, DpiPx(8))
        Return width
    End Function

    ' 지난 백업 카드 윗변의 색 띠
    Private _headerBrush As Brush
    ''' <summary>
    ''' Created on first use and then reused for every card repaint, so painting does not allocate a
    ''' new brush each time.
    ''' </summary>
    Private Function HeaderBrush() As Brush
        If _headerBrush Is Nothing Then _headerBrush = New SolidBrush(_guideNavy)
        Return _headerBrush
    End Function
End Class ' frmMain
