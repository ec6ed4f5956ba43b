Imports System.IO

''' <summary>인터넷에서 받은 파일에 붙는 표시(Zone.Identifier 스트림)를 지워, 받은 프로그램 파일이 막히지 않게 한다.</summary>
Public Module ZoneHelper

    Public Sub UnblockFolder(folder As String, recurse As Boolean)
        Try
            For Each f As String In Directory.EnumerateFiles(folder, "*", If(recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                ' 표시가 없는 파일은 지울 것이 없어 그냥 넘어간다.
                NativeMethods.DeleteFile(f & ":Zone.Identifier")
            Next
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

End Module
