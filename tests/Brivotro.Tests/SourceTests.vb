''' <summary>
''' Drops an image file and checks four things: a single page at the image's pixel size, and a send
''' name with the extension removed and the space replaced by an underscore. It also checks that the
''' loading window closes within five seconds.
''' </summary>
Public Class SourceTests
    <Fact>
    Public Sub ImageSourceGivesOnePageNamedAfterTheFileAndClosesTheProgressWindow()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePng(NewFolder(), "board photo.jpg", 64, 48))
                  Assert.Equal("ページ 1 / 1", mainWindow.previewPageLabel.Text)
                  Assert.Equal(New Size(64, 48), mainWindow.monitorPictureBox.Image.Size)
                  Assert.Equal("board_photo", mainWindow.sendFileTextBox.Text)
                  Await WaitFor(Function() Not Application.OpenForms.Cast(Of Form)().Any(Function(openForm) openForm.Text = "ファイルを読み込み中"), 5000)
              End Function)
    End Sub
End Class
