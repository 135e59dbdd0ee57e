''' <summary>
''' Opens both help windows from the menu and checks them together. The guide must show exactly one
''' picture box and no label saying the image failed to load, and the history grid must hold a
''' single row for the current version.
''' </summary>
Public Class HelpTests
    <Fact>
    Public Sub HelpShowsItsPageAndTheHistoryListsTheVersion()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  ClickMenu(mainWindow, "ヘルプを表示(&H)")
                  ClickMenu(mainWindow, "バージョン履歴(&V)")
                  Await Pump(300)
                  ' Both menu clicks leave their windows open, so the two windows are found by
                  ' their titles rather than by their order.
                  Dim windows = Application.OpenForms.OfType(Of Brivotro.HelpForm)().ToList()
                  Dim help = windows.First(Function(window) window.Text = "iCV_BoardAssist 操作ガイド")
                  Assert.Single(AllControls(help).OfType(Of PictureBox)())
                  Assert.Empty(AllControls(help).OfType(Of Label)().Where(Function(label) label.Text = "ヘルプ画像を読み込めませんでした。"))
                  Dim history = windows.First(Function(window) window.Text = "iCV_BoardAssist バージョン履歴")
                  Dim rows = AllControls(history).OfType(Of DataGridView)().Single().Rows
                  Assert.Equal(1, rows.Count)
                  Assert.Equal("Ver.1.1.3.2", rows(0).Cells(0).Value)
                  Assert.Equal("・現在のバージョン", rows(0).Cells(2).Value)
              End Function)
    End Sub
End Class
