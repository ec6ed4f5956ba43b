Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' 자동 업데이트.
''' 업데이트 서버의 latest.txt 는 첫 줄에 최신 버전, 다음 줄부터 "sha256  파일이름" 을 둔다.
''' 프로그램 폴더의 파일과 확인 값이 다른 파일만 files/ 아래에서 Temp\update 로 받아 확인하고,
''' 바꿔 놓은 뒤 새 버전을 다시 시작한다. 바뀐 원래 파일은 새 버전이 시작할 때까지 "이름.old" 로 두었다가,
''' 새 버전이 시작하지 못하면 되돌린다. 단계마다 Log\업데이트기록.log 에 남긴다.
''' </summary>
Public Module AutoUpdate

    Public Enum CheckResult
        Failed
        NoUpdate
        NewVersion
    End Enum

    Public Class UpdateInfo
        Public Version As String
        ''' <summary>받을 파일: 프로그램 폴더 기준 이름 → sha256</summary>
        Public ReadOnly Needed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property NothingToDo As Boolean
            Get
                Return Needed.Count = 0
            End Get
        End Property
    End Class

    Private Const UpdatedArg As String = "--updated-to="
    Private Const WaitPidArg As String = "--wait-pid="
    Private Const OldSuffix As String = ".old"

    '업데이트 서버 주소. 설정 [UpdateInfo] UpdateUrl 로 바꿀 수 있다.
    Private Function ServerUrl() As String
        ' The configured address falls back to the admin address plus "update/" when the
        ' [UpdateInfo] UpdateUrl key is missing or null.
        Dim url As String = SettingsStore.GetConfig("UpdateInfo", "UpdateUrl", AppGlobals.AppAdminUrl & "update/")
        ' A trailing slash is added only when absent, so "latest.txt" and "files/..." join as
        ' paths; for example ".../upd" becomes ".../upd/latest.txt".
        Return If(url.EndsWith("/", StringComparison.Ordinal), url, url & "/")
    End Function

    Private Function UpdateFolder() As String
        ' Downloads are staged here, and Apply moves them out to the program folder;
        ' DownloadNeeded and CleanupLeftovers delete the whole folder.
        Return Path.Combine(AppPath, "Temp", "update")
    End Function

    Private Function StartedMarker(pid As Integer) As String
        ' The name carries the new process id, so MarkStarted (using its own id) and
        ' WaitForStarted (using p.Id) reach the same path without exchanging anything else.
        Return Path.Combine(AppPath, "Temp", "started." & pid.ToString(CultureInfo.InvariantCulture))
    End Function

    Private Function ArgValue(args As String(), name As String) As String
        ' The first argument with that ordinal prefix wins; the result is Nothing when no argument
        ' matches, and an empty string for a bare prefix.
        Dim arg As String = args.FirstOrDefault(Function(a) a.StartsWith(name, StringComparison.Ordinal))
        Return If(arg Is Nothing, Nothing, arg.Substring(name.Length))
    End Function

    Public Sub WriteLog(text As String)
        ' Only IO and access errors are swallowed, so a locked or read-only log never stops an
        ' update step.
        Try
            Dim dir As String = Path.Combine(AppPath, "Log")
            Directory.CreateDirectory(dir)
            File.AppendAllText(Path.Combine(dir, "업데이트기록.log"),
                               Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "  " & text & vbCrLf, Encoding.UTF8)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    Public Function CurrentVersion() As String
        Return GetType(AutoUpdate).Assembly.GetName().Version.ToString()
    End Function

    '업데이트로 다시 시작한 새 버전이면, 옛 버전이 알아볼 수 있게 시작 표시를 남긴다.
    Public Sub MarkStarted(args As String())
        ' Only a process launched by RestartApp carries the wait-pid argument, so an ordinary
        ' start writes no marker.
        If ArgValue(args, WaitPidArg) Is Nothing Then Return
        Try
            Dim marker As String = StartedMarker(Process.GetCurrentProcess().Id)
            Directory.CreateDirectory(Path.GetDirectoryName(marker))
            ' The content is not read back; WaitForStarted only checks that the file exists.
            File.WriteAllText(marker, CurrentVersion())
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    '옛 버전이 설정을 저장하고 끝날 때까지 기다린다.
    Public Sub WaitForPreviousInstance(args As String())
        Dim pid As Integer
        ' A missing or non-numeric argument makes TryParse fail, so this returns at once.
        If Not Integer.TryParse(ArgValue(args, WaitPidArg), pid) Then Return
        ' 내가 시작하지 않은 프로세스는 WaitForExit 로 기다릴 수 없는 곳(Mono)이 있어, 없어질 때까지 살펴본다.
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Try
            ' GetProcessById throws ArgumentException once the process is gone, which leaves the
            ' loop through the Catch; otherwise it polls every 200 ms for up to 30 seconds and
            ' returns without saying which case happened.
            While clock.ElapsedMilliseconds < 30000
                Process.GetProcessById(pid).Dispose()
                Threading.Thread.Sleep(200)
            End While
        Catch ex As ArgumentException
            ' 끝났다.
        End Try
    End Sub

    Public Function UpdatedVersionArg(args As String()) As String
        Return ArgValue(args, UpdatedArg)
    End Function

    '지난 업데이트가 남긴 것(바꾼 원래 파일, 받은 파일, 시작 표시)을 지운다.
    Public Sub CleanupLeftovers()
        Try
            ' The search covers the whole program folder tree, and the list is kept so the log can
            ' report the count; the first IO failure skips every remaining step.
            Dim olds As String() = Directory.GetFiles(AppPath, "*" & OldSuffix, SearchOption.AllDirectories)
            For Each f As String In olds
                File.Delete(f)
            Next
            If Directory.Exists(UpdateFolder()) Then Directory.Delete(UpdateFolder(), True)
            Dim temp As String = Path.Combine(AppPath, "Temp")
            If Directory.Exists(temp) Then
                For Each f As String In Directory.GetFiles(temp, "started.*")
                    File.Delete(f)
                Next
            End If
            If olds.Length > 0 Then WriteLog("지난 업데이트의 원래 파일 " & olds.Length & "개 정리")
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            WriteLog("정리 실패: " & ex.Message)
        End Try
    End Sub

    Private Function FileHash(filePath As String) As String
        ' A missing file gives an empty string instead of throwing, so callers can compare it with
        ' a listed hash.
        If Not File.Exists(filePath) Then Return String.Empty
        Using sha As SHA256 = SHA256.Create(), stream As FileStream = File.OpenRead(filePath)
            ' The result is lowercase hex with no dashes, the form sha256sum prints; for example
            ' bytes AB 01 give "ab01".
            Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' These exception types count as expected transfer or file failures, and any other exception
    ''' reaches the caller.
    ''' </summary>
    Private Function IsNetError(ex As Exception) As Boolean
        Return TypeOf ex Is WebException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
               TypeOf ex Is UriFormatException OrElse TypeOf ex Is NotSupportedException
    End Function

    '서버의 최신 버전과 파일 목록을 읽고, 프로그램 폴더와 다른 파일을 update.Needed 에 담는다.
    Public Function CheckForUpdate(ByRef update As UpdateInfo) As CheckResult
        ' The argument is cleared first, so callers see Nothing for both Failed and NoUpdate.
        update = Nothing
        Dim lines As String()
        Try
            Using wc As New WebClient()
                ' Lines are trimmed and blank ones dropped, so the version is the first non-blank
                ' line.
                lines = TextFileHelper.SplitLines(wc.DownloadString(ServerUrl() & "latest.txt")).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0).ToArray()
            End Using
        Catch ex As Exception When IsNetError(ex)
            WriteLog("확인 실패: " & ex.Message)
            Return CheckResult.Failed
        End Try
        Dim latest As Version = Nothing
        If lines.Length = 0 OrElse Not Version.TryParse(lines(0), latest) Then
            WriteLog("확인 실패: 서버의 버전 정보를 읽을 수 없음")
            Return CheckResult.Failed
        End If
        If latest <= Version.Parse(CurrentVersion()) Then
            WriteLog("최신 버전 " & CurrentVersion())
            Return CheckResult.NoUpdate
        End If
        ' The version is stored as the server wrote it; RestartApp passes this text on.
        update = New UpdateInfo With {.Version = lines(0)}
        For Each line As String In lines.Skip(1)
            ' sha256sum 의 줄: "확인값  이름" (이름 앞의 * 는 바이너리 표시)
            Dim sp As Integer = line.IndexOf(" "c)
            ' A line with no space is skipped without logging.
            If sp < 0 Then Continue For
            ' The name is everything after the first space, trimmed, with a leading * removed; for
            ' example "ab01  *bin/x.dll" gives name "bin/x.dll" and hash "ab01", and the name may
            ' include subfolders.
            Dim name As String = line.Substring(sp).Trim().TrimStart("*"c)
            Dim hash As String = line.Substring(0, sp)
            ' Only differing files are recorded; a name listed twice keeps the later hash.
            If Not EqualsText(FileHash(Path.Combine(AppPath, name)), hash) Then update.Needed(name) = hash
        Next
        WriteLog("새 버전 " & update.Version & " 확인: 바뀐 파일 " & update.Needed.Count & "개 (" & String.Join(", ", update.Needed.Keys) & ")")
        Return CheckResult.NewVersion
    End Function

    '바뀐 파일만 Temp\update 로 받고 확인 값을 맞춰 본다.
    Public Function DownloadNeeded(update As UpdateInfo) As Boolean
        Try
            ' Leftovers from an earlier attempt are removed, so only files fetched in this call
            ' can later be moved into place.
            If Directory.Exists(UpdateFolder()) Then Directory.Delete(UpdateFolder(), True)
            For Each item As KeyValuePair(Of String, String) In update.Needed
                Dim target As String = Path.Combine(UpdateFolder(), item.Key)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                Using wc As New WebClient()
                    ' Each path segment is escaped separately and the segments are joined with
                    ' "/", so either separator works; for example "sub\a b.dll" requests
                    ' "files/sub/a%20b.dll".
                    wc.DownloadFile(ServerUrl() & "files/" & String.Join("/", item.Key.Split("/"c, "\"c).Select(Function(s) Uri.EscapeDataString(s))), target)
                End Using
                ' Each file is checked right after it arrives, and the first mismatch returns
                ' False without applying anything.
                If Not EqualsText(FileHash(target), item.Value) Then
                    WriteLog("받기 실패: 확인 값이 다름 " & item.Key)
                    Return False
                End If
            Next
        Catch ex As Exception When IsNetError(ex)
            WriteLog("받기 실패: " & ex.Message)
            Return False
        End Try
        WriteLog("받기 완료: " & update.Needed.Count & "개")
        Return True
    End Function

    '받은 파일을 제자리에 놓는다. 원래 파일은 "이름.old" 로 남긴다. 실패하면 되돌린다.
    Public Function Apply(update As UpdateInfo) As Boolean
        Try
            ' DownloadNeeded must have succeeded first, because each name is moved out of the
            ' staging folder.
            For Each name As String In update.Needed.Keys
                Dim target As String = Path.Combine(AppPath, name)
                ' File.Move fails when the destination exists, so a stale .old copy is deleted
                ' before the current file is renamed.
                If File.Exists(target & OldSuffix) Then File.Delete(target & OldSuffix)
                If File.Exists(target) Then File.Move(target, target & OldSuffix)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Move(Path.Combine(UpdateFolder(), name), target)
            Next
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            WriteLog("적용 실패: " & ex.Message)
            ' Rollback visits every needed name, including ones this loop never reached, and
            ' handles each one by what it finds on disk.
            Rollback(update)
            Return False
        End Try
        WriteLog("적용 완료: " & update.Version)
        Return True
    End Function

    '새 실행 파일을 시작한다. 새 프로세스는 인자로 바뀐 버전과 기다릴 옛 프로세스를 안다.
    Public Function RestartApp(version As String) As Process
        Try
            ' The two arguments are joined by one space without quotes, and the new process finds
            ' them with ArgValue.
            Dim psi As New ProcessStartInfo(Application.ExecutablePath,
                                            UpdatedArg & version & " " & WaitPidArg & Process.GetCurrentProcess().Id.ToString(CultureInfo.InvariantCulture)) With {
                .UseShellExecute = False, .WorkingDirectory = AppPath}
            Dim p As Process = Process.Start(psi)
            WriteLog("새 버전 " & version & " 시작")
            Return p
        Catch ex As Exception When TypeOf ex Is Win32Exception OrElse TypeOf ex Is InvalidOperationException
            WriteLog("새 버전 시작 실패: " & ex.Message)
            Return Nothing
        End Try
    End Function

    '새 프로세스가 시작 표시를 남길 때까지 기다린다. 먼저 끝나거나 시간이 지나면 False.
    Public Function WaitForStarted(p As Process, milliseconds As Integer) As Boolean
        Dim marker As String = StartedMarker(p.Id)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do
            ' The marker is tested before HasExited, so a process that wrote its marker and then
            ' exited still counts as started.
            If File.Exists(marker) Then
                WriteLog("새 버전 시작 확인")
                Return True
            End If
            If p.HasExited Then Exit Do
            Threading.Thread.Sleep(100)
        Loop While clock.ElapsedMilliseconds < milliseconds
        WriteLog("새 버전이 시작하지 못함")
        Return False
    End Function

    '"이름.old" 로 남긴 원래 파일을 되돌리고, 업데이트로 새로 생긴 파일은 지운다.
    Public Sub Rollback(update As UpdateInfo)
        For Each item As KeyValuePair(Of String, String) In update.Needed
            Dim target As String = Path.Combine(AppPath, item.Key)
            ' Each file has its own Try, so one failure is logged and the rest are still restored.
            Try
                If File.Exists(target & OldSuffix) Then
                    If File.Exists(target) Then File.Delete(target)
                    File.Move(target & OldSuffix, target)
                ElseIf EqualsText(FileHash(target), item.Value) Then
                    File.Delete(target)
                End If
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                WriteLog("되돌리기 실패: " & item.Key & " " & ex.Message)
            End Try
        Next
        ' The running process reports its own assembly version here.
        WriteLog("원래 버전으로 되돌림: " & CurrentVersion())
    End Sub

End Module
