' 대역(stand-in): Windows kernel32 API.
' 이 기계(Linux, Mono)에는 kernel32 가 없으므로 프로그램이 부르는 함수만 같은 모양으로 두고,
' 일은 .NET 파일 API, libc, /proc/mounts 로 실제로 한다. 저장 장치 질의(CreateFile, DeviceIoControl)는
' 장치를 찾지 못했다고 답한다. 빌드(src/ABackup.vbproj)가 이 파일을 함께 컴파일한다.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

Friend NotInheritable Class NativeMethods
    Private Sub New()
    End Sub

    Public Delegate Function CopyProgressRoutine(totalFileSize As Long, totalBytesTransferred As Long, streamSize As Long,
                                                 streamBytesTransferred As Long, dwStreamNumber As UInteger,
                                                 dwCallbackReason As UInteger, hSourceFile As IntPtr,
                                                 hDestinationFile As IntPtr, lpData As IntPtr) As UInteger

    Private Const ERROR_FILE_NOT_FOUND As Integer = 2
    Private Const ERROR_ACCESS_DENIED As Integer = 5
    Private Const ERROR_INVALID_HANDLE As Integer = 6
    Private Const ERROR_ALREADY_EXISTS As Integer = 183
    Private Const CopyChunk As Integer = 1048576

    <StructLayout(LayoutKind.Sequential)>
    Public Structure STORAGE_PROPERTY_QUERY
        Public PropertyId As Integer
        Public QueryType As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)>
        Public AdditionalParameters As Byte()
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure DEVICE_SEEK_PENALTY_DESCRIPTOR
        Public Version As Integer
        Public Size As Integer
        <MarshalAs(UnmanagedType.U1)>
        Public IncursSeekPenalty As Boolean
    End Structure

    ' Marshal.GetLastWin32Error() 는 SetLastError:=True 인 호출 뒤의 errno 를 돌려준다.
    <DllImport("libc", EntryPoint:="__errno_location")>
    Private Shared Function ErrnoLocation() As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="getpid", SetLastError:=True)>
    Private Shared Function GetPid() As Integer
    End Function

    Private Shared Sub SetLastError(code As Integer)
        Marshal.WriteInt32(ErrnoLocation(), code)
        GetPid()
    End Sub

    ' 조각 단위로 복사하며 진행 콜백에 누적 바이트를 알린다. cancel 이 1 이 되면 멈추고 False.
    ' 대상은 덮어쓰고, 원본의 수정 시각을 그대로 남긴다. 멈추거나 실패하면 쓰다 만 대상은 지운다.
    Public Shared Function CopyFileEx(existingFileName As String, newFileName As String, progress As CopyProgressRoutine,
                                      lpData As IntPtr, ByRef cancel As Integer, copyFlags As UInteger) As Boolean
        ' copyFlags is ignored here, so the target is always overwritten, whereas Windows honours
        ' flags such as failing when the target already exists. A failed or cancelled copy also
        ' leaves the last error unset, where Windows sets one.
        Dim ok As Boolean = False
        Try
            Dim lastWrite As Date = File.GetLastWriteTimeUtc(existingFileName)
            Using src As New FileStream(existingFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                  dst As New FileStream(newFileName, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim total As Long = src.Length
                Dim done As Long = 0
                Dim buf(CopyChunk - 1) As Byte
                Do
                    If Volatile.Read(cancel) = 1 Then Exit Do
                    Dim n As Integer = src.Read(buf, 0, buf.Length)
                    If n = 0 Then
                        ok = True
                        Exit Do
                    End If
                    dst.Write(buf, 0, n)
                    done += n
                    ' PROGRESS_CANCEL(1), PROGRESS_STOP(2) 이면 멈춘다.
                    If progress IsNot Nothing Then
                        Dim answer As UInteger = progress(total, done, total, done, 1UI, 0UI, IntPtr.Zero, IntPtr.Zero, lpData)
                        ' Only answers 1 and 2 end the copy here. An answer of 3 (PROGRESS_QUIET)
                        ' makes Windows stop calling back, but here the callback keeps being
                        ' called after every chunk.
                        If answer = 1UI OrElse answer = 2UI Then Exit Do
                    End If
                Loop
            End Using
            If ok Then File.SetLastWriteTimeUtc(newFileName, lastWrite)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            ok = False
        End Try
        If Not ok Then
            Try
                File.Delete(newFileName)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            End Try
        End If
        Return ok
    End Function

    ' 새로 만들었으면 True. 이미 있으면 False 이고 마지막 오류는 183(ERROR_ALREADY_EXISTS).
    Public Shared Function CreateDirectory(pathName As String, securityAttributes As IntPtr) As Boolean
        If Directory.Exists(pathName) OrElse File.Exists(pathName) Then
            SetLastError(ERROR_ALREADY_EXISTS)
            Return False
        End If
        Try
            ' Directory.CreateDirectory also makes every missing parent folder, whereas the
            ' Windows call fails when a parent is missing. Any failure here is reported as access
            ' denied, whatever its cause.
            Directory.CreateDirectory(pathName)
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                                   TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            SetLastError(ERROR_ACCESS_DENIED)
            Return False
        End Try
    End Function

    Public Shared Function DeleteFile(fileName As String) As Boolean
        If Not File.Exists(fileName) Then
            SetLastError(ERROR_FILE_NOT_FOUND)
            Return False
        End If
        Try
            File.Delete(fileName)
            Return True
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            SetLastError(ERROR_ACCESS_DENIED)
            Return False
        End Try
    End Function

    ' --- 볼륨: /proc/mounts 에서 경로를 담은 마운트(가장 긴 것)를 찾는다 ---
    Private NotInheritable Class Mount
        Public Source As String
        Public Root As String       ' "/" 로 끝나는 마운트 위치
        Public FsType As String
    End Class

    Private Shared Function FindMount(p As String) As Mount
        If String.IsNullOrEmpty(p) Then Return Nothing
        Dim target As String = p.Replace("\"c, "/"c)
        If Not target.StartsWith("/", StringComparison.Ordinal) Then Return Nothing
        If Not target.EndsWith("/", StringComparison.Ordinal) Then target &= "/"
        Dim best As Mount = Nothing
        For Each line As String In File.ReadAllLines("/proc/mounts")
            Dim f As String() = line.Split(" "c)
            If f.Length < 3 Then Continue For
            Dim root As String = f(1).Replace("\040", " ").TrimEnd("/"c) & "/"
            If target.StartsWith(root, StringComparison.Ordinal) AndAlso (best Is Nothing OrElse root.Length >= best.Root.Length) Then
                best = New Mount With {.Source = f(0), .Root = root, .FsType = f(2)}
            End If
        Next
        Return best
    End Function

    Public Shared Function GetVolumePathName(fileName As String, volumePathName As StringBuilder, bufferLength As Integer) As Boolean
        Dim m As Mount = FindMount(fileName)
        If m Is Nothing Then Return False
        volumePathName.Clear().Append(m.Root)
        Return True
    End Function

    ' 마운트 위치에만 답한다. 볼륨 이름은 "\\?\Volume{장치}\" 꼴.
    Public Shared Function GetVolumeNameForVolumeMountPoint(volumeMountPoint As String, volumeName As StringBuilder, bufferLength As Integer) As Boolean
        Dim m As Mount = FindMount(volumeMountPoint)
        If m Is Nothing OrElse m.Root <> volumeMountPoint.Replace("\"c, "/"c).TrimEnd("/"c) & "/" Then Return False
        volumeName.Clear().Append("\\?\Volume{" & m.Source & "}\")
        Return True
    End Function

    ' 파일 시스템 이름은 Windows 가 부르는 이름으로 준다(vfat → FAT32, exfat → exFAT).
    Public Shared Function GetVolumeInformation(rootPathName As String, volumeNameBuffer As StringBuilder, volumeNameSize As Integer,
                                                ByRef volumeSerialNumber As UInteger, ByRef maximumComponentLength As UInteger,
                                                ByRef fileSystemFlags As UInteger, fileSystemNameBuffer As StringBuilder,
                                                fileSystemNameSize As Integer) As Boolean
        Dim m As Mount = FindMount(rootPathName)
        If m Is Nothing OrElse m.Root <> rootPathName.Replace("\"c, "/"c).TrimEnd("/"c) & "/" Then Return False
        Dim fsName As String = m.FsType
        Select Case m.FsType.ToLowerInvariant()
            Case "vfat" : fsName = "FAT32"
            Case "msdos" : fsName = "FAT"
            Case "exfat" : fsName = "exFAT"
        End Select
        volumeNameBuffer?.Clear().Append(Path.GetFileName(m.Root.TrimEnd("/"c)))
        volumeSerialNumber = CUInt(m.Source.GetHashCode() And Integer.MaxValue)
        maximumComponentLength = 255UI
        ' The flags are always 0 and the serial comes from a hash of the device name, whereas
        ' Windows reports the volume's real flags and serial number.
        fileSystemFlags = 0UI
        fileSystemNameBuffer?.Clear().Append(fsName)
        Return True
    End Function

    ' --- 장치: 이 기계에서는 Windows 장치 경로(\\.\...)를 열 수 없다 ---
    Public Shared Function CreateFile(fileName As String, desiredAccess As UInteger, shareMode As UInteger, securityAttributes As IntPtr,
                                      creationDisposition As UInteger, flagsAndAttributes As UInteger, templateFile As IntPtr) As SafeFileHandle
        ' This fails for every path, ordinary files included, whereas Windows opens plain files as
        ' well as devices.
        SetLastError(ERROR_FILE_NOT_FOUND)
        Return New SafeFileHandle(New IntPtr(-1), True)
    End Function

    Public Shared Function DeviceIoControl(device As SafeFileHandle, ioControlCode As UInteger, ByRef inBuffer As STORAGE_PROPERTY_QUERY, inBufferSize As Integer,
                                           ByRef outBuffer As DEVICE_SEEK_PENALTY_DESCRIPTOR, outBufferSize As Integer,
                                           ByRef bytesReturned As Integer, overlapped As IntPtr) As Boolean
        Return NoDevice(bytesReturned)
    End Function

    Public Shared Function DeviceIoControl(device As SafeFileHandle, ioControlCode As UInteger, ByRef inBuffer As STORAGE_PROPERTY_QUERY, inBufferSize As Integer,
                                           outBuffer As Byte(), outBufferSize As Integer,
                                           ByRef bytesReturned As Integer, overlapped As IntPtr) As Boolean
        Return NoDevice(bytesReturned)
    End Function

    Public Shared Function DeviceIoControl(device As SafeFileHandle, ioControlCode As UInteger, inBuffer As IntPtr, inBufferSize As Integer,
                                           outBuffer As Byte(), outBufferSize As Integer,
                                           ByRef bytesReturned As Integer, overlapped As IntPtr) As Boolean
        Return NoDevice(bytesReturned)
    End Function

    Private Shared Function NoDevice(ByRef bytesReturned As Integer) As Boolean
        bytesReturned = 0
        SetLastError(ERROR_INVALID_HANDLE)
        Return False
    End Function
End Class
