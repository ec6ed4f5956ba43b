Imports System.ComponentModel

''' <summary>폴더 선택 창, 탐색기, 컴퓨터 끄기, 연결 프로그램으로 열기.</summary>
Public Module ShellHelper

    '폴더 선택 창. 취소하면 빈 문자열.
    Public Function BrowseForFolder(owner As IWin32Window, description As String, startPath As String) As String
        Using dlg As New FolderBrowserDialog() With {.Description = description, .SelectedPath = startPath}
            Return If(dlg.ShowDialog(owner) = DialogResult.OK, dlg.SelectedPath, String.Empty)
        End Using
    End Function

    '폴더를 탐색기(explorer.exe)로 연다. 끝의 \ 는 닫는 따옴표를 글자로 만들므로 뗀다.
    Public Sub RunExplorer(folderPath As String)
        StartProgram("explorer.exe", """" & AppGlobals.TrimEndBackslash(folderPath) & """")
    End Sub

    '컴퓨터를 끈다. force 면 열려 있는 프로그램을 기다리지 않고 닫는다.
    Public Sub ShutDownNT(force As Boolean)
        StartProgram("shutdown.exe", "/s /t 0" & If(force, " /f", ""))
    End Sub

    '주소나 문서를 시스템이 연결해 둔 프로그램(주소는 웹 브라우저)으로 연다.
    Public Sub StartShell(target As String, arguments As String)
        Try
            Process.Start(New ProcessStartInfo(target, arguments) With {.UseShellExecute = True})?.Dispose()
        Catch ex As Win32Exception
            '셸 연결이 없는 곳(Linux 데스크톱)은 xdg-open 이 연결 프로그램을 찾는다.
            StartProgram("xdg-open", """" & target & """")
        End Try
    End Sub

    '프로그램을 찾지 못하면 알림 없이 끝낸다.
    Private Sub StartProgram(fileName As String, arguments As String)
        Try
            Process.Start(New ProcessStartInfo(fileName, arguments) With {.UseShellExecute = False})?.Dispose()
        Catch ex As Win32Exception
        End Try
    End Sub

End Module
