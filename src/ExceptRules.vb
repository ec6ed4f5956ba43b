Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' 백업 예외 규칙. exceptfolder.txt / exceptfile.txt 의 줄들을 정규식 하나로 만들고,
''' 폴더 경로(폴더 규칙)나 파일 이름(파일 규칙)이 거기에 걸리는지 알려 준다.
''' 대소문자는 가리지 않는다.
''' </summary>
Public Module ExceptRules

    '경로 구분자. "\" 와 "/" 를 같게 본다 ("/tmp/a" & "\" & "obj" 같은 경로도 있으므로).
    Private Const Sep As String = "[\\/]"

    Public Function GetFinalRegExpress(listText As String, isFolder As Boolean) As String
        Dim parts As New List(Of String)
        For Each raw As String In TextFileHelper.SplitLines(listText)
            Dim line As String = raw.Trim()
            If line.Length = 0 Then Continue For
            Dim rx As String
            If Not isFolder Then
                rx = FileRule(line)
            ElseIf IsFullPathLine(line) Then
                rx = PathRule(line)
            Else
                rx = FolderStringRule(NormalizeFolderPattern(line))
            End If
            If rx.Length > 0 Then parts.Add("(?:" & rx & ")")
        Next
        If parts.Count = 0 Then Return String.Empty
        Return "(?i)" & String.Join("|", parts)
    End Function

    '빈 규칙은 아무것도 제외하지 않는다.
    Public Function IsInExceptList(text As String, expression As String) As Boolean
        If String.IsNullOrEmpty(expression) OrElse String.IsNullOrEmpty(text) Then Return False
        Return Regex.IsMatch(text, expression)
    End Function

    '실제 폴더 경로인 줄인지: C:\..., \\서버\..., 또는 / 로 시작하는 경로. 나머지는 폴더 문자열.
    Public Function IsFullPathLine(line As String) As Boolean
        Return (line.Length >= 2 AndAlso line(1) = ":"c AndAlso Char.IsLetter(line(0))) OrElse
               line.StartsWith("\\", StringComparison.Ordinal) OrElse line.StartsWith("/", StringComparison.Ordinal)
    End Function

    '사용자가 쓴 폴더 문자열을 저장하는 꼴로 바꾼다. 예) obj → \obj\ , src/bin → \src\bin\
    '모든 폴더가 걸리는 문자열이거나 : < > | " 가 들어 있으면 "" (받지 않음).
    Public Function NormalizeFolderPattern(raw As String) As String
        Dim body As String = String.Join("\", raw.Trim().Split({"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries))
        If body.IndexOfAny(":<>|""".ToCharArray()) >= 0 OrElse body.Replace("*", "").Replace("?", "").Replace("\", "").Length = 0 Then Return String.Empty
        Return "\" & body & "\"
    End Function

    '실제 폴더: 그 폴더와 그 아래 전부. C:\Data 는 C:\Data\a 를 제외하고 C:\Data2 는 두지 않는다.
    Private Function PathRule(line As String) As String
        Dim body As String = String.Join(Sep, line.TrimEnd("\"c, "/"c).Split("\"c, "/"c).Select(Function(s) Regex.Escape(s)))
        Return "^" & body & "(?:" & Sep & ".*)?$"
    End Function

    '폴더 문자열: 경로 어디서든 이어진 폴더 이름이 맞으면 제외. \src\bin\ 은 src 바로 아래의 bin 만.
    Private Function FolderStringRule(pattern As String) As String
        If pattern.Length = 0 Then Return String.Empty
        Dim body As String = String.Join(Sep, pattern.Trim("\"c).Split("\"c).Select(Function(s) Wild(s, "[^\\/]*", "[^\\/]")))
        Return "(?:^|" & Sep & ")" & body & "(?:" & Sep & "|$)"
    End Function

    '파일 문자열: * 는 여러 글자, ? 는 한 글자. 끝의 .* 는 확장자가 없어도 맞는다(abc*.*).
    '와일드카드가 없으면 그 문자열로 끝나는 이름(.tmp).
    Private Function FileRule(line As String) As String
        If line.IndexOfAny({"*"c, "?"c}) < 0 Then Return Regex.Escape(line) & "$"
        If line.EndsWith(".*", StringComparison.Ordinal) Then Return "^" & Wild(line.Substring(0, line.Length - 2), ".*", ".") & "(?:\..*)?$"
        Return "^" & Wild(line, ".*", ".") & "$"
    End Function

    Private Function Wild(text As String, anyRun As String, anyOne As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In text
            Select Case ch
                Case "*"c : sb.Append(anyRun)
                Case "?"c : sb.Append(anyOne)
                Case Else : sb.Append(Regex.Escape(ch.ToString()))
            End Select
        Next
        Return sb.ToString()
    End Function

End Module
