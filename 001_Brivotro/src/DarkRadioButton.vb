' Owner-drawn radio button that paints a circle outline, a centred dot when checked, and its own
' text and focus rectangle. The constructor enables user painting and double buffering, and
' OnPaint draws from the Checked, Enabled and Focused state. GetPreferredSize feeds AutoSize, and
' the overrides for checked and enabled changes invalidate so that each state change is redrawn at
' once.
Imports System.Drawing.Drawing2D

Public Class DarkRadioButton
    Inherits RadioButton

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
        ' The parent's back color is painted in place of the transparent BackColor; the theme
        ' surface color is the fallback when there is no parent.
        Dim backgroundColor As Color = If(Parent IsNot Nothing, Parent.BackColor, UiTheme.SurfaceColor)
        e.Graphics.Clear(backgroundColor)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim circleSize As Integer = 16
        Dim circleLeft As Integer = 1
        ' Centres the 16-pixel circle vertically; for example, a 24-pixel-high client gives (24 -
        ' 16) \ 2 = 4, and the top never goes above 1.
        Dim circleTop As Integer = Math.Max(1, (ClientSize.Height - circleSize) \ 2)
        Dim circleRect As New Rectangle(circleLeft, circleTop, circleSize, circleSize)
        Dim circleColor As Color = If(Enabled, Color.FromArgb(225, 232, 237), UiTheme.MutedTextColor)
        Using pen As New Pen(circleColor, 1.4F)
            e.Graphics.DrawEllipse(pen, circleRect)
        End Using

        If Checked Then
            Dim dotSize As Integer = 7
            ' Centres the 7-pixel dot in the circle with (16 - 7) \ 2 = 4, so the dot covers
            ' offsets 4 to 10 on each axis.
            Dim dotLeft As Integer = circleRect.Left + (circleRect.Width - dotSize) \ 2
            Dim dotTop As Integer = circleRect.Top + (circleRect.Height - dotSize) \ 2
            Using brush As New SolidBrush(Color.FromArgb(176, 184, 190))
                e.Graphics.FillEllipse(brush, New Rectangle(dotLeft, dotTop, dotSize, dotSize))
            End Using
        End If

        ' The text starts at x = 25, clear of the circle spanning x = 1 to 17, which is one pixel
        ' further right than on the check box.
        Dim textRect As New Rectangle(25, 0, Math.Max(1, ClientSize.Width - 25), ClientSize.Height)
        TextRenderer.DrawText(e.Graphics, Text, Font, textRect, If(Enabled, UiTheme.TextColor, UiTheme.MutedTextColor), TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        If Focused AndAlso ShowFocusCues Then
            Dim focusRect As Rectangle = textRect
            focusRect.Inflate(-1, -2)
            ControlPaint.DrawFocusRectangle(e.Graphics, focusRect, UiTheme.TextColor, backgroundColor)
        End If
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        Dim textSize As Size = TextRenderer.MeasureText(Text, Font)
        ' Adds 29 pixels of width, one more than the check box because the text offset is one
        ' pixel larger; for example, text measuring 60x15 gives 89x24.
        Return New Size(Math.Max(28, textSize.Width + 29), Math.Max(24, textSize.Height + 4))
    End Function

    Protected Overrides Sub OnCheckedChanged(e As EventArgs)
        MyBase.OnCheckedChanged(e)
        ' The base RadioButton unchecks the other buttons in the same container, and each of them
        ' raises its own CheckedChanged, so the old and new selections both repaint.
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub
End Class
