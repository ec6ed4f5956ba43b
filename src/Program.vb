Imports System.Globalization
Imports System.Text
Imports System.Threading

Public Module Program
    '자동 업데이트 후 새 실행 파일을 띄우면서 넘기는 "현재 버전" 인자.
    Public UpdatedToVersion As String

    '예상하지 못한 문제 안내가 연달아 여러 창으로 뜨지 않게 막는 표시.
    Private _reporting As Integer

    '마지막으로 오류를 남긴 로그 파일 경로.
    'Nothing이면 아직 없음 — ErrorLogPathForUser()가 기본 경로를 쓴다.
    Private _lastErrorLog As String

    '---------------------------------------------------
    '프로그램이 켜지자마자 "시작했다"를 로그에 한 줄 남긴다.
    '사용자 PC에 이 기록이 없으면, 프로세스가 Main()에 들어가기 전에 죽었다는 뜻이므로
    '이 파일은 "왜 조용히 죽었는지"를 판단하는 증거가 된다.
    'stage에는 단계를 "종료: 시작 중 오류" 같은 식으로 적는다.
    '---------------------------------------------------
    Public Sub StartLog(stage As String)
        Dim ver As String = "?"
        Try
            ver = GetType(Program).Assembly.GetName().Version.ToString()
        Catch
        End Try
        ' Invariant culture keeps the timestamp format the same on every system locale.
        Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) &
                             "  " & ver & "  pid " & Process.GetCurrentProcess().Id.ToString(CultureInfo.InvariantCulture) &
                             "  " & stage & vbCrLf
        '기본은 %LOCALAPPDATA%. 막히면 임시 폴더로 우회한다.
        For Each root As String In {Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), IO.Path.GetTempPath()}
            Try
                If String.IsNullOrEmpty(root) Then Continue For
                Dim dir As String = IO.Path.Combine(root, "oopsbackup\Log")
                IO.Directory.CreateDirectory(dir)
                Dim f As String = IO.Path.Combine(dir, "시작기록.log")
                '파일이 계속 커지지 않도록, 약 256KB를 넘으면 처음부터 다시 시작한다.
                '사건 직후의 기록만 보면 되므로 오래된 기록은 버려도 된다.
                Dim fi As New IO.FileInfo(f)
                ' Deleting before the append means an oversized log restarts with just this line.
                If fi.Exists AndAlso fi.Length > 256 * 1024 Then IO.File.Delete(f)
                IO.File.AppendAllText(f, line, Encoding.UTF8)
                ' Stops at the first folder that accepts the line; the temp folder is used only
                ' when LocalApplicationData fails.
                Return
            Catch
            End Try
        Next
    End Sub

    <STAThread>
    Public Sub Main()
        StartLog("시작")
        Try
            MainCore()
        Catch ex As Exception
            StartLog("종료: 시작 중 오류 " & ex.GetType().Name & ": " & ex.Message)
            ' Rethrows with the original stack, so a failure escaping MainCore still ends the
            ' process as unhandled, after the start log has its line.
            Throw
        End Try
    End Sub

    Private Sub MainCore()
        '미처 못 잡은 예외(비동기·스레드 등)는 여기서 모두 받아서 오류 로그를 남기고 사용자에게 짧게 알려 준다.
        '안내는 보편적인 표현으로 한다.
        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(s, e)
                ' ExceptionObject need not be an Exception. TryCast then gives Nothing:
                ' WriteErrorLog skips it and the notice shows the unknown-error text.
                StartLog("종료: 처리되지 않은 오류 " & If(e.ExceptionObject Is Nothing, "", e.ExceptionObject.GetType().Name))
                ReportUnexpected(TryCast(e.ExceptionObject, Exception), False)
            End Sub
        Try
            '화면에서 일어나는 문제는 여기서 잡는다.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
            AddHandler Application.ThreadException,
                Sub(s, e)
                    ReportUnexpected(e.Exception, True)
                End Sub
        Catch ex As InvalidOperationException
            WriteErrorLog(ex, "시작: 오류 처리 설정")
        End Try

        Try
            '화면 구성과 문자 표시 품질 — 다른 모든 화면 작업보다 앞에 정해 둔다.
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            '백그라운드 작업의 오류를 놓치지 않도록 받아서 로그에 남긴다.
            '사용자는 방해받지 않고 백업은 계속되며, 로그는 사람이 본다.
            AddHandler System.Threading.Tasks.TaskScheduler.UnobservedTaskException,
                Sub(s, e)
                    WriteErrorLog(e.Exception)
                    ' Marking it observed keeps the runtime's unobserved-task policy from
                    ' escalating it after the log is written.
                    e.SetObserved()
                End Sub

            AppPath = TrimEndBackslash(Application.StartupPath)
            ' Skip(1) drops the executable path, leaving only the real arguments.
            Dim args As String() = Environment.GetCommandLineArgs().Skip(1).ToArray()
            AutoUpdate.MarkStarted(args)
            AutoUpdate.WaitForPreviousInstance(args)
            UpdatedToVersion = AutoUpdate.UpdatedVersionArg(args)
            AutoUpdate.CleanupLeftovers()
            '앱 폴더 파일을 만지므로 다른 파일 접근보다 먼저 차단을 푼다.
            ZoneHelper.UnblockFolder(AppPath, True)

            'TLS 1.2를 함께 켠다. 이미 켜져 있으면 바뀌지 않는다.
            Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or
                Net.SecurityProtocolType.Tls12
            AppSettings = IO.Path.Combine(AppPath, "앗!백업.json")
            SettingsStore.Initialize(AppSettings, LegacyIni.LegacyIniFile)
            '이전 버전에서 남아 있던 쓰레기는 정리한다.
            If SettingsStore.GetConfig("Settings", "CheckCom", "") <> "" Then SettingsStore.DeleteConfig("Settings", "CheckCom")

            '설정에 마지막 실행 위치를 기록한다.
            SystemInfo.SaveAppPathSetting()

            IsDevFolder = IO.File.Exists(IO.Path.Combine(AppPath, "frmMain.frm")) OrElse
                          IO.File.Exists(IO.Path.Combine(AppPath, "frmMain.vb"))
            SystemCode = SystemInfo.GetSystemCode()
            TempPath = IO.Path.Combine(AppPath, "Temp")
            ' A failed create is ignored; TempPath is still set, so code using it must cope with
            ' the folder being absent.
            Try
                IO.Directory.CreateDirectory(TempPath)
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            End Try

            ' The rule file paths are built from AppPath, so this must run after AppPath is set.
            ExceptFolder = ExceptRules.GetFinalRegExpress(TextFileHelper.GetTextFileString(ExceptFolderFile), True)
            ExceptFile = ExceptRules.GetFinalRegExpress(TextFileHelper.GetTextFileString(ExceptFileFile), False)

            ThisComputer = SystemInfo.ComputerName()
            ' Checked once at startup; monitors added or removed later are not reflected.
            IsDual = Screen.AllScreens.Length >= 2

            ' Blocks until the main form closes. UI exceptions routed to ThreadException do not
            ' reach the Catch below.
            Application.Run(New frmMain)
        Catch ex As Exception
            StartLog("시작 중 오류 " & ex.GetType().Name & ": " & ex.Message)
            WriteErrorLog(ex, "시작 중 오류")
            Try
                '오류가 났다는 사실을 쉬운 말로 알린다.
                MessageBox.Show("앗!백업을 시작하지 못했습니다." & vbCrLf & vbCrLf &
                                "오류 내용은 " & ErrorLogPathForUser() & " 에 남겼습니다." & vbCrLf &
                                "문제가 계속되면 www.vendor.example 로 알려 주십시오." & vbCrLf & vbCrLf &
                                "(" & ex.Message & ")", AppGlobals.AppTitle,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Catch
                ' 메시지 박스까지 못 띄우면, 로그까지 남겼으니 더 할 수 있는 것은 없다.
            End Try
        End Try
    End Sub


    '---------------------------------------------------
    '잡은 예외/스레드에서 온 예외 — 어느 쪽이든 공통으로 보여줄 문구를 처리한다.
    '`_reporting` — 문제가 겹쳐도 창을 한 번에 하나만 띄우도록.
    Private Sub ReportUnexpected(ex As Exception, canContinue As Boolean)
        WriteErrorLog(ex)

        ' Exchange returns the previous value, so only the caller that flips 0 to 1 shows a
        ' notice; others return here. The log entry above is written before this check, so every
        ' error is recorded even when its notice is suppressed.
        If Interlocked.Exchange(_reporting, 1) = 1 Then Return
        Try
            MessageBox.Show("프로그램에서 예상하지 못한 문제가 생겼습니다." & vbCrLf &
                            If(canContinue, "하던 작업을 한 번 더 해 보시고, 계속되면 프로그램을 다시 실행해 주십시오.", "프로그램을 다시 실행해 주십시오.") & vbCrLf & vbCrLf &
                            "백업해 둔 파일은 그대로 있습니다." & vbCrLf &
                            "문제가 계속되면 www.vendor.example 로 알려 주십시오." & vbCrLf & vbCrLf &
                            "(" & If(ex Is Nothing, "알 수 없는 오류", ex.Message) & ")", AppGlobals.AppTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch
            ' 창조차 못 띄우면, 로그까지 남겼으니 더 할 수 있는 것이 없다.
        Finally
            ' Cleared in Finally so a later problem can show a notice again, even if
            ' MessageBox.Show threw.
            Interlocked.Exchange(_reporting, 0)
        End Try
    End Sub


    Private Function ErrorLogPathForUser() As String
        ' Until WriteErrorLog has succeeded once, this is only the default path, not a confirmed
        ' file.
        Return If(_lastErrorLog, IO.Path.Combine(Application.StartupPath, "Log\오류기록.log"))
    End Function

    '---------------------------------------------------
    '예외 내용을 로컬 PC에 기록/보관한다. 사용자에게 별도 알림은 하지않는다.
    Private Sub WriteErrorLog(ex As Exception, Optional context As String = Nothing)
        If ex Is Nothing Then Exit Sub
        Dim ver As String = "?"
        Try
            ver = GetType(Program).Assembly.GetName().Version.ToString()
        Catch
        End Try
        Dim record As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) &
                               "  " & ver &
                               If(context Is Nothing, "", "  " & context) &
                               "  (" & Environment.OSVersion.VersionString & ")" & vbCrLf &
                               ex.ToString() & vbCrLf & vbCrLf

        'Log 폴더에 기록을 먼저 남기고, 안 되면 %LOCALAPPDATA%로 돌린다.
        Dim roots As New List(Of String)
        ' Each root is added in its own Try so a failure building one still leaves the other.
        Try
            roots.Add(IO.Path.Combine(Application.StartupPath, "Log"))
        Catch
        End Try
        Try
            roots.Add(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "oopsbackup\Log"))
        Catch
        End Try

        For Each root As String In roots
            Try
                IO.Directory.CreateDirectory(root)
                Dim f As String = IO.Path.Combine(root, "오류기록.log")
                Dim fi As New IO.FileInfo(f)
                If fi.Exists AndAlso fi.Length > 1048576 Then IO.File.Delete(f) '파일이 계속 커지지 않도록, 1MB를 넘으면 처음부터 다시 시작한다.
                IO.File.AppendAllText(f, record, Encoding.UTF8)
                ' Remembered so the startup notice points at the file that was actually written.
                _lastErrorLog = f
                Return '저장에 성공한 곳에서 그만둔다.
            Catch
            End Try
        Next
    End Sub

End Module

Public Module AppGlobals
    Public Const AppTitle As String = "앗!백업"
    Public Const AppHome As String = "https://www.vendor.example/"
    Public Const AppAdminUrl As String = "https://www.vendor.example/pg/"
    Public Const RedirectUrl As String = "https://www.vendor.example/pg/redirect.php?q="
    Public Const Encrypter As String = "ENCRYPTION_KEY_PLACEHOLDER"
    Public SystemCode As String = String.Empty
    Public ThisComputer As String = String.Empty
    Public AppPath As String = String.Empty
    Public TempPath As String = String.Empty
    Public AppSettings As String = String.Empty
    Public IsDevFolder As Boolean
    Public IsDual As Boolean
    Public ReadOnly LockedColor As Color = Color.FromArgb(&HF3, &HF3, &HE4)
    Public ReadOnly OptionColor As Color = Color.FromArgb(&HFF, &HFC, &HEC)
    Public ExceptFolder As String = String.Empty
    Public ExceptFile As String = String.Empty

    Public ReadOnly Property ExceptFolderFile As String
        Get
            Return IO.Path.Combine(AppPath, "exceptfolder.txt")
        End Get
    End Property
    Public ReadOnly Property ExceptFileFile As String
        Get
            Return IO.Path.Combine(AppPath, "exceptfile.txt")
        End Get
    End Property
    Public ReadOnly Property BackupListFile As String
        Get
            Return IO.Path.Combine(AppPath, "backup.lst")
        End Get
    End Property
    '---------------------------------------------------
    ''' <summary>
    ''' AssemblyVersion을 메이저.마이너(두 자리).빌드(두 자리).리비전 형식으로 반환한다.
    ''' </summary>
    Public Function GetVersionString() As String
        Dim v As Version = GetType(AppGlobals).Assembly.GetName().Version
        Return $"{v.Major}.{v.Minor:00}.{v.Build:00}.{v.Revision}"
    End Function

    '오늘에 해당하는 OLE 일련번호
    Public Function TodaySerial() As Long
        Return CLng(Date.Today.ToOADate)
    End Function


    '---------------------------------------------------
    Public Function VbDateString(d As Date) As String
        ' A value at exactly midnight is shown as a date alone; the format follows the current
        ' culture.
        If d.TimeOfDay = TimeSpan.Zero Then
            Return d.ToShortDateString
        Else
            Return d.ToString
        End If
    End Function

    '---------------------------------------------------
    '파일이나 폴더 이름으로 쓸 수 있게 바꾼 이름
    Public Function GetValidFolderName(ByVal fName As String) As String
        If String.IsNullOrEmpty(fName) Then Return String.Empty

        Dim sb As New StringBuilder(fName.Length)
        For Each ch As Char In fName
            Select Case ch
                ' Colons are dropped rather than replaced, so "C:\Data" becomes "C.Data".
                Case ControlChars.Lf, ControlChars.Cr, ":"c : Continue For
                Case "\"c : sb.Append("."c)
                Case """"c, "*"c, "/"c, "<"c, ">"c, "?"c, "|"c : sb.Append("_"c)
                Case ControlChars.Tab : sb.Append(" "c)
                Case Else : sb.Append(ch)
            End Select
        Next
        Return sb.ToString
    End Function

    '---------------------------------------------------
    '파일 이름에서 확장자만 뽑아 알려준다.
    Public Function GetFExtension(fileName As String) As String
        Dim str As String = fileName
        ' Only backslash separates folders, so a dot in a folder name is never taken as the
        ' extension.
        Dim p As Integer = str.LastIndexOf("\"c)
        If p >= 0 Then str = str.Substring(p + 1)

        Dim dot As Integer = str.LastIndexOf("."c)
        ' With no dot the whole name is returned, not an empty string: "readme" gives "readme",
        ' while "a.tar.gz" gives "gz".
        If dot < 0 Then Return str
        Return str.Substring(dot + 1)
    End Function

    '---------------------------------------------------
    Public Function GetTimeVal2(seconds As Double) As String
        ' Negative input is shown as its absolute value. CLng rounds fractional seconds, and at .5
        ' it rounds to the even number.
        Dim s As Double = Math.Abs(seconds)
        Dim h As Long = CLng(s) \ 3600L
        Dim remain As Double = s - h * 3600L
        Dim m As Long = CLng(remain) \ 60L
        Dim sec As Long = CLng(remain) Mod 60L
        If h > 0 Then
            If h >= 24 Then
                ' 90061 seconds is 25 hours, so this yields "1일 1시간 1분 1초".
                Dim d As Long = h \ 24L
                h = h Mod 24
                Return $"{d}일 {h}시간 {m}분 {sec}초"
            Else
                Return $"{h}시간 {m}분 {sec}초"
            End If
        Else
            Return $"{m}분 {sec}초"
        End If
    End Function


    '대소문자 구분 없는 텍스트 포함 확인
    Public Function ContainsText(ByVal source As String, ByVal value As String) As Boolean
        If source Is Nothing OrElse value Is Nothing Then Return False
        Return source.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    '대소문자 구분 없는 텍스트 같음 확인
    Public Function EqualsText(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    '목록의 한 줄이 고른 항목과 같은 줄인지 확인. 대소문자, 앞뒤 빈 칸, 끝의 "\" 는 가리지 않고,
    '* ? [ # 같은 글자도 와일드카드가 아닌 글자 그대로 비교한다.
    Public Function [Like](ByVal item As String, ByVal line As String) As Boolean
        Return EqualsText(TrimEndBackslash(item.Trim()), TrimEndBackslash(line.Trim()))
    End Function

    '폴더 경로 끝의 "\"를 뺀다.
    Public Function TrimEndBackslash(ByVal s As String) As String
        If s IsNot Nothing AndAlso s.EndsWith("\", StringComparison.Ordinal) Then Return s.Substring(0, s.Length - 1)
        Return s
    End Function

    '---------------------------------------------------
    '문자열 앞부터 숫자를 읽어 Long값으로 리턴 한다.
    Public Function ValLong(ByVal s As String) As Long
        If String.IsNullOrEmpty(s) Then Return 0

        ' 앞뒤 빈 칸을 지우고, 선택적 부호 뒤에 이어지는 숫자만 꺼낸다.
        Dim str As String = s.Trim()
        Dim i As Integer = 0
        ' One leading sign is allowed, then digits are read up to the first non-digit: " 12abc"
        ' gives 12.
        If i < str.Length AndAlso (str(i) = "-"c OrElse str(i) = "+"c) Then i += 1
        While i < str.Length AndAlso Char.IsDigit(str(i))
            i += 1
        End While

        Dim l As Long
        ' A lone sign, overflow beyond Long, or non-ASCII digits accepted by Char.IsDigit make
        ' TryParse fail, leaving 0.
        Long.TryParse(str.Substring(0, i), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, l)
        Return l
    End Function

    '---------------------------------------------------
    '같은 폴더이거나 그 하위 폴더인지 확인한다.
    Public Function IsSameOrSubPath(ByVal child As String, ByVal parent As String) As Boolean
        ' An empty or Nothing path is never treated as related.
        If String.IsNullOrEmpty(child) OrElse String.IsNullOrEmpty(parent) Then Return False

        ' The trailing backslash keeps "C:\Data2" from counting as inside "C:\Data"; equal paths
        ' still match.
        Dim c As String = TrimEndBackslash(child.Replace("/"c, "\"c)) & "\"
        Dim p As String = TrimEndBackslash(parent.Replace("/"c, "\"c)) & "\"
        Return c.StartsWith(p, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function FExist(p As String) As Boolean
        If String.IsNullOrEmpty(p) Then Return False
        ' True for either a file or a folder at the path.
        Return IO.File.Exists(p) OrElse IO.Directory.Exists(p)
    End Function
End Module
