' Loads icons, bitmaps, images and cursors embedded in the assembly under the "ABackup." resource
' prefix, and caches icons by name and size. Also sizes and places forms. DPI reads and DpiChanged
' hooks go through small non-inlined helpers, so runtimes lacking Control.DeviceDpi or
' Form.DpiChanged raise a catchable exception in the caller. Form bounds are saved in twips
' through SetConfig under "FormPostion" and read back by SetFormPos. SetFormPos converts them at
' the current DPI and clamps them to the screen. It then passes the bounds key to DeleteConfig,
' leaving the -IsMax flag in place.
Imports System.IO
Imports System.Reflection
Imports System.Drawing.Imaging
Imports System.Globalization

Public Module UiHelper
    ''' <summary>
    ''' Entries are never removed, and the same Icon instance is handed to every caller of a given
    ''' name and size; a caller that disposes it affects later callers.
    ''' </summary>
    Private ReadOnly IconCache As New Dictionary(Of String, Icon)(StringComparer.OrdinalIgnoreCase)

    Public Function LoadIcon(name As String, Optional size As Integer = 0) As Icon
        ' For example "app.ico|32"; size 0 means the icon's default size.
        Dim key = name & "|" & size.ToString(CultureInfo.InvariantCulture)
        Dim icon As Icon = Nothing
        If IconCache.TryGetValue(key, icon) Then Return icon
        Using stream = GetType(UiHelper).Assembly.GetManifestResourceStream("ABackup." & name)
            ' A missing resource returns Nothing without being cached, so the lookup repeats on
            ' the next call.
            If stream Is Nothing Then Return Nothing
            ' Built while the stream is open; a positive size makes Icon pick the closest matching
            ' image in the resource.
            icon = If(size > 0, New Icon(stream, size, size), New Icon(stream))
        End Using
        IconCache(key) = icon
        Return icon
    End Function

    Public Function LoadBitmap(name As String, size As Integer) As Bitmap
        Dim icon = LoadIcon(name, size)
        If icon Is Nothing Then Return Nothing
        ' This copy is converted to a bitmap and then disposed, leaving the cached icon untouched.
        Using sized As New Icon(icon, size, size)
            Return sized.ToBitmap()
        End Using
    End Function

    Public Function LoadImage(name As String) As Image
        Using stream = GetType(UiHelper).Assembly.GetManifestResourceStream("ABackup." & name)
            If stream Is Nothing Then Return Nothing
            Using original = Image.FromStream(stream)
                ' Copies into a new Bitmap so the result no longer depends on the resource stream,
                ' which GDI+ needs open for the life of an image read by FromStream.
                Return New Bitmap(original)
            End Using
        End Using
    End Function

    Public Function LoadCursor(name As String) As Cursor
        Using stream = GetType(UiHelper).Assembly.GetManifestResourceStream("ABackup." & name)
            ' A missing resource falls back to the standard hand cursor instead of Nothing.
            Return If(stream Is Nothing, Cursors.Hand, New Cursor(stream))
        End Using
    End Function

    Private Function TwipsPerPixel(c As Control) As Double
        Using g = c.CreateGraphics
            ' 1440 twips per inch divided by horizontal DPI: 15 at 96 DPI, 10 at 144 DPI.
            Return 1440.0 / g.DpiX
        End Using
    End Function

    ' Control.DeviceDpi 를 읽을 수 없는 런타임(Mono)에서 한 번 읽어 둔 Graphics 의 DPI.
    Private _graphicsDpi As Integer

    '컨트롤의 DPI. Control.DeviceDpi 가 없으면 컨트롤 Graphics 의 DpiX 를 쓴다.
    Public Function DeviceDpiOf(c As Control) As Integer
        ' While _graphicsDpi is 0, each call reads DeviceDpi afresh. Only a MissingMethodException
        ' sets it, after which the first Graphics value is reused for all controls.
        If _graphicsDpi = 0 Then
            Try
                Return ControlDeviceDpi(c)
            Catch ex As MissingMethodException
                Using g = c.CreateGraphics
                    _graphicsDpi = CInt(g.DpiX)
                End Using
            End Try
        End If
        Return _graphicsDpi
    End Function

    ''' <summary>
    ''' NoInlining keeps the DeviceDpi reference in its own method. On a runtime without it, the
    ''' MissingMethodException then surfaces at the call inside DeviceDpiOf's Try rather than when
    ''' DeviceDpiOf itself is compiled.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function ControlDeviceDpi(c As Control) As Integer
        Return c.DeviceDpi
    End Function

    '배율이 바뀌면(Form.DpiChanged) handler 를 부른다. 그 이벤트가 없는 런타임(Mono)에서는 걸지 않는다.
    Public Sub OnDpiChanged(f As Form, handler As Action)
        Try
            HookDpiChanged(f, handler)
        Catch ex As MissingMethodException
        Catch ex As TypeLoadException
        End Try
    End Sub

    ''' <summary>
    ''' Non-inlined for the same reason as ControlDeviceDpi, so a missing DpiChanged is caught in
    ''' OnDpiChanged; the lambda discards the event arguments.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub HookDpiChanged(f As Form, handler As Action)
        AddHandler f.DpiChanged, Sub() handler()
    End Sub

    ' 라벨을 폭에 맞춰 줄을 바꾼 크기로 맞춘다(AutoSize 라벨의 MaximumSize 를 줄바꿈에 쓰지 않는 런타임도 있다).
    Public Sub FitLabel(lb As Label, maxWidth As Integer)
        ' Height is unbounded and width capped at maxWidth. The label is then fixed at maxWidth
        ' wide with 2 pixels of extra height, whatever the text's measured width.
        Dim wrapped As Size = TextRenderer.MeasureText(lb.Text, lb.Font, New Size(maxWidth, Integer.MaxValue), TextFormatFlags.WordBreak)
        lb.AutoSize = False
        lb.Size = New Size(maxWidth, wrapped.Height + 2)
    End Sub

    '//화면 Center 로 이동
    Public Sub SetFormCenter(child As Form, Optional owner As Form = Nothing)
        ' Clamping uses the working area of the screen holding the owner, or the child when there
        ' is no owner.
        Dim target As Rectangle = Screen.FromControl(If(owner Is Nothing, child, owner)).WorkingArea
        Dim left As Integer
        Dim top As Integer

        If owner Is Nothing Then
            left = target.Left + (target.Width - child.Width) \ 2
            ' Without an owner the form sits one third down. For example, a 1920x1040 working area
            ' at 0,0 and an 800x600 form give left 560, top 146.
            top = target.Top + (target.Height - child.Height) \ 3
        Else '//Center을 지정하면 . 상위에 놓인다
            left = owner.Left + (owner.Width - child.Width) \ 2
            ' Over an owner it is centred horizontally and placed a little above vertical centre,
            ' since the spare height is divided by 2.7.
            top = owner.Top + CInt((owner.Height - child.Height) / 2.7)
        End If

        If top + child.Height > target.Bottom Then top = target.Bottom - child.Height
        ' Horizontal clamping is skipped when IsDual is set, letting the form cross this screen's
        ' edges. Vertical clamping applies regardless, bottom first, so the top edge wins when the
        ' form is taller than the area.
        If left + child.Width > target.Right AndAlso Not IsDual Then left = target.Right - child.Width
        If left < target.Left AndAlso Not IsDual Then left = target.Left
        If top < target.Top Then top = target.Top

        ' Manual start position keeps Windows Forms from replacing the computed Location when the
        ' form is shown.
        child.StartPosition = FormStartPosition.Manual
        child.Location = New Point(left, top)
    End Sub

    Public Sub SaveFormPos(frm As Form, keyName As String)
        ' Minimized bounds are not saved, so the previous entry stays.
        If frm.WindowState = FormWindowState.Minimized Then Exit Sub

        Dim t = TwipsPerPixel(frm)
        ' Maximized forms save the restore bounds, since SetFormPos deletes the stored bounds; the
        ' maximized flag is always written.
        If frm.WindowState = FormWindowState.Maximized Then
            SetConfig("FormPostion", keyName, Twips(frm.RestoreBounds, t))
            SetConfig("FormPostion", keyName & "-IsMax", 1L)
        Else
            SetConfig("FormPostion", keyName & "-IsMax", 0L)
            SetConfig("FormPostion", keyName, Twips(frm.Bounds, t))
        End If
    End Sub

    Private Function Twips(b As Rectangle, t As Double) As String
        ' Stored as "left;top;width;height" in twips; e.g. bounds 100,50,800,600 at 96 DPI give
        ' "1500;750;12000;9000". SetFormPos rescales these at whatever DPI is current.
        Return String.Join(";", {CLng(b.Left * t).ToString, CLng(b.Top * t).ToString, CLng(b.Width * t).ToString(), CLng(b.Height * t).ToString()})
    End Function

    Public Sub SetFormPos(frm As Form, keyName As String)
        Dim t = TwipsPerPixel(frm)
        Dim scrClient = Screen.PrimaryScreen.WorkingArea
        Dim position As String = GetConfig("FormPostion", keyName, "")
        frm.StartPosition = FormStartPosition.Manual
        Dim formPosition As String() = position.Split(";"c)
        Dim twipsPosition As Double() = New Double(3) {}
        ' Fewer than four fields, or any field that fails invariant parsing (including an empty
        ' entry), counts as no saved position.
        Dim valid As Boolean = (formPosition.Length >= 4)
        If valid Then
            For i = 0 To 3
                If Not Double.TryParse(formPosition(i), NumberStyles.Float, CultureInfo.InvariantCulture, twipsPosition(i)) Then valid = False
            Next
        End If
        If Not valid Then
            ' Falls back to 90% of the primary working area, centred by SetFormCenter.
            frm.Size = New Size(CInt(scrClient.Width * 0.9), CInt(scrClient.Height * 0.9))
            SetFormCenter(frm)
        Else
            ' Divides by the current twips-per-pixel, so 1500 twips saved at 96 DPI restore as 150
            ' pixels at 144 DPI.
            frm.Bounds = New Rectangle(CInt((twipsPosition(0) / t)), CInt((twipsPosition(1) / t)), CInt((twipsPosition(2) / t)), CInt((twipsPosition(3) / t)))
        End If

        Dim doubleClient As Rectangle = SystemInformation.VirtualScreen
        ' The whole virtual screen is used only when IsDual is set; otherwise the primary working
        ' area.
        If Not IsDual Then doubleClient = scrClient
        ' A form starting within 33 pixels of the right or bottom edge, or beyond the left or top,
        ' is re-centred on that axis (vertically at one third). The next two lines then pin it to
        ' the left and top edges if it is still outside.
        If frm.Left > doubleClient.Right - 33 OrElse frm.Left < doubleClient.Left Then frm.Left = doubleClient.Left + (doubleClient.Width - frm.Width) \ 2
        If frm.Top > doubleClient.Bottom - 33 OrElse frm.Top < doubleClient.Top Then frm.Top = doubleClient.Top + (doubleClient.Height - frm.Height) \ 3
        If frm.Left < doubleClient.Left Then frm.Left = doubleClient.Left
        If frm.Top < doubleClient.Top Then frm.Top = doubleClient.Top
        ' Maximizing after setting Bounds makes those bounds the restore bounds.
        If GetConfigLong("FormPostion", keyName & "-IsMax", 0L) = 1L Then frm.WindowState = FormWindowState.Maximized
        DeleteConfig("FormPostion", keyName)
    End Sub

    Public Function InputText(owner As IWin32Window, prompt As String, title As String, Optional defaultValue As String = "") As String
        Using dlg As New frmInput(prompt, title, defaultValue)
            ' Cancel or close returns an empty string, the same as confirming an empty entry.
            Return If(dlg.ShowDialog(owner) = DialogResult.OK, dlg.Value, String.Empty)
        End Using
    End Function

End Module
