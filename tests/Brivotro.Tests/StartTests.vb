Public Class StartTests
    <Fact>
    Public Sub MainWindowBuildsOneTilePerAreaLine()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("会議室A,/tmp/areaA", "受付B,/tmp/areaB")
                  Assert.Equal("/tmp/areaA", CType(TileButton(mainWindow, "会議室A", "プレビュー").Tag, Tuple(Of String, String)).Item2)
                  Assert.Equal("/tmp/areaB", CType(TileButton(mainWindow, "受付B", "プレビュー").Tag, Tuple(Of String, String)).Item2)
                  Assert.Equal(2, AllControls(mainWindow.AreaGroupBox).OfType(Of Button)().Count(Function(button) button.Text = "新規登録"))
              End Function)
    End Sub
End Class
