' Classifies the storage behind a path as SSD, HDD, network or other, flags USB-attached media,
' and turns two such results into copy thread counts. Every path is first reduced to its volume
' root, and detection results and file system names are cached per root until ClearCache empties
' both caches. Local detection resolves the root to its volume device, reads the volume's disk
' extents to find the physical drives, then sends storage property queries to each device handle.
' DecideWorkers combines the source and destination results with an optional configured thread
' count.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' 드라이브 종류 감지:
''' - 로컬: 여러 물리 디스크에 걸친 RAID / 스토리지 풀 가상 볼륨까지 고려
'''   (루트 디렉터리 → 볼륨 이름 → 구성 디스크 번호 → 디스크별 로터/버스 질의,
'''    볼륨 장치부터 차례로 질의해 처음 판별된 종류를 쓴다)
''' - USB: DriveInfo.DriveType 이 Removable 이거나, 버스 종류가 USB/SD/MMC인 디스크가
'''   하나라도 있으면 USB 드라이브로 본다
''' - 네트워크(UNC 또는 DriveType.Network)는 무조건 네트워크로 본다
''' </summary>
Public NotInheritable Class DriveProbe
    ''' <summary>
    ''' Private constructor, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both handles open with access 0 and read/write sharing, so the device is only queried and
    ''' other openers are not blocked.
    ''' </summary>
    Private Const FILE_SHARE_READ_WRITE As UInt32 = 3UI
    Private Const OPEN_EXISTING As UInt32 = 3UI

    ''' <summary>
    ''' Keys are compared case-insensitively, so "c:\" and "C:\" share one entry; under concurrent
    ''' first calls GetOrAdd may run Detect more than once but keeps one result.
    ''' </summary>
    Private Shared ReadOnly InfoCache As New Concurrent.ConcurrentDictionary(Of String, DriveKind)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly FsCache As New Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>경로가 속한 볼륨 루트(어떤 디스크에 걸쳐 있든 정확한 경계). 판별 불가 시 빈 문자열.</summary>
    Public Shared Function GetVolumeRoot(p As String) As String
        If String.IsNullOrEmpty(p) Then Return String.Empty
        ' For "\\server\share\dir" the split gives server, share, dir and the result is
        ' "\\server\share\"; a bare "\\server" has one part and is returned unchanged.
        If p.StartsWith("\\", StringComparison.Ordinal) Then
            Dim parts = p.TrimStart("\"c).Split("\"c)
            Return If(parts.Length >= 2, "\\" & parts(0) & "\" & parts(1) & "\", p)
        End If
        Dim buf As New StringBuilder(1024)
        ' GetVolumePathName resolves folder mount points to the mounted folder rather than the
        ' drive letter; Path.GetPathRoot is only the fallback, and invalid characters end in an
        ' empty string.
        If NativeMethods.GetVolumePathName(p, buf, buf.Capacity) Then Return buf.ToString()
        Try
            Return Path.GetPathRoot(p)
        Catch ex As ArgumentException
            Return String.Empty
        End Try
    End Function

    Public Shared Function GetStorageKind(p As String) As StorageKind
        Return GetDriveKind(p).Kind
    End Function

    Public Shared Function GetDriveKind(p As String) As DriveKind
        Dim root = GetVolumeRoot(p)
        If String.IsNullOrEmpty(root) Then Return Nothing
        Return InfoCache.GetOrAdd(root, New Func(Of String, DriveKind)(AddressOf Detect))
    End Function

    Public Shared Sub ClearCache()
        InfoCache.Clear()
        FsCache.Clear()
    End Sub

    ''' <summary>로그/작업목록 표시용 (USB SSD/HDD, USB, HDD, SSD, 네트워크, 기타)</summary>
    Public Shared Function GetDisplayKind(p As String) As String
        Return DisplayName(GetDriveKind(p))
    End Function

    ''' <summary>
    ''' Network is tested first, so a share is never labelled USB; a USB device whose kind stayed
    ''' unknown shows as plain "USB".
    ''' </summary>
    Public Shared Function DisplayName(k As DriveKind) As String
        If k.Kind = StorageKind.Network Then Return "네트워크"
        If k.IsUsb Then
            Select Case k.Kind
                Case StorageKind.Ssd : Return "USB SSD"
                Case StorageKind.Hdd : Return "USB HDD"
                Case Else : Return "USB"
            End Select
        End If
        Return KindName(k.Kind)
    End Function

    Private Shared Function Detect(root As String) As DriveKind
        Dim k As New DriveKind()
        If root.StartsWith("\\", StringComparison.Ordinal) Then
            k.Kind = StorageKind.Network
            Return k
        End If

        ' 빠른 시스템 API로 USB/네트워크 부터 확정
        Try
            ' Removable only sets IsUsb, and the kind is still probed below; exceptions are
            ' swallowed so detection continues with the device queries.
            Dim di As New DriveInfo(root)
            Select Case di.DriveType
                Case DriveType.Removable : k.IsUsb = True
                Case DriveType.Network : k.Kind = StorageKind.Network : Return k
            End Select
        Catch ex As ArgumentException
        Catch ex As IOException
        End Try

        Dim volBuf As New StringBuilder(260)
        ' Without a volume GUID name, the result holds only what DriveInfo found.
        If Not NativeMethods.GetVolumeNameForVolumeMountPoint(root, volBuf, volBuf.Capacity) Then Return k
        ' The name has the form "\\?\Volume{…}\"; dropping the first four characters and the
        ' trailing backslash gives "\\.\Volume{…}", which CreateFile opens as the volume device
        ' itself.
        Dim volDevice As String = "\\.\" & volBuf.ToString().Substring(4).TrimEnd("\"c)

        ' 볼륨을 구성하는 물리 디스크(섞임 대비: 전체 목록)
        Dim devices As New List(Of String) From {volDevice}
        For Each d In GetDiskNumbers(volDevice)
            devices.Add("\\.\PhysicalDrive" & d.ToString(Globalization.CultureInfo.InvariantCulture))
        Next

        For Each dev In devices
            ' Only the first device that answers sets Kind, but every device is checked for a USB
            ' bus, so one USB member marks the whole volume.
            If k.Kind = StorageKind.Unknown Then k.Kind = QuerySeekPenalty(dev)
            If Not k.IsUsb AndAlso IsUsbBus(dev) Then k.IsUsb = True
        Next
        Return k
    End Function

    ' StorageDeviceSeekPenaltyProperty(7): 비회전 매체(SSD/NVMe)면 IncursSeekPenalty=False
    Private Shared Function QuerySeekPenalty(devicePath As String) As StorageKind
        Using h As SafeFileHandle = NativeMethods.CreateFile(devicePath, 0, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
            If h.IsInvalid Then Return StorageKind.Unknown
            Dim q As New NativeMethods.STORAGE_PROPERTY_QUERY() With {.PropertyId = 7, .QueryType = 0, .AdditionalParameters = New Byte(0) {}}
            Dim d As New NativeMethods.DEVICE_SEEK_PENALTY_DESCRIPTOR()
            Dim ret As Integer
            ' IOCTL_STORAGE_QUERY_PROPERTY
            If NativeMethods.DeviceIoControl(h, &H2D1400UI, q, Marshal.SizeOf(q), d, Marshal.SizeOf(d), ret, IntPtr.Zero) AndAlso ret >= 9 Then
                Return If(d.IncursSeekPenalty, StorageKind.Hdd, StorageKind.Ssd)
            End If
        End Using
        Return StorageKind.Unknown
    End Function

    ' StorageDeviceProperty(0) 의 BusType 이 USB(0x07), SD(0x0c) 또는 MMC(0x0d)일 때만 USB로 인정
    Private Shared Function IsUsbBus(devicePath As String) As Boolean
        Using h As SafeFileHandle = NativeMethods.CreateFile(devicePath, 0, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
            If h.IsInvalid Then Return False
            Dim q As New NativeMethods.STORAGE_PROPERTY_QUERY() With {.PropertyId = 0, .QueryType = 0, .AdditionalParameters = New Byte(0) {}}
            Dim buf(1023) As Byte
            Dim ret As Integer
            ' IOCTL_STORAGE_QUERY_PROPERTY
            If NativeMethods.DeviceIoControl(h, &H2D1400UI, q, Marshal.SizeOf(q), buf, buf.Length, ret, IntPtr.Zero) AndAlso ret >= 32 Then
                ' BusType sits after Version, Size, four one-byte fields and four DWORD offsets,
                ' at byte 28; the 32-byte check ensures those four bytes were returned.
                Select Case BitConverter.ToInt32(buf, 28)
                    Case 7, 12, 13 : Return True ' USB, SD, MMC
                    Case Else : Return False
                End Select
            End If
        End Using
        Return False
    End Function

    ' 볼륨을 구성하는 물리 디스크 번호 전부(RAID/풀 대응)
    Private Shared Function GetDiskNumbers(volumeDevicePath As String) As List(Of Integer)
        Dim res As New List(Of Integer)
        Using h As SafeFileHandle = NativeMethods.CreateFile(volumeDevicePath, 0, FILE_SHARE_READ_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
            If h.IsInvalid Then Return res
            Const IOCTL_VOLUME_GET_VOLUME_DISK_EXTENTS As UInt32 = &H560000UI
            Dim buf(1023) As Byte
            Dim ret As Integer
            ' The extent count sits at byte 0 and the extents start at byte 8; each DISK_EXTENT is
            ' 24 bytes because the DWORD disk number is padded to align the LONGLONGs. Extents on
            ' disks 1 and 3 are read at offsets 8 and 32.
            If NativeMethods.DeviceIoControl(h, IOCTL_VOLUME_GET_VOLUME_DISK_EXTENTS, IntPtr.Zero, 0, buf, buf.Length, ret, IntPtr.Zero) Then
                Dim n = BitConverter.ToInt32(buf, 0)
                For i = 0 To n - 1
                    Dim off = 8 + i * 24 ' Disk(DWORD) + StartingOffset(LONGLONG) + ExtentLength(LONGLONG)
                    If off + 4 > ret Then Exit For
                    Dim disk = BitConverter.ToInt32(buf, off)
                    ' A disk holding several extents of the volume is listed once.
                    If Not res.Contains(disk) Then res.Add(disk)
                Next
            End If
        End Using
        Return res
    End Function

    ''' <summary>드라이브 파일 시스템 이름(NTFS/exFAT/FAT32/ReFS 등). 대형 파일 판정용.</summary>
    Public Shared Function GetFileSystemName(p As String) As String
        Dim root = GetVolumeRoot(p)
        If String.IsNullOrEmpty(root) Then Return String.Empty
        ' The file system name comes from the last buffer; a failed call caches an empty string
        ' until ClearCache.
        Return FsCache.GetOrAdd(root, Function(r)
                                          Dim sb As New StringBuilder(64)
                                          Dim serial, maxLen, flags As UInt32
                                          If NativeMethods.GetVolumeInformation(r, Nothing, 0, serial, maxLen, flags, sb, sb.Capacity) Then Return sb.ToString()
                                          Return String.Empty
                                      End Function)
    End Function

    Public Shared Function DecideWorkers(sourcePath As String, destPath As String, ByRef smallWorkers As Integer, ByRef bigWorkers As Integer, ByRef description As String) As Boolean
        Dim s = GetDriveKind(sourcePath)
        Dim d = GetDriveKind(destPath)
        ' The configured count is clamped to 0–16, and 0 means automatic.
        Dim userOverride As Integer = CInt(Math.Max(0, Math.Min(16, SettingsStore.GetConfigLong("Settings", "CopyThreads", 0))))
        Dim hasHdd = (s.Kind = StorageKind.Hdd OrElse d.Kind = StorageKind.Hdd)
        Dim bothSsd = (s.Kind = StorageKind.Ssd AndAlso d.Kind = StorageKind.Ssd AndAlso Not s.IsUsb AndAlso Not d.IsUsb)

        If userOverride > 0 Then
            smallWorkers = userOverride
            ' Large files get half the override, at least one: 6 gives 6 and 3, 1 gives 1 and 1.
            bigWorkers = Math.Max(1, userOverride \ 2)
        ElseIf bothSsd Then
            ' Only non-USB SSDs on both sides take this branch; 12 processors give 8 small
            ' workers, 2 processors give 4.
            smallWorkers = Math.Max(4, Math.Min(8, Environment.ProcessorCount))
            bigWorkers = 4
        Else
            ' An internal HDD source gets 3 small workers, and an HDD on either side limits large
            ' files to 1; unknown kinds also land here.
            smallWorkers = If(s.Kind = StorageKind.Hdd AndAlso Not s.IsUsb, 3, 4)
            bigWorkers = If(hasHdd, 1, 2)
        End If
        description = $"{DisplayName(s)} → {DisplayName(d)}, 복사 쓰레드 작은 파일 {smallWorkers}개 + 큰 파일 {bigWorkers}개" & If(userOverride > 0, " (설정 지정)", "")
        ' The return value reports both-SSD even when the override decided the counts.
        Return bothSsd
    End Function

    Private Shared Function KindName(k As StorageKind) As String
        Select Case k
            Case StorageKind.Ssd : Return "SSD"
            Case StorageKind.Hdd : Return "HDD"
            Case StorageKind.Network : Return "네트워크"
            ' Unknown and any other value show as "기타".
            Case Else : Return "기타"
        End Select
    End Function
End Class
