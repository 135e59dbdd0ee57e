' Owner-drawn check box that replaces the system rendering with a square outline, a three-point
' check stroke, and its own text and focus drawing. The constructor turns on user painting and
' double buffering. OnPaint then redraws everything from the current Checked, Enabled and Focused
' state. GetPreferredSize supplies the size that AutoSize uses, and the two change overrides
' invalidate so that a state change repaints at once.
Imports System.Drawing.Drawing2D

Public Class DarkCheckBox
    Inherits CheckBox

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        AutoSize = True
        BackColor = Color.Transparent
        ForeColor = UiTheme.TextColor
        UseVisualStyleBackColor = False
        Cursor = Cursors.Hand
        Padding = New Padding(0)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Clearing with the parent's back color stands in for the transparent BackColor set in the
        ' constructor; with no parent, the theme surface color is used instead.
        Dim backgroundColor As Color = If(Parent IsNot Nothing, Parent.BackColor, UiTheme.SurfaceColor)
        e.Graphics.Clear(backgroundColor)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim boxSize As Integer = 15
        Dim boxLeft As Integer = 1
        ' Centres the 15-pixel box vertically; for example, a 24-pixel-high client gives (24 - 15)
        ' \ 2 = 4. The top is never less than 1, so a short control keeps the outline inside the
        ' client area.
        Dim boxTop As Integer = Math.Max(1, (ClientSize.Height - boxSize) \ 2)
        Dim boxRect As New Rectangle(boxLeft, boxTop, boxSize, boxSize)
        Dim boxColor As Color = If(Enabled, Color.FromArgb(218, 226, 232), UiTheme.MutedTextColor)
        Using pen As New Pen(boxColor, 1.2F)
            e.Graphics.DrawRectangle(pen, boxRect)
        End Using

        If Checked Then
            Using checkPen As New Pen(Color.FromArgb(176, 184, 190), 2.0F)
                checkPen.StartCap = LineCap.Round
                checkPen.EndCap = LineCap.Round
                ' The points are offsets inside the 15-pixel box: a short stroke down from (3,7)
                ' to (6,11), then a longer stroke up to (12,4).
                Dim p1 As New Point(boxRect.Left + 3, boxRect.Top + 7)
                Dim p2 As New Point(boxRect.Left + 6, boxRect.Top + 11)
                Dim p3 As New Point(boxRect.Left + 12, boxRect.Top + 4)
                e.Graphics.DrawLines(checkPen, {p1, p2, p3})
            End Using
        End If

        ' The text starts at x = 24, clear of the box, which spans x = 1 to 16. The width is
        ' clamped to at least 1 so that a very narrow control still yields a valid rectangle.
        Dim textRect As New Rectangle(24, 0, Math.Max(1, ClientSize.Width - 24), ClientSize.Height)
        TextRenderer.DrawText(e.Graphics, Text, Font, textRect, If(Enabled, UiTheme.TextColor, UiTheme.MutedTextColor), TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        ' ShowFocusCues is false until keyboard navigation is used, so focusing the control with
        ' the mouse draws no dotted rectangle.
        If Focused AndAlso ShowFocusCues Then
            Dim focusRect As Rectangle = textRect
            focusRect.Inflate(-1, -2)
            ControlPaint.DrawFocusRectangle(e.Graphics, focusRect, UiTheme.TextColor, backgroundColor)
        End If
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim textSize As Size = TextRenderer.MeasureText(Text, Font)
        ' The extra 28 pixels of width cover the 24-pixel text offset plus slack, and the 24-pixel
        ' minimum height fits the box with margins; for example, text measuring 60x15 gives 88x24.
        Return New Size(Math.Max(28, textSize.Width + 28), Math.Max(24, textSize.Height + 4))
    End Function

    Protected Overrides Sub OnCheckedChanged(e As EventArgs)
        MyBase.OnCheckedChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub
End Class
