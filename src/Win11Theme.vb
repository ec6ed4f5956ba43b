' Restyles a WinForms form and its whole control tree toward a Windows 11 look. Apply is the entry
' point: the first call installs one shared FluentRenderer as ToolStripManager.Renderer, DWM
' corner and caption colours are set once a window handle exists, and the controls are walked
' recursively. During that walk GroupBoxes become CardPanels, and buttons, text boxes, tree/list
' views, tool strips and context menus are restyled. Buttons are owner-painted by Button_Paint,
' which reads hover/press state from the Buttons dictionary and explicit colours from AccentMarks;
' both entries are removed when the button is disposed. ListView column widths are kept as 96-DPI
' logical values and, with tree row heights, are recomputed by RefreshForDpi after a DPI change.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

''' <summary>
''' 폼에 Windows 11 스타일(Fluent)의 둥근 모서리 버튼, 트리뷰/리스트뷰, 메뉴와
''' DWM 타이틀바를 적용하는 헬퍼.
''' </summary>
Public Module Win11Theme

    ' === Win32/DWM ===
    <DllImport("dwmapi.dll", PreserveSig:=True)>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef attrValue As Integer, attrSize As Integer) As Integer
    End Function
    ''' <summary>
    ''' Used only by ExplorerTheme to give tree and list views the Explorer visual theme; the
    ''' Unicode charset marshals the theme names as wide strings.
    ''' </summary>
    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode)>
    Private Function SetWindowTheme(hWnd As IntPtr, pszSubAppName As String, pszSubIdList As String) As Integer
    End Function
    ''' <summary>
    ''' Used only by UiState to send WM_QUERYUISTATE; the state bits come back in the returned
    ''' IntPtr.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Window attribute ids passed to DwmSetWindowAttribute in ApplyDwm; each call passes a 4-byte
    ''' Integer value, which is why every call gives size 4.
    ''' </summary>
    Private Const DWMWA_WINDOW_CORNER_PREFERENCE As Integer = 33
    Private Const DWMWA_BORDER_COLOR As Integer = 34
    Private Const DWMWA_CAPTION_COLOR As Integer = 35
    Private Const DWMWA_TEXT_COLOR As Integer = 36
    ''' <summary>
    ''' Corner preference value that asks DWM for rounded window corners.
    ''' </summary>
    Private Const DWMWCP_ROUND As Integer = 2

    ' === Fluent 팔레트 ===
    Public ReadOnly WindowBack As Color = Color.FromArgb(243, 243, 243)
    ''' <summary>
    ''' Resting fill of a plain button; HoverBack and PressedBack replace it while the mouse is over
    ''' or pressing the button.
    ''' </summary>
    Public ReadOnly SurfaceBack As Color = Color.FromArgb(251, 251, 251)
    ''' <summary>
    ''' Outline of plain buttons and colour of separator lines made from empty Fixed3D labels;
    ''' StrokeBottom is the darker line along the bottom of enabled, unpressed plain buttons.
    ''' </summary>
    Public ReadOnly StrokeColor As Color = Color.FromArgb(222, 222, 222)
    Public ReadOnly StrokeBottom As Color = Color.FromArgb(200, 200, 200)
    Public ReadOnly HoverBack As Color = Color.FromArgb(246, 246, 246)
    Public ReadOnly PressedBack As Color = Color.FromArgb(240, 240, 240)
    ''' <summary>
    ''' Fill of the form's AcceptButton and of buttons marked without a colour, and the focus-ring
    ''' colour on plain buttons.
    ''' </summary>
    Public ReadOnly Accent As Color = Color.FromArgb(0, 95, 184)
    Public ReadOnly DisabledBack As Color = Color.FromArgb(245, 245, 245)
    ''' <summary>
    ''' Used for disabled tool-strip item text; disabled plain buttons use their own grey
    ''' (150,150,150) instead.
    ''' </summary>
    Public ReadOnly DisabledText As Color = Color.FromArgb(160, 160, 160)
    ''' <summary>
    ''' Menu drop-down background and the hover fill of menu and tool-strip items, read by
    ''' FluentColors and FluentRenderer.
    ''' </summary>
    Public ReadOnly MenuBack As Color = Color.FromArgb(249, 249, 249)
    Public ReadOnly MenuHover As Color = Color.FromArgb(234, 234, 234)

    ''' <summary>
    ''' Radius at 96 DPI; Button_Paint scales it and never goes below 4, e.g. 4 * 144 / 96 = 6 at
    ''' 144 DPI.
    ''' </summary>
    Private Const CornerRadius As Integer = 4

    ''' <summary>
    ''' Logical (96-DPI) column widths, stored boxed and keyed weakly by ColumnHeader so the table
    ''' does not keep removed columns alive; only SetColumnWidths adds entries.
    ''' </summary>
    Private ReadOnly ColumnBase As New System.Runtime.CompilerServices.ConditionalWeakTable(Of ColumnHeader, Object)()
    ''' <summary>
    ''' Registry of owner-painted buttons with their live state; a key's presence also stops
    ''' StyleButton from wiring the same button twice.
    ''' </summary>
    Private ReadOnly Buttons As New Dictionary(Of Button, BtnInfo)()
    ''' <summary>
    ''' Explicit fill colours set by MarkAccent; in Button_Paint they win over both a button's
    ''' CustomBack and the AcceptButton accent.
    ''' </summary>
    Private ReadOnly AccentMarks As New Dictionary(Of Button, Color)()

    ''' <summary>
    ''' WM_QUERYUISTATE returns these as bit flags; Button_Paint tests them with And to decide
    ''' whether to draw the focus ring and mnemonic underlines.
    ''' </summary>
    Private Const WM_QUERYUISTATE As Integer = &H129
    Private Const UISF_HIDEFOCUS As Integer = 1
    Private Const UISF_HIDEACCEL As Integer = 2
    ''' <summary>
    ''' Set by the first Apply call so ToolStripManager.Renderer is replaced only once; later forms
    ''' share that renderer instance.
    ''' </summary>
    Private _rendererSet As Boolean

    ''' <summary>
    ''' Mutable per-button state. CustomBack stays Color.Empty unless StyleButton kept a dark
    ''' designer colour, and Button_Paint uses IsEmpty to tell custom buttons from plain ones.
    ''' </summary>
    Private Class BtnInfo
        Public Hover As Boolean
        Public Pressed As Boolean
        Public CustomBack As Color
    End Class

    ''' <summary>
    ''' Returns the control's UI state flags, or 0 (show focus and underlines) when no handle exists
    ''' yet or the native call is unavailable. Checking IsHandleCreated first avoids creating a
    ''' handle just to query it.
    ''' </summary>
    Private Function UiState(c As Control) As Integer
        If Not c.IsHandleCreated Then Return 0
        Try
            Return SendMessage(c.Handle, WM_QUERYUISTATE, IntPtr.Zero, IntPtr.Zero).ToInt32()
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Does nothing for Nothing. May be called on a form before or after its handle is created.
    ''' </summary>
    Public Sub Apply(f As Form)
        If f Is Nothing Then Return
        If Not _rendererSet Then
            ToolStripManager.Renderer = New FluentRenderer()
            _rendererSet = True
        End If
        ' Only the default control colour is replaced, so a form with an explicit BackColor keeps
        ' it; ApplyDwm then matches the caption to whichever colour the form ends up with.
        If f.BackColor = SystemColors.Control Then f.BackColor = WindowBack
        ' DWM attributes need an HWND. Without one the call is deferred to HandleCreated, which
        ' also reapplies the attributes whenever the handle is recreated.
        If f.IsHandleCreated Then ApplyDwm(f) Else AddHandler f.HandleCreated, Sub() ApplyDwm(f)
        ApplyControls(f)
        ' 폼의 ContextMenuStrip도 공용 렌더러로 그린다.
        If f.ContextMenuStrip IsNot Nothing Then
            ' ManagerRenderMode makes the strip draw with ToolStripManager.Renderer, which is the
            ' FluentRenderer installed above.
            f.ContextMenuStrip.RenderMode = ToolStripRenderMode.ManagerRenderMode
        End If
        ' 다른 모니터로 창이 이동해 DPI가 바뀌면 DPI 의존 단위(높이·폭)를 새 DPI로 재계산
        UiHelper.OnDpiChanged(f, Sub() If f.IsHandleCreated Then f.BeginInvoke(New Action(Sub() RefreshForDpi(f))))
    End Sub

    ''' <summary>
    ''' 리스트뷰 컬럼 폭을 100% 기준 논리값으로 등록한다. 실제 폭은 컨트롤의 현재
    ''' DeviceDpi에 비례해 조정(ScaleColumns)되며, DPI가 바뀔 때도 다시 계산된다.
    ''' </summary>
    Public Sub SetColumnWidths(lv As ListView, ParamArray logical() As Integer)
        ' Pairs only up to the shorter of the column count and the given widths. With 3 columns
        ' and widths (120, 80), columns 0 and 1 are registered, and column 2 keeps its current
        ' width.
        For i As Integer = 0 To Math.Min(lv.Columns.Count, logical.Length) - 1
            Dim col = lv.Columns(i)
            ' ConditionalWeakTable.Add throws on an existing key, so any earlier width is removed
            ' first; calling again simply overwrites.
            ColumnBase.Remove(col)
            ColumnBase.Add(col, logical(i))
        Next
        ' Applies the new logical widths at once at the list's current DPI.
        ScaleColumns(lv)
    End Sub

    ''' <summary>리스트뷰 컬럼 폭을 컨트롤의 현재 DPI에 맞춰 다시 계산한다.</summary>
    Private Sub ScaleColumns(lv As ListView)
        ' Columns that never got a logical width are left at whatever width they have.
        For Each col As ColumnHeader In lv.Columns
            Dim base As Object = Nothing
            If ColumnBase.TryGetValue(col, base) Then
                ' The inner CInt unboxes the stored width. Example: 120 logical at 144 DPI gives
                ' 120 * 144 / 96 = 180 pixels.
                col.Width = CInt(CInt(base) * UiHelper.DeviceDpiOf(lv) / 96.0)
            End If
        Next
    End Sub

    ' === 창 전체 DPI 재계산 ===
    ' DPI가 바뀌면 트리뷰/리스트뷰의 행 높이와 컬럼 폭을 새 DPI로 다시 계산하고 창을 다시 그린다.
    Public Sub RefreshForDpi(parent As Control)
        ' Depth-first over the whole subtree. ModernList resets tree row heights, ScaleColumns
        ' rescales registered list columns, and containers are recursed through HasChildren.
        For Each c As Control In parent.Controls
            If TypeOf c Is TreeView OrElse TypeOf c Is ListView Then ModernList(c)
            If TypeOf c Is ListView Then ScaleColumns(CType(c, ListView))
            If c.HasChildren Then RefreshForDpi(c)
        Next
        ' True also invalidates child controls, so owner-painted buttons repaint with the corner
        ' radius for the new DPI.
        parent.Invalidate(True)
    End Sub

    ' === DWM 타이틀바 모던화 ===
    Private Function ToColorRef(c As Color) As Integer
        ' Packs into the Win32 COLORREF layout with red in the lowest byte. Example: Accent
        ' (0,95,184) gives 0 Or &H5F00 Or &HB80000 = &HB85F00.
        Return CInt(c.R) Or (CInt(c.G) << 8) Or (CInt(c.B) << 16)
    End Function

    ''' <summary>
    ''' Called from Apply only once the form has a handle. Return codes of DwmSetWindowAttribute are
    ''' ignored, so an attribute the system rejects just leaves the default look.
    ''' </summary>
    Private Sub ApplyDwm(f As Form)
        ' Win11(빌드 22000 이상)에서만 DWM 모서리/색 속성을 적용한다.
        Dim isWin11 As Boolean = Environment.OSVersion.Version.Major >= 10 AndAlso _
                                 Environment.OSVersion.Version.Build >= 22000
        ' Below build 22000 nothing is changed, so older Windows keeps its standard frame.
        If Not isWin11 Then Exit Sub
        Try
            ' 모서리 둥글게
            Dim pref As Integer = DWMWCP_ROUND
            ' pref is passed ByRef, so the address of the value is sent; 4 is the byte size of an
            ' Integer.
            DwmSetWindowAttribute(f.Handle, DWMWA_WINDOW_CORNER_PREFERENCE, pref, 4)
            ' 타이틀바 색을 폼 배경색(불투명하지 않으면 WindowBack)에 맞춘다.
            ' A translucent back colour falls back to WindowBack.
            Dim col As Integer = ToColorRef(If(f.BackColor.A = 255, f.BackColor, WindowBack))
            ' The caption colour uses the form's back colour only when it is fully opaque; a
            ' translucent colour falls back to WindowBack.
            DwmSetWindowAttribute(f.Handle, DWMWA_CAPTION_COLOR, col, 4)
            ' 테두리색과 제목 글자색
            col = ToColorRef(Color.FromArgb(200, 200, 200))
            ' Border is a fixed light grey, whatever the form colour.
            DwmSetWindowAttribute(f.Handle, DWMWA_BORDER_COLOR, col, 4)
            col = ToColorRef(Color.FromArgb(28, 28, 28))
            ' Caption text uses the same near-black (28,28,28) that buttons and menu items use for
            ' their text.
            DwmSetWindowAttribute(f.Handle, DWMWA_TEXT_COLOR, col, 4)
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
    End Sub

    ' ============================================================================
    ' 컨트롤 스타일 적용
    ' ----------------------------------------------------------------------------
    ' 표준 GroupBox는 Win11 카드(CardPanel)로 바꾸고, 자식 컨트롤은 그대로 옮겨
    ' 위치·탭 순서·이름을 유지한다. 그 밖의 컨트롤은 종류별로 스타일을 입힌다.
    ' ============================================================================

    Private Sub ApplyControls(parent As Control)
        ' 현재 이 레벨에서 발견된 GroupBox 를 카드로 변환
        For Each gb As GroupBox In parent.Controls.OfType(Of GroupBox)().ToList()
            ' ToList snapshots the GroupBoxes, because converting one removes it from
            ' parent.Controls and adds a card, which would break a live enumeration.
            ConvertGroupBox(gb)
        Next
        For Each c As Control In parent.Controls
            ' Runs after the conversions, so the new CardPanels are visited too, and their moved
            ' children are styled through ApplyControl's recursion.
            ApplyControl(c)
        Next
    End Sub

    ''' <summary>
    ''' A GroupBox with no parent is left unchanged. The card takes over its title, layout settings,
    ''' tab index, name, visibility and enabled state.
    ''' </summary>
    Private Sub ConvertGroupBox(gb As GroupBox)
        Dim parent As Control = gb.Parent
        If parent Is Nothing Then Return
        ' GroupBox 의 제목·위치·배치 속성을 그대로 가진 카드 패널로 바꾼다.
        Dim p As New CardPanel()
        p.Title = gb.Text
        p.Bounds = gb.Bounds
        p.Dock = gb.Dock
        p.Anchor = gb.Anchor
        p.Margin = gb.Margin
        p.TabIndex = gb.TabIndex
        p.Font = gb.Font
        p.Visible = gb.Visible
        p.Enabled = gb.Enabled
        p.Name = gb.Name
        ' The z-order index is read before anything moves, because z-order decides docking order
        ' and the card must take the GroupBox's place.
        Dim idx As Integer = parent.Controls.GetChildIndex(gb)
        ' Layout is suspended on both containers so moving each child does not trigger a relayout.
        parent.SuspendLayout()
        p.SuspendLayout()
        ' 자식들을 옮기면서 기본 배경색의 Label/CheckBox/RadioButton 은 투명하게 해
        ' 카드 배경이 비쳐 보이도록 한다.
        For Each cc As Control In gb.Controls.Cast(Of Control)().ToList()
            If TypeOf cc Is Label OrElse TypeOf cc Is CheckBox OrElse TypeOf cc Is RadioButton Then
                ' Only default or already-transparent backgrounds become transparent; a child with
                ' an explicit colour keeps it.
                If cc.BackColor = SystemColors.Control OrElse cc.BackColor = Color.Transparent Then
                    cc.BackColor = Color.Transparent
                End If
            End If
            p.Controls.Add(cc)
        Next
        parent.Controls.Add(p)
        ' Add puts the card last; moving it to idx pushes the GroupBox to idx + 1, and removing
        ' the GroupBox leaves the card exactly at idx.
        parent.Controls.SetChildIndex(p, idx)
        parent.Controls.Remove(gb)
        ' The card itself is not laid out immediately; resuming the parent with True then performs
        ' a layout pass.
        p.ResumeLayout(False)
        parent.ResumeLayout(True)
    End Sub

    ' 트리뷰/리스트뷰를 모던 스타일(선 없음·행 선택)로 맞춘다. DPI가 바뀔 때도
    ' 호출돼 ItemHeight를 현재 DPI에 맞게 다시 설정하므로, 창이 다른 화면으로 이동해도
    ' 글자가 잘리지 않는다.
    Private Sub ModernList(c As Control)
        ' Scale factor against 96 DPI, e.g. 1.5 at 144 DPI.
        Dim f As Double = UiHelper.DeviceDpiOf(c) / 96.0
        If TypeOf c Is TreeView Then
            Dim tv As TreeView = CType(c, TreeView)
            tv.ShowLines = False
            tv.HotTracking = True
            tv.FullRowSelect = True
            ' ItemHeight는 실제 트리뷰 DPI로 명시 설정 + 글자에 충분한 상하 패딩을 보장해
            ' DPI가 바뀌어도 글자가 셀에 잘리지 않게 한다.
            tv.ItemHeight = Math.Max(tv.Font.Height + CInt(6 * f), CInt(24 * f))
        ElseIf TypeOf c Is ListView Then
            Dim lv As ListView = CType(c, ListView)
            ' 상세 보기일 때만 행 전체 선택·격자선 없음으로 맞춘다.
            If lv.View = View.Details Then
                lv.FullRowSelect = True
                lv.GridLines = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Styles one control and then recurses into its children through ApplyControls, so GroupBoxes
    ''' nested at any depth are also converted.
    ''' </summary>
    Private Sub ApplyControl(c As Control)
        ' 트리뷰/리스트뷰는 모던 스타일
        If TypeOf c Is TreeView OrElse TypeOf c Is ListView Then ModernList(c)
        ' 빈 Fixed3D 라벨(구분선)은 1px 선으로 바꾼다.
        If TypeOf c Is Label AndAlso CType(c, Label).BorderStyle = BorderStyle.Fixed3D _
                AndAlso c.Height <= 4 AndAlso String.IsNullOrEmpty(c.Text) Then
            ' An empty Fixed3D label no taller than 4 pixels is treated as a separator and becomes
            ' a flat 1-pixel StrokeColor line.
            CType(c, Label).BorderStyle = BorderStyle.None
            c.BackColor = StrokeColor
            c.Height = 1
        End If
        ' Buttons are restyled only the first time; StyleButton skips any button already in
        ' Buttons.
        If TypeOf c Is Button Then
            StyleButton(CType(c, Button))
        ElseIf TypeOf c Is TextBox Then
            Dim t As TextBox = CType(c, TextBox)
            ' Only Fixed3D becomes FixedSingle; None and FixedSingle stay as they are.
            If t.BorderStyle = BorderStyle.Fixed3D Then t.BorderStyle = BorderStyle.FixedSingle
        ElseIf TypeOf c Is TreeView OrElse TypeOf c Is ListView Then
            ' SetWindowTheme needs an HWND, so it is deferred to HandleCreated when none exists;
            ' the handler uses the sender, and it also reruns if the handle is recreated.
            If c.IsHandleCreated Then ExplorerTheme(c) Else AddHandler c.HandleCreated, Sub(s, e) ExplorerTheme(CType(s, Control))
            If TypeOf c Is TreeView Then
                Dim tv As TreeView = CType(c, TreeView)
                If tv.BorderStyle = BorderStyle.Fixed3D Then tv.BorderStyle = BorderStyle.FixedSingle
            Else
                Dim lv As ListView = CType(c, ListView)
                If lv.BorderStyle = BorderStyle.Fixed3D Then lv.BorderStyle = BorderStyle.FixedSingle
            End If
        ElseIf TypeOf c Is ToolStrip Then
            ' Lets this strip draw with the shared FluentRenderer.
            CType(c, ToolStrip).RenderMode = ToolStripRenderMode.ManagerRenderMode
        End If
        ' 모든 컨트롤의 ContextMenuStrip에도 공용 렌더러 적용
        If c.ContextMenuStrip IsNot Nothing Then
            c.ContextMenuStrip.RenderMode = ToolStripRenderMode.ManagerRenderMode
        End If
        ' Recursion continues through ApplyControls so nested GroupBoxes are converted before
        ' their siblings are styled.
        If c.HasChildren Then ApplyControls(c)
    End Sub

    ''' <summary>
    ''' A null sub-id list applies the Explorer theme to every part of the control; a missing DLL or
    ''' entry point is ignored and the control keeps its default look.
    ''' </summary>
    Private Sub ExplorerTheme(c As Control)
        Try
            SetWindowTheme(c.Handle, "Explorer", Nothing)
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
    End Sub

    ''' <summary>버튼을 Win11 강조색(기본은 파란 채움/흰 글자)으로 표시한다.</summary>
    Public Sub MarkAccent(b As Button, Optional color As Color = Nothing)
        ' Does nothing for Nothing.
        If b Is Nothing Then Return
        ' The Disposed handler is added only on the first mark, so marking again changes the
        ' colour without stacking handlers.
        If Not AccentMarks.ContainsKey(b) Then AddHandler b.Disposed, Sub() AccentMarks.Remove(b)
        ' An omitted colour arrives as the default Color, which is Empty, and falls back to
        ' Accent.
        AccentMarks(b) = If(color.IsEmpty, Accent, color)
        b.Invalidate()
    End Sub

    ''' <summary>
    ''' Linear mix where amount 0 keeps c and 1 gives target. Example: Accent toward (243,243,243)
    ''' at 0.55 gives (0+134, 95+81, 184+32) = (134,176,216), fully opaque.
    ''' </summary>
    Private Function Blend(c As Color, target As Color, amount As Double) As Color
        Return Color.FromArgb( _
            c.R + CInt((CInt(target.R) - c.R) * amount), _
            c.G + CInt((CInt(target.G) - c.G) * amount), _
            c.B + CInt((CInt(target.B) - c.B) * amount))
    End Function

    ''' <summary>
    ''' Idempotent: a button already registered keeps its existing state and handlers.
    ''' </summary>
    Private Sub StyleButton(b As Button)
        If Buttons.ContainsKey(b) Then Return
        Dim info As New BtnInfo()
        ' A designer colour is kept only if it is not the default, not transparent and not a
        ' visual-style colour, and only if it is dark. For example, (0,120,215) has HSL brightness
        ' (0 + 0.84) / 2 ≈ 0.42 and is kept, while (255,255,224) has about 0.94 and is drawn as a
        ' plain button.
        If b.BackColor <> SystemColors.Control AndAlso b.BackColor <> Color.Transparent _
                AndAlso Not b.UseVisualStyleBackColor Then
            If b.BackColor.GetBrightness() < 0.85F Then info.CustomBack = b.BackColor
        End If
        Buttons(b) = info
        ' Flat style with no border leaves the button's look entirely to Button_Paint.
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 0
        ' 배경은 Button_Paint 에서 직접 그리므로 비주얼 스타일 배경을 끈다.
        b.UseVisualStyleBackColor = False
        ' MouseLeave clears pressed as well as hover, so dragging off a held button does not leave
        ' it drawn pressed.
        AddHandler b.MouseEnter, Sub() SetState(b, hover:=True)
        AddHandler b.MouseLeave, Sub() SetState(b, hover:=False, pressed:=False)
        ' Only the left button sets pressed, but any MouseUp clears it.
        AddHandler b.MouseDown, Sub(sx, ex) If ex.Button = MouseButtons.Left Then SetState(b, pressed:=True)
        AddHandler b.MouseUp, Sub() SetState(b, pressed:=False)
        ' The enabled state selects a different fill and text colour, so the button must repaint.
        AddHandler b.EnabledChanged, Sub() b.Invalidate()
        ' 포커스 테두리는 b.Focused 에서 OnPaint로 그리므로 GotFocus/LostFocus 시점에도 무효화해
        ' 포커스가 없을 때(다른 버튼에 있을 때) 이전 포커스 테두리가 남아 보이지 않게 한다.
        AddHandler b.GotFocus, Sub() b.Invalidate()
        AddHandler b.LostFocus, Sub() b.Invalidate()
        ' Button_Paint starts with Clear, so it replaces whatever the button painted itself.
        AddHandler b.Paint, AddressOf Button_Paint
        ' Removing the entry on dispose stops the dictionary from holding dead buttons.
        AddHandler b.Disposed, Sub() Buttons.Remove(b)
        b.Invalidate()
    End Sub

    ''' <summary>
    ''' A Nothing argument leaves that flag as it is, and buttons that are not registered are
    ''' ignored.
    ''' </summary>
    Private Sub SetState(b As Button, Optional hover As Boolean? = Nothing, Optional pressed As Boolean? = Nothing)
        Dim info As BtnInfo = Nothing
        If Buttons.TryGetValue(b, info) Then
            If hover IsNot Nothing Then info.Hover = hover.Value
            If pressed IsNot Nothing Then info.Pressed = pressed.Value
            b.Invalidate()
        End If
    End Sub

    ' 폼의 AcceptButton(기본 동작 버튼)은 Win11에서 Accent로 표시한다.
    Private Function IsAccentButton(b As Button) As Boolean
        ' Buttons not yet placed on a form are never accent buttons.
        Dim f As Form = b.FindForm()
        Return f IsNot Nothing AndAlso f.AcceptButton Is b
    End Function

    ''' <summary>
    ''' A positive amount moves each channel toward 255; a negative one scales toward 0. Example
    ''' with Accent: 0.1 gives (26,111,191) and 0.18 gives (46,124,197). Amounts outside -1 to 1
    ''' push channels out of 0-255, and Color.FromArgb then throws.
    ''' </summary>
    Private Function Shade(c As Color, amount As Double) As Color
        ' amount >= 0: 밝게, amount < 0: 어둡게
        If amount >= 0 Then
            Return Color.FromArgb( _
                c.R + CInt((255 - c.R) * amount), _
                c.G + CInt((255 - c.G) * amount), _
                c.B + CInt((255 - c.B) * amount))
        Else
            Dim k As Double = 1.0 + amount
            Return Color.FromArgb( _
                CInt(c.R * k), _
                CInt(c.G * k), _
                CInt(c.B * k))
        End If
    End Function

    ''' <summary>
    ''' Four quarter arcs run clockwise from the top-left corner, and CloseFigure joins them with
    ''' straight edges. The arcs meet cleanly only if the width and height are at least 2 × radius.
    ''' The caller disposes the returned path.
    ''' </summary>
    Friend Function RoundRect(r As RectangleF, radius As Single) As GraphicsPath
        Dim d As Single = radius * 2
        Dim p As New GraphicsPath()
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    ''' <summary>
    ''' Example: a button on a transparent panel on an opaque form gets the form's colour; with no
    ''' opaque ancestor the result is WindowBack.
    ''' </summary>
    Private Function EffectiveBackColor(c As Control) As Color
        ' 라운드 모서리 바깥을 메우기 위해 투명하지 않은 부모 배경 색을 찾는다.
        Dim p As Control = c.Parent
        While p IsNot Nothing
            If p.BackColor.A = 255 Then Return p.BackColor
            p = p.Parent
        End While
        Return WindowBack
    End Function

    Private Sub Button_Paint(sender As Object, e As PaintEventArgs)
        Dim b As Button = CType(sender, Button)
        Dim info As BtnInfo = Nothing
        ' Paint events from buttons that are no longer registered are ignored.
        If Not Buttons.TryGetValue(b, info) Then Return
        Dim g = e.Graphics
        Dim bg As Color = EffectiveBackColor(b)
        ' Clearing to the ancestor colour first makes the pixels outside the rounded corners match
        ' the surroundings.
        g.Clear(bg)
        ' 탭 페이지 등 투명/통과 부모 위에서 부모 배경을 먼저 그려 모서리 바깥을 메운다.
        If b.Parent IsNot Nothing AndAlso b.Parent.BackColor.A < 255 Then
            Try
                ButtonRenderer.DrawParentBackground(g, b.ClientRectangle, b)
            Catch ex As InvalidOperationException
            Catch ex As ArgumentException
            End Try
        End If
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.PixelOffsetMode = PixelOffsetMode.HighQuality

        ' Fill precedence: MarkAccent colour, then CustomBack, then Accent for the AcceptButton. A
        ' marked button is never treated as custom.
        Dim markColor As Color = Color.Empty
        Dim isAccentMark As Boolean = AccentMarks.TryGetValue(b, markColor)
        Dim isAccent As Boolean = isAccentMark OrElse IsAccentButton(b)
        Dim isCustom As Boolean = Not isAccentMark AndAlso Not info.CustomBack.IsEmpty
        Dim drawBorder As Boolean = True
        Dim fill As Color
        Dim txt As Color
        ' 사용자 지정 배경색(info.CustomBack)이 있는 버튼은 그 색으로 채운다.
        If Not b.Enabled Then
            If isCustom OrElse isAccent Then
                ' Disabled coloured buttons mix 55 % toward the background and keep white text
                ' with no outline.
                fill = Blend(If(isAccentMark, markColor, If(isCustom, info.CustomBack, Accent)), bg, 0.55)
                txt = Color.White
                drawBorder = False
            Else
                fill = SurfaceBack
                txt = Color.FromArgb(150, 150, 150)
            End If
        Else
            If isCustom OrElse isAccent Then
                Dim base As Color = If(isAccentMark, markColor, If(isCustom, info.CustomBack, Accent))
                ' Pressed lightens the base by 18 % and hover by 10 %.
                fill = If(info.Pressed, Shade(base, 0.18), If(info.Hover, Shade(base, 0.1), base))
                ' Custom buttons keep their own ForeColor; accent buttons, including a custom
                ' button that is also the AcceptButton, use white only when not custom.
                txt = If(isCustom, b.ForeColor, Color.White)
                drawBorder = False
            Else
                fill = If(info.Pressed, PressedBack, If(info.Hover, HoverBack, SurfaceBack))
                ' The default ControlText becomes near-black (28,28,28); an explicit ForeColor is
                ' kept.
                txt = If(b.ForeColor = SystemColors.ControlText, Color.FromArgb(28, 28, 28), b.ForeColor)
            End If
        End If

        ' The half-pixel inset, one pixel smaller, keeps the 1-pixel outline inside the client
        ' area.
        Dim rect As New RectangleF(0.5F, 0.5F, b.Width - 1.0F, b.Height - 1.0F)
        ' 라운드 반지름은 DPI에 맞춰 키우고, 채움/테두리/포커스 경로에서 공통으로 쓴다.
        Dim radius As Integer = Math.Max(CornerRadius, CInt(CornerRadius * UiHelper.DeviceDpiOf(b) / 96.0))
        Using path As GraphicsPath = RoundRect(rect, radius)
            Using br As New SolidBrush(fill)
                g.FillPath(br, path)
            End Using
            ' Only plain buttons get an outline; coloured fills are drawn without one.
            If drawBorder Then
                Using p As New Pen(StrokeColor)
                    g.DrawPath(p, path)
                End Using
                If b.Enabled AndAlso Not info.Pressed Then
                    ' 모서리 라운드 영역 안쪽으로만 그려, 둥근 모서리가 떠 보이지 않게 한다.
                    Using bp As New Pen(StrokeBottom)
                        ' Runs from radius to width − radius so it does not cut across the rounded
                        ' corners; with width 80 and radius 4, from x = 4.5 to 75.5. It is left
                        ' out while pressed, so the button looks flat.
                        g.DrawLine(bp, radius + 0.5F, b.Height - 0.5F, b.Width - radius - 0.5F, b.Height - 0.5F)
                    End Using
                End If
            End If
            ' 포커스 테두리(포커스 표시 숨김 상태면 그리지 않음)
            If b.Focused AndAlso (UiState(b) And UISF_HIDEFOCUS) = 0 Then
                ' The ring is white on coloured fills and Accent on plain ones.
                Using p As New Pen(If(isAccent OrElse isCustom, Color.White, Accent), 1.0F)
                    ' Inset by 2 pixels with radius one smaller, e.g. 3 at 96 DPI, so the ring
                    ' follows the outline's curve.
                    Using fp As GraphicsPath = RoundRect(New RectangleF(2.5F, 2.5F, b.Width - 5.0F, b.Height - 5.0F), radius - 1)
                        g.DrawPath(p, fp)
                    End Using
                End Using
            End If
        End Using

        ' Smoothing and offset go back to defaults before the image and text are drawn.
        g.SmoothingMode = SmoothingMode.None
        g.PixelOffsetMode = PixelOffsetMode.Default
        Dim img = b.Image
        ' 단축키 밑줄: 숨김 상태면 HidePrefix로 밑줄을 감춘다.
        Dim flags As TextFormatFlags = TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding
        ' Without HidePrefix an & in the text is drawn as an underline, so the flag is added when
        ' the system says accelerators are hidden.
        If (UiState(b) And UISF_HIDEACCEL) <> 0 Then flags = flags Or TextFormatFlags.HidePrefix
        ' 이미지+텍스트를 가로 중앙에 묶어 그린다.
        Dim textSize As Size = If(String.IsNullOrEmpty(b.Text), Size.Empty, TextRenderer.MeasureText(g, b.Text, b.Font, New Size(Integer.MaxValue, Integer.MaxValue), flags))
        Dim gap As Integer = If(img IsNot Nothing AndAlso textSize.Width > 0, 6, 0)
        Dim imgW As Integer = If(img Is Nothing, 0, img.Width)
        Dim totalW As Integer = imgW + gap + textSize.Width
        ' Image and text are centred as one block. Example: width 100, image 16, text 50 gives a
        ' total of 72, x = 14, and text starting at 36. Content wider than the button starts at 4
        ' and is clipped on the right.
        Dim x As Integer = Math.Max(4, (b.Width - totalW) \ 2)
        If img IsNot Nothing Then
            Dim iy As Integer = (b.Height - img.Height) \ 2
            If b.Enabled Then
                g.DrawImage(img, x, iy, img.Width, img.Height)
            Else
                ' Disabled images are drawn greyed against the current fill colour.
                ControlPaint.DrawImageDisabled(g, img, x, iy, fill)
            End If
            x += imgW + gap
        End If
        If textSize.Width > 0 Then
            ' The text rectangle spans from x to the right edge at full height; vertical centring
            ' comes from the flags.
            TextRenderer.DrawText(g, b.Text, b.Font, New Rectangle(x, 0, b.Width - x, b.Height), txt, flags Or TextFormatFlags.[Default])
        End If
    End Sub

    ' 도구 모음·메뉴 색 테이블: 밝은 단색 배경(MenuBack), 선택 항목은 MenuHover.
    Private Class FluentColors
        Inherits ProfessionalColorTable
        ''' <summary>
        ''' Begin, middle and end all return the same colour, so tool bars, menu bars and status
        ''' strips paint a flat WindowBack; a border equal to the background disappears.
        ''' </summary>
        Public Overrides ReadOnly Property ToolStripGradientBegin As Color
            Get
                Return WindowBack
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripGradientMiddle As Color
            Get
                Return WindowBack
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripGradientEnd As Color
            Get
                Return WindowBack
            End Get
        End Property
        Public Overrides ReadOnly Property ToolStripBorder As Color
            Get
                Return WindowBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientBegin As Color
            Get
                Return WindowBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuStripGradientEnd As Color
            Get
                Return WindowBack
            End Get
        End Property
        Public Overrides ReadOnly Property StatusStripGradientBegin As Color
            Get
                Return WindowBack
            End Get
        End Property
        Public Overrides ReadOnly Property StatusStripGradientEnd As Color
            Get
                Return WindowBack
            End Get
        End Property
        ''' <summary>
        ''' Drop-down background and image margin share MenuBack, so the icon column blends into the
        ''' menu.
        ''' </summary>
        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return MenuBack
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return MenuBack
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return MenuBack
            End Get
        End Property
        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return MenuBack
            End Get
        End Property
        ''' <summary>
        ''' Same grey as the drop-down frame that FluentRenderer.OnRenderToolStripBorder draws
        ''' itself.
        ''' </summary>
        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return Color.FromArgb(214, 214, 214)
            End Get
        End Property
        ''' <summary>
        ''' All selection colours are MenuHover, matching the rounded fills FluentRenderer paints
        ''' for hovered items.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return MenuHover
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return MenuHover
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return MenuHover
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return MenuHover
            End Get
        End Property
        ''' <summary>
        ''' An opened top-level menu item uses MenuBack for its pressed gradient.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return MenuBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
            Get
                Return MenuBack
            End Get
        End Property
        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return MenuBack
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonSelectedBorder As Color
            Get
                Return MenuHover
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonSelectedHighlight As Color
            Get
                Return MenuHover
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonSelectedGradientBegin As Color
            Get
                Return MenuHover
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonSelectedGradientMiddle As Color
            Get
                Return MenuHover
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonSelectedGradientEnd As Color
            Get
                Return MenuHover
            End Get
        End Property
        ''' <summary>
        ''' Pressed gradients use the same grey (224,224,224) as FluentRenderer's pressed fill.
        ''' </summary>
        Public Overrides ReadOnly Property ButtonPressedBorder As Color
            Get
                Return Color.FromArgb(220, 220, 220)
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonPressedGradientBegin As Color
            Get
                Return Color.FromArgb(224, 224, 224)
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonPressedGradientMiddle As Color
            Get
                Return Color.FromArgb(224, 224, 224)
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonPressedGradientEnd As Color
            Get
                Return Color.FromArgb(224, 224, 224)
            End Get
        End Property
        ''' <summary>
        ''' Checked colours match the light-blue fill OnRenderButtonBackground gives checked
        ''' ToolStripButtons.
        ''' </summary>
        Public Overrides ReadOnly Property ButtonCheckedGradientBegin As Color
            Get
                Return Color.FromArgb(224, 234, 246)
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonCheckedGradientMiddle As Color
            Get
                Return Color.FromArgb(224, 234, 246)
            End Get
        End Property
        Public Overrides ReadOnly Property ButtonCheckedGradientEnd As Color
            Get
                Return Color.FromArgb(224, 234, 246)
            End Get
        End Property
        ''' <summary>
        ''' Background behind menu check marks; the selected variant is slightly darker.
        ''' </summary>
        Public Overrides ReadOnly Property CheckBackground As Color
            Get
                Return Color.FromArgb(224, 234, 246)
            End Get
        End Property
        Public Overrides ReadOnly Property CheckSelectedBackground As Color
            Get
                Return Color.FromArgb(210, 225, 243)
            End Get
        End Property
        ''' <summary>
        ''' Separators draw a light-grey line whose highlight side matches the menu background.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return Color.FromArgb(222, 222, 222)
            End Get
        End Property
        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return MenuBack
            End Get
        End Property
        ''' <summary>
        ''' Grip dots are grey on a WindowBack highlight.
        ''' </summary>
        Public Overrides ReadOnly Property GripDark As Color
            Get
                Return Color.FromArgb(200, 200, 200)
            End Get
        End Property
        Public Overrides ReadOnly Property GripLight As Color
            Get
                Return WindowBack
            End Get
        End Property
    End Class

    ' 메뉴/도구 모음 항목의 선택·눌림 배경을 둥근 사각형으로 그리는 렌더러.
    Private Class FluentRenderer
        Inherits ToolStripProfessionalRenderer

        ''' <summary>
        ''' Uses FluentColors for every colour the professional renderer reads; turning RoundedEdges
        ''' off drops its rounded tool-strip corners.
        ''' </summary>
        Public Sub New()
            MyBase.New(New FluentColors())
            RoundedEdges = False
        End Sub

        ''' <summary>
        ''' Rectangles 2 pixels or smaller are skipped. The caller's smoothing mode is restored
        ''' afterwards so the base renderer's later drawing is unaffected. The radius is a fixed 4,
        ''' not DPI-scaled.
        ''' </summary>
        Private Shared Sub FillRounded(g As Graphics, r As Rectangle, c As Color)
            If r.Width <= 2 OrElse r.Height <= 2 Then Return
            Dim sm = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using p As GraphicsPath = RoundRect(New RectangleF(r.X, r.Y, r.Width - 1.0F, r.Height - 1.0F), 4.0F)
                Using br As New SolidBrush(c)
                    g.FillPath(br, p)
                End Using
            End Using
            g.SmoothingMode = sm
        End Sub

        Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
            Dim item = e.Item
            ' Idle or disabled items in drop-downs get no background, so the menu colour shows; on
            ' menu bars the base renderer draws them.
            If Not item.Enabled OrElse Not (item.Selected OrElse item.Pressed) Then
                ' 드롭다운 안의 선택되지 않은 항목은 배경을 그리지 않고, 그 밖에서는 기본 렌더러에 맡긴다.
                If TypeOf e.ToolStrip IsNot ToolStripDropDown Then MyBase.OnRenderMenuItemBackground(e)
                Return
            End If
            Dim r As Rectangle = New Rectangle(Point.Empty, item.Size)
            ' Example: a 120×22 drop-down item fills a 112×20 area at (4,1); menu bar items are
            ' inset 1 horizontally and 2 vertically.
            If TypeOf e.ToolStrip Is ToolStripDropDown Then r.Inflate(-4, -1) Else r.Inflate(-1, -2)
            ' A pressed item on a menu bar is grey 224; inside drop-downs it stays MenuHover even
            ' when pressed.
            FillRounded(e.Graphics, r, If(item.Pressed AndAlso Not (TypeOf e.ToolStrip Is ToolStripDropDown), Color.FromArgb(224, 224, 224), MenuHover))
        End Sub

        ''' <summary>
        ''' Precedence is pressed, then hovered, then checked; otherwise nothing is drawn and the
        ''' strip background shows through.
        ''' </summary>
        Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
            Dim item = e.Item
            Dim r As Rectangle = New Rectangle(Point.Empty, item.Size)
            r.Inflate(-1, -1)
            If item.Pressed Then
                FillRounded(e.Graphics, r, Color.FromArgb(224, 224, 224))
            ElseIf item.Selected Then
                FillRounded(e.Graphics, r, MenuHover)
            ElseIf TypeOf item Is ToolStripButton AndAlso DirectCast(item, ToolStripButton).Checked Then
                FillRounded(e.Graphics, r, Color.FromArgb(224, 234, 246))
            End If
        End Sub

        Protected Overrides Sub OnRenderDropDownButtonBackground(e As ToolStripItemRenderEventArgs)
            ' Drop-down buttons take the same rounded fills as plain tool-strip buttons.
            OnRenderButtonBackground(e)
        End Sub

        Protected Overrides Sub OnRenderSplitButtonBackground(e As ToolStripItemRenderEventArgs)
            ' The rounded fill covers the whole split button, so the arrow is drawn afterwards in
            ' dark grey inside the drop-down part.
            OnRenderButtonBackground(e)
            Dim sb = TryCast(e.Item, ToolStripSplitButton)
            If sb IsNot Nothing Then
                DrawArrow(New ToolStripArrowRenderEventArgs(e.Graphics, sb, sb.DropDownButtonBounds, Color.FromArgb(60, 60, 60), ArrowDirection.Down))
            End If
        End Sub

        ''' <summary>
        ''' Only drop-downs get a 1-pixel frame. Because the base method is not called, menu bars,
        ''' tool bars and status strips draw no border.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
            If TypeOf e.ToolStrip Is ToolStripDropDown Then
                Using p As New Pen(Color.FromArgb(214, 214, 214))
                    e.Graphics.DrawRectangle(p, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
                End Using
            End If
        End Sub

        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            ' Enabled items use near-black (28,28,28) and disabled ones DisabledText, replacing
            ' the colour the event carried before the base renderer draws.
            If e.Item.Enabled Then
                e.TextColor = Color.FromArgb(28, 28, 28)
            Else
                e.TextColor = DisabledText
            End If
            MyBase.OnRenderItemText(e)
        End Sub
    End Class

End Module
