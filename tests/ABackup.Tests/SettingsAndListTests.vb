''' <summary>
''' Checks SettingsStore persistence, the one-time import from the legacy INI file, and the
''' text-file, Like and path helpers. TempAppFolder has already pointed the store at a fresh JSON
''' file, and calling Initialize again on that file reads back what was saved, the way a restart
''' would. Lookups ignore the case of section and key names, and a missing section, a missing key or
''' a deleted key returns the caller's default.
''' </summary>
Public Class SettingsAndListTests

    <Fact>
    Public Sub Settings_KeepValuesAcrossRestart_AndGiveDefaultsForWhatIsMissing()
        Using app As New TempAppFolder()
            SettingsStore.SetConfig("/data/a", "Check", False)
            SettingsStore.SetConfig("FullBackup", "DestPath", "/backup/한글")
            SettingsStore.SetConfig("LastBackupSummary", "Copied", 12L)
            SettingsStore.SetConfig("FullBackup", "Gone", "x")
            SettingsStore.DeleteConfig("FullBackup", "Gone")

            SettingsStore.Initialize(Path.Combine(app.Root, "앗!백업.json"), LegacyIni.LegacyIniFile)

            Assert.False(SettingsStore.GetConfigBool("/DATA/A", "check", True))
            Assert.Equal("/backup/한글", SettingsStore.GetConfig("FullBackup", "DestPath", ""))
            Assert.Equal(12L, SettingsStore.GetConfigLong("LastBackupSummary", "Copied", 0L))
            Assert.Equal("기본", SettingsStore.GetConfig("FullBackup", "Gone", "기본"))
            Assert.Equal(7L, SettingsStore.GetConfigLong("NoSection", "NoKey", 7L))
            Assert.True(SettingsStore.GetConfigBool("FullBackup", "NoKey", True))
        End Using
    End Sub

    <Fact>
    Public Sub OldIniSettings_AreTakenOnce()
        Using app As New TempAppFolder()
            Dim json As String = Path.Combine(app.Root, "new.json")
            File.WriteAllText(LegacyIni.LegacyIniFile, "[FullBackup]" & vbCrLf & "DestPath=D:\백업" & vbCrLf & "LastBackup=2020-01-02" & vbCrLf &
                              "[C:\Data]" & vbCrLf & "Check=False" & vbCrLf & "Title=자료" & vbCrLf & "[Settings]" & vbCrLf & "CopyThreads=3")
            ' The JSON file does not exist yet, so Initialize takes every INI section, including
            ' one named by a path, and CopyThreads=3 comes back as the number 3.
            SettingsStore.Initialize(json, LegacyIni.LegacyIniFile)
            Assert.Equal("D:\백업", SettingsStore.GetConfig("FullBackup", "DestPath", ""))
            Assert.False(SettingsStore.GetConfigBool("C:\Data", "Check", True))
            Assert.Equal("자료", SettingsStore.GetConfig("C:\Data", "Title", ""))
            Assert.Equal(3L, SettingsStore.GetConfigLong("Settings", "CopyThreads", 0L))

            ' Once the JSON file exists, a changed INI is not read again.
            SettingsStore.SetConfig("FullBackup", "DestPath", "E:\새 경로")
            File.WriteAllText(LegacyIni.LegacyIniFile, "[FullBackup]" & vbCrLf & "DestPath=Z:\옛것")
            SettingsStore.Initialize(json, LegacyIni.LegacyIniFile)
            Assert.Equal("E:\새 경로", SettingsStore.GetConfig("FullBackup", "DestPath", ""))
        End Using
    End Sub

    <Fact>
    Public Sub TextFiles_RoundTripKoreanText_AndSplitAnyLineEnd()
        Using app As New TempAppFolder()
            Dim f As String = Path.Combine(app.Root, "backup.lst")
            ' A file that does not exist reads as an empty string.
            Assert.Equal("", TextFileHelper.GetTextFileString(f))
            TextFileHelper.SaveTextFile(f, "C:\문서" & vbCrLf & "/home/사진")
            Assert.Equal("C:\문서" & vbCrLf & "/home/사진", TextFileHelper.GetTextFileString(f))
            ' CR LF, LF and CR each end one line, so c followed by CR and then CR LF yields c and
            ' an empty line.
            Assert.Equal({"a", "b", "c", "", "d"}, TextFileHelper.SplitLines("a" & vbCrLf & "b" & vbLf & "c" & vbCr & vbCrLf & "d"))
        End Using
    End Sub

    <Fact>
    Public Sub Like_MatchesExactlyTheSameLine()
        ' RemoveFolder and the except lists drop the lines that match the chosen entry.
        Assert.True(AppGlobals.Like("C:\Data", " c:\data\ "))
        ' Together with the line above, case, outer spaces and a trailing backslash are ignored,
        ' while *, # and brackets are compared as plain characters rather than as Like wildcards.
        Assert.True(AppGlobals.Like("*.txt", "*.TXT"))
        Assert.False(AppGlobals.Like("C:\Data", "C:\Data2"))
        Assert.False(AppGlobals.Like("*.txt", "*.*"))
        Assert.False(AppGlobals.Like("C:\Photo1", "C:\Photo#"))
        Assert.True(AppGlobals.Like("C:\Photo[1]", "c:\photo[1]"))
    End Sub

    <Fact>
    Public Sub IsSameOrSubPath_WorksForWindowsAndPosixPaths()
        Assert.True(AppGlobals.IsSameOrSubPath("/tmp/a/b", "/tmp/a"))
        ' Either separator may appear in either path, and a trailing separator on the parent is
        ' ignored.
        Assert.True(AppGlobals.IsSameOrSubPath("/tmp/a\b", "/tmp/a/"))
        Assert.True(AppGlobals.IsSameOrSubPath("/tmp/a", "/tmp/a"))
        ' A name that only starts like the parent, as a2 does against a, is not under it.
        Assert.False(AppGlobals.IsSameOrSubPath("/tmp/a2", "/tmp/a"))
        Assert.True(AppGlobals.IsSameOrSubPath("C:\Data\x", "c:\data"))
        Assert.False(AppGlobals.IsSameOrSubPath("C:\Data2", "C:\Data"))
    End Sub

End Class
