' Gathers machine facts and adjusts per-user registry settings: special-folder paths, a
' folder-safe computer name, free disk space, and an Explorer option that shows file extensions. A
' machine code is built from a network adapter's MAC address (or the C: volume serial) plus the C:
' volume serial. It is stored in the current user's registry under VbSettingsRoot after passing
' through the XOR-and-hex Encrypt/DeCrypt pair, and later calls read it back instead of
' recomputing it. Registry and disk calls swallow access and IO errors, returning an empty string
' or zero instead.
Imports System.IO
Imports Microsoft.Win32

Public Module SystemInfo
    '-- SpecialFolderPath
    Public Function GetSpecialFolder(folder As Environment.SpecialFolder) As String
        Dim path = Environment.GetFolderPath(folder)
        ' An empty result from GetFolderPath (the folder does not exist for this user or OS)
        ' yields an empty string rather than a lone backslash. Otherwise the path goes through
        ' TrimEndBackslash and one backslash is appended.
        Return If(String.IsNullOrEmpty(path), String.Empty, TrimEndBackslash(path) & "\")
    End Function

    '-- Computer Name
    Public Function ComputerName() As String
        Dim name = Environment.MachineName
        ' Falls back to a fixed name when the machine name is empty, so GetValidFolderName never
        ' receives an empty string.
        If String.IsNullOrEmpty(name) Then name = "MYTemp"
        Return GetValidFolderName(name)
    End Function

    '-- 프로그램 폴더
    Private Const VbSettingsRoot As String = "Software\VB and VBA Program Settings\앗!백업"

    '//설치폴더 정보 저장
    Public Sub SaveAppPathSetting()
        Try
            ' CreateSubKey opens the key or creates it. Path is written only when it is missing,
            ' empty or not a string, so an existing stored folder is kept.
            Using vbSetting = Registry.CurrentUser.CreateSubKey(VbSettingsRoot)
                If String.IsNullOrEmpty(TryCast(vbSetting.GetValue("Path"), String)) Then vbSetting.SetValue("Path", AppPath)
            End Using
        Catch ex As UnauthorizedAccessException
        Catch ex As System.Security.SecurityException
        Catch ex As IOException
        End Try
    End Sub

    '-- System Code
    Public Function GetSystemCode() As String
        Try
            ' CreateSubKey rather than OpenSubKey, so the Settings key exists for the write below
            ' on first run.
            Using regData = Registry.CurrentUser.CreateSubKey(VbSettingsRoot & "\Settings")
                Dim Sysc = TryCast(regData.GetValue("SysC"), String)
                ' A stored value longer than 10 characters is taken as an existing code. Encrypt
                ' emits two hex digits per character, so any stored code of six or more characters
                ' passes this test.
                If Sysc IsNot Nothing AndAlso Sysc.Length > 10 Then
                    Return DeCrypt(Sysc, "SYSTEM_CODE_KEY")
                Else
                    Dim LanSerial = GetLanSerial()
                    Dim DriveSerial As String = GetDriveSerial("C:")
                    ' Drops the first hex digit, keeps up to the next six and reverses them: a
                    ' drive serial of "50601A" gives "0601A" and then "A1060". A serial of one
                    ' character or less contributes nothing.
                    DriveSerial = Reverse(If(DriveSerial.Length > 1, DriveSerial.Substring(1, Math.Min(6, DriveSerial.Length - 1)), String.Empty))
                    ' The code is at most 11 characters: up to 5 from GetLanSerial plus up to 6
                    ' from the drive serial.
                    Sysc = LanSerial & DriveSerial
                    regData.SetValue("SysC", Encrypt(Sysc, "SYSTEM_CODE_KEY"))
                    Return Sysc
                End If
            End Using
        Catch ex As UnauthorizedAccessException
        Catch ex As System.Security.SecurityException
        Catch ex As IOException
        End Try
        ' Reached only when a registry call throws.
        Return String.Empty
    End Function

    Private Function Reverse(s As String) As String
        Dim chars = s.ToCharArray()
        Array.Reverse(chars)
        Return New String(chars)
    End Function

    Private Function GetMacAddress() As String
        '//===  NetworkInformationException The error that occurs when network information cannot be obtained 예외 처리
        Try
            ' Returns the first interface in enumeration order that is neither loopback nor tunnel
            ' and has a 6-byte physical address, as 12 uppercase hex digits without dashes.
            For Each nic In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback AndAlso nic.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Tunnel Then
                    Dim b = nic.GetPhysicalAddress().GetAddressBytes()
                    If b.Length = 6 Then Return BitConverter.ToString(b).Replace("-", "")
                End If
            Next
        Catch ex As Net.NetworkInformation.NetworkInformationException
        End Try

        Return String.Empty
    End Function

    Private Function GetLanSerial() As String
        Dim lanSerial = GetMacAddress()
        ' An empty result or an all-zero address falls back to the C: volume serial;
        ' GetDriveSerial expands "C" to a root path.
        If lanSerial.Length = 0 OrElse lanSerial = "000000000000" Then
            lanSerial = GetDriveSerial("C")
        End If
        lanSerial = Reverse(lanSerial.Replace(" ", ""))
        Dim sb As New Text.StringBuilder(lanSerial)
        ' Each substitution produces a letter that no later Replace touches, so the order of the
        ' chain does not matter. Example: MAC 001122AABBCC reverses to CCBBAA221100, becomes
        ' UUGGWWPPQQRR, and is cut to UUGGW.
        sb.Replace("A", "W").Replace("B", "G").Replace("C", "U").Replace("D", "K").Replace("0", "R").Replace("1", "Q").Replace("2", "P").Replace("3", "N").Replace("5", "X")
        Dim result = sb.ToString()
        ' Keeps at most the first 5 characters; shorter strings are returned whole.
        Return If(result.Length <= 5, result, result.Substring(0, 5))
    End Function

    Public Function GetDriveSerial(drive As String) As String
        Dim root As String = drive
        ' Accepts "C", "C:" or a full root. The first two are expanded to C:\ because
        ' GetVolumeInformation expects a root directory with a trailing backslash.
        If root.Length = 1 Then root &= ":\"
        If root.Length = 2 AndAlso root.EndsWith(":", StringComparison.Ordinal) Then root &= "\"
        Dim serial As UInteger
        Dim maxCompLen As UInteger
        Dim fsFlags As UInteger
        ' The return value is not checked. If the call fails, serial stays 0 and the result is the
        ' offset alone in hex.
        NativeMethods.GetVolumeInformation(root, Nothing, 0, serial, maxCompLen, fsFlags, Nothing, 0)
        ' Reinterprets the unsigned serial bit for bit as a signed Int32, so serials of 0x80000000
        ' and above become negative.
        Dim S = Unchecked32(serial)
        Dim sum As Long = CLng(S) + 5267482L
        ' The offset is added only when the sum still fits in an Int32. For example, serial
        ' 0x7FFFFFFF is left unchanged and returns "7FFFFFFF", while -1 gets the offset and turns
        ' positive.
        If sum <= Integer.MaxValue Then S = CInt(sum)
        ' Negative values format as 32-bit two's-complement hex, e.g. -1 gives FFFFFFFF.
        Return S.ToString("X")
    End Function

    Private Function Unchecked32(v As UInteger) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(v), 0)
    End Function

    ' 비밀번호(문자열)의 각 문자 코드를 10진수로 이어 붙인 것 (ex. "Ab1!" -> "65984933")
    Private Function PasswordDigits(password As String) As String
        Dim sb As New Text.StringBuilder
        For Each ch As Char In password
            ' (xx) ToString()의 경우는 문자를 반환하므로.
            sb.Append(Convert.ToInt32(ch).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return sb.ToString
    End Function

    Public Function Encrypt(text As String, password As String) As String

        Dim passPattern As String = PasswordDigits(password), pos As Integer = 0
        Dim sb As New Text.StringBuilder((text.Length * 2))

        For Each ch As Char In text
            ' The key value is the character code of a decimal digit (48–57), not the digit
            ' itself. For example, digit 6 gives 54, and text "A" (65) encrypts to 54 Xor 65 =
            ' 119, written "77".
            Dim p As Integer = Convert.ToInt32(passPattern(pos))
            ' The digit pattern cycles, restarting at its first digit after the last one.
            pos = If(((pos + 1) >= passPattern.Length), 0, pos + 1)
            Dim d As Integer = (p Xor Convert.ToInt32(ch))
            ' Two uppercase hex digits per character, so for characters below 256 the output is
            ' twice the text length.
            sb.Append(d.ToString("X2"))
        Next

        Return sb.ToString

    End Function

    Public Function DeCrypt(text As String, password As String) As String

        Dim passPattern As String = PasswordDigits(password), pos As Integer = 0
        Dim sb As New Text.StringBuilder((text.Length \ 2))

        For i As Integer = 0 To text.Length - 1 Step 2
            Dim p As Integer = Convert.ToInt32(passPattern(pos))
            pos = If(((pos + 1) >= passPattern.Length), 0, pos + 1)
            Dim ch As Integer
            ' Reads two hex digits at a time, and for an odd-length input the last chunk is the
            ' single remaining digit. The same cycling key is applied, so DeCrypt(Encrypt(s, k),
            ' k) returns s for characters below 256.
            Integer.TryParse(text.Substring(i, If(2 < text.Length - i, 2, (text.Length - 1) Mod 2 + 1)), System.Globalization.NumberStyles.HexNumber, Nothing, ch)
            sb.Append(Convert.ToChar((p Xor ch)))
        Next

        Return sb.ToString

    End Function

    Public Sub ShowFileExtension()
        Try
            Using sfKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced", True)
                ' Only an Integer value of exactly 1 is changed; a missing value (default 0), a
                ' non-integer value or any other number is left as is.
                If sfKey IsNot Nothing AndAlso (TypeOf sfKey.GetValue("HideFileExt", 0) Is Integer AndAlso CInt(sfKey.GetValue("HideFileExt", 0)) = 1) Then
                    sfKey.SetValue("HideFileExt", 0, RegistryValueKind.DWord)
                End If
            End Using
        Catch ex As UnauthorizedAccessException
        Catch ex As System.Security.SecurityException
        Catch ex As IOException
        End Try
    End Sub

    '//디스크 여유공간 체크 (단위 MB)
    Public Function FreeDiskSpaceMB(drive As String) As Long
        ' Integer division truncates, so 1,572,864 free bytes report as 1 MB; failures in
        ' FreeDiskSpaceBytes show up as 0.
        Return FreeDiskSpaceBytes(drive) \ (1024L * 1024L)
    End Function

    Public Function FreeDiskSpaceBytes(drive As String) As Long
        Try
            Dim currentPath As String = drive
            ' Same root normalisation as GetDriveSerial, so "D" and "D:" both become D:\.
            If currentPath.Length = 1 Then currentPath &= ":\"
            If currentPath.Length = 2 AndAlso currentPath.EndsWith(":", StringComparison.Ordinal) Then currentPath &= "\"
            '//사용자 사용가능 바이트 계산
            Return New DriveInfo(currentPath).AvailableFreeSpace
        Catch ex As ArgumentException '//빈문자열
            Return 0
        Catch ex As IOException
            Return 0
        Catch ex As UnauthorizedAccessException
            Return 0
        End Try
    End Function

End Module
