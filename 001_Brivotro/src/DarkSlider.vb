' Custom horizontal slider that holds an integer value clamped to a Minimum..Maximum range and
' draws a track, tick marks and a round thumb. Every value change funnels through the Value
' setter, which repaints and raises ValueChanged only when the value really moves. Mouse, wheel
' and keyboard input go through SetValueAndRaiseScroll, which also raises Scroll, so user movement
' fires both events while assigning Value in code fires only ValueChanged. OnPaint and
' SetValueFromMouse repeat the same 10-pixel side padding, so the two must change together or
' clicks will stop lining up with the thumb.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

<DefaultEvent("ValueChanged")>
Public Class DarkSlider
    Inherits Control

    Private minimumValue As Integer = 0
    Private maximumValue As Integer = 10
    Private currentValue As Integer = 0
    Private tickFrequencyValue As Integer = 1
    ''' <summary>
    ''' Set from a left-button press until the left button is released; while it is set, every mouse
    ''' move repositions the thumb.
    ''' </summary>
    Private dragging As Boolean = False

    Public Event ValueChanged As EventHandler
    Public Event Scroll As EventHandler

    <DefaultValue(0)>
    Public Property Minimum As Integer
        Get
            Return minimumValue
        End Get
        Set(value As Integer)
            ' Raising Minimum above Maximum pulls Maximum up with it, which keeps Minimum <=
            ' Maximum.
            minimumValue = value
            If maximumValue < minimumValue Then
                maximumValue = minimumValue
            End If
            ' Reassigning the current value re-clamps it into the new range, and ValueChanged
            ' fires only if the clamp actually moved it.
            Me.Value = currentValue
            Invalidate()
        End Set
    End Property

    <DefaultValue(10)>
    Public Property Maximum As Integer
        Get
            Return maximumValue
        End Get
        Set(value As Integer)
            ' A Maximum below Minimum is raised to Minimum, so setting Maximum never changes
            ' Minimum.
            maximumValue = Math.Max(value, minimumValue)
            Me.Value = currentValue
            Invalidate()
        End Set
    End Property

    <DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return currentValue
        End Get
        Set(value As Integer)
            ' Clamps the value into range; for example, with a range of 0..10, assigning 15 stores
            ' 10 and assigning -3 stores 0.
            Dim newValue As Integer = Math.Max(minimumValue, Math.Min(maximumValue, value))
            ' Returning early on an unchanged value skips both the repaint and ValueChanged, and
            ' it also lets SetValueAndRaiseScroll see that nothing changed.
            If currentValue = newValue Then
                Return
            End If

            currentValue = newValue
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    <DefaultValue(1)>
    Public Property TickFrequency As Integer
        Get
            Return tickFrequencyValue
        End Get
        Set(value As Integer)
            ' Values of zero or below become 1, which guarantees that the tick loop in OnPaint
            ' advances and ends.
            tickFrequencyValue = Math.Max(1, value)
            Invalidate()
        End Set
    End Property

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = UiTheme.SurfaceColor
        ForeColor = UiTheme.TextColor
        TabStop = True
        Cursor = Cursors.Hand
        MinimumSize = New Size(80, 34)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(If(Parent IsNot Nothing, Parent.BackColor, BackColor))
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim leftPadding As Integer = 10
        Dim rightPadding As Integer = 10
        Dim trackY As Integer = 15
        Dim trackWidth As Integer = Math.Max(1, ClientSize.Width - leftPadding - rightPadding)
        Dim tickBottomColor As Color = Color.FromArgb(105, 115, 123)
        Dim tickTopColor As Color = Color.FromArgb(117, 127, 135)
        Dim thumbOutlineColor As Color = Color.FromArgb(225, 232, 237)
        Dim thumbFillColor As Color = UiTheme.SurfaceColor

        Using pen As New Pen(tickBottomColor, 1.4F)
            e.Graphics.DrawLine(pen, leftPadding, trackY, leftPadding + trackWidth, trackY)
        End Using

        ' The range is at least 1, which avoids division by zero when Minimum equals Maximum; the
        ' thumb and the single tick then sit at the left end.
        Dim range As Integer = Math.Max(1, maximumValue - minimumValue)
        Dim tickValue As Integer = minimumValue
        Using tickPen As New Pen(tickTopColor, 1.0F)
            ' Ticks are placed at Minimum plus multiples of the frequency; for example, with a
            ' range of 0..10 and a frequency of 3, they fall at 0, 3, 6 and 9.
            Do While tickValue <= maximumValue
                Dim ratio As Double = (tickValue - minimumValue) / range
                Dim tickX As Integer = leftPadding + CInt(trackWidth * ratio)
                e.Graphics.DrawLine(tickPen, tickX, trackY + 8, tickX, trackY + 12)
                tickValue += tickFrequencyValue
            Loop

            ' When the range is not a multiple of the frequency, the loop stops short of the end,
            ' so one more tick is drawn at the right end; for example, 10 Mod 3 = 1 adds a tick at
            ' 10.
            If (maximumValue - minimumValue) Mod tickFrequencyValue <> 0 Then
                e.Graphics.DrawLine(tickPen, leftPadding + trackWidth, trackY + 8, leftPadding + trackWidth, trackY + 12)
            End If
        End Using

        Dim thumbRatio As Double = (currentValue - minimumValue) / range
        ' Maps the value onto the track; for example, a 120-pixel-wide control has a 100-pixel
        ' track, so value 5 in 0..10 puts the thumb centre at 10 + 50 = 60.
        Dim thumbX As Integer = leftPadding + CInt(trackWidth * thumbRatio)
        Dim thumbRadius As Integer = 7
        Dim thumbRect As New Rectangle(thumbX - thumbRadius, trackY - thumbRadius, thumbRadius * 2, thumbRadius * 2)

        Using fillBrush As New SolidBrush(thumbFillColor)
            Using outlinePen As New Pen(thumbOutlineColor, 1.5F)
                e.Graphics.FillEllipse(fillBrush, thumbRect)
                e.Graphics.DrawEllipse(outlinePen, thumbRect)
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Focus()
        dragging = True
        ' Capturing the mouse keeps moves and the button release coming to this control after the
        ' pointer leaves it, so dragging past either end clamps to the limit.
        Capture = True
        SetValueFromMouse(e.X, True)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If dragging Then
            SetValueFromMouse(e.X, True)
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            dragging = False
            Capture = False
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If e.Delta > 0 Then
            ' Each wheel notification moves the value by exactly one step, whatever the size of
            ' Delta.
            SetValueAndRaiseScroll(currentValue + 1)
        ElseIf e.Delta < 0 Then
            SetValueAndRaiseScroll(currentValue - 1)
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Left, Keys.Down
                SetValueAndRaiseScroll(currentValue - 1)
                e.Handled = True
            Case Keys.Up, Keys.Right
                SetValueAndRaiseScroll(currentValue + 1)
                e.Handled = True
            Case Keys.Home
                ' Home and End jump to the range limits and raise Scroll only if the value was not
                ' already there.
                SetValueAndRaiseScroll(minimumValue)
                e.Handled = True
            Case Keys.End
                SetValueAndRaiseScroll(maximumValue)
                e.Handled = True
        End Select
    End Sub

    Private Sub SetValueFromMouse(mouseX As Integer, raiseScrollEvent As Boolean)
        Dim leftPadding As Integer = 10
        Dim rightPadding As Integer = 10
        Dim trackWidth As Integer = Math.Max(1, ClientSize.Width - leftPadding - rightPadding)
        ' Clamps the pointer to the track before converting it to a ratio; for example, with a
        ' 100-pixel track, x = 73 gives 0.63, and for range 0..10, CInt(6.3) gives 6.
        Dim clampedX As Integer = Math.Max(leftPadding, Math.Min(leftPadding + trackWidth, mouseX))
        Dim ratio As Double = (clampedX - leftPadding) / trackWidth
        Dim newValue As Integer = minimumValue + CInt((maximumValue - minimumValue) * ratio)

        If raiseScrollEvent Then
            SetValueAndRaiseScroll(newValue)
        Else
            Value = newValue
        End If
    End Sub

    Private Sub SetValueAndRaiseScroll(newValue As Integer)
        ' Compares against the stored value after the assignment, because the setter may clamp or
        ' ignore the new value. This way pressing Right at Maximum raises no Scroll, and
        ' ValueChanged is always raised before Scroll.
        Dim oldValue As Integer = currentValue
        Value = newValue
        If oldValue <> currentValue Then
            RaiseEvent Scroll(Me, EventArgs.Empty)
        End If
    End Sub
End Class
