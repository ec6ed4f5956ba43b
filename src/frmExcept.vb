''' <summary>
''' 제외 폴더/파일 설정 창.
''' </summary>
Public Class frmExcept

    ''' <summary>
    ''' 제외 폴더/파일이 변경되었는지 여부.
    ''' </summary>
    Property IsChanged As Boolean

    ''' <summary>
    ''' Image list shared by the three list views. It stays Nothing when the parameterless
    ''' constructor is used.
    ''' </summary>
    Private ReadOnly _images As ImageList

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal images As ImageList)
        ' Chaining to New() makes sure InitializeComponent has created the controls before the
        ' image list is stored.
        Me.New()
        _images = images
    End Sub

    Private Sub frmExcept_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Icon = UiHelper.LoadIcon("App.ico", 0)
        ' Starts at False on every load, so only a later OK press marks the settings as changed.
        Me.IsChanged = False

        UiHelper.SetFormCenter(Me, Me.Owner)

        ' The image list is attached before LoadExcept fills the lists, so the "exceptfolder" and
        ' "exceptfile" image keys resolve to icons.
        Me.lvFolder.SmallImageList = _images
        Me.lvFile.SmallImageList = _images
        Me.lvFolderStr.SmallImageList = _images

        LoadExcept()

        Win11Theme.SetColumnWidths(Me.lvFolder, New Integer() {465})
        Win11Theme.SetColumnWidths(Me.lvFolderStr, New Integer() {285})
        Win11Theme.SetColumnWidths(Me.lvFile, New Integer() {285})
        Win11Theme.Apply(Me)

    End Sub

    Private Sub LoadExcept()

        ' The folder exclusion file holds real folder paths and name patterns mixed together.
        ' Lines are trimmed and then split by IsFullPathLine into the upper and lower lists. Only
        ' the pattern lines go through NormalizeFolderPattern.
        Dim lines As String() = TextFileHelper.SplitLines(TextFileHelper.GetTextFileString(AppGlobals.ExceptFolderFile))
        Dim trimmed = lines.Select(Function(x) x.Trim).ToList
        FillList(Me.lvFolder, String.Join(vbCrLf, trimmed.Where(AddressOf ExceptRules.IsFullPathLine)), "exceptfolder")
        FillList(Me.lvFolderStr, String.Join(vbCrLf, trimmed.Where(Function(x) Not ExceptRules.IsFullPathLine(x)).Select(AddressOf ExceptRules.NormalizeFolderPattern)), "exceptfolder")
        FillList(Me.lvFile, TextFileHelper.GetTextFileString(AppGlobals.ExceptFileFile), "exceptfile")

    End Sub


    ''' <summary>
    ''' Each item's key and text are the line itself. This skips empty lines and any line whose key
    ''' already exists, so a file with repeated entries loads each entry once.
    ''' </summary>
    Private Shared Sub FillList(ByVal lv As ListView, ByVal text As String, ByVal imageKey As String)
        lv.BeginUpdate()
        For Each line In TextFileHelper.SplitLines(text)
            If line.Length > 0 AndAlso Not lv.Items.ContainsKey(line) Then
                lv.Items.Add(line, line, imageKey)
            End If
        Next
        lv.EndUpdate()
    End Sub


    Private Sub cmdAddFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddFile.Click
        Dim input = UiHelper.InputText(Me, _
            "예외 문자열을 입력하세요. 쉼표(,)로 구분하면 여러 개를 한 번에 추가합니다." & vbCrLf & _
            "예) *.bak, abc*.*, ~$*    (* 는 여러 글자, ? 는 한 글자)", "예외 문자열 입력", "")
        AddMany(Me.lvFile, "exceptfile", input, AddressOf ValidateFileEntry)
    End Sub

    Private Sub cmdAddFolderStr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddFolderStr.Click
        Dim input = UiHelper.InputText(Me, _
            "제외할 폴더 문자열을 입력하세요. 위치에 상관없이 이름이 맞는 폴더와 하위 폴더를 백업하지 않습니다." & vbCrLf & _
            "쉼표(,)로 구분하면 여러 개를 한 번에 추가합니다." & vbCrLf & _
            "예) \obj\, \bin\, \temp*\, \src\bin\", "예외 폴더 문자열 입력", "")
        AddMany(Me.lvFolderStr, "exceptfolder", input, AddressOf ValidateFolderEntry)
    End Sub

    ''' <summary>
    ''' Returns the entry unchanged and only sets reason when it rejects it. For example, "ab" is
    ''' too short, and "*.*" strips down to "." and is refused because it would match every file.
    ''' "a?*" strips to "a" and is accepted.
    ''' </summary>
    Private Shared Function ValidateFileEntry(ByVal d As String, ByRef reason As String) As String
        If d.Length < 3 Then
            reason = "3글자 이상 써야 합니다"
        ElseIf d.Contains("\") Then
            reason = "'\' 문자는 쓸 수 없습니다"
        Else
            Dim stripped = d.Replace("*", "").Replace("?", "")
            If stripped.Length = 0 OrElse stripped = "." Then
                reason = "모든 파일이 제외되는 문자열입니다"
            End If
        End If
        Return d
    End Function

    ''' <summary>
    ''' Real paths are refused here and sent to the folder browser button instead. Any other entry
    ''' is stored in its normalized form. An empty normalized result means the pattern is refused.
    ''' </summary>
    Private Shared Function ValidateFolderEntry(ByVal raw As String, ByRef reason As String) As String
        Dim result As String
        If ExceptRules.IsFullPathLine(raw) Then
            reason = "실제 폴더는 위쪽의 [폴더추가..] 로 추가해 주십시오"
            result = raw
        Else
            Dim normalized = ExceptRules.NormalizeFolderPattern(raw)
            If normalized.Length = 0 Then
                reason = "모든 폴더가 제외되는 문자열이거나 : < > | "" 문자가 들어 있습니다"
            End If
            result = normalized
        End If
        Return result
    End Function

    ''' <summary>
    ''' Contract for validators: reason stays Nothing when the item is accepted, and the return
    ''' value is the text to store and compare for duplicates.
    ''' </summary>
    Private Delegate Function ItemValidator(ByVal item As String, ByRef reason As String) As String

    ''' <summary>
    ''' 입력 문자열을 쉼표로 나누어 검증 후 추가. (문자열 옵션용)
    ''' </summary>
    Private Sub AddMany(ByVal lv As ListView, ByVal imageKey As String, ByVal input As String, ByVal validate As ItemValidator)

        ' A Nothing input is treated as empty. For example, " *.bak, ,abc*" becomes the two items
        ' "*.bak" and "abc*". Blank pieces are dropped without being reported.
        Dim items = (If(input, String.Empty)).Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0).ToList()
        If items.Count = 0 Then Exit Sub

        Dim added As New List(Of ListViewItem)
        Dim rejected As New List(Of String)
        lv.BeginUpdate()
        For Each raw In items
            Dim reason As String = Nothing
            Dim normalized = validate(raw, reason)
            If reason IsNot Nothing Then
                rejected.Add(raw & " : " & reason)
            ElseIf lv.Items.ContainsKey(normalized) Then
                rejected.Add(normalized & " : 이미 추가되어 있습니다")
            Else
                added.Add(lv.Items.Add(normalized, normalized, imageKey))
            End If
        Next
        ' The selection is replaced by exactly the newly added items, and the last one is scrolled
        ' into view and focused.
        lv.SelectedItems.Clear()
        For Each item In added
            item.Selected = True
        Next
        lv.EndUpdate()
        If added.Count > 0 Then
            added(added.Count - 1).EnsureVisible()
            added(added.Count - 1).Focused = True
        End If

        If rejected.Count > 0 Then
            ' Shown only when something was refused. If some items were also added, their count
            ' comes first, then one line per refused item with its reason.
            Me.Info((If(added.Count > 0, added.Count & "개를 추가했습니다. ", "")) & "다음 항목은 추가하지 않았습니다." & vbCrLf & vbCrLf & String.Join(vbCrLf, rejected))
        End If
    End Sub

    Private Sub cmdDelFolderStr_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelFolderStr.Click
        RemoveSelected(Me.lvFolderStr)
    End Sub

    Private Sub cmdAddFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddFolder.Click

        Dim folderPath = ShellHelper.BrowseForFolder(Me, "예외 폴더를 선택하세요. 선택된 폴더 및 그 하위의 파일은 백업되지 않습니다.", "c:\")
        ' An empty result ends the handler with nothing added. A path shorter than four
        ' characters, such as "c:\", is treated as a drive root and refused, while "c:\a" passes.
        If folderPath.Length = 0 Then Exit Sub
        If folderPath.Length < 4 Then
            Me.Info("루트 폴더는 추가할 수 없습니다.")
            Exit Sub
        End If
        If Me.lvFolder.Items.ContainsKey(folderPath) Then
            Me.Info("이미 추가된 폴더입니다.")
            Exit Sub
        End If

        AddAndSelect(Me.lvFolder, folderPath, "exceptfolder")

    End Sub

    ''' <summary>
    ''' Does not check for duplicates itself, so callers must check first.
    ''' </summary>
    Private Shared Sub AddAndSelect(ByVal lv As ListView, ByVal d As String, ByVal imageKey As String)
        lv.SelectedItems.Clear()
        Dim addedItem = lv.Items.Add(d, d, imageKey)
        addedItem.EnsureVisible()
        addedItem.Selected = True
        addedItem.Focused = True
    End Sub

    Private Sub cmdDelFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelFile.Click
        RemoveSelected(Me.lvFile)
    End Sub

    Private Sub cmdDelFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelFolder.Click
        RemoveSelected(Me.lvFolder)
    End Sub

    Private Shared Sub RemoveSelected(ByVal lv As ListView)
        lv.BeginUpdate()
        ' Walks backwards so that RemoveAt does not shift the indexes of items not yet visited.
        For i As Integer = lv.Items.Count - 1 To 0 Step -1
            If lv.Items.Item(i).Selected = True Then lv.Items.RemoveAt(i)
        Next
        lv.EndUpdate()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' Real paths are written before patterns into one file, and LoadExcept separates them
        ' again with IsFullPathLine. The same text is turned into the folder expression that
        ' AppGlobals keeps, with True for folders and False for files.
        Dim listText = String.Join(vbCrLf, Me.lvFolder.Items.Cast(Of ListViewItem).Concat(Me.lvFolderStr.Items.Cast(Of ListViewItem)).Select(Function(x) x.Text))
        TextFileHelper.SaveTextFile(AppGlobals.ExceptFolderFile, listText)
        AppGlobals.ExceptFolder = ExceptRules.GetFinalRegExpress(listText, True)
        listText = String.Join(vbCrLf, Me.lvFile.Items.Cast(Of ListViewItem).Select(Function(x) x.Text))
        TextFileHelper.SaveTextFile(AppGlobals.ExceptFileFile, listText)
        AppGlobals.ExceptFile = ExceptRules.GetFinalRegExpress(listText, False)

        ' Only OK sets this, so Cancel or closing the window leaves it False for the caller to
        ' check.
        Me.IsChanged = True
        Me.Close()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub Info(ByVal msg As String)
        MessageBox.Show(Me, msg, AppGlobals.AppTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
