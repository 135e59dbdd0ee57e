' A single-line text box whose text sits inside a padded rectangle, set through the Win32
' EM_SETRECT message. The control runs in multiline mode, because edit controls process EM_SETRECT
' only in that mode, and it blocks Enter keystrokes so it still behaves as one line. Every padding
' or centering property setter, plus handle creation, resizing and font changes, funnels into
' ApplyTextRectangle. That method does nothing until a window handle exists. RefreshTextLayout
' lets outside code force the same recomputation.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class DarkPaddedTextBox
    Inherits TextBox

    ''' <summary>
    ''' Message ID whose lParam carries a RECT, in client coordinates, that becomes the edit
    ''' control's formatting rectangle.
    ''' </summary>
    Private Const EM_SETRECT As Integer = &HB3
    Private verticalPaddingValue As Integer = 4
    Private horizontalPaddingValue As Integer = 5
    Private centerTextVerticallyValue As Boolean = False
    Private verticalCenterOffsetValue As Integer = 0

    ''' <summary>
    ''' Sequential layout keeps the four fields in the order of the native RECT, so the marshalled
    ''' pointer matches what the edit control reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, ByRef lParam As RECT) As IntPtr
    End Function

    Public Sub New()
        ' Multiline is required for EM_SETRECT to take effect; word wrap off and no scroll bars
        ' keep the box looking like one line.
        MyBase.Multiline = True
        MyBase.AcceptsReturn = False
        MyBase.WordWrap = False
        MyBase.ScrollBars = ScrollBars.None
        MyBase.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        MyBase.Height = 30
    End Sub

    Public Property VerticalTextPadding As Integer
        Get
            Return verticalPaddingValue
        End Get
        Set(value As Integer)
            ' Negative padding is clamped to zero before the rectangle is recomputed.
            verticalPaddingValue = Math.Max(0, value)
            ApplyTextRectangle()
        End Set
    End Property

    Public Property HorizontalTextPadding As Integer
        Get
            Return horizontalPaddingValue
        End Get
        Set(value As Integer)
            horizontalPaddingValue = Math.Max(0, value)
            ApplyTextRectangle()
        End Set
    End Property

    Public Property CenterTextVertically As Boolean
        Get
            Return centerTextVerticallyValue
        End Get
        Set(value As Boolean)
            centerTextVerticallyValue = value
            ApplyTextRectangle()
        End Set
    End Property

    Public Property VerticalCenterOffset As Integer
        Get
            Return verticalCenterOffsetValue
        End Get
        Set(value As Integer)
            ' The offset is not clamped here; ApplyTextRectangle clamps the resulting top edge
            ' instead, so large or negative offsets are safe.
            verticalCenterOffsetValue = value
            ApplyTextRectangle()
        End Set
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ApplyTextRectangle()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ApplyTextRectangle()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        ApplyTextRectangle()
    End Sub

    Private Sub ApplyTextRectangle()
        ' Without a handle there is no window to message; OnHandleCreated applies the rectangle
        ' once the handle appears.
        If Not IsHandleCreated Then
            Exit Sub
        End If

        If ClientSize.Width <= 4 OrElse ClientSize.Height <= 4 Then
            Exit Sub
        End If

        Dim textRect As New RECT()
        textRect.Left = horizontalPaddingValue
        ' Right stays at least one pixel past Left, e.g. width 8 with padding 5 gives Max(6, 3) =
        ' 6.
        textRect.Right = Math.Max(textRect.Left + 1, ClientSize.Width - horizontalPaddingValue)

        If centerTextVerticallyValue Then
            ' Height of a line measured with an ascender and a descender, without GDI padding,
            ' used as the text height to center.
            Dim textHeight = TextRenderer.MeasureText("Ag", Font, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding).Height
            Dim available = ClientSize.Height - textHeight
            ' Example: client height 28 and text height 15 give available 13, baseTop 6; Top is
            ' clamped to the range 1..12, stays 6, and Bottom = Min(27, 22) = 22.
            Dim baseTop = available \ 2 + verticalCenterOffsetValue
            textRect.Top = Math.Max(1, Math.Min(ClientSize.Height - textHeight - 1, baseTop))
            textRect.Bottom = Math.Min(ClientSize.Height - 1, Math.Max(textRect.Top + textHeight + 1, textRect.Top + 1))
        Else
            ' Without centering, text starts at the vertical padding and ends two pixels above the
            ' client bottom, at least one pixel tall.
            textRect.Top = verticalPaddingValue
            textRect.Bottom = Math.Max(textRect.Top + 1, ClientSize.Height - 2)
        End If

        SendMessage(Handle, EM_SETRECT, IntPtr.Zero, textRect)
        ' Repaints so the text is redrawn within the new rectangle.
        Invalidate()
    End Sub

    Public Sub RefreshTextLayout()
        ApplyTextRectangle()
    End Sub

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        ' Carriage return and line feed are marked handled so typing never inserts a line break
        ' into the multiline control; every other key goes to the base handler.
        If e.KeyChar = ControlChars.Cr OrElse e.KeyChar = ControlChars.Lf Then
            e.Handled = True
        Else
            MyBase.OnKeyPress(e)
        End If
    End Sub
End Class
