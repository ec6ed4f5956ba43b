Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "북마크 파일"
    '브라우저 사용자 데이터 폴더에서 프로필별 북마크 파일을 찾는다 (기본 프로필 먼저)
    Private Shared Function FindBookmarkFiles(ByVal userDataDir As String, ByVal title As String) As List(Of KeyValuePair(Of String, String))
        Dim found As New List(Of KeyValuePair(Of String, String))
        Try
            If Not System.IO.Directory.Exists(userDataDir) Then Return found

            ' Default comes first, then shorter names, then by name, so "Profile 2" (9 characters)
            ' comes before "Profile 10" (10 characters).
            Dim profiles = System.IO.Directory.GetDirectories(userDataDir) _
                .Select(Function(d) System.IO.Path.GetFileName(d)) _
                .Where(Function(n) n.Equals("Default", StringComparison.OrdinalIgnoreCase) OrElse
                                   n.StartsWith("Profile ", StringComparison.OrdinalIgnoreCase)) _
                .OrderBy(Function(n) If(n.Equals("Default", StringComparison.OrdinalIgnoreCase), 0, 1)) _
                .ThenBy(Function(n) n.Length) _
                .ThenBy(Function(n) n, StringComparer.OrdinalIgnoreCase)

            For Each profile In profiles
                ' userDataDir must end with a backslash, since the profile name is appended with
                ' no separator.
                Dim bookmarkFile = userDataDir & profile & "\Bookmarks"
                If System.IO.File.Exists(bookmarkFile) Then
                    Dim label = If(profile.Equals("Default", StringComparison.OrdinalIgnoreCase),
                                   title,
                                   title & " (" & AppGlobals.GetValidFolderName(profile) & ")")
                    found.Add(New KeyValuePair(Of String, String)(bookmarkFile, label))
                End If
            Next
        Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse
                                   TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is ArgumentException
        End Try
        Return found
    End Function
#End Region

#Region "트리뷰 노드 클릭"

    '폴더 트리뷰에서 마우스 클릭
    Private Sub tvFolder_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tvFolder.NodeMouseClick
        Dim hit As TreeViewHitTestInfo = tvFolder.HitTest(e.X, e.Y)

        Select Case e.Button
            Case MouseButtons.Right
                ' Select the node under the mouse pointer for a better experience
                _bRightButton = True

                tvFolder.SelectedNode = e.Node
                NodeClick(e.Node)
                ' NodeClickCore reads this flag to skip the open/close toggle and the expand, so
                ' it must be set before NodeClick and cleared after.
                _bRightButton = False


                '최상위 폴더가 아니라면
                If e.Node IsNot FirstNode Then
                    ' Show the context menu.
                    bnFolderPop.Show(tvFolder, e.Location)
                End If
            Case MouseButtons.Left
                If hit.Location = TreeViewHitTestLocations.Label OrElse _
                hit.Location = TreeViewHitTestLocations.Image Then
                    tvFolder.SelectedNode = e.Node

                    NodeClick(e.Node)
                End If
        End Select

    End Sub

    '트리뷰 노드-선택 변경
    '키보드로 방향키 이용 중 클릭이 안듬. 키보드 입력만 받아
    Private Sub tvFolder_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvFolder.AfterSelect
        ' Mouse clicks already call NodeClick from NodeMouseClick, so only keyboard moves are
        ' handled here; otherwise a click would load the folder twice.
        If e.Action = TreeViewAction.ByKeyboard Then
            NodeClick(e.Node)
        End If

    End Sub
    Private Sub tvFolder_AfterCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvFolder.AfterCheck
        ' Setting Checked from code raises this event with action Unknown, so the unchecks below
        ' and the Checked = True in AddFolder neither re-enter these checks nor save anything.
        If e.Action <> TreeViewAction.Unknown Then
            If e.Node.Checked Then
                ''인덱스에서 풀 패스 이미 가지기 때문에 호출 프로세스 제거
                Dim fullPath = e.Node.Name

                ' 드라이브 전체 루트(예: C:)를 경고 없이 다시 체크하지 않도록 해제.
                ' 드라이브 전체 백업은 폴더 단위 항목 구조와 맞지 않는 과도하게 큰 백업이 되므로,
                ' 사용자가 그 안의 개별 폴더를 항목으로 넣어 명시적으로 관리하도록 돌린다.
                If IsDriveRoot(fullPath) Then
                    e.Node.Checked = False
                    Info("드라이브 전체(" & fullPath & ")는 백업할 수 없습니다. " &
                        "목록에서 제거하고 그 안의 폴더를 [폴더추가]로 넣어 주세요.")
                    ' Saved here because Exit Sub skips the save at the end; without it the stored
                    ' state would keep the drive checked.
                    SettingsStore.SetConfig(fullPath, "Check", False)
                    Exit Sub
                End If

                '최상위에 들어가는 폴더 중복 체크
                If Not ConfirmOverlap(fullPath, e.Node) Then
                    '겹침 경고에서 취소 선택 시 다시 체크하지 않는다.
                    e.Node.Checked = False
                    ' Leaves before the save below, so the stored check state is not updated when
                    ' the overlap warning is cancelled.
                    Exit Sub
                End If

            End If


            SettingsStore.SetConfig(e.Node.Name, "Check", e.Node.Checked)
        End If

    End Sub

    '실제 클릭 처리 코드
    Private Sub NodeClick(ByVal node As TreeNode)
        If node Is Nothing Then
            lvFile.Items.Clear()
            Return
        End If

        ' Only top-level named entries other than FirstNode can be removed.
        tbDelFolder.Enabled = (node.Parent Is Nothing) AndAlso node IsNot FirstNode AndAlso node.Name.Length > 0
        '표시용 노드(이름 없음)라면 파일 로드 없이 바로 빠져
        If node.Name.Length = 0 Then
            lvFile.Items.Clear()
            Return
        End If

        If tabRight.SelectedTab IsNot tabFiles Then
            tabRight.SelectedTab = tabFiles
        End If

        ' 이번 노드 처리 동안 리스트뷰 다시 그리기 잠시 중단
        lvFile.BeginUpdate()
        '노드마다 경로별 아이콘 한도를 새로 채운다
        _perFileBudget = PerFileIconBudget
        ' EndUpdate runs even if loading throws, so the list is never left frozen.
        Try
            NodeClickCore(node)
        Finally
            lvFile.EndUpdate()
        End Try
    End Sub

    Private Sub NodeClickCore(ByVal node As TreeNode)
        '파일 목록 로딩
        If _fileNodes.Contains(node.Name) Then
            lvFile.Items.Clear()

            Dim fi As New System.IO.FileInfo(node.Name)
            If fi.Exists Then
                AddFileItems(New List(Of ListViewItem) From {MakeFileItem(fi, node.Name, ExceptRules.IsInExceptList(fi.Name, AppGlobals.ExceptFile))})
            End If
            _lastNodeName = node.Name
            Return
        End If

        '하위 폴더 목록 로딩
        If node.Nodes.Count = 0 Then
            '제대로 로드한 후 트리뷰와 파일리스트
            lvFile.Items.Clear()
            LoadSubFolder(node, node.Name, True)
        Else
            tvFolder.BeginUpdate()
            Try
                'OPEN/CLOSE
                If _lastNodeName = node.Name Then
                    '또 클릭한거라면 노드 열고 닫기
                    If _bRightButton Then Exit Try '우측버튼 Toggle하지말고 그냥 펴놔
                    node.Toggle()
                Else
                    '다른 폴더면 업데이트
                    lvFile.Items.Clear()
                    LoadFiles(node, node.Name) '파일 목록만 로딩
                    If Not _bRightButton Then
                        node.Expand() '서브디렉토리 열기
                    End If
                End If
            Finally
                tvFolder.EndUpdate()
            End Try
        End If

        ' Remembered so the next click on the same node toggles it instead of reloading.
        _lastNodeName = node.Name
    End Sub

#End Region

#Region "리스트뷰 파일 읽기"

    ' DPI에 맞춰 조절된 값을 반환한다 (96 DPI 기준 비율).
    Private Function DpiPx(ByVal px As Integer) As Integer
        ' Scales from 96 DPI, e.g. 16 px at 144 DPI -> 24.
        Return CInt(px * Me.DeviceDpi / 96.0)
    End Function

    ' 파일명과 전체 경로로 항목의 아이콘 키를 구한다. 실행 파일처럼
    ' 확장자가 같아도 포장 아이콘(내부 아이콘) 이 달라 보이는 확장자는 경로별로
    ' 따로 구하고, 그 나머지 확장자는 확장자 단위로 공유한다.
    '경로 아이콘은 파일 하나마다 새 비트맵을 만들어 재사용하지 않아, 이미지 목록에
    ' 계속 넣으면 Images 컬렉션이 파일 수만큼 부푼다.
    '결국 Win32 메모리, 핸들, GDI 자원 초과로 .NET OutOfMemoryException "Out of memory.".

    '해결 방법 2) 하나의 경로를 계산할때마다 count 를 하나 차감하고 차감이 끝나면 더이상 계산하지 않고 확장자로 변경

    '해결 방법 1) 아이콘 목록을 최대로 제한하여 차 있으면 확장자로
    Private Function FileIconKey(ByVal name As String, ByVal fullPath As String) As String
        Dim ext = System.IO.Path.GetExtension(name).ToLowerInvariant()

        '포장 아이콘 확장자는 전체 경로로 아이콘을 구한다. p: 접두(s:/e: 와 구분).
        If ShellIcons.PerFileExtensions.Contains(ext) AndAlso Not String.IsNullOrEmpty(fullPath) Then
            ' The p: prefix keeps path keys apart from the e: extension keys in the same image
            ' list. The path is lowercased, so keys ignore case.
            Dim pKey = "p:" & fullPath.ToLowerInvariant()
            '이미 구한 경로는 다시 디스크로 가지 않는다.
            If imlLV.Images.ContainsKey(pKey) Then Return pKey
            ' Two caps apply: at most 300 path icons per node click and 5000 images in the list in
            ' total. Past either cap the shared extension icon is used. The budget is spent even
            ' when no icon is returned.
            If _perFileBudget > 0 AndAlso imlLV.Images.Count < 5000 Then
                '아이콘 창조 한도는 상황에 따라 조정 필요할 수 있음. 5000
                _perFileBudget -= 1
                Dim bmp = ShellIcons.PathIcon(fullPath, False)
                If bmp IsNot Nothing Then
                    imlLV.Images.Add(pKey, ShellIcons.Pad(bmp, imlLV.ImageSize.Width, imlLV.ImageSize.Height))
                    bmp.Dispose()
                    Return pKey
                End If
            End If
        End If

        '한도초과면 확장자별 아이콘
        Dim key = "e:" & ext
        If Not imlLV.Images.ContainsKey(key) Then
            Dim bmp = ShellIcons.ExtensionIcon(ext)
            ' A failed extension lookup is not cached, so it is tried again for the next file with
            ' that extension.
            If bmp Is Nothing Then Return "file"
            imlLV.Images.Add(key, ShellIcons.Pad(bmp, imlLV.ImageSize.Width, imlLV.ImageSize.Height))
            bmp.Dispose()
        End If
        Return key
    End Function

    Private Function PathIconKey(ByVal p As String, Optional ByVal fallback As String = "closedfolder") As String
        '경로가 비었는지 파악
        If String.IsNullOrEmpty(p) Then Return fallback

        Dim key = "s:" & p.ToLowerInvariant()

        '이전에 사용해서 만들어진 경로라면 만들어 놓은걸로 사용 
        If imlTV.Images.ContainsKey(key) = True Then Return key

        '경로로 아이콘 만들어 이미지 목록에 추가
        Dim bmp = ShellIcons.PathIcon(p, False)
        If bmp Is Nothing Then Return fallback
        imlTV.Images.Add(key, bmp)
        Return key
    End Function

    '북마크파일주소에서 웹브라우저 확인-> 고유아이콘 적용
    Private Function BrowserIconKey(ByVal bookmarkFile As String) As String
        Dim exe As String = Nothing
        '크롬 브라우저와 엣지 브라우저 체크
        If bookmarkFile.IndexOf("\Google\Chrome\",
                                StringComparison.OrdinalIgnoreCase) >= 0 Then
            exe = ShellIcons.ProgramExePath("chrome.exe")
        End If
        If bookmarkFile.IndexOf("\Microsoft\Edge\",
                                StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Edge is checked second, so it wins when both paths appear.
            exe = ShellIcons.ProgramExePath("msedge.exe")
        End If
        If Not String.IsNullOrEmpty(exe) Then Return PathIconKey(exe, "file")
        Return "file"
    End Function

    Private Function MakeFileItem(
        ByVal fi As System.IO.FileInfo,
        ByVal fullPath As String,
        ByVal [except] As Boolean) As ListViewItem

        '리스트뷰 아이콘 추가
        Dim lvi = New ListViewItem(fi.Name,
                        If([except], "exceptfile", FileIconKey(fi.Name, fullPath))
                        ) With {.Name = fullPath}

        lvi.SubItems.Add(AppGlobals.GetFExtension(fi.Name))
        '파일 정보 얻기 좋은 게 FileInfo라 여기서 얻어서, 호출자는 FileInfo가 아니라 파일 목록을 바로 넘겨 배치

        Dim length As Long = 0 'UI
        Dim dateText As String = String.Empty
        ' An IOException leaves size 0 and an empty date. Other exceptions propagate to the
        ' caller.
        Try
            length = fi.Length
            dateText = AppGlobals.VbDateString(fi.LastWriteTime)
        Catch ex As System.IO.IOException

        End Try

        ' Floating-point division, e.g. 1536 bytes -> "1.50 KB".
        lvi.SubItems.Add((length / 1024).ToString("#,##0.00") & " KB")
        lvi.SubItems.Add(dateText)

        Return lvi
    End Function

    '다음 트리 노드 추가
    Private Sub LoadSubFolder(
        ByVal pNode As TreeNode,
        ByVal cPath As String,
        ByVal loadFiles As Boolean)

        ' The trailing backslash lets cPath & di.Name form a full path, e.g. "C:\Data" + "Sub" ->
        ' "C:\Data\Sub".
        If cPath.EndsWith("\", StringComparison.Ordinal) = False Then cPath = cPath & "\"
        ' Every child of an excluded folder is shown as excluded, whatever its own name.
        Dim isExceptZone = (pNode.ImageKey = "exceptfolder")
        Dim files = New List(Of ListViewItem)()

        Dim DirCount As Integer = 0
        tvFolder.BeginUpdate()
        Try
            '즉시(하위폴더 로드)
            Dim di As System.IO.FileSystemInfo
            For Each di In BackupEngine.SafeEnumerate(cPath)
                If (di.Attributes And System.IO.FileAttributes.Directory) = System.IO.FileAttributes.Directory Then
                    If DirCount > 200 Then Continue For
                    Dim fullPath As String = cPath & di.Name
                    Dim iconKey = If(isExceptZone OrElse ExceptRules.IsInExceptList(fullPath, AppGlobals.ExceptFolder),
                                     "exceptfolder", "closedfolder") 'parent exception! icon
                    Dim newNode = AddNode(pNode.Nodes, fullPath, di.Name, iconKey,
                                If(iconKey = "exceptfolder", iconKey, "openfolder"))

                    '하위 폴더 노드는 체크박스 숨김
                    If newNode IsNot Nothing Then
                        tvFolder.HideCheckBox(newNode)
                    End If
                    DirCount += 1
                    ' The check runs after the count goes up, so 201 folders are shown and then a
                    ' nameless placeholder. Later folders are skipped above; files are still listed.
                    If DirCount > 200 Then
                        ' The empty Name makes NodeClick clear the list and makes ConfirmOverlap
                        ' and RemoveFolder skip this node.
                        Dim placeholderNode = AddNode(
                            pNode.Nodes, "",
                            "이하 폴더 표시 생략....", "closedfolder", Nothing)
                        placeholderNode.ForeColor = System.Drawing.Color.Blue
                        tvFolder.HideCheckBox(placeholderNode)
                    End If
                Else
                    If loadFiles Then
                        '파일은 리스트뷰 항목으로 추가
                        files.Add(MakeFileItem(
                            DirectCast(di, System.IO.FileInfo), cPath & di.Name,
                            isExceptZone OrElse ExceptRules.IsInExceptList(di.Name,
                                                               AppGlobals.ExceptFile)
                        ))
                    End If
                End If

            Next

            AddFileItems(files)

            '마지막으로 선택한 노드 선택
            tvFolder.SelectedNode = pNode
        Finally
            tvFolder.EndUpdate()
        End Try
    End Sub

    '  파일만 로드
    Private Sub LoadFiles(ByVal node As TreeNode, ByVal cPath As String)
        If Not cPath.EndsWith("\", StringComparison.Ordinal) Then cPath &= "\"
        Dim isExceptZone = node.ImageKey = "exceptfolder"
        Dim files = New List(Of ListViewItem)()
        Dim di As System.IO.FileSystemInfo
        For Each di In BackupEngine.SafeEnumerate(cPath)
            If (di.Attributes And System.IO.FileAttributes.Directory) = 0 Then
                '파일이 들어왔을 때 목록에 삽입
                files.Add(MakeFileItem(
                      DirectCast(di, System.IO.FileInfo), cPath & di.Name,
                      isExceptZone OrElse ExceptRules.IsInExceptList(di.Name, AppGlobals.ExceptFile)
                ))
            End If
        Next

        AddFileItems(files)
    End Sub

    '파일 항목들을 한 번에 추가 (목록을 먼저 다 만들고 한꺼번에 넣어 더 빠름)
    Private Sub AddFileItems(ByVal items As List(Of ListViewItem))
        If items.Count = 0 Then Return
        lvFile.BeginUpdate()
        lvFile.Items.AddRange(items.ToArray())
        lvFile.EndUpdate()
    End Sub

#End Region

#Region "예외 아이콘 적용"
    '노드와 하위 노드에 예외 폴더 아이콘 적용 (상위 노드의 예외 여부를 이어받음)
    Private Sub ApplyFolderExceptIcon(ByVal node As TreeNode)
        ' The parent's current icon decides whether exclusion is inherited.
        Dim parentExcept = node.Parent IsNot Nothing AndAlso node.Parent.ImageKey = "exceptfolder"
        ApplyFolderExceptIcon(node, parentExcept)
    End Sub

    Private Sub ApplyFolderExceptIcon(ByVal node As TreeNode, ByVal parentExcept As Boolean)
        '파일 노드는 건너뛴다
        If node.Name.Length > 0 AndAlso _fileNodes.Contains(node.Name) Then Return

        If node.Name.Length > 0 Then
            If parentExcept OrElse ExceptRules.IsInExceptList(node.Name, AppGlobals.ExceptFolder) Then
                node.ImageKey = "exceptfolder"
                node.SelectedImageKey = "exceptfolder"
            Else
                '예외가 아니면 원래 아이콘으로 되돌림
                Dim normalKey As String = Nothing
                ' Folders with no stored icon fall back to the closed/open folder pair.
                If Not _normalIcon.TryGetValue(node.Name, normalKey) Then
                    normalKey = "closedfolder"
                End If
                If node.ImageKey <> normalKey Then
                    node.ImageKey = normalKey
                    node.SelectedImageKey = If(normalKey = "closedfolder", "openfolder", normalKey)
                End If
            End If
        End If

        ' Children inherit from this node's final icon. Nameless placeholder nodes pass the
        ' parent's state down unchanged.
        Dim isExcept = node.ImageKey = "exceptfolder"
        For Each child As TreeNode In node.Nodes
            ApplyFolderExceptIcon(child, isExcept)
        Next
    End Sub

    '트리뷰(onlyFile 이 아닐 때)와 리스트뷰 항목에 예외 아이콘 다시 적용
    Private Sub ApplyExceptIcon(Optional ByVal onlyFile As Boolean = False)
        ' Callers that pass True have already updated the affected subtree themselves, so the full
        ' tree walk is skipped.
        If Not onlyFile Then
            tvFolder.BeginUpdate()
            For Each rootNode As TreeNode In tvFolder.Nodes
                ApplyFolderExceptIcon(rootNode, False)
            Next
            tvFolder.EndUpdate()
        End If

        ' When the selected folder is excluded, every file in the list is shown as excluded.
        Dim folderExcept = tvFolder.SelectedNode IsNot Nothing AndAlso tvFolder.SelectedNode.ImageKey = "exceptfolder"
        lvFile.BeginUpdate()
        For Each item As ListViewItem In lvFile.Items
            Dim key = If(folderExcept OrElse ExceptRules.IsInExceptList(item.Text, AppGlobals.ExceptFile),
                         "exceptfile", FileIconKey(item.Text, item.Name))
            If item.ImageKey <> key Then
                item.ImageKey = key
            End If
        Next
        lvFile.EndUpdate()
    End Sub
#End Region

#Region "폴더 추가"
    Private Sub AddFolder()
        Dim path As String = ShellHelper.BrowseForFolder(
            Me,
            "백업 목록에 추가할 폴더를 선택하세요. 선택된 폴더 및 모든 하위 폴더, 모든 파일이 백업됩니다.",
            "c:\")
        If path.Length = 0 Then
            Return
        End If

        '드라이브 전체 루트(예: C:)는 백업할 수 없다. 드라이브 전체를 백업하면
        '과도하게 크고, 체크 정리/이력 표시 같은 폴더 단위 기능과도 맞지 않는다.
        If IsDriveRoot(path) Then
            Info("드라이브 전체(" & path & ")는 백업할 수 없습니다. " &
                 "그 안의 폴더를 골라 주세요.")
            Exit Sub
        End If

        '기존에 추가되어 있으면 중복 추가 되지 않도록
        If _nodeByKey.ContainsKey(path) OrElse _
            _nodeByKey.ContainsKey(AppGlobals.TrimEndBackslash(path) & "\") OrElse _
            _nodeByKey.ContainsKey(AppGlobals.TrimEndBackslash(path)) Then
            Info("이미 추가된 폴더입니다.")
            Exit Sub
        End If

        '기존 항목과 포개어지지 않도록
        If Not ConfirmOverlap(path, Nothing) Then
            Exit Sub
        End If

        ' The check runs in both directions: the new folder inside the target, or the target
        ' inside the new folder.
        If txtDest.Text.Length > 0 Then
            If AppGlobals.IsSameOrSubPath(path, txtDest.Text) OrElse
                AppGlobals.IsSameOrSubPath(txtDest.Text, path) Then
                Info("백업 경로(" & txtDest.Text &
                         ")와 겹치는 폴더는 추가할 수 없습니다." & vbCrLf &
                         "백업본이 다시 백업되어 끝없이 늘어나기 때문입니다.")
                Exit Sub
            End If
        End If

        TextFileHelper.SaveTextFile(AppGlobals.BackupListFile, TextFileHelper.GetTextFileString(AppGlobals.BackupListFile) & vbCrLf & path)

        Dim fNode = AddNode(tvFolder.Nodes, path, path, "closedfolder", "openfolder")
        fNode.Checked = True
        fNode.ForeColor = Color.Blue
        fNode.NodeFont = New Font(tvFolder.Font, FontStyle.Bold)
        fNode.Text = fNode.Text '쓰잘데기 필요

    End Sub

    '전체 드라이브 루트(예: C:, D:)인지 — 드라이브 전체는 백업 대상이 될 수 없다.
    '경로 보정(끝 '\')을 거친 뒤, 드라이브 문자 하나 + ':' 이어야 루트다.
    '예: 'C:\' -> 'C:' -> True ,  'C:\폴더' -> False ,  'C:-temp' -> False,
    '    '\\서버\공유' -> True('\\서버\공유' 까지가 루트),
    '    '\\서버\공유\하위' -> False('\\서버\공유' 안의 하위 폴더).
    Private Shared Function IsDriveRoot(ByVal p As String) As Boolean
        If String.IsNullOrEmpty(p) Then Return False
        Dim t = AppGlobals.TrimEndBackslash(p.Trim())
        ' "C:" passes, and so does a bare ":". A UNC path passes when it has at most two parts
        ' after "\\", e.g. "\\server" or "\\server\share".
        If t.Length <= 2 AndAlso t.EndsWith(":", StringComparison.Ordinal) OrElse t = "/" Then Return True
        If t.StartsWith("\\", StringComparison.Ordinal) AndAlso
           t.Substring(2).Split(New Char() {"\"c}, StringSplitOptions.RemoveEmptyEntries).Length <= 2 Then Return True 'UNC \\서버\공유 루트
        Return False
    End Function

    '새 폴더(path)가 기존에 있는 항목(self 제외) 안에 포함되거나, 기존 항목을
    ' 포함할 때 경고한다. 사용자가 '함께 백업'(계속)을 선택하면 True, 취소면
    ' False를 돌려준다. self 가 지정되면 그 노드는 비교에서 제외된다.
    ' path 는 self 의 풀 패스다.
    Private Function ConfirmOverlap(ByVal path As String, ByVal self As TreeNode) As Boolean
        ' An empty path or a file entry never triggers a warning.
        If String.IsNullOrEmpty(path) OrElse _fileNodes.Contains(path) Then Return True
        For Each nd In _nodeOrder
            ' Only checked, named, top-level folder entries (or those directly under FirstNode)
            ' are compared.
            If nd Is self OrElse Not nd.Checked OrElse nd.Name.Length = 0 OrElse _
               (nd.Parent IsNot Nothing AndAlso nd.Parent IsNot FirstNode) OrElse _fileNodes.Contains(nd.Name) Then Continue For


            Dim msg As String = Nothing
            If AppGlobals.TrimEndBackslash(nd.Name).Equals(AppGlobals.TrimEndBackslash(path), StringComparison.OrdinalIgnoreCase) Then
                msg = "'" & nd.Text & "' 와 같은 폴더입니다."
            ElseIf AppGlobals.IsSameOrSubPath(path, nd.Name) Then
                msg = "'" & nd.Text & "' 안에 이미 들어 있는 폴더입니다."
            ElseIf AppGlobals.IsSameOrSubPath(nd.Name, path) Then
                msg = "이 폴더 안에 이미 백업하는 '" & nd.Text & "' 폴더가 들어 있습니다."
            End If
            If msg IsNot Nothing Then
                ' Only the first overlap found is reported. Cancel is the default button, so Enter
                ' cancels.
                Return MessageBox.Show(Me, msg & vbCrLf & vbCrLf &
                                       "함께 백업하면 같은 파일이 두 번 복사됩니다." & vbCrLf &
                                       "그래도 추가할까요?" & vbCrLf & vbCrLf & path,
                                       AppGlobals.AppTitle, MessageBoxButtons.OKCancel,
                                       MessageBoxIcon.Exclamation,
                                       MessageBoxDefaultButton.Button2) = DialogResult.OK
            End If
        Next
        Return True
    End Function
#End Region

#Region "폴더/파일 예외 등록 및 제거"
    '백업 목록에서 폴더 제거
    Private Sub RemoveFolder()
        '비어있으면 냅둬
        Dim selectedNode = tvFolder.SelectedNode
        ' Only top-level entries can be removed.
        If selectedNode Is Nothing OrElse selectedNode.Name.Length = 0 OrElse _
            selectedNode.Parent IsNot Nothing Then Exit Sub


        '최상위 폴더이면 삭제 안되게
        If FirstNode IsNot Nothing AndAlso _
            AppGlobals.ContainsText(selectedNode.FullPath, FirstNode.Text) Then
            Exit Sub
        End If

        ' Any answer other than No goes ahead with the removal.
        If Ask(selectedNode.Text & " 폴더를 백업 목록에서 제거하시겠습니까? (실제 폴더가 삭제되는 것은 아님. 목록에서만 제거됨)") <> DialogResult.No Then

            Dim lines = TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.BackupListFile))
            Dim keptLines = lines.Select(
                Function(x) x.Trim()) _
                .Where(Function(x) Not AppGlobals.Like(selectedNode.Name, x))


            TextFileHelper.SaveTextFile(AppGlobals.BackupListFile, String.Join(vbCrLf, keptLines))

            lvFile.Items.Clear()
            ' The neighbour is taken before Remove, while NextNode and PrevNode still point to it.
            Dim neighborNode = If(selectedNode.NextNode, selectedNode.PrevNode)
            ForgetTree(selectedNode)
            selectedNode.Remove()
            If neighborNode IsNot Nothing Then tvFolder.SelectedNode = neighborNode
        End If

    End Sub

    'ExceptFolder 추가
    Private Sub AddExceptFolder()
        Dim node = tvFolder.SelectedNode
        If node Is Nothing OrElse node.Name.Length = 0 Then Return
        If _fileNodes.Contains(node.Name) Then
            Info(node.Text + " 항목은 폴더가 아니어서 예외 폴더로 넣을 수 없습니다." +
                 " 백업하지 않으려면 체크를 해제하세요.")
            Return
        End If
        ' The check is on the icon, so a folder inside an excluded folder also counts as already
        ' excluded.
        If node.ImageKey = "exceptfolder" Then
            Info(node.Name + " 폴더는 이미 예외 폴더에 있습니다.")
            Return
        End If

        If Ask("다음 폴더를 백업 예외 폴더로 추가하여 백업되지 않도록 합니다. 계속하시겠습니까?" & vbCrLf & vbCrLf & node.Name) <> DialogResult.No Then

            Dim newText = TextFileHelper.GetTextFileString(AppGlobals.ExceptFolderFile) & vbCrLf & node.Name
            TextFileHelper.SaveTextFile(AppGlobals.ExceptFolderFile, newText)
            ' The rule is rebuilt right after saving, so the icon refresh below uses the new list.
            AppGlobals.ExceptFolder = ExceptRules.GetFinalRegExpress(newText, True)
            node.ImageKey = "exceptfolder"
            node.SelectedImageKey = "exceptfolder"
            '하위폴더에도 예외 아이콘 적용
            ApplyFolderExceptIcon(node)
            ApplyExceptIcon(True)


        End If
    End Sub

    '선택된 폴더 제외 제거
    Private Sub DelExceptFolder()
        Dim selectedFolder As String


        Dim selectedNode = tvFolder.SelectedNode
        If selectedNode Is Nothing OrElse selectedNode.Name.Length = 0 Then Return
        selectedFolder = AppGlobals.TrimEndBackslash(selectedNode.Name.ToLower)


        Dim lines = TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.ExceptFolderFile))
        ' Every remaining line is lowercased, so the whole file is saved in lower case.
        Dim keptLines = lines.Select(Function(x) x.ToLower).Where(Function(x) Not AppGlobals.Like(selectedFolder, x))
        Dim newText = String.Join(vbCrLf, keptLines)

        TextFileHelper.SaveTextFile(AppGlobals.ExceptFolderFile, newText)
        AppGlobals.ExceptFolder = ExceptRules.GetFinalRegExpress(newText, True)
        ' This reset is only a start. ApplyFolderExceptIcon puts the excluded icon back if the
        ' parent is excluded or another pattern still matches.
        selectedNode.ImageKey = "closedfolder"
        selectedNode.SelectedImageKey = "openfolder"

        '하위폴더의 예외 아이콘도 다시 적용
        ApplyFolderExceptIcon(selectedNode)
        ApplyExceptIcon(True)

    End Sub


    '현재 선택된 파일 항목 (구 SelectedItems().Item(0))
    Private ReadOnly Property SelectedFileItem() As ListViewItem
        Get
            ' Falls back to the focused item when nothing is selected.
            If lvFile.SelectedItems.Count > 0 Then Return lvFile.SelectedItems(0)
            Return lvFile.FocusedItem
        End Get
    End Property


    'ExceptFile 추가
    Private Sub AddExceptFile()
        Dim selectedFile = SelectedFileItem
        If selectedFile Is Nothing OrElse selectedFile.Name.Length = 0 Then Return

        Dim exceptMask As String = UiHelper.InputText(Me, "다음 문자열을 예외 파일 목록에 등록하여 백업되지 않도록 합니다.", "백업 예외 문자열 등록", "*." + selectedFile.SubItems(1).Text)
        exceptMask = exceptMask.Trim()

        If exceptMask.Length = 0 Then Return

        ' For example, "*.db" (4 characters) passes and "*.c" is rejected.
        If exceptMask.Length < 4 Then
            Info("예외 문자열을 최소 4글자 이상이 되어야 합니다.")
            Exit Sub
        End If
        If exceptMask.Contains("\") Then
            Info("'\' 문자열은 추가할 수 없습니다.")
            Exit Sub
        End If
        '그외에는 " *. " 만 입력하지 못하게 한다.
        Dim stripped = exceptMask.Replace("*", "")
        ' Rejects masks made only of '*' with at most one '.', e.g. "****" or "**.*".
        If stripped.Length = 0 OrElse stripped = "." Then
            Info(exceptMask + " 문자는 추가할 수 없습니다. 좀 더 정확한 문자열을 지정해 주십시오.")
            Exit Sub
        End If

        Dim maskLower = exceptMask.ToLower
        ' The new mask is kept in its typed case. Existing lines are lowercased, and lines it
        ' matches through AppGlobals.Like are dropped.
        Dim newLines As New List(Of String) From {exceptMask}
        newLines.AddRange(TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.ExceptFileFile)) _
        .Select(Function(x) x.ToLower()).Where(Function(x) Not AppGlobals.Like(maskLower, x)))
        Dim newText = String.Join(vbCrLf, newLines)
        TextFileHelper.SaveTextFile(AppGlobals.ExceptFileFile, newText)
        AppGlobals.ExceptFile = ExceptRules.GetFinalRegExpress(newText, False)

        ApplyExceptIcon(True)

    End Sub

    'except 제거
    Private Sub DelExceptFile()
        Dim mask As String

        Dim item = SelectedFileItem
        If item Is Nothing OrElse item.Name.Length = 0 Then Return

        ' Only lines matching "*." plus the file's extension column are removed; other masks that
        ' exclude this file stay.
        mask = ("*." + item.SubItems(1).Text).ToLower


        Dim lines = TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.ExceptFileFile))
        Dim newText = String.Join(vbCrLf, lines.Select(Function(x) x.ToLower).Where(Function(x) Not AppGlobals.Like(mask, x)))
        TextFileHelper.SaveTextFile(AppGlobals.ExceptFileFile, newText)

        AppGlobals.ExceptFile = ExceptRules.GetFinalRegExpress(newText, False)
        ApplyExceptIcon(True)


    End Sub

#End Region

#Region "정렬기"
    'LIST 컬럼 클릭 시 정렬
    Private Sub lvFile_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs) Handles lvFile.ColumnClick

        _sorter.Column = e.Column
        ' The column's Tag string selects how the values are compared.
        _sorter.Kind = CStr(lvFile.Columns(e.Column).Tag)
        ' The direction flips on every click, even when the column changes.
        _sorter.Descending = Not _sorter.Descending

        lvFile.ListViewItemSorter = _sorter

        lvFile.Sort()

    End Sub


#End Region


    '파일 목록에서 우클릭 시 팝업 메뉴
    Private Sub lvFile_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvFile.MouseUp
        ' The menu opens only when a file is selected or focused.
        If e.Button = MouseButtons.Right AndAlso SelectedFileItem IsNot Nothing Then
            bnFilePop.Show(lvFile, e.Location)
        End If
    End Sub

End Class
