Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' 하단 상태줄이 비었을 때 보이는 문구 (메인 상태창 전용)
    Private Const DefaultStatus As String =
        "앗!백업 - 평소 백업은 아무리 강조해도 지나치지 않습니다 !!"

    ' ===== 즐겨찾기 폴더 (Windows 사용자 파일) =====
    Private Const UserFilesKey As String = "windows_user_files"

    ' ===== 빠른 탐색 =====
    ' 폴더를 찾을 때마다 트리 전체를 순회하지 않도록
    ' 전체 경로로 바로 찾을 수 있는 표와 파일 경로 집합을 둡니다.
    ' key = 경로, value = 그 폴더를 나타내는 TreeNode.
    Private ReadOnly _nodeByKey As New Dictionary(Of String, TreeNode)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds nodes in the order they appear when the tree is fully expanded. FirstNode reads
    ''' element 0.
    ''' </summary>
    Private ReadOnly _nodeOrder As New List(Of TreeNode)   ' 트리를 펼쳤을 때 보이는 순서
    ''' <summary>
    ''' Lookups ignore case, so two paths that differ only in letter case count as the same file.
    ''' </summary>
    Private ReadOnly _fileNodes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) ' 파일인 노드 경로
    ' ===== 기본 폴더 셋업(Defaults) =====
    ' 기본 폴더 묶음을 반영했는지 기록하는 자리. 새 폴더를 더하면 이 버전을 올립니다.
    Private Const DefaultsAddedSection As String = "DefaultFolders"
    Private Const DefaultsAddedKey As String = "Added_2026_12_11_4"

    ' ===== 아이콘 (DPI 대응) =====
    ' 배율이 바뀌면 원본(.ico)을 그 배율에 맞는 크기로 다시 읽어
    ' 이미지 목록을 새로 채웁니다.
    Private ReadOnly imlTV As New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit, .ImageSize = New System.Drawing.Size(16, 16)}
    Private ReadOnly imlLV As New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit, .ImageSize = New System.Drawing.Size(16, 16)}
    Private ReadOnly _sorter As New ListViewSorter()
    Private _bRightButton As Boolean
    Private _lastNodeName As String = String.Empty
    ' 사용방법 안내를 이미 보여 줬는지
    Private _helpShown As Boolean
    Private _closeAfterCopy As Boolean

    ' ===== 백업 엔진 / 진행 화면 =====
    ' 복사는 BackupEngine이 수행하고, 진행 상황은 진행 화면이 표시합니다.
    Private _engine As BackupEngine
    Private _copyForm As frmCopyProcess
    Private _cancelSign As Boolean
    Private _OnCopy As Boolean
    ' CancelSign과 별도로 사용자의 취소를 구분한다
    Private _userCancelled As Boolean

    Private _treeCard As CardPanel
    Private _imagesDpi As Integer

    Private Const SplitKey As String = "frmMain-Split"
    Private _updateBusy As Boolean
    Private _updateRestarting As Boolean
    ' 새 버전의 시작을 기다리는 동안 True. 그 사이에 닫기를 누르면 _closeAfterRestart 로 미룬다.
    Private _restartWaiting As Boolean
    Private _closeAfterRestart As Boolean
    Private _pendingUpdate As AutoUpdate.UpdateInfo
    Private _updateNotice As String
    Private WithEvents _noticeTimer As New System.Windows.Forms.Timer()
    Private _shareHot As Boolean
    Private Const GuideLastVersionKey As String = "LastRunVersion"
    Private ReadOnly _guideNavy As System.Drawing.Color = System.Drawing.Color.FromArgb(30, 64, 124)
    Private ReadOnly _guideGray As System.Drawing.Color = System.Drawing.Color.FromArgb(96, 104, 116)
    Private ReadOnly _guideLine As System.Drawing.Color = System.Drawing.Color.FromArgb(222, 228, 238)
    Private Const SummarySection As String = "LastBackupSummary"
    Private Const SummaryTimeFormat As String = "yyyy-MM-dd HH:mm:ss"
    Private _guideLayouting As Boolean
    Private ReadOnly _normalIcon As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Const PerFileIconBudget As Integer = 300
    Private _perFileBudget As Integer = PerFileIconBudget
    Private _activityOverride As String
    Private Const SpeedWindowSeconds As Double = 10.0
    Private ReadOnly _speedSamples As New Queue(Of SpeedSample)()
    Private ReadOnly _speedClock As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
    Private _speedSerial As Integer = -1
    Private _speedLastShown As Double
    Private _rootStartTime As Double
    Private _sumCopiedFiles As Long
    Private _sumCopiedBytes As Long
    Private _sumCheckedFiles As Long
    Private _sumRoots As Integer
    Private _backupError As String = String.Empty
    Private _backupStart As DateTime

    Private components As System.ComponentModel.IContainer
    Friend WithEvents tbAddFolder As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbDelFolder As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbExcept As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tbBackUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents splitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents tvFolder As NoCheckTreeView
    Friend WithEvents tabRight As System.Windows.Forms.TabControl
    Friend WithEvents tabFiles As System.Windows.Forms.TabPage
    Friend WithEvents tabHowTo As System.Windows.Forms.TabPage
    Friend WithEvents pnlHowTo As System.Windows.Forms.Panel
    Friend WithEvents tabNews As System.Windows.Forms.TabPage
    Friend WithEvents pnlNews As System.Windows.Forms.Panel
    Friend WithEvents lvFile As System.Windows.Forms.ListView
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colExt As System.Windows.Forms.ColumnHeader
    Friend WithEvents colSize As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDate As System.Windows.Forms.ColumnHeader
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents fraDest As System.Windows.Forms.GroupBox
    Friend WithEvents txtDest As System.Windows.Forms.TextBox
    Friend WithEvents cmdDest As System.Windows.Forms.Button
    Friend WithEvents cmdExplorer As System.Windows.Forms.Button
    Friend WithEvents cmdBackUp As System.Windows.Forms.Button
    Friend WithEvents lblFreeDisk As System.Windows.Forms.Label
    Friend WithEvents lblLastBackup As System.Windows.Forms.Label
    Friend WithEvents picBanner As ShineBanner
    Friend WithEvents bnFolderPop As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAddExceptFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelExceptFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPopSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExplorer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bnFilePop As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAddExceptFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelExceptFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents uiTimer As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function SendMessagePtr(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ' ===== 사용방법 / 새로운 기능 탭 내용 =====
    Private Shared ReadOnly HowToHeader As String() = {"앗!백업 사용방법", "다섯 단계면 충분합니다."}
    ''' <summary>
    ''' Each row holds the step label, an icon file name or Nothing, a title, and a body whose lines
    ''' are split with vbLf.
    ''' </summary>
    Private Shared ReadOnly HowToItems As String()() = {
        New String() {"1", "tv_addfolder.ico", "백업할 폴더 고르기", "왼쪽 목록에서 백업할 폴더에 체크하세요." & vbLf & "목록에 없는 폴더는 [폴더추가]로 넣습니다."},
        New String() {"2", "tv_openfolder.ico", "백업 경로 정하기", "아래 [백업경로] 단추로 외장하드나 D 드라이브처럼" & vbLf & "공간이 넉넉한 곳을 고르세요."},
        New String() {"3", "tv_exceptfolder.ico", "빼고 싶은 것 정하기 (선택)", "[예외설정]에서 백업하지 않을 폴더나 파일을 정합니다." & vbLf & "예)  \obj\ 폴더,  *.bak 파일"},
        New String() {"4", "btn_backup.ico", "백업시작", "[백업시작]을 누르면 진행 창이 뜹니다." & vbLf & "두 번째부터는 바뀐 파일만 복사해서 금방 끝납니다."},
        New String() {"5", "btn_explorer.ico", "꺼내 쓰기", "백업 경로 옆 폴더 단추로 백업 폴더를 열고," & vbLf & "필요한 파일을 그대로 복사해 쓰면 됩니다."},
        New String() {"tip", Nothing, "팁", "첫 백업은 오래 걸릴 수 있으니 퇴근 전에 걸어 두세요." & vbLf & "하루 한 번, 습관처럼 눌러 주세요."}
    }
    Private Shared ReadOnly NewsHeader As String() = {"새로운 기능", "최근에 바뀐 점입니다."}
    ''' <summary>
    ''' Each row holds "new" or "old", an unused icon slot, a version label, and a body of bullet
    ''' lines split with vbLf.
    ''' </summary>
    Private Shared ReadOnly NewsItems As String()() = {
        New String() {"new", Nothing, "2026.12.11.14", "•  일부 PC에서 실행하자마자 말없이 꺼지던 문제를 고쳤습니다." & vbLf & "•  시작할 때 단계별 기록을 남겨, 문제가 생기면 원인을 바로 찾을 수 있습니다."},
        New String() {"old", Nothing, "2026.12.11.12", "•  자동 업데이트를 더 튼튼하게: 새 버전이 시작하지 못하면 원래 버전으로 되돌리고, 단계마다 Log\업데이트기록.log 에 남깁니다."},
        New String() {"old", Nothing, "2026.12.11.11", "•  .NET Framework 4.7.2 이상이 깔린 PC면 실행됩니다. (설치판이 미리 확인하고, 없으면 안내합니다.)"},
        New String() {"old", Nothing, "2026.12.11.9", "•  메뉴줄 오른쪽 끝 [지인에게 앗백업 소개하기]: 소개 글을 복사해 카카오톡·문자로 보내거나, QR 코드를 휴대폰 카메라로 찍게 할 수 있습니다."},
        New String() {"old", Nothing, "2026.12.11.8", "•  Windows 화면 배율(125%·150%·200%)에 맞춰 글자·아이콘·카드가 또렷하게 커집니다." & vbLf & "•  배율이 다른 모니터로 창을 옮겨도 흐려지지 않고 그 모니터에 맞게 다시 그립니다."},
        New String() {"old", Nothing, "2026.12.11.7", "•  바탕화면, 사진, 동영상, 카카오톡 받은 파일, 크롬·엣지 북마크가 기본 목록에 들어갔습니다." & vbLf & "•  쓰시던 분은 새 항목이 체크 해제로 들어갑니다. 원하는 것만 체크하세요." & vbLf & "•  오른쪽에 [사용방법]·[새로운 기능] 탭이 생기고, 지난 백업 결과를 한눈에 봅니다." & vbLf & "•  폴더를 누를 때 파일 목록이 떨리지 않고 부드럽게 바뀝니다." & vbLf & "•  C:\, D:\ 같은 드라이브 전체는 넣을 수 없고, 겹치는 폴더를 넣으면 두 번 복사된다고 알려 줍니다." & vbLf & "•  백업 경로를 정하지 않았을 때 외장하드(USB)를 권하는 안내가 나옵니다." & vbLf & "•  폴더와 파일 아이콘이 탐색기와 같아지고, 화면 전체를 카드 모양으로 새로 꾸몄습니다." & vbLf & "•  백업 경로가 백업할 폴더와 겹치면 미리 막아, 백업본이 끝없이 늘어나는 일을 없앴습니다."},
        New String() {"old", Nothing, "2026.12.11.3", "•  설치할 때 진행 막대와 완료 화면이 나옵니다." & vbLf & "•  [마침]을 누르면 바로 실행됩니다."},
        New String() {"old", Nothing, "2026.12.11.2", "•  새 버전이 나오면 알아서 업데이트합니다." & vbLf & "•  바뀐 파일만 받아서 금방 끝납니다."},
        New String() {"old", Nothing, "2026년 12월 초", "•  Windows 11 스타일 화면과 새 아이콘" & vbLf & "•  작업 기록 색상 표시, 로그 폴더 링크, 완료 시간 기록"}
    }

    Public Sub New()
        InitializeComponent()
        UiHelper.OnDpiChanged(Me, Sub() frmMain_DpiChanged(Me, EventArgs.Empty))
    End Sub

    ' Control.DeviceDpi 가 없는 런타임(Mono)에서도 화면 배율을 읽는다.
    Private Shadows ReadOnly Property DeviceDpi As Integer
        Get
            Return UiHelper.DeviceDpiOf(Me)
        End Get
    End Property

    Public Property OnCopy() As Boolean
        Get
            Return _OnCopy
        End Get
        Set(ByVal Value As Boolean)
            _OnCopy = Value
        End Set
    End Property

    ''' <summary>
    ''' Read-only from outside. In this class it is turned on only by RequestCancel.
    ''' </summary>
    Public ReadOnly Property CancelSign() As Boolean
        Get
            Return _cancelSign
        End Get
    End Property

    ' 진행 화면이 [일시정지]/[계속]을 건다. 엔진에 그대로 전달한다
    Public Property PauseSign() As Boolean
        Get
            ' Reads False when no engine exists.
            Return _engine IsNot Nothing AndAlso _engine.PauseSign
        End Get
        Set(ByVal value As Boolean)
            ' Setting the value without an engine does nothing, so a pause requested before a copy
            ' starts is lost.
            If _engine IsNot Nothing Then _engine.PauseSign = value
        End Set
    End Property

    ' 취소 요청: 취소 표시를 켜고 엔진을 멈춘다
    Public Sub RequestCancel()
        ' Both flags are set before the engine is told to cancel. Code that checks CancelSign
        ' while the cancel is in progress therefore already sees True.
        _userCancelled = True
        _cancelSign = True
        If _engine IsNot Nothing Then _engine.Cancel()
    End Sub

    ' 트리의 첫 노드
    Private ReadOnly Property FirstNode() As TreeNode
        Get
            If _nodeOrder.Count > 0 Then Return _nodeOrder(0)
            Return Nothing
        End Get
    End Property

    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Icon = UiHelper.LoadIcon("App.ico", 0)

        ' 뷰(우측 파일 리스트)가 줄어들어도 패널1은 최소 133까지만 작아짐
        splitMain.Panel1MinSize = 133

        ' The image lists must be filled before LoadFolder, since the tree nodes are created with
        ' keys into imlTV.
        InitImages()

        Text = String.Format("{0} {1} -  평소 백업하는 습관이 쉽게 생기도록 해 주는 편리한 백업 프로그램 ^^", AppGlobals.AppTitle, AppGlobals.GetVersionString())

        UiHelper.SetFormPos(Me, Name)

        With txtDest
            .BackColor = AppGlobals.LockedColor
            ' An empty string is used when no destination has been saved yet.
            .Text = SettingsStore.GetConfig("FullBackup", "DestPath", "")
            .ForeColor = System.Drawing.Color.FromArgb(128, 0, 128)
        End With
        ' The fallback text is shown when no backup has been recorded.
        lblLastBackup.Text = "마지막 백업일자 : " & SettingsStore.GetConfig("FullBackup", "LastBackup", "백업 기록 없슴")
        lblLastBackup.ForeColor = System.Drawing.Color.FromArgb(0, 128, 0)
        ' 백업 경로 여유 공간(드라이브 빈 용량)을 하단 상태 칸에 표시
        CalcDiskSpace(txtDest.Text)

        lvFile.SmallImageList = imlLV

        ' 공유 메뉴 채움
        SetupShareMenu()

        EnableSmoothDrawing()

        LoadFolder()

        ' 트리 맨위의 폴더를 펼침
        FirstNode?.Expand()

        ' 업무 영역 탭 아이콘 설정
        SetupTabIcons()

        ' 사용방법/새로운 기능 탭 채우기
        BuildGuideTabs()

        SelectStartTab()

        tbDelFolder.Enabled = False

        ' 창이 열리면서 하단 상태줄도 살아 있게 한다
        SetMainStatus(Nothing)

        ' 탐색기처럼 이 PC의 확장자 표시 설정을 따릅니다
        SystemInfo.ShowFileExtension()

        ' 주 동작 버튼을 네이비로 강조합니다(흰색 글씨).
        Win11Theme.MarkAccent(cmdBackUp, System.Drawing.Color.FromArgb(30, 64, 124))
        cmdBackUp.ForeColor = System.Drawing.Color.White

        ' 현대적 화면(카드 배치·여백 포함) 후 Win11 전면 적용.
        ModernizeLayout()

        ' Applied last so that controls moved or recolored by ModernizeLayout, such as the card
        ' and the tree, are themed as well.
        Win11Theme.Apply(Me)

    End Sub

    ' ===== 현대적 배치 =====
    ' 트리를 둥근 카드(CardPanel)에 담고, 트리·리스트의 빈 영역까지 한결같이
    ' 칠합니다. 그 뒤 Win11Theme.Apply로 각 컨트롤에 화면용 색을 적용합니다.
    Private Sub ModernizeLayout()
        Dim paper As System.Drawing.Color = Win11Theme.WindowBack

        tabFolder.UseVisualStyleBackColor = False
        tabFolder.BackColor = paper
        splitMain.BackColor = paper
        splitMain.Panel1.BackColor = paper
        splitMain.Panel2.BackColor = paper
        pnlBottom.BackColor = paper

        ' The tree is moved out of Panel1 into the card. SuspendLayout keeps the panel from laying
        ' out the half-moved state.
        Dim card As New CardPanel With {.Dock = System.Windows.Forms.DockStyle.Fill}
        _treeCard = card
        splitMain.Panel1.SuspendLayout()
        splitMain.Panel1.Controls.Remove(tvFolder)
        tvFolder.BorderStyle = System.Windows.Forms.BorderStyle.None
        tvFolder.Dock = System.Windows.Forms.DockStyle.Fill
        card.Controls.Add(tvFolder)
        splitMain.Panel1.Controls.Add(card)
        splitMain.Panel1.ResumeLayout(True)

        lvFile.BorderStyle = System.Windows.Forms.BorderStyle.None
        tabFiles.UseVisualStyleBackColor = False
        tabFiles.BackColor = System.Drawing.Color.White

        ' Runs after _treeCard is set so the card gets its padding too.
        ApplyDpiLayout()
    End Sub

    ' 화면 배율(DPI)에 따라, 코드로 잡는 여백·두께도 함께 키웁니다.
    Private Sub ApplyDpiLayout()
        tabFolder.Padding = New System.Windows.Forms.Padding(DpiPx(8), DpiPx(4), DpiPx(8), DpiPx(8))
        splitMain.SplitterWidth = DpiPx(8)
        pnlBottom.Padding = New System.Windows.Forms.Padding(0, DpiPx(8), 0, 0)
        tbMain.Padding = New System.Windows.Forms.Padding(DpiPx(2), DpiPx(2), DpiPx(2), DpiPx(4))
        ' _treeCard stays Nothing until ModernizeLayout has run, so the card padding is skipped
        ' before then.
        If _treeCard IsNot Nothing Then
            _treeCard.Padding = New System.Windows.Forms.Padding(DpiPx(6))
        End If
        tabFiles.Padding = New System.Windows.Forms.Padding(DpiPx(4))
    End Sub

    ' ===== 이미지 목록/아이콘 준비 =====
    ' 이미지 목록을 채우고, 배너 이미지와 커서를 둡니다.
    Private Sub InitImages()
        LoadScaledImages()
        ' 배너 이미지/손가락 커서
        picBanner.Image = UiHelper.LoadImage("banner.png")
        picBanner.Cursor = UiHelper.LoadCursor("hand.cur")
    End Sub

    ' ===== 이미지 목록 채우기 (배율 변경 시 다시 호출) =====
    Private Sub LoadScaledImages()

        ' Records the DPI that the images are built for. RefreshForDpi compares against this value
        ' to skip work that is not needed.
        _imagesDpi = DeviceDpi
        Dim sz As Integer = DpiPx(16)
        ' 셸 아이콘을 같은 배율의 크기로 만들도록 전역 설정
        ShellIcons.PreferredSize = sz
        ' PreferredSize has to be set before the FolderIcon and ExtensionIcon calls below, or the
        ' shell icons come back at the old size.
        imlTV.Images.Clear()
        imlLV.Images.Clear()
        imlTV.ImageSize = New System.Drawing.Size(sz, sz)

        ' 트리 — 시스템 폴더 아이콘(셸)을 받으면 그것을 쓰고,
        ' 받지 못할 때만 해당 .ico를 대체로 씁니다.
        For Each key As String In {"exceptfolder", "delfolder", "addfolder"}
            ' Each key matches its icon file name with a "tv_" prefix added, for example
            ' "addfolder" loads tv_addfolder.ico.
            imlTV.Images.Add(key, UiHelper.LoadBitmap("tv_" & key & ".ico", sz))
        Next
        ' A shell icon is used when one is returned; the bundled .ico is loaded only when the
        ' shell gives Nothing.
        imlTV.Images.Add("closedfolder", If(ShellIcons.FolderIcon(False), UiHelper.LoadBitmap("tv_closedfolder.ico", sz)))
        imlTV.Images.Add("openfolder", If(ShellIcons.FolderIcon(True), UiHelper.LoadBitmap("tv_openfolder.ico", sz)))
        ' 파일 기본 아이콘(시스템 문서 아이콘)·앱 아이콘
        imlTV.Images.Add("file", If(ShellIcons.ExtensionIcon(""), UiHelper.LoadBitmap("res_file.ico", sz)))
        imlTV.Images.Add("app", UiHelper.LoadBitmap("App.ico", sz))

        tvFolder.ImageList = imlTV

        ' 파일 리스트 — 행 높이를 위해 이미지 높이를 키우고,
        ' 아이콘은 그 칸 안에 여백을 두어 넣습니다.
        imlLV.ImageSize = New System.Drawing.Size(sz, DpiPx(22))
        ' An ImageList scales every image to its ImageSize. Each list icon is therefore padded to
        ' the taller cell rather than stretched.
        imlLV.Images.Add("file", ShellIcons.Pad(If(ShellIcons.ExtensionIcon(""), UiHelper.LoadBitmap("res_file.ico", sz)), sz, imlLV.ImageSize.Height))
        imlLV.Images.Add("exceptfolder", ShellIcons.Pad(UiHelper.LoadBitmap("res_exceptfolder.ico", sz), sz, imlLV.ImageSize.Height))
        imlLV.Images.Add("exceptfile", ShellIcons.Pad(UiHelper.LoadBitmap("res_exceptfile.ico", sz), sz, imlLV.ImageSize.Height))

        ' 버튼 바/팝업 메뉴의 아이콘도 배율에 맞춤
        tbMain.ImageScalingSize = New System.Drawing.Size(sz, sz)
        bnFolderPop.ImageScalingSize = New System.Drawing.Size(sz, sz)
        bnFilePop.ImageScalingSize = New System.Drawing.Size(sz, sz)
        tbAddFolder.Image = UiHelper.LoadBitmap("tv_addfolder.ico", sz)
        tbDelFolder.Image = UiHelper.LoadBitmap("tv_delfolder.ico", sz)
        tbExcept.Image = UiHelper.LoadBitmap("tv_exceptfolder.ico", sz)
        tbBackUp.Image = UiHelper.LoadBitmap("btn_backup.ico", sz)
        cmdBackUp.Image = UiHelper.LoadBitmap("btn_backup.ico", sz)
        cmdExplorer.Image = UiHelper.LoadBitmap("btn_explorer.ico", sz)
        mnuExplorer.Image = UiHelper.LoadBitmap("btn_explorer.ico", sz)

        mnuAddExceptFolder.Image = UiHelper.LoadBitmap("tv_exceptfolder.ico", sz)
        mnuAddExceptFile.Image = UiHelper.LoadBitmap("res_exceptfile.ico", sz)

        ' 파일 리스트 열 너비도 배율에 맞춘다
        Win11Theme.SetColumnWidths(lvFile, {250, 80, 110, 190})
        ' Called directly because changing column widths does not raise Resize, and the columns
        ' still need to fill the list.
        lvFile_Resize(lvFile, EventArgs.Empty)
    End Sub

    ' 배율이 바뀌면(창을 다른 DPI 모니터로 옮길 때) 이미지 목록을 새 배율로
    ' 다시 채워 흐려지지 않게 합니다. 트리 노드와 리스트 항목은 이미지 키를
    ' 보관하므로 목록을 다시 채우면 같은 아이콘이 새 크기로 나타납니다.
    Private Sub RefreshForDpi()
        ' Repeated DPI messages can queue several refreshes. Once the images match the current
        ' DeviceDpi, later calls return here without reloading.
        If IsDisposed OrElse DeviceDpi = _imagesDpi Then Return

        ' Both views stop redrawing while their image lists are emptied and refilled. The Finally
        ' block makes sure drawing resumes even if loading an icon throws.
        tvFolder.BeginUpdate()
        lvFile.BeginUpdate()
        Try
            ' 목록을 비우기 전에, 트리가 쓰고 있는 경로별 셸 아이콘 키를 모아 둔다.
            Dim shellKeys As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)
            ' Tree nodes keep only image keys. Keys starting with "s:" point to per-path shell
            ' icons, and LoadScaledImages clears those images, so the keys are collected first to
            ' rebuild them afterwards.
            For Each node As TreeNode In AllTreeNodes(tvFolder.Nodes)
                If node.ImageKey.StartsWith("s:", System.StringComparison.Ordinal) Then shellKeys.Add(node.ImageKey)
                If node.SelectedImageKey.StartsWith("s:", System.StringComparison.Ordinal) Then shellKeys.Add(node.SelectedImageKey)
            Next

            ' 그림 재부착.
            LoadScaledImages()

            ' 시스템 폴더 아이콘은 새 배율로 다시 구해 둔다.
            For Each shellKey As String In shellKeys
                ' Removes the two-character "s:" prefix to get the folder path back, then rebuilds
                ' that shell icon at the new size.
                PathIconKey(shellKey.Substring(2), "closedfolder")
            Next

            ' 같은 이미지 목록을 다시 물리면 변경을 건너뛰므로, 먼저 떼었다 다시 붙인다.
            tvFolder.ImageList = Nothing
            tvFolder.ImageList = imlTV

            lvFile.SmallImageList = Nothing
            lvFile.SmallImageList = imlLV

            ' 지금 보이는 파일의 아이콘 예산을 새 배율에 맞춰 다시 채운다
            _perFileBudget = PerFileIconBudget
            For Each item As ListViewItem In lvFile.Items
                Dim key As String = item.ImageKey
                ' "e:" and "p:" keys are per-file icons and are worked out again from the item's
                ' text and name. Fixed keys such as "file" or "exceptfile" are kept, because the
                ' reloaded list already holds them.
                If key.StartsWith("e:", StringComparison.Ordinal) OrElse key.StartsWith("p:", StringComparison.Ordinal) Then key = FileIconKey(item.Text, item.Name)
                ' Clearing the key before putting it back makes the assignment a real change, so
                ' the item picks up the new image.
                item.ImageKey = String.Empty
                item.ImageKey = key
            Next
        Finally
            lvFile.EndUpdate()
            tvFolder.EndUpdate()
        End Try

        ' These steps come after the image lists are rebuilt, so tab icons, paddings, the share
        ' menu and the guide cards all pick up the new scale.
        SetupTabIcons()
        ApplyDpiLayout()
        UpdateShareMenuSize()
        BuildGuideTabs()

        Win11Theme.RefreshForDpi(Me)

        ' Runs last so the column widths fit the list after every size change above.
        lvFile_Resize(lvFile, EventArgs.Empty)
    End Sub

    Private Sub frmMain_DpiChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' DpiChanged is raised while the DPI message is still being handled, so the refresh is
        ' posted to run once that handling returns. BeginInvoke needs a window handle, which is
        ' why the call is skipped before the handle exists.
        If IsHandleCreated Then BeginInvoke(New Action(AddressOf RefreshForDpi))
    End Sub

End Class
