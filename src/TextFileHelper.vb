Imports System.IO
Imports System.Text

''' <summary>backup.lst, exceptfolder.txt, exceptfile.txt 와 로그 같은 글자 파일 읽기/쓰기.</summary>
Public Module TextFileHelper

    '파일 내용 전체. 파일이 없으면 빈 문자열.
    Public Function GetTextFileString(filePath As String) As String
        If Not File.Exists(filePath) Then Return String.Empty
        ' BOM 이 있으면 그 인코딩(저장은 UTF-8 BOM), 없으면 이전 버전이 쓰던 시스템 기본 인코딩으로 읽는다.
        Return File.ReadAllText(filePath, Encoding.Default)
    End Function

    Public Sub SaveTextFile(filePath As String, text As String)
        File.WriteAllText(filePath, text, Encoding.UTF8)
    End Sub

    '줄 단위로 나눈다. 줄 끝이 CRLF, LF, CR 어느 것이든 같다.
    Public Function SplitLines(text As String) As String()
        Return If(text, String.Empty).Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
    End Function

End Module
