' Borderless, topmost splash window that fades in two text logos one after the other, holds, asks
' its owner to create the main window, and then fades itself out when told to. A 30 ms timer
' drives animationPhase as a state machine: 0 fades in the first logo, 1 the second, 2 holds, 3
' waits idle for BeginMainReveal, and 4 fades the form's opacity to zero and closes it. The owner
' handles MainWindowRequested and later calls BeginMainReveal, which does nothing outside phase 3.
' Pressing Escape or clicking the mouse skips ahead to the request, or ends the fade early.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Public Class SplashForm
    Inherits Form

    Private ReadOnly animationTimer As Timer
    ''' <summary>
    ''' Holds the phase, 0 through 4 as described above; phases 3 and 4 block a second request to
    ''' the owner.
    ''' </summary>
    Private animationPhase As Integer = 0
    ''' <summary>
    ''' Counts timer ticks, but only in the hold phase.
    ''' </summary>
    Private phaseTick As Integer = 0
    Private productsAlpha As Integer = 0
    Private boardAlpha As Integer = 0
    Private revealWatch As System.Diagnostics.Stopwatch = Nothing
    ''' <summary>
    ''' The fade is timed by a stopwatch rather than by counting ticks, so it lasts about 360 ms
    ''' even when ticks arrive late.
    ''' </summary>
    Private Const RevealDurationMs As Integer = 360
    Public Event MainWindowRequested As EventHandler

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = True
        ClientSize = New Size(720, 360)
        BackColor = UiTheme.AppBackgroundColor
        DoubleBuffered = True
        ' KeyPreview routes key presses to the form's KeyDown handler first, so Escape is caught
        ' regardless of focus.
        KeyPreview = True

        animationTimer = New Timer()
        animationTimer.Interval = 30
        AddHandler animationTimer.Tick, AddressOf animationTimer_Tick

        AddHandler Shown, AddressOf SplashForm_Shown
        AddHandler KeyDown, AddressOf SplashForm_KeyDown
        AddHandler MouseDown, AddressOf SplashForm_MouseDown
    End Sub

    ''' <summary>
    ''' Resets all animation state on every Shown event, so showing the form again replays the
    ''' sequence from the start.
    ''' </summary>
    Private Sub SplashForm_Shown(sender As Object, e As EventArgs)
        animationPhase = 0
        phaseTick = 0
        productsAlpha = 0
        boardAlpha = 0
        Opacity = 1.0
        animationTimer.Interval = 30
        animationTimer.Start()
    End Sub

    Private Sub animationTimer_Tick(sender As Object, e As EventArgs)
        Select Case animationPhase
            Case 0
                ' Adds 18 per tick, so a full fade-in takes 15 ticks (14 x 18 = 252, and the 15th
                ' tick clamps to 255), about 450 ms at 30 ms per tick.
                productsAlpha = Math.Min(255, productsAlpha + 18)
                If productsAlpha >= 255 Then
                    animationPhase = 1
                    phaseTick = 0
                End If
            Case 1
                boardAlpha = Math.Min(255, boardAlpha + 18)
                If boardAlpha >= 255 Then
                    animationPhase = 2
                    phaseTick = 0
                End If
            Case 2
                phaseTick += 1
                ' Holds for 16 ticks, about 480 ms, after both logos reach full alpha.
                If phaseTick >= 16 Then
                    RequestMainWindow()
                    ' Returns without invalidating because RequestMainWindow has already
                    ' invalidated the form.
                    Return
                End If
            Case 3
                Return
            Case 4
                ' Fraction of the fade that has elapsed; for example, at 180 ms it is 180 / 360 =
                ' 0.5, which sets Opacity to 0.5.
                Dim fade = Math.Min(1.0, revealWatch.Elapsed.TotalMilliseconds / RevealDurationMs)
                Opacity = 1.0 - fade
                If fade >= 1.0 Then
                    animationTimer.Stop()
                    Close()
                End If
                ' Only Opacity changes in this phase, so the form content is not repainted.
                Return
        End Select

        Invalidate()
    End Sub

    Private Sub RequestMainWindow()
        ' Stops a skip and the hold timer from both raising the request, and does nothing once the
        ' form is disposed.
        If animationPhase >= 3 OrElse IsDisposed Then
            Return
        End If

        animationPhase = 3
        ' The timer stops here, so phase 3 stays idle until BeginMainReveal restarts it.
        animationTimer.Stop()
        ' Forces both logos to full alpha so that skipping partway through a fade shows the
        ' finished splash.
        productsAlpha = 255
        boardAlpha = 255
        Invalidate()

        ' If a MainWindowRequested handler throws, the exception does not propagate, and the
        ' splash closes instead of waiting in phase 3.
        Try
            RaiseEvent MainWindowRequested(Me, EventArgs.Empty)
        Catch
            Close()
        End Try
    End Sub

    Public Sub BeginMainReveal()
        If IsDisposed OrElse Disposing OrElse animationPhase <> 3 Then
            Return
        End If

        revealWatch = System.Diagnostics.Stopwatch.StartNew()
        animationPhase = 4
        ' A shorter 16 ms interval gives finer opacity steps during the fade-out.
        animationTimer.Interval = 16
        animationTimer.Start()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        e.Graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit

        DrawProductsLogo(e.Graphics)
        DrawBoardLogo(e.Graphics)

        ' The accent line's alpha follows whichever logo is brighter, so it appears with the first
        ' fade. It is inset 170 pixels from each side and sits 48 pixels above the bottom, which
        ' makes it 380 pixels wide on the 720-pixel form.
        Using accent As SolidBrush = New SolidBrush(Color.FromArgb(Math.Max(productsAlpha, boardAlpha), UiTheme.PrimaryColor))
            e.Graphics.FillRectangle(accent, 170, ClientSize.Height - 48, ClientSize.Width - 340, 2)
        End Using
    End Sub

    Private Sub DrawProductsLogo(g As Graphics)
        If productsAlpha <= 0 Then
            Return
        End If

        Using font As Font = New Font("Yu Gothic UI", 22.0F, FontStyle.Bold, GraphicsUnit.Point)
            Dim markText As String = "x-"
            Dim followingText As String = "WORKS"
            Dim markSize As SizeF = g.MeasureString(markText, font)
            Dim followingSize As SizeF = g.MeasureString(followingText, font)
            Dim totalWidth As Single = markSize.Width + followingSize.Width
            ' Centres the two text parts as one block, using the sum of their measured widths.
            Dim x As Single = (ClientSize.Width - totalWidth) / 2.0F
            Dim y As Single = 94.0F

            Using markBrush As SolidBrush = New SolidBrush(Color.FromArgb(productsAlpha, 232, 75, 67))
                g.DrawString(markText, font, markBrush, x, y)
            End Using
            Using followingBrush As SolidBrush = New SolidBrush(Color.FromArgb(productsAlpha, 238, 242, 245))
                ' The second part starts 3 pixels before the measured end of the first, which
                ' overlaps the extra spacing that MeasureString includes.
                g.DrawString(followingText, font, followingBrush, x + markSize.Width - 3.0F, y)
            End Using
        End Using
    End Sub

    Private Sub DrawBoardLogo(g As Graphics)
        If boardAlpha <= 0 Then
            Return
        End If

        Using brandFont As Font = New Font("Yu Gothic UI", 31.0F, FontStyle.Regular, GraphicsUnit.Point)
            Using productFont As Font = New Font("Yu Gothic UI", 18.0F, FontStyle.Regular, GraphicsUnit.Point)
                Dim brandText As String = "i-Clip Viewer"
                Dim productText As String = "Board"
                Dim brandSize As SizeF = g.MeasureString(brandText, brandFont)
                Dim productSize As SizeF = g.MeasureString(productText, productFont)
                ' Each line is centred on its own width, with fixed vertical positions.
                Dim brandX As Single = (ClientSize.Width - brandSize.Width) / 2.0F
                Dim brandY As Single = 157.0F
                Dim productX As Single = (ClientSize.Width - productSize.Width) / 2.0F
                Dim productY As Single = 211.0F

                Using whiteBrush As SolidBrush = New SolidBrush(Color.FromArgb(boardAlpha, 245, 247, 249))
                    g.DrawString(brandText, brandFont, whiteBrush, brandX, brandY)
                End Using

                Using accentBrush As SolidBrush = New SolidBrush(Color.FromArgb(boardAlpha, UiTheme.PrimaryColor.R, UiTheme.PrimaryColor.G, UiTheme.PrimaryColor.B))
                    g.DrawString(productText, productFont, accentBrush, productX, productY)
                End Using
            End Using
        End Using
    End Sub

    Private Sub SplashForm_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            SkipAnimation()
        End If
    End Sub

    Private Sub SplashForm_MouseDown(sender As Object, e As MouseEventArgs)
        SkipAnimation()
    End Sub

    Private Sub SkipAnimation()
        ' Before the request, a skip triggers the request immediately; during the fade-out, it
        ' closes the form at once; in phase 3, it does nothing.
        If animationPhase < 3 Then
            RequestMainWindow()
        ElseIf animationPhase = 4 Then
            animationTimer.Stop()
            Close()
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Stops the timer and the stopwatch before disposing, so no further Tick runs against a
        ' disposed form.
        If disposing AndAlso animationTimer IsNot Nothing Then
            animationTimer.Stop()
            animationTimer.Dispose()
            If revealWatch IsNot Nothing Then
                revealWatch.Stop()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
