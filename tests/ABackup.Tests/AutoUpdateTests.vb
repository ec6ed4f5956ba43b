Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography

Public Class AutoUpdateTests

    ''' <summary>Serves latest.txt and files/ from a folder on 127.0.0.1 while the test runs.</summary>
    Private NotInheritable Class ReleaseServer
        Implements IDisposable

        Private ReadOnly _listener As New HttpListener()
        Public ReadOnly Url As String

        Public Sub New(folder As String)
            ' Binding to port 0 lets the OS pick a free port. The probe is then stopped so that
            ' HttpListener can take that same port through its prefix.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
            probe.Stop()
            _listener.Prefixes.Add(Url)
            _listener.Start()
            ' Requests are served one at a time on a background task. Dispose closes the listener,
            ' which makes the pending GetContext throw, and the catch then ends the task.
            Threading.Tasks.Task.Run(
                Sub()
                    While _listener.IsListening
                        Dim ctx As HttpListenerContext
                        Try
                            ctx = _listener.GetContext()
                        Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                            Return
                        End Try
                        ' The unescaped URL path, without its leading slash, is resolved against
                        ' the served folder. For example, /files/added.dll maps to
                        ' release/files/added.dll, and a path with no file behind it gets a 404.
                        Dim file As String = Path.Combine(folder, Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath.TrimStart("/"c)))
                        If IO.File.Exists(file) Then
                            Dim body As Byte() = IO.File.ReadAllBytes(file)
                            ctx.Response.OutputStream.Write(body, 0, body.Length)
                        Else
                            ctx.Response.StatusCode = 404
                        End If
                        ctx.Response.Close()
                    End While
                End Sub)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Returns the SHA-256 of the UTF-8 text as lower-case hex with no dashes, the form that the
    ''' lines of latest.txt carry.
    ''' </summary>
    Private Shared Function Sha(text As String) As String
        Using s As SHA256 = SHA256.Create()
            Return BitConverter.ToString(s.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Shared Sub MakeRelease(app As TempAppFolder, version As String)
        app.MakeFile("release/files/same.dll", "same")
        app.MakeFile("release/files/changed.dll", "new build")
        app.MakeFile("release/files/added.dll", "added")
        ' The first line holds the version; each following line holds a hash, a separator and a
        ' file name, as sha256sum writes them. changed.dll uses the space-asterisk binary form
        ' while the others use two spaces, so both forms are exercised.
        app.MakeFile("release/latest.txt", version & vbLf & Sha("same") & "  same.dll" & vbLf & Sha("new build") & " *changed.dll" & vbLf & Sha("added") & "  added.dll" & vbLf)
    End Sub

    <Fact>
    Public Sub Update_ChecksDownloadsAndAppliesOnlyChangedFiles_ThenRollsBack()
        Using app As New TempAppFolder(), server As New ReleaseServer(Path.Combine(app.Root, "release"))
            app.MakeFile("same.dll", "same")
            app.MakeFile("changed.dll", "old build")
            MakeRelease(app, "9999.0.0.1")
            SettingsStore.SetConfig("UpdateInfo", "UpdateUrl", server.Url)

            Dim update As AutoUpdate.UpdateInfo = Nothing
            Assert.Equal(AutoUpdate.CheckResult.NewVersion, AutoUpdate.CheckForUpdate(update))
            Assert.Equal("9999.0.0.1", update.Version)
            Assert.Equal({"added.dll", "changed.dll"}, update.Needed.Keys.OrderBy(Function(k) k).ToArray())

            Assert.True(AutoUpdate.DownloadNeeded(update))
            Assert.True(AutoUpdate.Apply(update))
            Assert.Equal("new build", File.ReadAllText(Path.Combine(app.Root, "changed.dll")))
            Assert.Equal("old build", File.ReadAllText(Path.Combine(app.Root, "changed.dll.old")))
            Assert.Equal("added", File.ReadAllText(Path.Combine(app.Root, "added.dll")))

            AutoUpdate.Rollback(update)
            Assert.Equal("old build", File.ReadAllText(Path.Combine(app.Root, "changed.dll")))
            Assert.False(File.Exists(Path.Combine(app.Root, "changed.dll.old")))
            Assert.False(File.Exists(Path.Combine(app.Root, "added.dll")))
            Assert.Contains("원래 버전으로 되돌림", File.ReadAllText(Path.Combine(app.Root, "Log", "업데이트기록.log")))
        End Using
    End Sub

    <Fact>
    Public Sub Update_CloseDuringTheStartWait_ClosesOnlyAfterTheRollback()
        Using app As New TempAppFolder()
            app.MakeFile("changed.dll", "old build")
            ' The new build is put under Temp/update as if it had already been downloaded, so this
            ' test needs no server and no download step.
            app.MakeFile("Temp/update/changed.dll", "new build")
            Dim update As New AutoUpdate.UpdateInfo With {.Version = "9999.0.0.1"}
            update.Needed("changed.dll") = Sha("new build")
            AppGlobals.IsDevFolder = True
            Using main As New frmMain()
                main.Show()
                ' The process started in place of the new version never leaves the start marker.
                GetType(frmMain).GetMethod("ApplyAndRestart", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {update, False})
                ' Invoke on an Async Sub returns at its first pending Await, so this Close arrives
                ' while the start wait is still running, and the form must stay open.
                main.Close()
                Assert.False(main.IsDisposed)
                ' The start wait lasts up to 20 seconds. DoEvents pumps messages so that the
                ' continuation on the UI thread can roll back and then close the form, and the
                ' 30-second limit keeps the loop bounded if the form never closes.
                Dim clock As Stopwatch = Stopwatch.StartNew()
                While Not main.IsDisposed AndAlso clock.ElapsedMilliseconds < 30000
                    Application.DoEvents()
                    Threading.Thread.Sleep(50)
                End While
                Assert.True(main.IsDisposed)
            End Using
            ' The rollback ran before the form was disposed, so the old build is back in place.
            Assert.Equal("old build", File.ReadAllText(Path.Combine(app.Root, "changed.dll")))
        End Using
    End Sub

    <Fact>
    Public Sub Update_ReportsNoNewerVersion_AndUnreachableServer()
        Using app As New TempAppFolder()
            Dim update As AutoUpdate.UpdateInfo = Nothing
            Using server As New ReleaseServer(Path.Combine(app.Root, "release"))
                ' The release advertises the version that is already running, so the check must
                ' report no update.
                MakeRelease(app, AutoUpdate.CurrentVersion())
                SettingsStore.SetConfig("UpdateInfo", "UpdateUrl", server.Url)
                Assert.Equal(AutoUpdate.CheckResult.NoUpdate, AutoUpdate.CheckForUpdate(update))
            End Using
            ' Once the server is disposed, the stored URL no longer answers, so the same check
            ' reports Failed.
            Assert.Equal(AutoUpdate.CheckResult.Failed, AutoUpdate.CheckForUpdate(update))
        End Using
    End Sub

    <Fact>
    Public Sub Download_RefusesAFileWhoseChecksumDiffers()
        Using app As New TempAppFolder(), server As New ReleaseServer(Path.Combine(app.Root, "release"))
            MakeRelease(app, "9999.0.0.1")
            ' This overwrites added.dll after latest.txt has recorded the hash of "added", so the
            ' served bytes no longer match their listed hash and DownloadNeeded must return False.
            app.MakeFile("release/files/added.dll", "tampered")
            SettingsStore.SetConfig("UpdateInfo", "UpdateUrl", server.Url)
            Dim update As AutoUpdate.UpdateInfo = Nothing
            AutoUpdate.CheckForUpdate(update)
            Assert.False(AutoUpdate.DownloadNeeded(update))
        End Using
    End Sub

End Class
