''' <summary>
''' Progress bar: the share of value between minimum and maximum is filled in ForeColor from
''' the left, the rest is BackColor. value is clamped to minimum..maximum.
''' </summary>
Public Class BSProgressBar
    Inherits Control

    Private _value As Single = 0
    Private _minimum As Single = 0
    Private _maximum As Single = 100

    Public Sub New()
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        ' It only displays: not selectable, so the arrow keys reach the form's KeyDown.
        Me.SetStyle(ControlStyles.Selectable, False)
    End Sub

    Public Property value() As Single
        Get
            Return _value
        End Get
        Set(ByVal v As Single)
            If v < _minimum Then v = _minimum
            If v > _maximum Then v = _maximum
            If v <> _value Then
                _value = v
                Me.Invalidate()
            End If
        End Set
    End Property

    Public Property minimum() As Single
        Get
            Return _minimum
        End Get
        Set(ByVal v As Single)
            _minimum = v
            value = _value
            Me.Invalidate()
        End Set
    End Property

    Public Property maximum() As Single
        Get
            Return _maximum
        End Get
        Set(ByVal v As Single)
            _maximum = v
            value = _value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Filled share 0..1 of the bar.
    ''' </summary>
    Protected Function fraction() As Single
        If _maximum <= _minimum Then Return 0
        Return (_value - _minimum) / (_maximum - _minimum)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(Me.BackColor)
        Dim w As Integer = CInt(Me.Width * fraction())
        If w > 0 Then e.Graphics.FillRectangle(New SolidBrush(Me.ForeColor), 0, 0, w, Me.Height)
    End Sub
End Class

''' <summary>
''' The same bar filled from the bottom up.
''' </summary>
Public Class BSVertProgressBar
    Inherits BSProgressBar

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(Me.BackColor)
        Dim h As Integer = CInt(Me.Height * fraction())
        If h > 0 Then e.Graphics.FillRectangle(New SolidBrush(Me.ForeColor), 0, Me.Height - h, Me.Width, h)
    End Sub
End Class
