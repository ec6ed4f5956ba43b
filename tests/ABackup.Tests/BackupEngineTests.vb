Imports System.Threading.Tasks

Public Class BackupEngineTests

    ' Runs one root the way BackupRootAsync does: both roots end with "\".
    Private Shared Function Run(engine As BackupEngine, source As String, dest As String,
                                Optional exceptFolders As String = "", Optional exceptFiles As String = "") As Task
        ' Both roots get a trailing backslash even on POSIX, and the two except lists are compiled
        ' separately, with True marking the folder list.
        Return engine.RunRootAsync(source & "\", dest & "\", ExceptRules.GetFinalRegExpress(exceptFolders, True),
                                   ExceptRules.GetFinalRegExpress(exceptFiles, False), Nothing)
    End Function

    ''' <summary>
    ''' A fresh engine per call keeps CopyCount and FailList from carrying over between runs; Wait
    ''' blocks until the run ends, and no file may fail before the copy count is returned.
    ''' </summary>
    Private Shared Function Copied(source As String, dest As String, Optional exceptFolders As String = "", Optional exceptFiles As String = "") As Long
        Using engine As New BackupEngine()
            Run(engine, source, dest, exceptFolders, exceptFiles).Wait()
            Assert.True(engine.FailList.IsEmpty)
            Return engine.CopyCount
        End Using
    End Function

    <Fact>
    Public Sub Backup_CopiesAll_ThenOnlyWhatChanged_AndSkipsExcluded()
        Using app As New TempAppFolder()
            Dim src As String = Path.Combine(app.Root, "src")
            Dim dest As String = Path.Combine(app.Root, "dest")
            app.MakeFile("src/one.txt", "1")
            app.MakeFile("src/sub/deep/two.txt", "22")
            app.MakeFile("src/skip.bak", "b")
            app.MakeFile("src/obj/o.txt", "o")
            ' New Byte(n - 1) holds n zero bytes, so big.bin is 9,437,184 bytes, the length
            ' checked on the copy below.
            File.WriteAllBytes(Path.Combine(src, "big.bin"), New Byte(9 * 1024 * 1024 - 1) {})
            Directory.CreateDirectory(dest)

            ' Of the five files, skip.bak falls to *.bak and obj/o.txt to \obj\, leaving one.txt,
            ' two.txt and big.bin: 3.
            Assert.Equal(3L, Copied(src, dest, "\obj\", "*.bak"))
            Assert.Equal("22", File.ReadAllText(Path.Combine(dest, "sub", "deep", "two.txt")))
            Assert.Equal(9 * 1024 * 1024, New FileInfo(Path.Combine(dest, "big.bin")).Length)
            ' With 10,000 ticks per millisecond, integer division compares the last-write times to
            ' the millisecond, so the copy must keep the source's time.
            Assert.Equal(File.GetLastWriteTimeUtc(Path.Combine(src, "one.txt")).Ticks \ 10000, File.GetLastWriteTimeUtc(Path.Combine(dest, "one.txt")).Ticks \ 10000)
            Assert.False(File.Exists(Path.Combine(dest, "skip.bak")))
            Assert.False(Directory.Exists(Path.Combine(dest, "obj")))

            Assert.Equal(0L, Copied(src, dest, "\obj\", "*.bak"))

            File.WriteAllText(Path.Combine(src, "sub", "deep", "two.txt"), "changed")
            Assert.Equal(1L, Copied(src, dest, "\obj\", "*.bak"))
            Assert.Equal("changed", File.ReadAllText(Path.Combine(dest, "sub", "deep", "two.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub UnreadableFile_IsListedAsFailed()
        Using app As New TempAppFolder()
            Dim src As String = Path.Combine(app.Root, "src")
            Dim locked As String = app.MakeFile("src/locked.txt", "x")
            app.MakeFile("src/ok.txt", "y")
            Dim dest As String = Path.Combine(app.Root, "dest")
            Directory.CreateDirectory(dest)
            ' A folder standing where the copy must go makes that one copy fail.
            Directory.CreateDirectory(Path.Combine(dest, "locked.txt"))
            Using engine As New BackupEngine()
                Run(engine, src, dest).Wait()
                ' FailList holds the source path as the engine builds it, the root plus a
                ' backslash plus the name; under a POSIX temp folder that is .../src\locked.txt,
                ' which the Replace reproduces, while on Windows the Replace finds nothing to
                ' change.
                Assert.Equal({locked.Replace("/src/", "/src\")}, engine.FailList.ToArray())
            End Using
            Assert.True(File.Exists(Path.Combine(dest, "ok.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_StopsTheBackup()
        Using app As New TempAppFolder()
            app.MakeFile("src/a.txt", "a")
            app.MakeFile("src/b/c.txt", "c")
            Dim dest As String = Path.Combine(app.Root, "dest")
            Directory.CreateDirectory(dest)
            Using engine As New BackupEngine()
                ' PauseSign is set before the run starts and the sleep gives the task 300 ms to
                ' begin, so Cancel is expected to land before any copy, as the empty destination
                ' at the end checks.
                engine.PauseSign = True
                Dim running As Task = Run(engine, Path.Combine(app.Root, "src"), dest)
                Threading.Thread.Sleep(300)
                engine.Cancel()
                ' Wait with a 10-second limit returns False rather than hanging if the paused run
                ' does not end on Cancel.
                Assert.True(running.Wait(10000))
                Assert.True(engine.CancelSign)
            End Using
            Assert.Empty(Directory.GetFiles(dest, "*", SearchOption.AllDirectories))
        End Using
    End Sub

    <Fact>
    Public Sub TooLittleSpace_RaisesDiskSpaceLow_AndCopiesNothing()
        Using app As New TempAppFolder()
            ' MakeFile creates the folder and an empty file, and the returned path is then filled
            ' with 1,572,864 zero bytes.
            File.WriteAllBytes(app.MakeFile("src/big.bin", ""), New Byte(1536 * 1024 - 1) {})
            Dim dest As String = Path.Combine(app.Root, "dest")
            Directory.CreateDirectory(dest)
            Dim warned As Boolean = False
            ' TotalSpace is 2,097,152 bytes and is set before InitRemainSpace, which the test
            ' calls itself ahead of the run.
            Using engine As New BackupEngine With {.TotalSpace = 2 * 1024 * 1024}
                AddHandler engine.DiskSpaceLow, Sub() warned = True
                engine.InitRemainSpace()
                Run(engine, Path.Combine(app.Root, "src"), dest).Wait()
                Assert.True(engine.CancelSign)
            End Using
            Assert.True(warned)
            Assert.False(File.Exists(Path.Combine(dest, "big.bin")))
        End Using
    End Sub

End Class
