' Runs a backup from the main window and handles the program's own update check. RunBackup checks
' the destination: it must be set, exist, not overlap a checked item, and, on a local drive, have
' at least 10 MB free. It then locks the window, opens a progress form and awaits BackupRootAsync
' for each checked node of _nodeOrder in order. BackupRootAsync picks a unique subfolder name,
' runs the shared BackupEngine and adds its statistics to the running totals. OnCopy and
' _cancelSign are shared state, and RunUpdate reads OnCopy to hold a downloaded update in
' _pendingUpdate until the backup ends.
Imports System.IO

Partial Public Class frmMain
    Inherits Form

    ' 백업 실행. 윈도우 메시지 펌프를 멈추지 않고 복사를 돌리기 위해 async/await 로
    ' 처리한다.
    Private Async Sub RunBackup()
        ' This Async Sub is fired from the UI, so a second call during an await would start a
        ' parallel run; OnCopy is set before the first Await and cleared in Finally.
        If OnCopy Then Exit Sub

        DriveProbe.ClearCache()

        Dim xDest As String
        xDest = txtDest.Text
        ' After the message the user is sent to pick a folder and the run ends; the backup must be
        ' started again.
        If xDest.Length = 0 Then
            Info("백업경로를 지정하십시오." & vbCrLf & "자료의 안전을 위해 외장하드(USB) 장치를 권장합니다.")
            ChooseDest()
            Exit Sub
        End If

        'Check Dest Folder Exist
        If Not AppGlobals.FExist(xDest) Then
            Info(xDest & " 폴더가 존재하지 않습니다. 백업경로를 다시 지정해 주십시오.")
            ChooseDest()
            Exit Sub
        End If

        '백업경로가 백업대상 항목과 겹치면 중단한다.
        Dim conflict = FindDestConflict(xDest)
        If conflict IsNot Nothing Then
            Info("백업 경로(" & xDest & ")가 백업할 항목 '" & conflict.Text & "' 와 겹칩니다." & vbCrLf &
                 "이대로 백업하면 백업본이 다시 백업되어 끝없이 늘어납니다." & vbCrLf & vbCrLf &
                 "백업 경로를 다른 드라이브로 바꾸거나, '" & conflict.Text & "' 의 체크를 해제해 주십시오.")
            ' The overlapping node is focused, scrolled into view, selected and passed to
            ' NodeClick, so the user lands on the item to uncheck.
            tvFolder.Focus()
            conflict.EnsureVisible()
            tvFolder.SelectedNode = conflict
            NodeClick(conflict)
            Exit Sub
        End If

        '백업위치의 디스크 여유공간을 확인한다.
        Dim xTotalSpace As Long = 0
        '(xDest 드라이브 문자에서 루트 드라이브를 구한다.)
        If Not xDest.StartsWith("\\", StringComparison.Ordinal) Then
            ' UNC paths keep xTotalSpace at 0; for "E:\Backup" the root passed is "E:\", and a
            ' path shorter than three characters is passed whole.
            xTotalSpace = SystemInfo.FreeDiskSpaceBytes(xDest.Substring(0, Math.Min(3, xDest.Length)))
        End If

        ' A size of 0 means unknown and never blocks; the limit is 10 * 1024 * 1024 = 10,485,760
        ' bytes.
        If xTotalSpace <> 0 AndAlso xTotalSpace < 10 * 1024 * 1024 Then '10MB 미만
            Info("백업 폴더(" & xDest & ")의 디스크 공간이 너무 작아 백업할 수 없습니다. 불필요한 파일을 삭제하여 디스크 공간을 충분히 늘리거나 다른 드라이브를 지정하십시오.")
            Exit Sub
        End If

        ' This is the denominator for the label and progress bar and counts every checked node,
        ' while xNodeIndex only advances for checked nodes with a non-empty Name.
        Dim xRootCount = Aggregate x In _nodeOrder
            Where x.Checked
            Into Count()

        _copyForm = New frmCopyProcess(Me)
        _copyForm.Show(Me)

        Dim xCopyForm = _copyForm
        xCopyForm.pbFolder.Value = 0
        OnCopy = True
        _cancelSign = False
        _userCancelled = False

        '사용자가 작업중임을 인식할 수 있도록 창을 조작불가로 바꾸고 마우스 대기 커서를 보여준다.
        Me.Cursor = Cursors.WaitCursor
        ' Disabling the window stops edits to the tree or destination while the awaits below let
        ' the message pump run.
        Me.Enabled = False
        xCopyForm.Cursor = Cursors.AppStarting

        xCopyForm.ClearStatus()
        xCopyForm.AppendStatus(">> 백업 작업 시작 >>>>>>>>>>>>>>>>>" & vbCrLf)

        Dim xTimer As New Stopwatch()
        xTimer.Start()
        ' The per-run totals are reset here; BackupRootAsync adds to them once per root.
        _backupStart = DateTime.Now
        _activityOverride = Nothing
        _sumCopiedFiles = 0
        _sumCheckedFiles = 0
        _sumRoots = 0
        _backupError = String.Empty
        _sumCopiedBytes = 0
        _speedSerial = -1

        ' One engine serves every root in this run; a TotalSpace of 0 carries the unknown size
        ' from the check above.
        _engine = New BackupEngine With {.TotalSpace = xTotalSpace}
        _engine.InitRemainSpace()
        AddHandler _engine.ScanCompleted, AddressOf Engine_ScanCompleted
        AddHandler _engine.DiskSpaceLow, AddressOf Engine_DiskSpaceLow

        uiTimer.Enabled = True
        Try
            ' The set is shared across roots and ignores case, so C:\Data and D:\Data do not both
            ' write into one "Data" folder.
            Dim usedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim xNodeIndex = 0

            ' The loop iterates over a snapshot, so changes to _nodeOrder during the awaits cannot
            ' break the enumeration.
            For Each xNode In _nodeOrder.ToList
                Dim xChecked = xNode.Checked
                If xChecked AndAlso xNode.Name.Length > 0 Then
                    Dim xRoot = AppGlobals.TrimEndBackslash(xNode.Name)
                    xNodeIndex += 1
                    xCopyForm.lblRoot.Text = String.Format("전체 작업  ({0}/{1}) {2}", xNodeIndex, xRootCount, xRoot)
                    xCopyForm.lblRoot.Refresh()

                    ' Excluded or missing roots are skipped without a message but still advance
                    ' the counter and the progress bar.
                    If Not ExceptRules.IsInExceptList(xRoot, AppGlobals.ExceptFolder) AndAlso AppGlobals.FExist(xRoot) Then
                        Await BackupRootAsync(xNode, xRoot, xDest, usedNames, xCopyForm)
                    End If
                End If

                If xChecked AndAlso xRootCount > 0 Then
                    ' For example, with 3 roots the second gives CInt(2 / 3 * 100) = 67; Math.Min
                    ' caps the value at 100.
                    xCopyForm.pbFolder.Value = Math.Min(100, CInt(xNodeIndex / xRootCount * 100))
                End If

                ' Cancellation is checked only after each node's await has returned.
                If _cancelSign Then
                    Exit For
                End If
            Next

            SetCopyActivity(xCopyForm, "백업 마무리 중...")

            ' 3초 타임아웃 - 마무리 단계에서 응답이 늦어도 백업 완료 지연을 최소화
            If Not _cancelSign Then
                ' This step is skipped when cancelled. If no "1" reply has been recorded for
                ' today, the counter plus one and SystemCode are sent with a 3-second limit. A
                ' reply of "1" records today and resets the counter to 0; otherwise the
                ' incremented value is stored. For example, a stored 4 sends 5 and then stores 0
                ' or 5.
                Dim serial As Long = SettingsStore.GetConfigLong("Settings", "SNumber", 0) + 1

                Dim lastConfirmed As Long = SettingsStore.GetConfigLong("UpdateInfo", "Confirmed2", 0)
                If lastConfirmed <> AppGlobals.TodaySerial() Then
                    Dim savedStr As String = Await WebHelper.ReadUrlAsync(String.Format("{0}bginst.php?s={1}&c={2}", "https://www.backup-service.example/pg/", AppGlobals.SystemCode, serial), 3)
                    If savedStr = "1" Then
                        SettingsStore.SetConfig("UpdateInfo", "Confirmed2", AppGlobals.TodaySerial())
                        SettingsStore.SetConfig("Settings", "SNumber", 0L)
                    Else
                        SettingsStore.SetConfig("Settings", "SNumber", serial)
                    End If
                Else
                    SettingsStore.SetConfig("Settings", "SNumber", serial)
                End If
            End If

        Catch ex As Exception When TypeOf ex IsNot OutOfMemoryException
            ' Any error except OutOfMemory ends the loop, is kept in _backupError and sets
            ' _cancelSign, so the rest of the run sees it as stopped.
            xCopyForm.AppendStatus(vbCrLf & "[오류] " & ex.Message)
            _backupError = ex.Message
            _cancelSign = True
        Finally
            ' Clearing OnCopy even on error lets a new backup or a deferred update proceed;
            ' FinishBackup still runs afterwards with the elapsed time.
            uiTimer.Enabled = False
            OnCopy = False
        End Try

        FinishBackup(xCopyForm, xTimer.Elapsed.TotalSeconds)
    End Sub


    ' Root 1개 백업.
    Private Async Function BackupRootAsync(xNode As TreeNode, xRoot As String, xDest As String,
                                           usedNames As HashSet(Of String), cf As frmCopyProcess) As Task
        ' root 경로가 단일 파일이면 파일명을 추출한다. (예: xRoot = 'c\test\test.lnk' >> 'c\test' & 'test.lnk')
        Dim xFilename As String = Nothing
        ' A single-file node is split into its folder and file name; the engine gets the folder
        ' plus xFilename.
        If _fileNodes.Contains(xNode.Name) AndAlso File.Exists(xRoot) Then
            xFilename = Path.GetFileName(xRoot)
            xRoot = AppGlobals.TrimEndBackslash(Path.GetDirectoryName(xRoot))
        End If

        Dim xFolderName As String
        ' After trimming, "C:" has length 2 and becomes "_root_C"; "D:\Work\Docs" becomes "Docs".
        If xRoot.Length = 2 Then '드라이브 루트인 경우 
            xFolderName = "_root_" & xRoot.Substring(0, 1)
        Else
            xFolderName = xRoot.Substring(xRoot.LastIndexOfAny({"\"c, "/"c}) + 1)
        End If

        ' The name falls back from the last path segment to the node Text and then to the node
        ' Name, each passed through GetValidFolderName. The third choice is used even if it is
        ' already taken.
        If Not usedNames.Add(xFolderName) Then
            xFolderName = AppGlobals.GetValidFolderName(xNode.Text)
            If Not usedNames.Add(xFolderName) Then
                xFolderName = AppGlobals.GetValidFolderName(xNode.Name)
                usedNames.Add(xFolderName) '성공유무확인 안함.
            End If
        End If


        xRoot = xRoot & "\"
        ' When the node's FullPath contains FirstNode.Text, the whole FullPath replaces the name
        ' chosen above and is not added to usedNames.
        If FirstNode IsNot Nothing AndAlso AppGlobals.ContainsText(xNode.FullPath, FirstNode.Text) Then
            xFolderName = xNode.FullPath
        End If

        Dim xNewRoot As String
        ' For example, "E:\" gives "E:\Docs\" and "E:\Bak" gives "E:\Bak\Docs\".
        If xDest.EndsWith("\", StringComparison.Ordinal) Then
            xNewRoot = xDest & xFolderName & "\"
        Else
            xNewRoot = xDest & "\" & xFolderName & "\"
        End If


        cf.AppendStatus(vbCrLf & ">> 백업 시작 : " & xRoot & xFilename & " => " & xNewRoot)
        Dim xTimer As New Stopwatch()
        xTimer.Start()

        cf.pbFile.Value = 0
        Try
            cf.lblFile.Text = "백업 폴더 준비 중 : " & xNewRoot
            ' Errors of the four caught types are swallowed, and the engine then runs against the
            ' path anyway.
            If Not Directory.Exists(xNewRoot) Then
                Directory.CreateDirectory(xNewRoot)
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            ' 폴더 생성용이므로, 생성 실패시에는 어떤 설명 언급없이 넘어감. 판단은 사용자에게..
        End Try


        '엔진에는 단일파일이라도 디렉토리 경로로 전달한다.
        Await _engine.RunRootAsync(xRoot, xNewRoot,
                                   AppGlobals.ExceptFolder, AppGlobals.ExceptFile, Sub(msg) cf.AppendStatus(vbCrLf & msg),
                                   xFilename)

        cf.AppendStatus(vbCrLf & "백업 완료 " & (If(_cancelSign, "(작업 중지됨)", "")))
        cf.AppendStatus(vbCrLf & "작업시간 : " & CLng(xTimer.Elapsed.TotalSeconds).ToString & "초")
        ' The file count here comes from CopyCount, while the totals below use GetStats and
        ' FileCount.
        cf.AppendStatus(vbCrLf & "복사된 파일 수 : " & _engine.CopyCount.ToString & "개 (변경된 것만 복사됨)")
        Dim stats = _engine.GetStats()
        _sumCopiedFiles += stats.CopiedFiles
        _sumCopiedBytes += stats.CopiedBytes
        _sumCheckedFiles += _engine.FileCount
        _sumRoots += 1
        ' The Math.Max floor avoids dividing by zero. For example, 120 files and 524,288,000 bytes
        ' in 10 s show 12.0 files/s, 50.0 MB/s and 0.49 GB.
        Dim secs = Math.Max(0.001, xTimer.Elapsed.TotalSeconds)
        If stats.CopiedFiles > 0 Then
            cf.AppendStatus(vbCrLf & "평균 복사 속도 : " & (stats.CopiedFiles / secs).ToString("#,##0.0") & " 파일/초, " & (stats.CopiedBytes / secs / 1048576).ToString("#,##0.0") & " MB/초 (복사 " & (stats.CopiedBytes / 1073741824).ToString("#,##0.00") & "GB)")
        End If
        cf.AppendStatus(vbCrLf)
    End Function

    ' 모든 TreeNode 를 정방향(위→아래) 순서대로 열거한다.
    Private Shared Iterator Function AllTreeNodes(nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        ' The tree is walked in depth-first preorder, so children of A1 come before A2: A, A1,
        ' A1a, A2, B.
        For Each xNode As TreeNode In nodes
            Yield xNode
            For Each nodeChild In AllTreeNodes(xNode.Nodes)
                Yield nodeChild
            Next
        Next
    End Function

    ' 업데이트 수동/자동.
    ' manual: True 수동, False 자동
    Private Async Sub RunUpdate(manual As Boolean)
        ' Overlapping checks are dropped, and so are checks once a restart has begun.
        If _updateBusy OrElse _updateRestarting Then Exit Sub

        ' 백업을 멈추지 않기 위해 받아 둔 새 버전이 있으면 백업이 끝난 뒤 적용한다.
        If _pendingUpdate IsNot Nothing Then
            ' An update downloaded during a backup stops all further checks; a manual request only
            ' reports the waiting version.
            If manual Then Info($"새 버전 {_pendingUpdate.Version} 을 받아 두었습니다. 백업이 끝나면 적용합니다.")
            Exit Sub
        End If

        _updateBusy = True
        If manual Then UseWaitCursor = True
        Try
            Dim result As AutoUpdate.CheckResult
            Dim downloaded As Boolean
            If manual Then ShowUpdateNotice("업데이트 확인 중...", 0)
            Dim update As AutoUpdate.UpdateInfo = Nothing
            ' 확인과 파일 받기는 UI 스레드를 멈추지 않도록 스레드풀에서 실행한다.
            result = Await Task.Run(Function() AutoUpdate.CheckForUpdate(update))

            ' The form may have closed while the pool thread ran, so no UI is touched after that.
            If IsDisposed Then Exit Sub

            If result = AutoUpdate.CheckResult.Failed Then
                If manual Then ShowUpdateNotice(Nothing, 0)   ' 조용한 확인은 아무것도 띄우지 않았으므로 지금 안내(업데이트 완료 등)를 그대로 둔다.
                If manual Then Info("지금은 업데이트를 확인할 수 없습니다. 인터넷 연결을 확인한 뒤 나중에 다시 시도하십시오.")
                Exit Sub
            End If

            If result = AutoUpdate.CheckResult.NoUpdate OrElse update.NothingToDo Then
                If manual Then ShowUpdateNotice(Nothing, 0)
                If manual Then Info($"최신 버전입니다. (현재 버전 {AppGlobals.GetVersionString()})")
                Exit Sub
            End If

            ' This notice appears for automatic checks too, because a download is about to start.
            ShowUpdateNotice($"새 버전 {update.Version} 로 업데이트합니다... (바뀐 파일 {update.Needed.Count}개 받는 중)", 0)
            downloaded = Await Task.Run(Function() AutoUpdate.DownloadNeeded(update))

            If IsDisposed Then Exit Sub

            If Not downloaded Then
                ShowUpdateNotice(Nothing, 0)
                If manual Then Info("업데이트 파일을 받지 못했습니다. 나중에 다시 시도하십시오.")
                Exit Sub
            End If

            ' OnCopy is read after the download because a backup may have started meanwhile.
            If OnCopy Then
                ' 백업 도중에는 프로그램을 닫지 않는다. 적용은 백업이 끝난 뒤로 미룬다.
                _pendingUpdate = update
                ShowUpdateNotice($"새 버전 {update.Version} 을 받았습니다. 백업이 끝나면 업데이트합니다.", 0)
                Exit Sub
            End If

            ApplyAndRestart(update, manual)
        Catch ex As Exception When TypeOf ex IsNot OutOfMemoryException
            ' await 가 풀리는 지점이라 바깥으로 새면 창이 그대로 닫힌다. 여기서 기록하고 넘어간다.
            AutoUpdate.WriteLog("예상 못 한 오류: " & ex.ToString())
            If IsDisposed Then Exit Sub
            ShowUpdateNotice(Nothing, 0)
            If manual Then Info("지금은 업데이트를 할 수 없습니다. 나중에 다시 시도하십시오.")
        Finally
            ' The busy flag is always released, so the next automatic or manual check can run.
            _updateBusy = False
            If manual AndAlso Not IsDisposed Then UseWaitCursor = False
        End Try
    End Sub

End Class
