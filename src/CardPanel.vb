' Draws a white rounded card with a thin grey border and an optional bold title. All drawing
' happens in OnPaintBackground, which first fills with the colour of the nearest opaque ancestor
' so the corners outside the rounded shape blend into the surroundings. Radius and title offsets
' are given in 96-DPI units and scaled by the control's DPI each time it paints.
Imports System.ComponentModel

''' <summary>라운드 모서리 + 테두리 카드. 제목(있으면) + 내부 컨트롤을 담는 컨테이너.</summary>
Public Class CardPanel
    Inherits Panel

    Private _title As String = String.Empty
    Private _Radius As Integer = 8

    Public Sub New()
        ' These styles let the card paint itself into a double buffer without flicker, and
        ' ResizeRedraw repaints the whole card after a resize so the border follows the new size.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint _
               Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = Color.White
    End Sub

    <DefaultValue("")>
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' Nothing becomes an empty string, so the Length test during painting never sees
            ' Nothing; Invalidate shows the new title at once.
            _title = If(value, String.Empty)
            Invalidate()
        End Set
    End Property

    Public Property Radius As Integer
        Get
            Return _Radius
        End Get
        Set(value As Integer)
            ' The new radius is picked up at the next paint.
            _Radius = value
        End Set
    End Property

    ' Control.DeviceDpi 가 없는 런타임(Mono)에서도 화면 배율을 읽는다.
    Private Shadows ReadOnly Property DeviceDpi As Integer
        Get
            Return UiHelper.DeviceDpiOf(Me)
        End Get
    End Property

    ' 첫 불투명 조상 컨트롤의 배경색 — 카드를 창 배경과 구분해 보이게 한다.
    Private Function OuterBack() As Color
        Dim ctl = Me.Parent
        While ctl IsNot Nothing
            ' An alpha of 255 marks the first ancestor that paints a solid colour; transparent
            ' parents are skipped.
            If ctl.BackColor.A = 255 Then Return ctl.BackColor
            ctl = ctl.Parent
        End While
        Return Win11Theme.WindowBack
    End Function

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing with the outer colour first fills the corner areas that the rounded path leaves
        ' uncovered.
        g.Clear(OuterBack())

        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        ' Radius 8 at 144 DPI gives 8 * 144 / 96 = 12 pixels.
        Dim r! = CSng(Radius * DeviceDpi / 96.0R)
        ' The half-pixel offset and one-pixel shrink put the 1-pixel border on pixel centres, so
        ' it stays inside the control.
        Using path = Win11Theme.RoundRect(New RectangleF(0.5F, 0.5F, Width - 1.0F, Height - 1.0F), r)
            Using fill As New SolidBrush(BackColor)
                g.FillPath(fill, path)
            End Using
            Using pen As New Pen(Color.FromArgb(226, 228, 232))
                g.DrawPath(pen, path)
            End Using
        End Using
        g.SmoothingMode = Drawing2D.SmoothingMode.None
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Default

        ' The offset (10, 7) is in 96-DPI units, so at 192 DPI the title starts at (20, 14).
        If _title.Length > 0 Then
            Using f As New Font(Font, FontStyle.Bold)
                TextRenderer.DrawText(g, _title, f,
                                      New Point(CInt(10 * DeviceDpi / 96.0R), CInt(7 * DeviceDpi / 96.0R)),
                                      Color.FromArgb(40, 48, 64), TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine)
            End Using
        End If
    End Sub

End Class
