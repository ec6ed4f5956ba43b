' Two owner-drawn WinForms controls that paint themselves with double buffering and never take
' focus. ModernProgressBar keeps its value within 0..Maximum and repaints a rounded track with a
' proportional rounded fill whenever a property changes. ShineBanner scales its image to fit and
' centres it. A timer that reads a stopwatch sweeps a soft diagonal white band across the image:
' it polls slowly while idle, ticks fast during a sweep, and schedules the next sweep
' ShineInterval seconds after one ends. The timer runs only while a window handle exists and
' outside the designer.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

' 로고/게이지바 렌더링용 커스텀 컨트롤.

''' <summary>둥근 모서리의 단색 프로그레스바.</summary>
<DesignerCategory("Code"), ToolboxItem(True)>
Public Class ModernProgressBar
    Inherits Control

    Private _value As Integer
    Private _maximum As Integer = 100
    Private _barColor As Color = Color.FromArgb(&H25, &H63, &HEB)
    Private _trackColor As Color = Color.FromArgb(&HE2, &HE8, &HF0)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                 ControlStyles.SupportsTransparentBackColor, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        Size = New Size(200, 8)
    End Sub

    <DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(ByVal value As Integer)
            ' Clamps before comparing, so setting 150 with Maximum 100 stores 100. A result equal
            ' to the current value skips the repaint.
            value = Math.Max(0, Math.Min(_maximum, value))
            If value <> _value Then
                _value = value
                Invalidate()
            End If
        End Set
    End Property

    <DefaultValue(100)>
    Public Property Maximum As Integer
        Get
            Return _maximum
        End Get
        Set(ByVal value As Integer)
            ' Maximum stays at least 1, which keeps the division in OnPaint away from zero. A
            ' lowered maximum also pulls the current value down to it.
            _maximum = Math.Max(1, value)
            If _value > _maximum Then _value = _maximum
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    Public Property BarColor As Color
        Get
            Return _barColor
        End Get
        Set(ByVal value As Color)
            _barColor = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")>
    Public Property TrackColor As Color
        Get
            Return _trackColor
        End Get
        Set(ByVal value As Color)
            _trackColor = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The designer writes the colour only when it differs from the field's initial value, which is
    ''' repeated here, so both literals must change together.
    ''' </summary>
    Private Function ShouldSerializeBarColor() As Boolean
        Return _barColor <> Color.FromArgb(&H25, &H63, &HEB)
    End Function

    Private Function ShouldSerializeTrackColor() As Boolean
        Return _trackColor <> Color.FromArgb(&HE2, &HE8, &HF0)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Subtracting one pixel keeps the antialiased edge inside the client area. A control one
        ' pixel wide or tall, or smaller, draws nothing.
        Dim r As New RectangleF(0, 0, Width - 1, Height - 1)
        If r.Width <= 0 OrElse r.Height <= 0 Then Exit Sub

        Using pTrack = RoundRect(r)
            Using b As New SolidBrush(_trackColor)
                g.FillPath(b, pTrack)
            End Using
        End Using

        ' The fill scales linearly: with Width 201 (r.Width 200), value 30 and maximum 100, fillW
        ' is 60.
        Dim fillW As Single = r.Width * _value / _maximum
        If fillW >= 1 Then
            ' Fills under one pixel are skipped. Otherwise the fill is at least as wide as the
            ' track height, capped at the track width, so the two round caps always form a proper
            ' pill: with height 7 and fillW 3, a 7-pixel-wide bar is drawn.
            Using pBar = RoundRect(New RectangleF(0, 0, Math.Max(fillW, Math.Min(r.Height, r.Width)), r.Height))
                Using b As New SolidBrush(_barColor)
                    g.FillPath(b, pBar)
                End Using
            End Using
        End If
    End Sub

    Private Shared Function RoundRect(ByVal r As RectangleF) As GraphicsPath
        ' d is the cap diameter. Below 2 pixels the arcs would degenerate, so a plain rectangle is
        ' used instead.
        Dim d As Single = Math.Min(r.Height, r.Width)
        Dim p As New GraphicsPath()
        If d < 2 Then
            p.AddRectangle(r)
        Else
            ' The left half-circle starts at 90° and sweeps 180°, then the right half-circle
            ' follows. CloseFigure joins them with straight top and bottom edges.
            p.AddArc(r.X, r.Y, d, d, 90, 180)
            p.AddArc(r.Right - d, r.Y, d, d, 270, 180)
            p.CloseFigure()
        End If
        Return p
    End Function
End Class

''' <summary>원본 이미지를 고품질로 그리고, 은은한 단일 반짝임을 주기적으로 재생.</summary>
<DesignerCategory("Code"), ToolboxItem(True)>
Public Class ShineBanner
    Inherits Control

    Private _image As Image
    Private ReadOnly _timer As New Timer()
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    ''' <summary>
    ''' Clock time in seconds at which the next sweep starts, so the first sweep begins 1.5 s after
    ''' construction.
    ''' </summary>
    Private _shineStart As Double = 1.5
    Private _shining As Boolean

    <DefaultValue(1.1)>
    Public Property ShineDuration As Double = 1.1
    <DefaultValue(4.0)>
    Public Property ShineInterval As Double = 4.0
    <DefaultValue(True)>
    Public Property ShineEnabled As Boolean = True

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        BackColor = Color.White
        _timer.Interval = 200
        AddHandler _timer.Tick, AddressOf Timer_Tick
    End Sub

    <DefaultValue(GetType(Image), Nothing)>
    Public Property Image As Image
        Get
            Return _image
        End Get
        Set(ByVal value As Image)
            _image = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' The timer is not started in design mode. It stops when the handle is destroyed and is
        ' disposed with the control.
        If Not DesignMode Then _timer.Start()
    End Sub

    Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
        _timer.Stop()
        MyBase.OnHandleDestroyed(e)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then _timer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Function ImageBounds() As Rectangle
        If _image Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Return Rectangle.Empty
        ' Uniform fit: a 400x100 image in a 200x80 control gives ratio min(0.5, 0.8) = 0.5, so the
        ' image is drawn 200x50 at y 15.
        Dim ratio As Double = Math.Min(Width / _image.Width, Height / _image.Height)
        Dim w As Integer = CInt(_image.Width * ratio)
        Dim h As Integer = CInt(_image.Height * ratio)
        Return New Rectangle((Width - w) \ 2, (Height - h) \ 2, w, h)
    End Function

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Ticks skipped while hidden or minimized let elapsed keep growing, so a missed sweep is
        ' dropped and rescheduled by the branch below.
        If Not ShineEnabled OrElse _image Is Nothing OrElse Not Visible Then Exit Sub
        Dim f As Form = FindForm()
        If f Is Nothing OrElse f.WindowState = FormWindowState.Minimized Then Exit Sub

        Dim elapsed As Double = _clock.Elapsed.TotalSeconds - _shineStart
        ' Inside the sweep window the timer switches to 30 ms and repaints only the image area on
        ' each tick.
        If elapsed >= 0 AndAlso elapsed <= ShineDuration Then
            If Not _shining Then
                _shining = True
                _timer.Interval = 30
            End If
            Invalidate(ImageBounds())
        ElseIf elapsed > ShineDuration Then
            If _shining Then
                _shining = False
                _timer.Interval = 200
                Invalidate(ImageBounds())
            End If
            _shineStart = _clock.Elapsed.TotalSeconds + ShineInterval
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim r As Rectangle = ImageBounds()
        If r.IsEmpty Then Exit Sub
        Dim g As Graphics = e.Graphics
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.DrawImage(_image, r)
        If Not _shining Then Exit Sub

        ' Progress comes from the clock at paint time rather than from a tick count, so any
        ' repaint shows the correct position.
        Dim frac As Double = (_clock.Elapsed.TotalSeconds - _shineStart) / ShineDuration
        If frac < 0 OrElse frac > 1 Then Exit Sub
        ' Smoothstep easing: frac 0.25 gives t 0.15625, so the band speeds up and then slows.
        Dim t As Double = frac * frac * (3 - 2 * frac)
        Dim band As Integer = Math.Max(40, r.Height)
        ' The band is at least 40 px wide. x moves from two band widths left of the image at t=0
        ' to r.Right+band at t=1, so the band enters and leaves fully outside the image.
        Dim x As Single = r.Left - band * 2 + (r.Width + band * 3) * CSng(t)
        Dim st = g.Save()
        Try
            ' The clip confines the band to the image, and the 20° rotation is about the band's
            ' centre. Restore in Finally undoes the clip and the transforms.
            g.SetClip(r)
            g.TranslateTransform(x + band / 2, r.Top + r.Height / 2)
            g.RotateTransform(20)
            ' The rectangle is three image heights tall, so the tilted band still covers the full
            ' height.
            Dim bandRect As New RectangleF(-band / 2, -r.Height * 1.5F, band, r.Height * 3)
            Using b As New LinearGradientBrush(bandRect, Color.Transparent, Color.Transparent, LinearGradientMode.Horizontal)
                Dim cb As New ColorBlend(3)
                ' Alpha runs from 0 to 110 at the centre and back to 0 across the band's width.
                cb.Colors = {Color.FromArgb(0, Color.White), Color.FromArgb(110, Color.White), Color.FromArgb(0, Color.White)}
                cb.Positions = {0.0F, 0.5F, 1.0F}
                b.InterpolationColors = cb
                g.FillRectangle(b, bandRect)
            End Using
        Finally
            g.Restore(st)
        End Try
    End Sub
End Class
