''' <summary>
''' Drives the main form and a few helpers end to end. Each form test first makes a TempAppFolder,
''' whose backup.lst decides which folders appear and whether the user counts as earlier, and sets
''' IsDevFolder before building frmMain. Tests read the tree, tabs and file list straight from the
''' form's controls, call the private NodeClick by reflection, and check the settings written when
''' the form closes. The browser test puts a program from stubs/bin first on PATH and waits for it
''' to record the URL; the share test decodes a QR image, and the sort test drives ListViewSorter
''' directly.
''' </summary>
Public Class ProgramJobTests

    <Fact>
    Public Sub Start_ShowsTreeAndTabs_AndExitSavesWindowPosition()
        Using app As New TempAppFolder()
            app.MakeFile("backup.lst", "/srv/없는 폴더")
            AppGlobals.IsDevFolder = True   ' no update check from the test
            Using main As New frmMain()
                main.Show()
                Application.DoEvents()
                Dim roots As String() = main.tvFolder.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
                ' A listed path that does not exist still gets its own root node, after the
                ' default item and the hint node.
                Assert.Equal({"Windows 기본 사용자 파일들", "[폴더추가]를 눌러 백업할 폴더를 추가하세요", "/srv/없는 폴더"}, roots)
                Assert.Equal({"파일목록", "사용방법", "새로운 기능"}, main.tabRight.TabPages.Cast(Of TabPage)().Select(Function(t) t.Text).ToArray())
                Assert.Same(main.tabNews, main.tabRight.SelectedTab)   ' an earlier user sees what is new
                main.Close()
            End Using
            ' Closing the form writes its position and splitter under the FormPostion section, so
            ' both keys are filled after Close.
            Assert.NotEqual("", SettingsStore.GetConfig("FormPostion", "frmMain", ""))
            Assert.True(SettingsStore.GetConfigLong("FormPostion", "frmMain-Split", 0L) > 0)
        End Using
    End Sub

    <Fact>
    Public Sub WebLink_IsHandedToTheBrowser()
        Dim stubs As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test's base folder through its parents until one holds stubs/bin.
        While Not Directory.Exists(Path.Combine(stubs, "stubs", "bin"))
            stubs = Path.GetDirectoryName(stubs.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim record As String = Path.Combine(Path.GetTempPath(), "abackup-link-" & Guid.NewGuid().ToString("N") & ".log")
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Path.Combine(stubs, "stubs", "bin") & Path.PathSeparator & oldPath)
        Environment.SetEnvironmentVariable("ABACKUP_STANDIN_LOG", record)
        Try
            ' The extra query is expected to be joined to the URL's own with &, giving x=1&y=2.
            WebHelper.NavigateUrl("https://www.vendor.example/faq?x=1", "y=2")
            Dim clock As Stopwatch = Stopwatch.StartNew()
            ' The record file may appear only after NavigateUrl returns, so it is polled every 100
            ' ms for up to 10 seconds.
            While Not File.Exists(record) AndAlso clock.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(100)
            End While
            Assert.Contains("https://www.vendor.example/faq?x=1&y=2", File.ReadAllText(record))
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Environment.SetEnvironmentVariable("ABACKUP_STANDIN_LOG", Nothing)
            File.Delete(record)
        End Try
    End Sub

    ' NodeClick is what a click on a folder runs (tvFolder_NodeMouseClick).
    Private Shared Sub ClickNode(main As frmMain, node As TreeNode)
        ' NodeClick is private, so it is found with the NonPublic and Instance flags; Invoke
        ' passes the node and wraps any exception it throws in a TargetInvocationException.
        GetType(frmMain).GetMethod("NodeClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, {node})
    End Sub

    <Fact>
    Public Sub Browse_PastTwoHundredFolders_StopsAddingFoldersButListsEveryFile()
        Using app As New TempAppFolder()
            Dim big As String = Path.Combine(app.Root, "big")
            For i As Integer = 1 To 20
                app.MakeFile(Path.Combine("big", "f" & i & ".txt"), "x")
            Next
            For i As Integer = 1 To 300
                Directory.CreateDirectory(Path.Combine(big, "d" & i))
            Next
            app.MakeFile("backup.lst", big)
            AppGlobals.IsDevFolder = True
            Using main As New frmMain()
                main.Show()
                Dim node As TreeNode = main.tvFolder.Nodes(big)
                ClickNode(main, node)
                ' Only part of the 300 subfolders is added: the node ends with 202 children, the
                ' last one, at index 201, being the cut-off marker, while the file list below
                ' still shows all 20 files.
                Assert.Equal(202, node.Nodes.Count)
                Assert.Equal("이하 폴더 표시 생략....", node.Nodes(201).Text)
                Assert.Equal(20, main.lvFile.Items.Count)
                main.Close()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds, shows and closes a new form on each call, so every call starts from the settings the
    ''' previous close left behind.
    ''' </summary>
    Private Shared Function DesktopChecked() As Boolean
        AppGlobals.IsDevFolder = True
        Using main As New frmMain()
            main.Show()
            Dim checked As Boolean = main.tvFolder.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "바탕화면").Checked
            main.Close()
            Return checked
        End Using
    End Function

    <Fact>
    Public Sub Start_NewDefaultItem_StaysUncheckedForAnEarlierUser()
        Using app As New TempAppFolder()
            Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Directory.CreateDirectory(Path.Combine(app.Root, "Desktop")).FullName)
            Try
                Assert.True(DesktopChecked())   ' a new user gets the item's default
                Using earlier As New TempAppFolder()
                    earlier.MakeFile("backup.lst", "/srv/없는 폴더")
                    ' A backup.lst makes this user an earlier one, and the new desktop item must
                    ' stay unchecked on this start and on the next.
                    Assert.False(DesktopChecked())
                    Assert.False(DesktopChecked())
                End Using
            Finally
                Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Nothing)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Share_QrCodeReadsBackAsTheDownloadAddress()
        Using bmp As System.Drawing.Bitmap = QrCode.Encode(frmShare.ShareUrl).ToBitmap(5, System.Drawing.Color.FromArgb(20, 28, 48))
            ' The null-conditional ?. yields Nothing if decoding fails, so the test fails on the
            ' compare rather than on a null reference.
            Assert.Equal(frmShare.ShareUrl, New ZXing.BarcodeReader().Decode(bmp)?.Text)
        End Using
    End Sub

    Private Shared Function SortedNames(kind As String, column As Integer, descending As Boolean, rows As String()()) As String()
        Dim items As ListViewItem() = rows.Select(Function(r) New ListViewItem(r)).ToArray()
        Array.Sort(items, New ListViewSorter With {.Column = column, .Kind = kind, .Descending = descending})
        Return items.Select(Function(i) i.Text).ToArray()
    End Function

    <Fact>
    Public Sub FileList_SortsBySizeDateAndName_BothWays()
        ' With , and . as separators, the sizes read 1,234.50 KB, 9.00 KB and 100.00 KB; as text
        ' 1,234.50 sorts first, so the NUM order A, c, b (9 < 100 < 1234.5) shows that sizes are
        ' compared as numbers.
        Dim rows As String()() = {
            New String() {"b.txt", "txt", (1234.5).ToString("#,##0.00") & " KB", AppGlobals.VbDateString(New Date(2024, 3, 1, 9, 0, 0))},
            New String() {"A.txt", "txt", (9).ToString("#,##0.00") & " KB", AppGlobals.VbDateString(New Date(2024, 12, 25))},
            New String() {"c.txt", "txt", (100).ToString("#,##0.00") & " KB", AppGlobals.VbDateString(New Date(2023, 11, 2, 18, 30, 0))}}
        Assert.Equal({"A.txt", "c.txt", "b.txt"}, SortedNames("NUM", 2, False, rows))
        Assert.Equal({"b.txt", "c.txt", "A.txt"}, SortedNames("NUM", 2, True, rows))
        Assert.Equal({"c.txt", "b.txt", "A.txt"}, SortedNames("DATE", 3, False, rows))
        Assert.Equal({"A.txt", "b.txt", "c.txt"}, SortedNames("DATE", 3, True, rows))
        Assert.Equal({"A.txt", "b.txt", "c.txt"}, SortedNames(Nothing, 0, False, rows))
        Assert.Equal({"c.txt", "b.txt", "A.txt"}, SortedNames(Nothing, 0, True, rows))
    End Sub

End Class
