' Shows a splash dialog modally while the application starts, and opens the default Form1 instance
' when the splash raises MainWindowRequested. The main window's StartupFadeCompleted event starts
' the splash's reveal. Closing the main window closes the splash, which ends ShowDialog and
' disposes the splash.
Namespace My
    
    Partial Class MyApplication
        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Using splash As New Brivotro.SplashForm()
                AddHandler splash.MainWindowRequested, Sub(requestSender, requestArgs)
                                                           'メインウィンドウのみ Brivotro 名前空間で修飾
                                                           Dim mainWindow = Brivotro.Form1
                                                           mainWindow.WaitForStartupSplash = True
                                                           ' Declared before it is assigned so the lambda can
                                                           ' refer to itself when it unsubscribes.
                                                           Dim startupReadyHandler As EventHandler = Nothing
                                                           startupReadyHandler = Sub(readySender, readyArgs)
                                                                                     ' Unsubscribing first means BeginMainReveal runs at
                                                                                     ' most once, even if the fade event fires again.
                                                                                     RemoveHandler mainWindow.StartupFadeCompleted, startupReadyHandler
                                                                                     splash.BeginMainReveal()
                                                                                 End Sub
                                                           AddHandler mainWindow.StartupFadeCompleted, startupReadyHandler
                                                           AddHandler mainWindow.FormClosed, Sub(closedSender, closedArgs)
                                                                                                 ' The splash may already be disposed once ShowDialog
                                                                                                 ' has returned and the Using block has ended.
                                                                                                 If Not splash.IsDisposed Then
                                                                                                     splash.Close()
                                                                                                 End If
                                                                                             End Sub
                                                           mainWindow.Show()
                                                       End Sub
                ' Blocks Startup until the splash closes.
                splash.ShowDialog()
            End Using
        End Sub
    End Class
End Namespace
