''' <summary>
''' Checks how ExceptRules turns a multi-line except list into one pattern and matches it: both
''' helpers compile the list with GetFinalRegExpress, True for folders and False for files, and test
''' one folder path or file name with IsInExceptList. A full-path folder line excludes that folder
''' and anything under it, ignoring case and treating / and \ alike, but not a sibling whose name
''' only starts the same. A backslash-wrapped line matches whole folder names at any depth, with *
''' inside a name, and several names only when they are consecutive. File lines match the whole name
''' with * and ?, or, without wildcards, its ending.
''' </summary>
Public Class ExceptRulesTests

    Private Shared Function FolderExcluded(list As String, folder As String) As Boolean
        Return ExceptRules.IsInExceptList(folder, ExceptRules.GetFinalRegExpress(list, True))
    End Function

    Private Shared Function FileExcluded(list As String, name As String) As Boolean
        Return ExceptRules.IsInExceptList(name, ExceptRules.GetFinalRegExpress(list, False))
    End Function

    <Fact>
    Public Sub ListedFolder_ExcludesItselfAndBelow_WithEitherSeparator()
        Assert.True(FolderExcluded("C:\Data\Skip", "c:\data\skip"))
        Assert.True(FolderExcluded("C:\Data\Skip\", "C:\Data\Skip\sub\deeper"))
        Assert.False(FolderExcluded("C:\Data\Skip", "C:\Data\Skip2"))
        Assert.True(FolderExcluded("/tmp/a/skip", "/tmp/a\skip"))
        Assert.True(FolderExcluded("/tmp/a/skip", "/tmp/a/skip\x"))
        Assert.False(FolderExcluded("/tmp/a/skip", "/tmp/a/skipped"))
    End Sub

    <Fact>
    Public Sub FolderStrings_MatchFolderNamesAnywhere()
        Assert.True(FolderExcluded("\obj\", "/src/app\OBJ"))
        Assert.True(FolderExcluded("\obj\", "C:\p\obj\Debug"))
        Assert.False(FolderExcluded("\obj\", "C:\p\object"))
        Assert.True(FolderExcluded("\temp*\", "C:\p\temporary"))
        Assert.False(FolderExcluded("\temp*\", "C:\p\mytemp"))
        Assert.True(FolderExcluded("\src\bin\", "/work/src/bin"))
        Assert.False(FolderExcluded("\src\bin\", "/work/src/x/bin"))
        Assert.True(FolderExcluded("obj", "C:\p\obj"))
    End Sub

    <Fact>
    Public Sub FileStrings_UseWildcardsOrMatchTheEnding()
        Assert.True(FileExcluded("*.bak", "report.BAK"))
        Assert.False(FileExcluded("*.bak", "report.bak.txt"))
        Assert.True(FileExcluded("abc*.*", "abcdef.txt"))
        Assert.True(FileExcluded("abc*.*", "abcdef"))
        Assert.False(FileExcluded("abc*.*", "xabc.txt"))
        Assert.True(FileExcluded("*abc.def", "xyzabc.def"))
        Assert.False(FileExcluded("*abc.def", "abc.defx"))
        Assert.True(FileExcluded("a?c.txt", "abc.txt"))
        Assert.False(FileExcluded("a?c.txt", "abbc.txt"))
        Assert.True(FileExcluded(".tmp", "work.tmp"))
        Assert.False(FileExcluded(".tmp", "work.tmp1"))
        ' Blank lines between entries are skipped, and the second entry ~$* still matches a name
        ' written in non-ASCII letters.
        Assert.True(FileExcluded("*.bak" & vbCrLf & vbCrLf & "~$*", "~$문서.docx"))
    End Sub

    <Fact>
    Public Sub EmptyList_ExcludesNothing()
        ' A list holding only line breaks and spaces compiles to an empty string, and an empty
        ' pattern excludes nothing.
        Assert.Equal("", ExceptRules.GetFinalRegExpress(vbCrLf & "  " & vbCrLf, True))
        Assert.False(ExceptRules.IsInExceptList("C:\anything", ""))
    End Sub

    <Fact>
    Public Sub FolderStrings_AreStoredNormalized_OrRefused()
        Assert.Equal("\obj\", ExceptRules.NormalizeFolderPattern("obj"))
        Assert.Equal("\src\bin\", ExceptRules.NormalizeFolderPattern(" src/bin "))
        ' A folder string made only of wildcards, or holding :, | or <, normalizes to an empty
        ' string, the refused result; a bare or slash-separated name is trimmed, turned to
        ' backslashes and wrapped.
        Assert.Equal("", ExceptRules.NormalizeFolderPattern("\*\"))
        Assert.Equal("", ExceptRules.NormalizeFolderPattern("\?*\"))
        Assert.Equal("", ExceptRules.NormalizeFolderPattern("a:b"))
        Assert.Equal("", ExceptRules.NormalizeFolderPattern("a|b"))
        Assert.Equal("", ExceptRules.NormalizeFolderPattern("<x>"))
        Assert.True(ExceptRules.IsFullPathLine("C:\Data"))
        Assert.True(ExceptRules.IsFullPathLine("\\server\share"))
        Assert.True(ExceptRules.IsFullPathLine("/home/user"))
        Assert.False(ExceptRules.IsFullPathLine("\obj\"))
    End Sub

End Class
