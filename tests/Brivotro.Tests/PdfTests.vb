''' <summary>
''' Drops generated PDFs onto the main window and checks the preview and PNG registration. Page
''' sizes are given in points, and each expected pixel size is the points times the DPI in use,
''' divided by 72. The second test writes typeConfig.dat before the window is shown, so the PNG type
''' at 150 DPI is already in force.
''' </summary>
Public Class PdfTests
    <Fact>
    Public Sub PdfPreviewShowsEachPage()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePdf(NewFolder(), "doc.pdf", New Size(612, 792), New Size(842, 595), New Size(612, 792)))
                  Await WaitFor(Function() mainWindow.previewPageLabel.Text = "ページ 1 / 3")
                  ' Previews of fewer than 40 pages are made at 120 DPI: 612 points is 1020 pixels.
                  Assert.Equal(New Size(1020, 1320), mainWindow.monitorPictureBox.Image.Size)
                  Assert.Equal("PDF 1ページ（元ページ 1）", mainWindow.ToolTip1.GetToolTip(mainWindow.previewPageLabel))
                  Assert.Empty(Messages)
              End Function)
    End Sub

    <Fact>
    Public Sub PdfRegisteredAsPngLeavesOutTheDeletedPage()
        RunUi(Async Function()
                  File.WriteAllText(Path.Combine(HomeDir, "typeConfig.dat"), "Png_150")
                  Dim area = NewFolder()
                  Dim mainWindow = Await ShowMainWindow("A," & area)
                  ' Page 2 is 842 x 595, so the deleted page is the landscape one. The kept pages,
                  ' 612 x 792 and 720 x 360, can still be told apart by size.
                  DropFile(mainWindow, WritePdf(NewFolder(), "doc.pdf", New Size(612, 792), New Size(842, 595), New Size(720, 360)))
                  Await WaitFor(Function() mainWindow.previewPageLabel.Text = "ページ 1 / 3")
                  Raise(mainWindow.nextPageButton, "OnClick", EventArgs.Empty)
                  Raise(mainWindow.deletePageButton, "OnClick", EventArgs.Empty)
                  ClickTileButton(mainWindow, "A", "追加登録")
                  Await WaitFor(Function() Messages.Contains("追加登録が完了しました。"))
                  Dim written = Directory.GetFiles(area).OrderBy(Function(filePath) filePath).ToArray()
                  Assert.Equal(2, written.Length)
                  ' The kept pages are numbered 0001 and 0002 in sequence, not by their source
                  ' positions, so source page 3 becomes 0002.
                  Assert.Matches("^TS\d{14}_doc_0001\.png$", Path.GetFileName(written(0)))
                  Assert.Matches("^TS\d{14}_doc_0002\.png$", Path.GetFileName(written(1)))
                  Using firstPage = Image.FromFile(written(0)), lastPage = Image.FromFile(written(1))
                      ' At 150 DPI, 612 x 792 points give 1275 x 1650 pixels, and 720 x 360 points
                      ' give 1500 x 750 pixels.
                      Assert.Equal(New Size(1275, 1650), firstPage.Size)
                      Assert.Equal(New Size(1500, 750), lastPage.Size)
                  End Using
              End Function)
    End Sub
End Class
