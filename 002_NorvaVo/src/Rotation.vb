''' <summary>
''' Draws a square gauge with a circle, a crosshair and a needle from the centre pointing at Angle
''' degrees, measured clockwise from straight up relative to the offset captured by Reset. Paint
''' calls PlaceCircle first, which squares the control and sets CenterGauge. PlaceLine then uses
''' that centre. Angle repaints only when its value changes. Z_UpdateNow and A_UpdateNow both write
''' _UpdateEnabled, which decides whether the needle is drawn. Click and DoubleClick are re-raised
''' as Clicked and DoubleClicked with the control as sender.
''' </summary>
Public Class Rotation
    Private CenterGauge As System.Drawing.Point

    Private _VaneWidth As Integer
    Private _VaneColor As Color
    Private _BorderWidth As Integer

    <System.ComponentModel.Category("_")>
    Public Overrides Property ForeColor As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

    <System.ComponentModel.Category("_")>
    Public Property BorderWidth As Integer
        Get
            Return _BorderWidth
        End Get
        Set(value As Integer)
            _BorderWidth = value
        End Set
    End Property

    <System.ComponentModel.Category("_")>
    Public Property VaneColor As Color
        Get
            Return _VaneColor
        End Get
        Set(value As Color)
            _VaneColor = value
        End Set
    End Property

    <System.ComponentModel.Category("_")>
    Public Property VaneWidth As Integer
        Get
            Return _VaneWidth
        End Get
        Set(value As Integer)
            _VaneWidth = value
        End Set
    End Property

    Private _Angle As Double = 0
    <System.ComponentModel.Category("_")>
    Public Property Angle As Double
        Get
            Return _Angle
        End Get
        Set(value As Double)
            ' Double.Equals treats NaN as equal to NaN, so repeating any value, even NaN, causes
            ' no repaint.
            If value.Equals(_Angle) Then Exit Property
            _Angle = value
            Me.Invalidate()
        End Set
    End Property

    Private _UpdateEnabled As Boolean = True

    <System.ComponentModel.Category("_")>
    Public Property Z_UpdateNow As Boolean
        Get
            ' The getter always returns True. The setter stores the flag and repaints at once.
            Return True
        End Get
        Set(value As Boolean)
            _UpdateEnabled = value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Category("_")>
    Public Property A_UpdateNow As Boolean
        Get
            ' The getter always returns False. The setter changes the same flag but does not
            ' repaint, so the change shows at the next paint.
            Return False
        End Get
        Set(value As Boolean)
            _UpdateEnabled = value
        End Set
    End Property

    Private _Offset As Double = 0
    ''' <summary>
    ''' Makes the current angle the new up direction. After Reset at Angle 30, setting Angle 75
    ''' gives 75 - 90 - 30 = -45 degrees, so the needle points 45 degrees clockwise from up.
    ''' </summary>
    Public Sub Reset()
        _Offset = _Angle
        Me.Invalidate()
    End Sub

    Public Event Clicked(sender As Object, e As EventArgs)
    Public Event DoubleClicked(sender As Object, e As EventArgs)
    Private Sub _Click(sender As Object, e As EventArgs) Handles Me.Click
        RaiseEvent Clicked(Me, e)
    End Sub
    Private Sub _DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        RaiseEvent DoubleClicked(Me, e)
    End Sub

    ''' <summary>
    ''' Load, Resize and Move all repaint, including the Resize that PlaceCircle causes when it
    ''' squares the control.
    ''' </summary>
    Private Sub Repaint(sender As Object, e As EventArgs) Handles MyBase.Load, MyBase.Resize, MyBase.Move
        Me.Invalidate()
    End Sub

    Private Sub PlaceCircle(e As System.Windows.Forms.PaintEventArgs)
        On Error Resume Next
        ' The larger side wins: a 120x80 control becomes 120x120. On Error Resume Next lets
        ' drawing continue past any failing step.
        Dim Size As Integer = Math.Max(Me.Height, Me.Width)

        Me.Height = Size
        Me.Width = Size

        ' CInt rounds halves to even, so a size of 121 gives a centre of 60.
        CenterGauge = New System.Drawing.Point(CInt(Size / 2), CInt(Size / 2))

        Dim PenOut As Drawing.Pen = New Drawing.Pen(Me.ForeColor, _BorderWidth)
        e.Graphics.DrawEllipse(PenOut, 0, 0, Size - 1, Size - 1)

        Dim PenMiddle As Drawing.Pen = New Drawing.Pen(Me.ForeColor, _BorderWidth)
        e.Graphics.DrawLine(PenMiddle, 0, CenterGauge.Y, Size, CenterGauge.Y)
        e.Graphics.DrawLine(PenMiddle, CenterGauge.X, 0, CenterGauge.X, Size)
        PenOut.Dispose()
        PenMiddle.Dispose()
    End Sub

    Private Sub PlaceLine(e As System.Windows.Forms.PaintEventArgs)
        ' With updates disabled, only the circle and crosshair are drawn.
        If Not _UpdateEnabled Then Exit Sub

        On Error Resume Next

        ' Subtracting 90 turns 0 degrees into straight up. Because screen Y grows downward, angles
        ' increase clockwise.
        Dim RadAngle As Double = (_Angle - 90 - _Offset) * Math.PI / 180.0F
        Dim PenNeedle As Drawing.Pen = New Drawing.Pen(_VaneColor, _VaneWidth)
        ' The needle length equals the centre coordinates, which is the circle's radius, so the
        ' tip lands on the rim.
        e.Graphics.DrawLine(PenNeedle, CenterGauge.X, CenterGauge.Y, _
                CSng(CenterGauge.X + CenterGauge.X * Math.Cos(RadAngle)), CSng(CenterGauge.Y + CenterGauge.Y * Math.Sin(RadAngle)))
        PenNeedle.Dispose()
    End Sub

    Private Sub Rotation_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

        ' The order matters: PlaceLine depends on the CenterGauge that PlaceCircle computes.
        PlaceCircle(e)
        PlaceLine(e)

    End Sub

End Class
