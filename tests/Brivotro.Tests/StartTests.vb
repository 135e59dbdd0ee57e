''' <summary>
''' Builds the main window from area lines of name and path, and checks that there is one tile per
''' line, each carrying its path in the preview button's Tag. Tile buttons keep the theme colour,
''' and a resize replaces the tiles and disposes the old buttons. A splitter distance saved in
''' My.Settings is applied when the window opens.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub MainWindowBuildsOneTilePerAreaLine()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("会議室A,/tmp/areaA", "受付B,/tmp/areaB")
                  Assert.Equal("/tmp/areaA", CType(TileButton(mainWindow, "会議室A", "プレビュー").Tag, Tuple(Of String, String)).Item2)
                  Assert.Equal("/tmp/areaB", CType(TileButton(mainWindow, "受付B", "プレビュー").Tag, Tuple(Of String, String)).Item2)
                  Assert.Equal(2, AllControls(mainWindow.AreaGroupBox).OfType(Of Button)().Count(Function(button) button.Text = "新規登録"))
                  ' The tile buttons keep their own styles through the form's Shown and Activated passes.
                  Dim registerButton = TileButton(mainWindow, "会議室A", "新規登録")
                  Assert.Equal(Brivotro.UiTheme.PrimaryButtonColor, registerButton.BackColor)
                  ' A resize rebuilds the tiles and disposes the old ones.
                  mainWindow.Width += 60
                  ' The old button reference is kept so it can be compared with the rebuilt button
                  ' and then checked for disposal.
                  Await WaitFor(Function() TileButton(mainWindow, "会議室A", "新規登録") IsNot registerButton)
                  Assert.True(registerButton.IsDisposed)
              End Function)
    End Sub

    <Fact>
    Public Sub SavedSplitterDistanceComesBack()
        RunUi(Async Function()
                  Brivotro.My.Settings.SplitterDistance = 520
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  Assert.Equal(520, mainWindow.SplitContainer1.SplitterDistance)
              End Function)
    End Sub
End Class
