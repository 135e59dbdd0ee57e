' Owner-drawn group box that paints a one-pixel border with the caption sitting in a gap in its
' top edge. OnPaint measures the caption first because its height decides how far down the border
' starts. It then fills a strip behind the text with the back color so that the border line does
' not run through the caption.
Imports System.Drawing.Drawing2D

Public Class DarkGroupBox
    Inherits GroupBox

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = UiTheme.AppBackgroundColor
        ForeColor = UiTheme.PrimaryColor
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        e.Graphics.SmoothingMode = SmoothingMode.None

        Dim textSize As Size = TextRenderer.MeasureText(Me.Text, Me.Font, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
        ' The top border line sits at half the caption height, and never less than 7 pixels; for
        ' example, a 17-pixel caption gives 8.
        Dim topInset As Integer = Math.Max(7, textSize.Height \ 2)
        ' Subtracting 1 from the width and height keeps the right and bottom lines inside the
        ' client area, because DrawRectangle draws one pixel beyond the given size.
        Dim rect As New Rectangle(0, topInset, Math.Max(1, ClientSize.Width - 1), Math.Max(1, ClientSize.Height - topInset - 1))
        Using pen As New Pen(UiTheme.SectionBorderColor, 1.0F)
            e.Graphics.DrawRectangle(pen, rect)
        End Using

        If Not String.IsNullOrEmpty(Me.Text) Then
            Dim x As Integer = 10
            Dim y As Integer = 0
            ' The gap starts 4 pixels left of the caption and is 8 pixels wider than it. Its
            ' height is at least topInset + 2, so it always covers the border line behind the
            ' text.
            Dim gapRect As New Rectangle(Math.Max(1, x - 4), y, textSize.Width + 8, Math.Max(textSize.Height, topInset + 2))
            Using gapBrush As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(gapBrush, gapRect)
            End Using
            TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, New Point(x, y), ForeColor, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
        End If
    End Sub
End Class
