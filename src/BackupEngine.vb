Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Threading

Public NotInheritable Class BackupEngine
    Implements IDisposable

    Private Const NoBufferingThreshold As Long = 1073741824      '1GB: no buffering
    Private Const BigFileThreshold As Long = 8388608             '8MB: large file threshold
    Private Const MinRemainSpace As Long = 1048576               '1MB: remainder disc free
    Private Const MaxFolderDepth As Integer = 200                 '최대 폴더 깊이(루프/심링크 안전장치)
    Private _depthWarned As Integer
    Private _fileCount As Long
    Private _copyCount As Long
    Private _fileSize As Long
    Private _copySize As Long
    Private _totalFile As Long
    Private _currentFile As String = String.Empty
    Private _remainSpace As Long
    Private _walkStatus As String = String.Empty   'Walk/비교 페이즈 상태 문구
    Private _activeCopies As Integer               '지금 실제 복사 중인 워커 수(복사 시작/끝에서 증가/감소)
    Private _copyFile As String = String.Empty     '지금 복사 중인 파일
    Private _copyFileSize As Long                  '그 파일의 총 바이트
    Private _copyFileDone As Long                  '지금까지 복사된 바이트(CopyProgressRoutine이 갱신)
    Private _totalSize As Long
    Private _procFiles As Long
    Private _procBytes As Long
    Private _copiedFiles As Long
    Private _copiedBytes As Long
    '실행 세대: 백업을 시작할 때마다 증가.
    Private _runSerial As Integer
    'Walk 스레드와 여러 병렬 복사 워커 스레드가 함께 쓰므로 스레드 세이프 큐를 쓴다.
    Public ReadOnly FailList As New ConcurrentQueue(Of String)
    '남은 공간 계산을 위한 대상 드라이브 용량.
    Private _TotalSpace As Long

    ''' <summary>
    ''' Starts set, meaning not paused.
    ''' </summary>
    Private ReadOnly _pauseGate As New ManualResetEventSlim(True)  'True = 진행, False = 일시정지 대기
    Private ReadOnly _cts As New CancellationTokenSource()

    ''' CopyFileEx 취소 플래그(1이면 중단)
    Private _nativeCancel As Integer

    ''' 스캔 완료 보고 이벤트
    Public Event ScanCompleted(rootPath As String, folderCount As Long, fileCount As Long, fileSize As Long)      'FolderCount, FileCount, TotalSize
    ''' 대상 드라이브 용량 부족 알림 이벤트
    Public Event DiskSpaceLow()

    Private _exceptFolder As String = String.Empty
    Private _exceptFile As String = String.Empty

    ''' 대상 파일시스템(FAT16/32, exFAT)이 수정시각을 2초 단위로 저장하는 것을 감안해 비교한다.
    Private _fatTolerance As Boolean
    ''' 버퍼 없는 복사(COPY_FILE_NO_BUFFERING) 허용; 1GB 이상의 파일에만 쓴다.
    Private _allowNoBuffering As Boolean
    ''' 사용자가 지정한 단일 파일만 백업(빈 문자열=전체 폴더).
    Private _onlyFile As String = String.Empty

    ''' 크기만 같으면 수정시각을 비교하지 않고 같은 파일로 보는 확장자.
    Private Shared ReadOnly SkipCompareExtensions As New HashSet(Of String)(
        {".exe", ".dll", ".gif", ".jpg", ".zip", ".avi", ".mkv", ".mdb", ".bmp", ".pdf", ".mp4"},
        StringComparer.OrdinalIgnoreCase)

    ''' 대상 폴더를 새로 만들었을 때 쓰는 빈 사전.
    Private Shared ReadOnly EmptyDest As New Dictionary(Of String, DestEntry)(StringComparer.OrdinalIgnoreCase)

    ''' 복사할 파일 1건(원본/대상/크기).
    Private Structure CopyJob
        Public Source As String
        Public Dest As String
        Public Size As Long
    End Structure

    ''' 대상 폴더의 항목 1건 정보(사이즈/수정시각). Walk 1회당 1번 열거해 사전화한다.
    Private Structure DestEntry
        Public Length As Long
        Public LastWriteUtc As Long
    End Structure

    ''' 스캔+복사 파이프라인의 두 큐 묶음.
    Private NotInheritable Class CopyQueues
        Public Small As BlockingCollection(Of CopyJob)
        Public Big As BlockingCollection(Of CopyJob)
    End Class

    ''' 대용량 파일을 CopyFileEx가 복사하며 진행률 콜백을 울릴 때마다 누적 진행 바이트를 통계에 반영합니다.
    Private NotInheritable Class ProgressTracker
        ''' <summary>
        ''' One tracker is made per large-file copy, so Reported starts at 0 for each job.
        ''' </summary>
        Private ReadOnly _owner As BackupEngine
        Public Reported As Long

        Public Sub New(owner As BackupEngine)
            _owner = owner
        End Sub

        Public Function OnProgress(totalFileSize As Long, totalBytesTransferred As Long, streamSize As Long,
                                   streamBytesTransferred As Long, dwStreamNumber As UInteger,
                                   dwCallbackReason As UInteger, hSourceFile As IntPtr,
                                   hDestinationFile As IntPtr, lpData As IntPtr) As UInteger
            ' Clamping to the file size keeps Reported from ever exceeding the job size, and only
            ' positive steps are added, so repeated or shrinking callbacks add nothing. Example:
            ' for a 10MB file, callbacks at 4MB and then 10MB add 4MB and then 6MB.
            Dim delta As Long = Math.Min(totalBytesTransferred, totalFileSize) - Reported
            If delta > 0 Then
                Reported += delta
                Interlocked.Exchange(_owner._copyFileDone, Reported)
                Interlocked.Add(_owner._procBytes, delta)
                Interlocked.Add(_owner._copiedBytes, delta)
            End If
            Return 0UI      'PROGRESS_CONTINUE
        End Function
    End Class

    Public ReadOnly Property FileCount As Long
        Get
            Return Interlocked.Read(_fileCount)
        End Get
    End Property

    Public ReadOnly Property CopyCount As Long
        Get
            Return Interlocked.Read(_copyCount)
        End Get
    End Property

    Public ReadOnly Property TotalFile As Long
        Get
            Return Interlocked.Read(_totalFile)
        End Get
    End Property

    Public ReadOnly Property CurrentFile As String
        Get
            Return Volatile.Read(_currentFile)
        End Get
    End Property

    ''' <summary>지금 엔진이 뭘 하는지 한 줄로. 복사 중이면 파일과 총용량+진행률, 아니면 스캔/비교 페이즈 상태문구.</summary>
    Public ReadOnly Property Activity As String
        Get
            If Volatile.Read(_activeCopies) > 0 Then
                Dim f As String = Volatile.Read(_copyFile)
                Dim total As Long = Interlocked.Read(_copyFileSize)
                If total >= BigFileThreshold Then
                    ' Max(1, total) guards the division. Example: 300MB done of 1.2GB shows 25%.
                    Dim pct As Integer = CInt(Math.Min(100, Interlocked.Read(_copyFileDone) * 100 / Math.Max(1L, total)))
                    Return $"복사 중 : {f}  ({FormatSize(total)} 중 {pct}%)"
                End If
                Return "복사 중 : " & f
            End If
            Return Volatile.Read(_walkStatus)
        End Get
    End Property

    Private Sub SetStatus(text As String)
        Volatile.Write(_walkStatus, text)
    End Sub

    Private Shared Function FormatSize(bytes As Long) As String
        ' The 1GB constant is reused as the unit boundary. Example: 1.5GB shows "1.5GB", and 900MB
        ' shows "900MB".
        If bytes >= NoBufferingThreshold Then Return (bytes / 1024 ^ 3).ToString("0.0") & "GB"
        Return (bytes / 1024 ^ 2).ToString("0") & "MB"
    End Function

    Public Structure Stats
        Public RunSerial As Integer
        Public ProcessedFiles As Long
        Public ProcessedBytes As Long
        Public CopiedFiles As Long
        Public CopiedBytes As Long
        Public TotalFiles As Long
        Public TotalBytes As Long
    End Structure

    ''' <summary>진행률 텍스트가 실수로 뒤섞이지 않게, 처리된 정보를 한 번에 공급합니다.</summary>
    Public Function GetStats() As Stats
        Return New Stats With {
            .RunSerial = Volatile.Read(_runSerial),
            .ProcessedFiles = Interlocked.Read(_procFiles),
            .ProcessedBytes = Interlocked.Read(_procBytes),
            .CopiedFiles = Interlocked.Read(_copiedFiles),
            .CopiedBytes = Interlocked.Read(_copiedBytes),
            .TotalFiles = Interlocked.Read(_totalFile),
            .TotalBytes = Interlocked.Read(_totalSize)
        }
    End Function

    ' 대상 드라이브의 전체 용량(0이면 남은 공간 확인을 건너뜀)
    Public Property TotalSpace() As Long
        Get
            Return _TotalSpace
        End Get
        Set(value As Long)
            _TotalSpace = value
        End Set
    End Property

    Public ReadOnly Property CancelSign As Boolean
        Get
            Return _cts.IsCancellationRequested
        End Get
    End Property

    ' 일시정지 상태를 켜고 끈다.
    Public Property PauseSign As Boolean
        Get
            Return Not _pauseGate.IsSet
        End Get
        Set(value As Boolean)
            If value Then
                _pauseGate.Reset()
            Else
                _pauseGate.Set()
            End If
        End Set
    End Property

    ' 진행 중인 작업을 모두 중지한다.
    Public Sub Cancel()
        ' The CancellationTokenSource is never replaced, so once Cancel runs, any later
        ' RunRootAsync on this instance starts with an already cancelled token.
        If _cts.IsCancellationRequested Then Return
        ' CopyFileEx reads this flag by reference, so copies already in progress stop as well. It
        ' is set before the token is cancelled, and the gate is opened so paused loops can see the
        ' cancellation.
        Volatile.Write(_nativeCancel, 1)
        _cts.Cancel()
        _pauseGate.Set()            '일시정지 중인 워커를 깨운다
    End Sub

    Public Sub InitRemainSpace()
        Interlocked.Exchange(_remainSpace, TotalSpace)
    End Sub

    ''' <summary>
    ''' 원본을 대상으로 백업한다. 전체 스캔, 변경 파일 찾기(Walk), 복사 워커를 함께 돌린다.
    ''' </summary>
    Public Async Function RunRootAsync(sourceRoot As String, destRoot As String, exceptFolder As String, exceptFile As String,
                                       strategyInfo As Action(Of String), Optional onlyFile As String = Nothing) As Task
        _exceptFolder = exceptFolder
        _exceptFile = exceptFile
        ' Nothing becomes an empty string, which means the whole tree.
        _onlyFile = If(onlyFile, String.Empty)
        Interlocked.Exchange(_fileCount, 0L)
        Interlocked.Exchange(_copyCount, 0L)
        Interlocked.Exchange(_fileSize, 0L)
        Interlocked.Exchange(_copySize, 0L)
        Interlocked.Exchange(_totalFile, 0L)
        Interlocked.Exchange(_totalSize, 0L)
        Interlocked.Exchange(_procFiles, 0L)
        Interlocked.Exchange(_procBytes, 0L)
        Interlocked.Exchange(_copiedFiles, 0L)
        Interlocked.Exchange(_copiedBytes, 0L)
        ' The serial is raised after the counters are reset, so a reader that sees the new serial
        ' also sees fresh counters.
        Interlocked.Increment(_runSerial)
        SetStatus("복사 준비 중 (드라이브 종류 확인)...")
        Dim token As CancellationToken = _cts.Token

        Dim smallWorkerCount As Integer
        Dim bigWorkerCount As Integer
        Dim strategy As String = Nothing
        _allowNoBuffering = DriveProbe.DecideWorkers(sourceRoot, destRoot, smallWorkerCount, bigWorkerCount, strategy)
        Dim fileSystemName As String = DriveProbe.GetFileSystemName(destRoot)
        ' The "FAT" prefix covers FAT, FAT16 and FAT32 names.
        _fatTolerance = fileSystemName.StartsWith("FAT", StringComparison.OrdinalIgnoreCase) OrElse
                        fileSystemName.Equals("exFAT", StringComparison.OrdinalIgnoreCase)
        If strategyInfo IsNot Nothing Then
            strategyInfo(strategy & If(fileSystemName.Length > 0, ", 대상 파일시스템 " & fileSystemName, ""))
        End If

        '전체 파일 수/용량 스캔은 따로 돌린다.
        Dim scanTask As Task = Task.Run(Sub() Scan(sourceRoot, token), token)

        ' Both queues are bounded, so Walk blocks on Add when workers fall behind. Each queue
        ' needs at least one worker, or Walk blocks for good once that queue fills.
        Dim smallQueue As New BlockingCollection(Of CopyJob)(4096)
        Dim bigQueue As New BlockingCollection(Of CopyJob)(64)
        Dim queues As New CopyQueues With {.Small = smallQueue, .Big = bigQueue}

        Dim workers(smallWorkerCount + bigWorkerCount - 1) As Task
        For i As Integer = 0 To smallWorkerCount - 1
            ' LongRunning gives each worker its own thread, because a worker blocks inside
            ' CopyFileEx for the whole copy.
            workers(i) = Task.Factory.StartNew(Sub() CopyWorker(smallQueue, token), token,
                                               TaskCreationOptions.LongRunning, TaskScheduler.Default)
        Next
        For i As Integer = 0 To bigWorkerCount - 1
            workers(smallWorkerCount + i) = Task.Factory.StartNew(Sub() CopyWorker(bigQueue, token), token,
                                                                  TaskCreationOptions.LongRunning, TaskScheduler.Default)
        Next

        Dim walkTask As Task = Task.Run(
            Sub()
                Try
                    ' The root starts at depth 0 with destIsNew False, so the existing backup root
                    ' is always compared rather than assumed empty.
                    Walk(sourceRoot, destRoot, sourceRoot, False, queues, token, 0)
                Catch ex As OperationCanceledException
                Catch ex As Exception
                    FailList.Enqueue("[오류] " & ex.Message)
                Finally
                    ' Completing both queues even after an error or cancel ends the workers'
                    ' consuming loops. Without it, WhenAll below would never finish.
                    smallQueue.CompleteAdding()
                    bigQueue.CompleteAdding()
                End Try
            End Sub)

        Try
            Await walkTask.ConfigureAwait(False)
        Catch ex As OperationCanceledException
        End Try
        SetStatus(If(token.IsCancellationRequested, "중지하는 중 (복사 중인 파일 마무리)...", "남은 파일 복사 중..."))

        Try
            Await Task.WhenAll(workers).ConfigureAwait(False)
        Catch ex As OperationCanceledException
        End Try
        ' The scan walks the whole tree on its own, so it can still be running after every copy
        ' has finished.
        If Not scanTask.IsCompleted Then
            SetStatus("전체 파일 수 세는 중 (마무리)...")
        End If

        Try
            Await scanTask.ConfigureAwait(False)
        Catch ex As OperationCanceledException
        End Try
        SetStatus(String.Empty)
        ' The queues are disposed only after Walk and every worker have stopped using them.
        smallQueue.Dispose()
        bigQueue.Dispose()
    End Function

    ''' <summary>
    ''' 폴더를 재귀로 돌며 새로 생겼거나 바뀐 파일을 찾아 복사 큐에 넣는다.
    ''' 파일 크기에 따라 소용량/대용량 큐로 나눈다.
    ''' </summary>
    ''' <param name="sourceRoot">복사 원본 루트</param>
    ''' <param name="destRoot">복사 대상 루트</param>
    ''' <param name="cPath">지금 순회 중인 소스 폴더의 절대경로(\로 끝남)</param>
    ''' <param name="token">취소 신호 토큰</param>
    Private Sub Walk(sourceRoot As String, destRoot As String, cPath As String, destIsNew As Boolean,
                     queues As CopyQueues, token As CancellationToken, Optional depth As Integer = 0)
        If token.IsCancellationRequested Then
            Return
        End If

        ' cPath must begin with sourceRoot and end with "\", and destRoot must end with "\" too.
        ' Example: sourceRoot "D:\Data\" and cPath "D:\Data\A\B\" give "A\B\", which becomes
        ' destRoot & "A\B\".
        Dim sourceRelativePath As String = cPath.Substring(sourceRoot.Length)
        Dim destAbsPath As String = destRoot & sourceRelativePath

        '대상 폴더를 새로 만들었으면 대상 열거·비교를 아예 건너뜀.
        '빈 사전을 준비해 두면 바로 복사로 진행한다.
        Dim destFiles As Dictionary(Of String, DestEntry) = If(destIsNew, EmptyDest, Nothing)

        For Each fsi As FileSystemInfo In SafeEnumerate(cPath)
            If token.IsCancellationRequested Then
                Return
            End If
            If Not _pauseGate.IsSet() Then      '일시정지 중이면 대기
                _pauseGate.Wait(token)
            End If

            Dim sourceName As String = fsi.Name
            Dim isDir As Boolean = (fsi.Attributes And FileAttributes.Directory) = FileAttributes.Directory
            '지정된 단일 파일이 있으면, 그 파일이 아닌 항목(폴더 포함)은 건너뜀.
            If _onlyFile.Length > 0 AndAlso
                    (isDir OrElse Not sourceName.Equals(_onlyFile, StringComparison.OrdinalIgnoreCase)) Then
                Continue For
            End If
            If isDir Then
                Dim sourceFolder As String = cPath & sourceName
                If depth >= MaxFolderDepth Then
                    '너무 깊은 폴더는 한 번만 알리고 하위로 내려가지 않는다.
                    If Interlocked.Exchange(_depthWarned, 1) = 0 Then
                        FailList.Enqueue("[건너뜀] 폴더가 너무 깊어 더 들어가지 않음 : " & sourceFolder)
                    End If
                    Continue For
                End If
                If ExceptRules.IsInExceptList(sourceFolder, _exceptFolder) Then
                    Continue For
                End If
                Dim destFolder As String = destAbsPath & sourceName
                Dim destIsNewInside As Boolean = False
                Try
                    If NativeMethods.CreateDirectory(ToLongPath(destFolder), IntPtr.Zero) Then
                        destIsNewInside = True      '새로 만들었으면 하위도 빈 대상임이 확실하다.
                    ElseIf Marshal.GetLastWin32Error() <> 183 Then  '이미 존재는 정상, 그 외 실패면 다시 시도해 본다.
                        Directory.CreateDirectory(destFolder)
                        destIsNewInside = True
                    End If
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                                           TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
                    '대상에 만들 수 없는 폴더면 조용히 건너뜀(하위 파일 복사에서 실패가 보고됨).
                End Try
                ' Recursion continues even if the folder could not be made. destIsNewInside stays
                ' False, so the missing target just loads as an empty listing.
                Walk(sourceRoot, destRoot, sourceFolder & "\", destIsNewInside, queues, token, depth + 1)
            Else    '새로 생겼거나 바뀐 파일이면 복사 대상
                Dim sourceFileInfo As FileInfo = CType(fsi, FileInfo)
                Dim sourceFilePath As String = cPath & sourceName
                Volatile.Write(_currentFile, sourceFilePath)            'UI에서 읽어 표시
                SetStatus("변경된 파일 찾는 중 : " & sourceFilePath)
                Interlocked.Increment(_fileCount)
                Dim sourceLength As Long = sourceFileInfo.Length
                If ExceptRules.IsInExceptList(sourceName, _exceptFile) Then    '복사 예외에 포함되어 있는지 확인
                    ' Excluded files go only into _fileSize, matching Scan, which leaves them out
                    ' of the file and byte totals.
                    GoTo NoCopy                                                 '예외 파일은 전체 사이즈에만 더한다.
                End If
                '대상 폴더가 아직 캐시되지 않았으면 이 폴더에서 딱 한 번 열거해 온다.
                If destFiles Is Nothing Then
                    SetStatus("백업 폴더와 비교 중 : " & destAbsPath)
                    destFiles = LoadDestEntries(destAbsPath)
                End If
                ' Unchanged files still count as processed, so processed totals can reach Scan's
                ' totals.
                If IsSameFile(sourceName, sourceFileInfo, destFiles) Then   '사이즈/수정시각 사전 대조
                    '크기도 시간도 같으면 건너뜀. 진행률이 맞도록 처리된 파일 수와 용량에는 더한다.
                    Interlocked.Increment(_procFiles)                     '처리된 파일 수에 누적
                    Interlocked.Add(_procBytes, sourceLength)             '처리된 총 사이즈에 누적
                    GoTo NoCopy
                End If

                Interlocked.Increment(_copyCount)                   '전체 업데이트 대상 파일 수
                Interlocked.Add(_copySize, sourceLength)            '전체 대상 파일 총 용량
                If TotalSpace <> 0 Then         '드라이브 정보에서 저장공간 용량을 얻지 못했으면 확인 건너뜀
                    '남은 공간에서 복사할 크기만큼 뺀다(여러 스레드가 함께 쓰므로 Interlocked).
                    If Interlocked.Add(_remainSpace, -sourceLength) < MinRemainSpace Then      '계산상 1MB보다 낮으면 중지
                        Cancel()
                        RaiseEvent DiskSpaceLow()               'UI에 알림
                        ' This leaves only the current folder level. Parent Walk calls stop at
                        ' their next cancellation check.
                        Return          '즉시 중단한다.
                    End If
                End If
                Try
                    Dim job As CopyJob
                    job.Source = sourceFilePath
                    job.Dest = destAbsPath & sourceName
                    job.Size = sourceLength
                    ' A file of exactly 8MB goes to the big queue. CopyOne uses the same threshold
                    ' to decide whether to track progress.
                    If sourceLength >= BigFileThreshold Then                         '8MB 이상은 대용량 큐
                        queues.Big.Add(job, token)
                    Else                                                            '8MB 미만은 소용량 큐
                        queues.Small.Add(job, token)
                    End If
                Catch ex As OperationCanceledException
                    Return  '취소되면 종료
                End Try

NoCopy:
                Interlocked.Add(_fileSize, sourceLength)                                '전체 사이즈 누적(총용량산정)
            End If
        Next

    End Sub

    Private Shared Function IsIoError(ex As Exception) As Boolean
        Return TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
               TypeOf ex Is SecurityException OrElse TypeOf ex Is ArgumentException OrElse
               TypeOf ex Is NotSupportedException
    End Function

    ''' <summary>
    ''' 폴더의 직속 항목을 열거한다. 열거 중 IO 오류가 나면 거기서 조용히 끝낸다.
    ''' </summary>
    Friend Shared Iterator Function SafeEnumerate(dirPath As String) As IEnumerable(Of FileSystemInfo)
        Dim entries As IEnumerator(Of FileSystemInfo) = Nothing
        Try
            ' Enumeration is lazy, so errors can also come from MoveNext below. Either way the
            ' listing ends early with whatever was read.
            entries = New DirectoryInfo(dirPath).EnumerateFileSystemInfos("*", SearchOption.TopDirectoryOnly).GetEnumerator()
        Catch ex As Exception When IsIoError(ex)
            Return
        End Try
        Using entries
            Do
                Dim item As FileSystemInfo
                Try
                    If Not entries.MoveNext() Then Exit Do
                    item = entries.Current
                Catch ex As Exception When IsIoError(ex)
                    Exit Do
                End Try
                Yield item
            Loop
        End Using
    End Function

    ''' <summary>
    ''' 대상 폴더의 직속 파일 목록을 한 번에 사전에 담아 온다.
    ''' </summary>
    ''' <remarks>
    ''' 하위 폴더는 제외하고 파일만 담는다.
    ''' </remarks>
    Private Shared Function LoadDestEntries(destDir As String) As Dictionary(Of String, DestEntry)
        Dim result As New Dictionary(Of String, DestEntry)(StringComparer.OrdinalIgnoreCase)
        Try
            ' A missing or unreadable target yields an empty dictionary, so every file in that
            ' folder is copied.
            If Not Directory.Exists(destDir) Then Return result
        Catch ex As Exception When IsIoError(ex)
            Return result
        End Try
        For Each fsi As FileSystemInfo In SafeEnumerate(destDir)
            If (fsi.Attributes And FileAttributes.Directory) <> 0 Then Continue For
            Dim fi As FileInfo = CType(fsi, FileInfo)
            Try
                ' Assigning by index rather than Add means names that differ only by case
                ' overwrite each other instead of throwing.
                result(fi.Name) = New DestEntry With {.Length = fi.Length, .LastWriteUtc = fi.LastWriteTimeUtc.Ticks}
            Catch ex As Exception When IsIoError(ex)
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' 사전에 모아 온 대상 정보로 같은 파일인지 판정한다.
    ''' 1. 디스크에서 읽지 않아 빠르고, 2. 읽다 실패할 소지가 없다.
    ''' </summary>
    ''' <remarks>
    ''' 사이즈와 수정시각이 같다면 해당 파일은 복사를 건너뛰게 된다.
    ''' </remarks>
    Private Function IsSameFile(name As String, src As FileInfo, destFiles As Dictionary(Of String, DestEntry)) As Boolean
        Dim dest As DestEntry
        If Not destFiles.TryGetValue(name, dest) Then Return False
        If dest.Length <> src.Length Then Return False
        ' Only the last four characters are checked, so only three-letter extensions can match.
        ' Example: "a.JPG" matches, "a.jpeg" does not.
        If name.Length >= 4 AndAlso SkipCompareExtensions.Contains(name.Substring(name.Length - 4)) Then Return True   '이 확장자는 크기만 비교
        Dim srcTicks As Long = src.LastWriteTimeUtc.Ticks
        If _fatTolerance Then
            ' Ticks are 100ns, so 20,000,000 ticks is 2 seconds. Example: a 1.5 second difference
            ' counts as the same file.
            Return Math.Abs(srcTicks - dest.LastWriteUtc) <= 20000000   'FAT/exFAT: 2초 오차 허용
        Else
            ' Integer division truncates to whole milliseconds. Example: times ending .0004 and
            ' .0009 seconds match, but .0009 and .0011 do not, though they are closer.
            Return srcTicks \ 10000 = dest.LastWriteUtc \ 10000         '그 외는 1ms 단위로 비교
        End If
    End Function


    Private Sub Scan(root As String, token As CancellationToken)
        Dim folderCount As Long = 0
        Dim fileCount As Long = 0
        Dim totalSize As Long = 0
        ' An explicit stack avoids deep recursion. The depth travels with each path so the limit
        ' matches Walk's MaxFolderDepth.
        Dim pathStack As New Stack(Of KeyValuePair(Of String, Integer))     '(폴더경로, 깊이)
        pathStack.Push(New KeyValuePair(Of String, Integer)(root, 0))

        While pathStack.Count > 0
            If token.IsCancellationRequested Then
                Return
            End If

            Dim current As KeyValuePair(Of String, Integer) = pathStack.Pop()      '삭제 + 전달
            Dim currentPath As String = current.Key

            For Each fsi As FileSystemInfo In SafeEnumerate(currentPath)
                Dim sourceName As String = fsi.Name
                Dim fullPath As String = currentPath & sourceName

                '지정된 단일 파일이 있으면 그 파일 하나만 사이즈(스캔)
                If _onlyFile.Length > 0 AndAlso ((fsi.Attributes And FileAttributes.Directory) = FileAttributes.Directory OrElse
                        Not sourceName.Equals(_onlyFile, StringComparison.OrdinalIgnoreCase)) Then
                    Continue For
                End If

                If (fsi.Attributes And FileAttributes.Directory) = FileAttributes.Directory Then
                    ' Pushing only below depth 200 matches Walk, which refuses to descend once
                    ' depth reaches 200.
                    If current.Value < MaxFolderDepth AndAlso
                            Not ExceptRules.IsInExceptList(fullPath, _exceptFolder) Then    'except 폴더가 아니면
                        folderCount += 1
                        pathStack.Push(New KeyValuePair(Of String, Integer)(fullPath & "\", current.Value + 1))
                    End If
                Else
                    If Not ExceptRules.IsInExceptList(sourceName, _exceptFile) Then     'except 리스트에 없는 항목이면
                        fileCount += 1
                        totalSize += CType(fsi, FileInfo).Length
                    End If
                End If
            Next
        End While

        ' Totals are published only at the end, so TotalFiles and TotalBytes read 0 until then. A
        ' cancelled scan returns earlier and publishes nothing.
        Interlocked.Exchange(_totalSize, totalSize)                             '전체 사이즈
        Interlocked.Exchange(_totalFile, fileCount)                             '전체 대상파일
        ' This is raised on a background thread, so handlers must marshal to the UI themselves.
        RaiseEvent ScanCompleted(root, folderCount, fileCount, totalSize)       'ScanCompleted(화면 처리)
    End Sub

    ''' <summary>
    ''' 큐 기준으로 실제 복사를 수행한다. 워커가 함께 소비한다.
    ''' </summary>
    ''' <remarks>
    ''' CopyFileEx로 복사하고, 처리/복사된 파일 수와 바이트를 통계에 반영한다.
    ''' </remarks>
    Private Sub CopyWorker(queue As BlockingCollection(Of CopyJob), token As CancellationToken)
        Try
            ' On cancel, the consuming enumerable throws OperationCanceledException, caught below,
            ' and any jobs still queued are dropped.
            For Each job As CopyJob In queue.GetConsumingEnumerable(token)
                If Not _pauseGate.IsSet Then _pauseGate.Wait(token)
                ' Cancellation can happen during the pause, so it is checked again before copying.
                If token.IsCancellationRequested Then Exit For

                '지금 복사 중인 파일을 알린다.
                'reported: 진행 콜백이 이미 통계에 더한 바이트(완료 시 나머지만 정산)
                Dim reported As Long = 0
                ' These fields are shared by all workers, so Activity shows whichever worker wrote
                ' last.
                Interlocked.Increment(_activeCopies)
                Volatile.Write(_copyFile, job.Source)
                Interlocked.Exchange(_copyFileSize, job.Size)
                Interlocked.Exchange(_copyFileDone, 0L)
                Dim ok As Boolean
                Try
                    ok = CopyOne(job, reported)
                Finally
                    Interlocked.Decrement(_activeCopies)
                End Try
                ' The callback has already added `reported` bytes, so only the remainder is added
                ' here and each job counts its full size exactly once. Example: for a 20MB job
                ' with 12MB reported, 8MB is added.
                Interlocked.Add(_procBytes, (job.Size - reported))
                Interlocked.Increment(_procFiles)
                If ok Then
                    Interlocked.Add(_copiedBytes, (job.Size - reported))
                    Interlocked.Increment(_copiedFiles)
                Else
                    ' A failed copy still counts fully in processed bytes so progress can reach
                    ' the scanned total, but the copied bytes that the callback already added are
                    ' taken back.
                    Interlocked.Add(_copiedBytes, -reported)           '실패하면 콜백이 더해 둔 복사 바이트를 되돌린다.
                    If Not token.IsCancellationRequested Then
                        FailList.Enqueue(job.Source)     '취소로 생긴 실패는 목록에 넣지 않는다.
                    End If
                End If

            Next
        Catch ex As OperationCanceledException
            '취소 신호로 끝난 것은 정상처리와 동일하다.
        End Try
    End Sub

    ''' <param name="reported">진행 콜백이 통계에 이미 더한 바이트 수</param>
    Private Function CopyOne(job As CopyJob, ByRef reported As Long) As Boolean
        ' Unbuffered copy is used only when DriveProbe allowed it and the file is 1GB or larger.
        Dim flags As UInteger = If(_allowNoBuffering AndAlso job.Size >= NoBufferingThreshold,
                                   &H1000UI, 0UI)      'COPY_FILE_NO_BUFFERING
        Dim ok As Boolean
        If job.Size < BigFileThreshold Then
            ' Small files get no progress callback, so `reported` stays 0 and CopyWorker settles
            ' the whole size after the copy.
            ok = NativeMethods.CopyFileEx(ToLongPath(job.Source), ToLongPath(job.Dest), Nothing, IntPtr.Zero, _nativeCancel, flags)
        Else
            Dim tracker As New ProgressTracker(Me)
            Dim routine As New NativeMethods.CopyProgressRoutine(AddressOf tracker.OnProgress)
            ok = NativeMethods.CopyFileEx(ToLongPath(job.Source), ToLongPath(job.Dest), routine, IntPtr.Zero, _nativeCancel, flags)
            ' The native copy holds only a function pointer to the delegate, so the delegate must
            ' stay reachable until CopyFileEx returns.
            GC.KeepAlive(routine)
            reported = tracker.Reported
        End If
        Return ok
    End Function

    ''' <summary>
    ''' 248자 이상인 경로에 길이 접두사(\\?\)를 붙인다.
    ''' </summary>
    ''' <remarks>
    ''' CreateDirectory / CopyFileEx에 긴 경로를 넘기기 위해 쓴다. UNC 경로는 \\?\UNC\ 형식으로 바꾼다.
    ''' </remarks>
    Private Shared Function ToLongPath(p As String) As String
        ' Paths already carrying the prefix are returned unchanged. Example: a long
        ' "\\srv\share\..." becomes "\\?\UNC\srv\share\...".
        If p.Length < 248 OrElse p.StartsWith("\\?\", StringComparison.Ordinal) Then Return p
        If p.StartsWith("\\", StringComparison.Ordinal) Then Return "\\?\UNC\" & p.Substring(2)
        Return "\\?\" & p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _cts.Dispose()
        _pauseGate.Dispose()
    End Sub
End Class
