' Turns shell icons for extensions, folders and real paths into bitmaps at PreferredSize. Fetch is
' the common path: for sizes above the system small-icon size it first tries FetchExact, which
' looks up the icon's source file and index and extracts it at exactly that size. If that fails,
' Fetch falls back to SHGetFileInfo's own icon and rescales it with bicubic filtering. Native icon
' handles are destroyed in Finally blocks, and each returned bitmap belongs to the caller. App
' Paths lookup and centring padding are separate helpers.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>윈도우 탐색기와 동일한 아이콘 추출 유틸. 파일/폴더의 경로는 실제로 존재하지 않아도
''' SHGFI_USEFILEATTRIBUTES 로 확장자/디렉터리 속성 기준의 기본 아이콘을 돌려준다.</summary>
Public Module ShellIcons

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As Integer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)>
        Public szDisplayName As String
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Structure

    Private Declare Unicode Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfoW" (
            pszPath As String, dwFileAttributes As Integer,
            ByRef psfi As SHFILEINFO, cbFileInfo As Integer, uFlags As Integer) As IntPtr
    Private Declare Function DestroyIcon Lib "user32.dll" (hIcon As IntPtr) As Boolean

    Private Const SHGFI_ICON = &H100
    Private Const SHGFI_SMALLICON = &H1
    Private Const SHGFI_OPENICON = &H2
    Private Const SHGFI_USEFILEATTRIBUTES = &H10
    Private Const FILE_ATTRIBUTE_DIRECTORY = &H10
    Private Const FILE_ATTRIBUTE_NORMAL = &H80

    ''' <summary>이 확장자는 확장자별 캐시를 쓰지 못하고 파일마다 따로 추출해야 한다.</summary>
    Public ReadOnly PerFileExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".exe", ".ico", ".lnk", ".url", ".cur", ".ani", ".scr", ".msc", ".appref-ms"}

    ''' <summary>
    ''' Fetch treats values below 16 as 16.
    ''' </summary>
    Public Property PreferredSize As Integer = 16

    Private Const SHGFI_ICONLOCATION = &H1000

    Private Function Fetch(path As String, attr As Integer, flags As Integer) As Bitmap
        Dim info As New SHFILEINFO
        Dim wanted = Math.Max(16, PreferredSize)
        ' With a 16-pixel system small icon, asking for 32 skips the small flag and tries exact
        ' extraction first.
        Dim small As Boolean = wanted <= SystemInformation.SmallIconSize.Width
        ' 소형보다 큰 크기는 원하는 크기를 직접 추출한다 — 다른 크기의 아이콘을 늘리면 흐려진다.
        If Not small Then
            Dim f = FetchExact(path, attr, flags, wanted)
            If f IsNot Nothing Then Return f
        End If

        Try
            Dim res = SHGetFileInfo(path, attr, info, Marshal.SizeOf(GetType(SHFILEINFO)),
                          flags Or SHGFI_ICON Or If(small, SHGFI_SMALLICON, 0))
            If res = IntPtr.Zero OrElse info.hIcon = IntPtr.Zero Then Return Nothing
            ' Icon.FromHandle does not take ownership of the handle, so Finally has to call
            ' DestroyIcon even on the early returns.
            Using ico = Icon.FromHandle(info.hIcon)
                Dim srcBmp = ico.ToBitmap()
                ' The bitmap from ToBitmap does not depend on the icon handle, so it outlives both
                ' the Using block and DestroyIcon.
                If srcBmp.Width = wanted AndAlso srcBmp.Height = wanted Then Return srcBmp
                ' 크기가 다르면 고품질 보간으로 원하는 크기에 맞춰 그린다.
                Dim bmp As New Bitmap(wanted, wanted)
                Using g = Graphics.FromImage(bmp)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality
                    g.DrawImage(srcBmp, 0, 0, wanted, wanted)
                End Using
                srcBmp.Dispose()
                Return bmp
            End Using
        Catch ex As Exception When TypeOf ex Is ExternalException OrElse TypeOf ex Is ArgumentException OrElse
                                   TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return Nothing
        Finally
            If info.hIcon <> IntPtr.Zero Then DestroyIcon(info.hIcon)
        End Try
    End Function

    <Runtime.InteropServices.DllImport("shell32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode)>
    Private Function SHDefExtractIcon(pszIconFile As String, iIndex As Integer,
                                      uFlags As UInteger, ByRef phiconLarge As IntPtr,
                                      ByRef phiconSmall As IntPtr, nIconSize As UInteger) As Integer
    End Function

    Private Function FetchExact(path As String, attr As Integer, flags As Integer, size As Integer) As Bitmap
        Dim info As New SHFILEINFO
        Dim hLarge As IntPtr = IntPtr.Zero
        Dim hSmall As IntPtr = IntPtr.Zero
        Try
            SHGetFileInfo(path, attr, info, Marshal.SizeOf(GetType(SHFILEINFO)),
                          flags And Not SHGFI_SMALLICON Or SHGFI_ICONLOCATION)
            If String.IsNullOrEmpty(info.szDisplayName) Then Return Nothing
            ' Size 32 becomes &H00200020: 32 in each 16-bit half.
            Dim flagsSize As UInteger = CUInt(size) Or (CUInt(size) << 16)
            ' 하위 워드는 큰 아이콘, 상위 워드는 작은 아이콘의 크기 — 둘 다 원하는 크기로 요청한다.
            Dim hr = SHDefExtractIcon(info.szDisplayName, info.iIcon, 0, hLarge, hSmall, flagsSize)
            If hr <> 0 OrElse hLarge = IntPtr.Zero Then Return Nothing
            Using ico = Icon.FromHandle(hLarge)
                Dim srcBmp = ico.ToBitmap()
                ' A size mismatch returns Nothing, so Fetch falls back to rescaling.
                If srcBmp.Width = size AndAlso srcBmp.Height = size Then Return srcBmp
                srcBmp.Dispose()
                Return Nothing
            End Using
        Catch ex As Exception When TypeOf ex Is ExternalException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is EntryPointNotFoundException OrElse
                                   TypeOf ex Is DllNotFoundException
            Return Nothing
        Finally
            If hLarge <> IntPtr.Zero Then DestroyIcon(hLarge)
            If hSmall <> IntPtr.Zero Then DestroyIcon(hSmall)
        End Try
    End Function

    ''' <summary>확장자 아이콘(탐색기가 쓰는 그 기본 아이콘).</summary>
    Public Function ExtensionIcon(ext As String) As Bitmap
        ' The extension should include its dot; ".txt" makes the name "file.txt", which the shell
        ' resolves by extension alone.
        Return Fetch("file" & ext, FILE_ATTRIBUTE_NORMAL, SHGFI_USEFILEATTRIBUTES)
    End Function

    ''' <summary>실제 경로의 아이콘. 폴더면 폴더 아이콘, 파일이면 내장 아이콘(exe/ico/lnk 등).</summary>
    Public Function PathIcon(path As String, Optional open As Boolean = False) As Bitmap
        If String.IsNullOrEmpty(path) Then Return Nothing
        ' Without USEFILEATTRIBUTES, the shell reads the real file or folder, so the attribute
        ' argument of 0 is not used.
        Return Fetch(path, 0, If(open, SHGFI_OPENICON, 0))
    End Function

    Public Function FolderIcon(open As Boolean) As Bitmap
        Return Fetch("folder", FILE_ATTRIBUTE_DIRECTORY, SHGFI_USEFILEATTRIBUTES Or If(open, SHGFI_OPENICON, 0))
    End Function

    ''' <summary>실행 파일명(예:"winver.exe")의 App Paths 경로. 없으면 빈 문자열.</summary>
    Public Function ProgramExePath(exeName As String) As String
        ' The current user's key is checked before the machine key, so a per-user entry wins.
        For Each root In {Registry.CurrentUser, Registry.LocalMachine}
            Try
                Using key = root.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\" & exeName)
                    Dim p = TryCast(key?.GetValue(""), String)
                    If Not String.IsNullOrEmpty(p) Then
                        ' Registry values may be quoted; only quotes at the ends are removed, and
                        ' the path is returned only if the file exists.
                        p = p.Trim(""""c)
                        If IO.File.Exists(p) Then Return p
                    End If
                End Using
            Catch ex As Security.SecurityException
            Catch ex As UnauthorizedAccessException
            Catch ex As IO.IOException
            End Try
        Next
        Return String.Empty
    End Function

    ''' <summary>아이콘을 요청 크기의 비트맵 가운데에 배치한다.</summary>
    Public Function Pad(bmp As Image, width As Integer, height As Integer) As Bitmap
        Dim ret As New Bitmap(width, height)
        ' Nothing yields a blank transparent bitmap of the requested size.
        If bmp Is Nothing Then Return ret
        Using g As Graphics = Graphics.FromImage(ret)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            Dim size As Integer = Math.Min(width, height)
            ' The image is stretched to the largest centred square: 24x16 draws a 16x16 image at
            ' (4, 0).
            g.DrawImage(bmp, (width - size) \ 2, (height - size) \ 2, size, size)
        End Using
        Return ret
    End Function

End Module
