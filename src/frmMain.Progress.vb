Imports System.ComponentModel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub lvFile_Resize(sender As Object, e As EventArgs) Handles lvFile.Resize
        ' The name column takes the width left after the other columns and a 100 px margin, and
        ' only if more than 80 px remains.
        Dim fixedW As Integer = Me.lvFile.ClientSize.Width - Me.colExt.Width - Me.colSize.Width - Me.colDate.Width - DpiPx(100)
        If fixedW > DpiPx(80) Then Me.colName.Width = fixedW
    End Sub

    Private Sub splitMain_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles splitMain.SplitterMoved
        ' The splitter is held at half the width, but never below Panel1MinSize.
        Dim maxSplit As Integer = Math.Max(Me.splitMain.Panel1MinSize, Me.splitMain.Width \ 2)
        If Me.splitMain.SplitterDistance > maxSplit Then
            Me.splitMain.SplitterDistance = maxSplit
        End If
    End Sub

    Private Function FindDestConflict(dest As String) As TreeNode
        If String.IsNullOrEmpty(dest) Then Return Nothing
        For Each node As TreeNode In _nodeOrder
            ' Only checked folder nodes are tested; file nodes and unnamed nodes are skipped.
            If node.Checked AndAlso node.Name.Length > 0 AndAlso Not _fileNodes.Contains(node.Name) Then
                ' A conflict exists either way round, whether the destination is inside the source
                ' or the source is inside the destination. The first match in _nodeOrder is
                ' returned.
                If AppGlobals.IsSameOrSubPath(node.Name, dest) OrElse AppGlobals.IsSameOrSubPath(dest, node.Name) Then Return node
            End If
        Next
        Return Nothing
    End Function

    Private Sub FinishBackup(cf As frmCopyProcess, totalSeconds As Double)
        Dim engine As BackupEngine = _engine
        cf.pbFile.Value = 100
        Me.Cursor = Cursors.Default
        cf.Cursor = Cursors.Default

        ' A stopped run does not count as a last backup.
        If _cancelSign = False Then
            Dim lastBackup As String = Date.Now.ToString()
            SettingsStore.SetConfig("FullBackup", "LastBackup", lastBackup)
            Me.lblLastBackup.Text = "마지막 백업일자 : " & lastBackup
        End If

        ShowFinalSpeed(cf, totalSeconds)
        cf.ShowFinished(_cancelSign)
        cf.AppendStatus(vbCrLf & "=========== 작업 완료 ===========")

        Dim finishTime As Date = Date.Now
        ' Whole hours come from TotalHours so runs over a day are not wrapped. For example, 93784
        ' s shows as 26 hours 3 minutes 4 seconds.
        Dim total As TimeSpan = TimeSpan.FromSeconds(Math.Max(0.0, Math.Round(totalSeconds)))
        cf.AppendStatus(vbCrLf & "시작 시간 : " & _backupStart.ToString(SummaryTimeFormat, Globalization.CultureInfo.InvariantCulture))
        cf.AppendStatus(vbCrLf & "완료 시간 : " & finishTime.ToString(SummaryTimeFormat, Globalization.CultureInfo.InvariantCulture))
        cf.AppendStatus(vbCrLf & String.Format("총 작업 시간 : {0}시간 {1}분 {2}초", CLng(Math.Floor(total.TotalHours)), total.Minutes, total.Seconds))

        ' 작업 중 실패한 파일 목록을 보고서에 남긴다
        If engine.FailList.IsEmpty = False AndAlso _cancelSign = False Then
            cf.AppendStatus(vbCrLf & vbCrLf & "** 복사 실패 목록 : 다음 파일은 대상 폴더에서 열려있거나 디스크 오류로 복사하지 못한 목록입니다." & vbCrLf &
                           String.Concat(engine.FailList.Select(Function(x) vbCrLf & x)))
        End If

        cf.AppendStatus(vbCrLf)
        cf.cmdPause.Enabled = False

        ' 여유 디스크 공간
        CalcDiskSpace(Me.txtDest.Text)

        cf.lblFile.Text = "작업 기록 저장 중..."
        cf.lblFile.Refresh()
        SaveLog(cf.StatusText)
        SaveLastBackupSummary(finishTime, totalSeconds, engine.FailList.Count)
        BuildGuidePanel(Me.pnlHowTo, HowToHeader, HowToItems)
        cf.AppendLink("로그폴더 열기", System.IO.Path.Combine(AppGlobals.AppPath, "Log"))
        cf.AppendStatus(vbCrLf)
        _activityOverride = Nothing
        cf.lblFile.Text = If(_cancelSign, "작업을 중지했습니다.", "모든 작업을 마쳤습니다.")
        Media.SystemSounds.Beep.Play()

        RemoveHandler engine.ScanCompleted, AddressOf Engine_ScanCompleted
        RemoveHandler engine.DiskSpaceLow, AddressOf Engine_DiskSpaceLow
        ' Clearing _engine before Dispose makes uiTimer_Tick return early instead of reading a
        ' disposed engine. The handlers are removed first so no late scan or disk notice arrives
        ' after disposal.
        _engine = Nothing
        engine.Dispose()

        ' Exit order: close-after-copy wins, then system shutdown, and only otherwise a pending
        ' update is applied once the copy window closes.
        If _closeAfterCopy Then
            Me.Enabled = True
            cf.Close()
            Me.Close()
            Return
        End If
        If cf.chkShutDown.Checked AndAlso _userCancelled = False Then
            ' 자동 종료를 선택했으면 업데이트 적용(앱 재시작)보다 시스템 종료가 우선한다 -
            ' 체크해 둔 종료를 업데이트 때문에 취소하지 않는다.
            _pendingUpdate = Nothing
            cf.Close()
            ShellHelper.ShutDownNT(True)
            Me.Close()
            Return
        End If
        If _pendingUpdate IsNot Nothing Then
            AddHandler cf.FormClosed, Sub() QueueApplyPendingUpdate()
        End If
        ' 업데이트 없이 끝나면 Copy Progress 창을 닫지 않고 그대로 둔다 — 사용자가 직접 닫는다
    End Sub

    Private Shared Sub SaveLog(statusText As String)
        ' 로그 저장 실패가 작업 마무리/UI 스레드까지 영향 주지 않게 한다.
        Try
            Dim path As String = System.IO.Path.Combine(AppGlobals.AppPath, "Log")
            System.IO.Directory.CreateDirectory(path)
            Dim now As DateTime = Date.Now
            ' 로그에 날짜를 박아 그날 처리한 파일을 바로 찾을 수 있게 한다.
            ' 사용자 보기 편하게 '2026-06-22 오전 8시40분15초.txt' 형식으로 저장한다.
            Dim nm As String = now.ToString("yyyy-MM-dd tt h시m분s초")
            TextFileHelper.SaveTextFile(System.IO.Path.Combine(path, nm & ".txt"),
                nm & "에 저장된 앗!백업 작업 로그 (로그 파일은 7일 경과 후 자동 삭제됨)" & vbCrLf & statusText)
            ' 오래된 로그 파일 자동 정리: 7일 경과 후 삭제.
            Dim patterns As New List(Of String)
            ' Month prefixes from 38, 69 and 107 days back delete whole months of older logs: a month
            ' that holds the day 38 days back ends at least 8 days ago, so no log of the last 7 days
            ' is in it. The day loop below covers each single date from 7 through 31 days back.
            ' Both only match because the log file name starts with the date.
            For Each days As Integer In {31, 62, 100}
                patterns.Add(now.AddDays(-days - 7).ToString("yyyy-MM-") & "*.txt")
            Next
            For days As Integer = 7 To 31
                patterns.Add(now.AddDays(-days).ToString("yyyy-MM-dd") & "*.txt") ' 7~31일 경과한 날짜의 파일을 삭제 대상에 포함
            Next

            ' Only IOException and UnauthorizedAccessException are swallowed; any other exception
            ' still reaches the caller.
            For Each pat As String In patterns
                For Each fp As String In System.IO.Directory.EnumerateFiles(path, pat)
                    ' A locked or protected log is skipped so the remaining patterns are still
                    ' cleaned up.
                    Try
                        System.IO.File.Delete(fp)
                    Catch ex As IO.IOException
                    Catch ex As UnauthorizedAccessException
                    End Try
                Next
            Next
        Catch ex As IO.IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    Private Sub Engine_ScanCompleted(rootPath As String, folderCount As Long, fileCount As Long, fileSize As Long)
        ' 사전 조사 완료 통지 (복사 창의 총 폴더/파일 수 표시) - UI 스레드에서
        Dim fc As frmCopyProcess = _copyForm
        If fc Is Nothing OrElse fc.IsDisposed Then Return
        Me.BeginInvoke(New Action(
            Sub()
                fc.ShowTotals(folderCount, fileCount, fileSize)
            End Sub))
    End Sub

    Private Sub Engine_DiskSpaceLow()
        ' 백그라운드(또는 메인) 복사 루프에서 통지 - 작업을 중지시키고 경고 알림. UI 스레드에서 실행
        _cancelSign = True
        Me.BeginInvoke(New Action(
            Sub()
                ' Falls back to the main form when no copy window exists.
                Dim owner As IWin32Window = If(_copyForm, CType(Me, IWin32Window))
                MessageBox.Show(owner, "백업 드라이브의 디스크 공간이 부족합니다. 공간을 충분히 늘린 후 다시 시도하십시오. 작업을 중지합니다.", AppGlobals.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            End Sub))
    End Sub

    Private Sub uiTimer_Tick(sender As Object, e As EventArgs) Handles uiTimer.Tick
        ' 백그라운드 복사 엔진의 진행 상태로 Copy Progress 창을 갱신한다
        ' (이 타이머 핸들러는 UI 스레드에서만 실행되며, 엔진은 통계만 건드리고 UI 스레드에는 접근하지 않으므로 교착이 없다).
        Dim engine As BackupEngine = _engine
        Dim cf As frmCopyProcess = _copyForm
        If engine Is Nothing OrElse cf Is Nothing OrElse cf.IsDisposed Then Return

        ' Priority order: explicit override, then the pause text, then the engine's own activity.
        Dim activity As String = If(_activityOverride, If(engine.PauseSign, "일시정지됨 - [다시시작] 을 누르면 이어서 복사합니다.", engine.Activity))
        If String.IsNullOrEmpty(activity) Then activity = "작업 중..."
        If Not cf.lblFile.Text = activity Then cf.lblFile.Text = activity

        Dim st As BackupEngine.Stats = engine.GetStats()
        If st.TotalFiles > 0 Then
            ' Clamped to 0–100 because processed counts can briefly exceed the total.
            Dim pct As Integer = CInt(Math.Max(0.0, Math.Min(100.0, st.ProcessedFiles / st.TotalFiles * 100.0)))
            ' The progress bar and label are written only on change, to avoid a redraw on every
            ' tick.
            If Not cf.pbFile.Value = pct Then cf.pbFile.Value = pct
        End If
        UpdateSpeed(cf, st, engine.PauseSign)
    End Sub

    ' 엔진 Activity 대신 표시할 상태 문구 (Nothing 이면 해제)

    Private Sub SetCopyActivity(cf As frmCopyProcess, text As String)
        ' Passing Nothing clears the override but leaves the label as is until the next timer
        ' tick.
        _activityOverride = text
        If text IsNot Nothing AndAlso cf IsNot Nothing AndAlso cf.IsDisposed = False Then
            cf.lblFile.Text = text
            cf.lblFile.Refresh()
        End If
    End Sub

    ' --- 백업 진행 속도 / 남은 시간 계산 ---------------------------------------

    Private Sub UpdateSpeed(cf As frmCopyProcess, st As BackupEngine.Stats, paused As Boolean)
        Dim now As Double = _speedClock.Elapsed.TotalSeconds
        ' A changed RunSerial means a new copy run, so samples from the previous run must not feed
        ' the rate.
        If st.RunSerial <> _speedSerial Then
            _speedSerial = st.RunSerial        ' 새 복사 실행 - 측정 창 초기화
            _speedSamples.Clear()
            _rootStartTime = now
            _speedLastShown = 0
            cf.lblSpeed.Text = "계산 중"
            cf.lblCount.Text = "-"
            cf.lblRemain.Text = "계산 중"
        End If
        _speedSamples.Enqueue(New SpeedSample With {.Time = now, .Stat = st})
        ' At least two samples are kept even after a stall longer than the window, so a rate can
        ' still be measured.
        While _speedSamples.Count > 2 AndAlso now - _speedSamples.Peek().Time > SpeedWindowSeconds
            _speedSamples.Dequeue()
        End While
        ' Labels refresh at most once per second, while samples are still added on every tick.
        If now - _speedLastShown < 1.0 Then Return
        _speedLastShown = now

        cf.lblCount.Text = st.ProcessedFiles.ToString("#,##0") & If(st.TotalFiles > 0, " / " & st.TotalFiles.ToString("#,##0"), "")
        If paused Then
            cf.lblSpeed.Text = "일시정지됨"
            cf.lblRemain.Text = "-"
            _speedSamples.Clear()   ' 재개 시 일시정지 구간 왜곡 방지
            Return
        End If
        Dim oldest As SpeedSample = _speedSamples.Peek()
        Dim dt As Double = now - oldest.Time
        ' For example, 50 MB copied over 2 s shows 25.0 MB/s.
        If dt < 1.5 Then Return   ' 측정 구간이 너무 짧으면 건너뜀
        Dim filesPerSec As Double = (st.CopiedFiles - oldest.Stat.CopiedFiles) / dt
        Dim mbPerSec As Double = (st.CopiedBytes - oldest.Stat.CopiedBytes) / dt / (1024.0 * 1024.0)
        cf.lblSpeed.Text = SpeedText(filesPerSec, mbPerSec)
        cf.lblRemain.Text = EstimateRemaining(st, oldest.Stat, dt)
    End Sub

    Private Shared Function SpeedText(filesPerSec As Double, mbPerSec As Double) As String
        ' Rates below 10 MB/s get one decimal place.
        Return filesPerSec.ToString("#,##0") & " 파일/초 · " & mbPerSec.ToString(If(mbPerSec < 10, "#,##0.0", "#,##0")) & " MB/초"
    End Function

    Private Sub ShowFinalSpeed(cf As frmCopyProcess, totalSeconds As Double)
        ' 작업 전체 평균 속도 · 총 규모로 마무리. "남은 시간"은 "작업 완료/중지됨"으로 전환한다.
        Dim sec As Double = Math.Max(0.001, totalSeconds)
        cf.lblCapSpeed.Text = "평균 복사 속도"
        cf.lblSpeed.Text = If(_sumCopiedFiles > 0, SpeedText(_sumCopiedFiles / sec, _sumCopiedBytes / sec / (1024.0 * 1024.0)), "복사한 파일 없음")
        cf.lblCapCount.Text = "복사한 파일"
        cf.lblCount.Text = _sumCopiedFiles.ToString("#,##0") & "개 · " & (_sumCopiedBytes / (1024.0 * 1024.0 * 1024.0)).ToString("#,##0.00") & " GB"
        cf.lblCapRemain.Text = If(_cancelSign, "작업 중지됨", "작업 완료")
        cf.lblRemain.Text = AppGlobals.GetTimeVal2(totalSeconds)
    End Sub

    Private Shared Function EstimateRemaining(st As BackupEngine.Stats, prev As BackupEngine.Stats, dt As Double) As String
        If st.TotalFiles <= 0 Then Return "계산 중"
        Dim filesPerSec As Double = (st.ProcessedFiles - prev.ProcessedFiles) / dt
        Dim bytesPerSec As Double = (st.ProcessedBytes - prev.ProcessedBytes) / dt
        Dim remainFiles As Long = Math.Max(0, st.TotalFiles - st.ProcessedFiles)
        Dim remainBytes As Long = Math.Max(0, st.TotalBytes - st.ProcessedBytes)
        If remainFiles = 0 Then Return "곧 완료"
        Dim eta As Double = 0
        If filesPerSec > 0 Then eta = remainFiles / filesPerSec
        ' 건수 기준과 용량 기준 추정 중 더 긴 쪽을 남은 시간으로 쓴다
        If bytesPerSec > 0 AndAlso remainBytes > 0 Then eta = Math.Max(eta, remainBytes / bytesPerSec)
        ' Estimates over 2592000 s (30 days) are shown as "-". For example, 1,000 files left at 20
        ' files/s is 50 s, but 5 GB left at 50 MB/s is about 102 s, so about 102 s is shown.
        If eta <= 0 OrElse Double.IsInfinity(eta) OrElse eta > 2592000.0 Then Return "-"
        Return "약 " & AppGlobals.GetTimeVal2(eta)
    End Function

    Private Sub Info(msg As String)
        MessageBox.Show(Me, msg, AppGlobals.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Function Ask(msg As String) As DialogResult
        Return MessageBox.Show(Me, msg, AppGlobals.AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
    End Function

    Private Sub ShowErrMsg(errNumber As Integer, errDescription As String)
        MessageBox.Show(Me, "다음 오류가 발생하였습니다." & vbCrLf & vbCrLf &
                       "오류번호 : " + errNumber.ToString() & vbCrLf &
                       "오류내용 : " + errDescription, AppGlobals.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
