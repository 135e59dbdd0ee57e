''' <summary>
''' Drives .pptx packages through preview, slide deletion and registration, and checks the failure
''' paths when a presentation cannot be read or is gone at send time. Each test drops a package from
''' WritePptx, whose slides are 960 x 540 points. The PNG type is chosen by writing typeConfig.dat
''' into HomeDir before the main window is shown. Messages holds the texts shown to the user in the
''' order they appeared, so the tests assert on its exact contents.
''' </summary>
Public Class PowerPointTests
    <Fact>
    Public Sub PptxPreviewShowsEachSlide()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePptx(NewFolder(), "deck.pptx", 3))
                  Await WaitFor(Function() mainWindow.previewPageLabel.Text = "ページ 1 / 3")
                  ' The preview is 1920 x 1080 pixels, exactly twice the 960 x 540 point slide
                  ' size.
                  Assert.Equal(New Size(1920, 1080), mainWindow.monitorPictureBox.Image.Size)
                  For slide = 2 To 3
                      Raise(mainWindow.nextPageButton, "OnClick", EventArgs.Empty)
                      Assert.Equal($"スライド {slide}（元ページ {slide}）", mainWindow.ToolTip1.GetToolTip(mainWindow.previewPageLabel))
                  Next
                  ' On the last page the next button is inactive and a click does not move.
                  Raise(mainWindow.nextPageButton, "OnClick", EventArgs.Empty)
                  Assert.Equal("ページ 3 / 3", mainWindow.previewPageLabel.Text)
                  ' The Tag on each page button records whether the button is active. On the last
                  ' slide, previous is True and next is False.
                  Assert.Equal(New Object() {True, False}, New Object() {mainWindow.prevPageButton.Tag, mainWindow.nextPageButton.Tag})
                  Assert.Equal("deck", mainWindow.sendFileTextBox.Text)
              End Function)
    End Sub

    <Fact>
    Public Sub PptxRegisteredAsPngLeavesOutTheDeletedSlide()
        RunUi(Async Function()
                  File.WriteAllText(Path.Combine(HomeDir, "typeConfig.dat"), "Png")
                  Dim area = NewFolder()
                  Dim mainWindow = Await ShowMainWindow("A," & area)
                  DropFile(mainWindow, WritePptx(NewFolder(), "deck.pptx", 3))
                  ' Deleting the second of three slides leaves two, and the label is awaited as 2
                  ' / 2 before the test registers.
                  Raise(mainWindow.nextPageButton, "OnClick", EventArgs.Empty)
                  Raise(mainWindow.deletePageButton, "OnClick", EventArgs.Empty)
                  Await WaitFor(Function() mainWindow.previewPageLabel.Text = "ページ 2 / 2")
                  ClickTileButton(mainWindow, "A", "追加登録")
                  Await WaitFor(Function() Messages.Contains("追加登録が完了しました。"))
                  Dim written = Directory.GetFiles(area).Select(Function(filePath) Path.GetFileName(filePath)).OrderBy(Function(name) name).ToArray()
                  Assert.Equal(2, written.Length)
                  ' PNG files made from a presentation are numbered without zero padding, unlike
                  ' PDF pages. After the deletion they are renumbered 1 and 2.
                  Assert.Matches("^TS\d{14}_deck_1\.png$", written(0))
                  Assert.Matches("^TS\d{14}_deck_2\.png$", written(1))
                  Assert.Equal(New String() {"このページを送信対象から削除しますか？" & vbCrLf & "元ファイル自体は変更されません。", "追加登録が完了しました。"}, Messages)
              End Function)
    End Sub

    <Fact>
    Public Sub PresentationGoneBeforeSendingIsNotReportedAsSent()
        RunUi(Async Function()
                  File.WriteAllText(Path.Combine(HomeDir, "typeConfig.dat"), "Png")
                  Dim area = NewFolder()
                  Dim mainWindow = Await ShowMainWindow("A," & area)
                  Dim deck = WritePptx(NewFolder(), "deck.pptx", 2)
                  DropFile(mainWindow, deck)
                  Await WaitFor(Function() mainWindow.previewPageLabel.Text = "ページ 1 / 2")
                  ' The source is removed after its preview is built, so registration, which needs
                  ' the source again, ends with the message below. The pause that follows gives
                  ' any late write time to appear before the folder is checked for being empty.
                  File.Delete(deck)
                  ClickTileButton(mainWindow, "A", "追加登録")
                  Await WaitFor(Function() Messages.Count = 1)
                  Await Pump(300)
                  Assert.Equal({"このPCにはパワーポイントがインストールされていない為、送信できません。"}, Messages)
                  Assert.Empty(Directory.GetFiles(area))
              End Function)
    End Sub

    <Fact>
    Public Sub UnreadablePresentationGivesTheMessageAndNoPages()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  Dim binaryPpt = Path.Combine(NewFolder(), "old.ppt")
                  ' Only eight bytes are written, which the program cannot open as a presentation,
                  ' so the page label stays at 0 / 0.
                  File.WriteAllBytes(binaryPpt, New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1})
                  DropFile(mainWindow, binaryPpt)
                  Await WaitFor(Function() Messages.Count = 1)
                  Assert.Equal("このPCにはPowerPointがインストールされていないか、ファイルを開けないためプレビューできません。", Messages(0))
                  Assert.Equal("ページ 0 / 0", mainWindow.previewPageLabel.Text)
              End Function)
    End Sub
End Class
