''' <summary>
''' Registers dropped files into area folders and checks what ends up on disk. New registration asks
''' for confirmation and empties the folder except wait.dat, while append leaves existing files
''' alone. With the PNG type, the written image comes from the framed preview, and holding Shift
''' deletes the source. The refusal test collects four messages, in a fixed order, from four
''' different failing actions.
''' </summary>
Public Class RegistrationTests
    ''' <summary>
    ''' Returns file names only, sorted, so the tests can index them by position.
    ''' </summary>
    Private Shared Function FileNames(folder As String) As String()
        Return Directory.GetFiles(folder).Select(Function(filePath) Path.GetFileName(filePath)).OrderBy(Function(name) name).ToArray()
    End Function

    <Fact>
    Public Sub NewRegistrationEmptiesTheAreaButWaitDatAndAppendKeepsWhatIsThere()
        RunUi(Async Function()
                  Dim area = NewFolder()
                  ' old.png must be removed by new registration, while wait.dat must survive it.
                  File.WriteAllText(Path.Combine(area, "old.png"), "")
                  File.WriteAllText(Path.Combine(area, "wait.dat"), "10")
                  Dim mainWindow = Await ShowMainWindow("A," & area)
                  DropFile(mainWindow, WritePptx(NewFolder(), "deck.pptx", 1))
                  Raise(mainWindow.todayButton, "OnClick", EventArgs.Empty)
                  ClickTileButton(mainWindow, "A", "新規登録")
                  Await WaitFor(Function() Messages.Contains("新規登録が完了しました。"))
                  Assert.Equal("エリア内の画像を全削除してから登録します。よろしいですか。", Messages(0))
                  Dim afterNew = FileNames(area)
                  Assert.Equal(2, afterNew.Length)
                  ' Without the PNG type the whole .pptx is copied. Its name is TS, fourteen
                  ' digits, the period prefix, then the base name.
                  Assert.Matches("^TS\d{14}_" & Date.Today.ToString("yyyyMMdd") & "-" & Date.Today.ToString("yyyyMMdd") & "_deck\.pptx$", afterNew(0))
                  Assert.Equal("wait.dat", afterNew(1))
                  ' The renamed earlier file must survive append, which leaves earlier.pptx, a new
                  ' TS file and wait.dat.
                  File.Move(Path.Combine(area, afterNew(0)), Path.Combine(area, "earlier.pptx"))
                  ClickTileButton(mainWindow, "A", "追加登録")
                  Await WaitFor(Function() Messages.Contains("追加登録が完了しました。"))
                  Assert.Equal(3, FileNames(area).Length)
              End Function)
    End Sub

    <Fact>
    Public Sub ImageSentAsPngIsWrittenFromThePreviewAndShiftDeletesTheSource()
        RunUi(Async Function()
                  File.WriteAllText(Path.Combine(HomeDir, "typeConfig.dat"), "Png")
                  Dim area = NewFolder()
                  Dim mainWindow = Await ShowMainWindow("A," & area)
                  Dim source = WritePng(NewFolder(), "notice.png", 200, 100)
                  DropFile(mainWindow, source)
                  mainWindow.opRadioButton2.Checked = True
                  Await HoldShift(mainWindow, True)
                  ClickTileButton(mainWindow, "A", "追加登録")
                  Await HoldShift(mainWindow, False)
                  ' Only one message appears, so Shift skips any confirmation, and the message
                  ' reports that the source was deleted.
                  Assert.Equal({"ファイルが送信され、元ファイルは削除されました。"}, Messages)
                  Assert.False(File.Exists(source))
                  Dim written = Directory.GetFiles(area).Single()
                  Assert.Matches("^TS\d{14}_opYellow_notice\.png$", Path.GetFileName(written))
                  Using sent As New Bitmap(written)
                      ' Pixel (4, 50) lies on the highlight frame, so a match shows the file was
                      ' saved from the framed preview rather than from the plain source.
                      Assert.Equal(CType(mainWindow.monitorPictureBox.Image, Bitmap).GetPixel(4, 50), sent.GetPixel(4, 50))
                  End Using
              End Function)
    End Sub

    <Fact>
    Public Sub RegistrationIsRefusedWithTheProgramsMessage()
        RunUi(Async Function()
                  Dim area = NewFolder()
                  ' The second area line has a blank path, which gives a tile with no folder.
                  Dim mainWindow = Await ShowMainWindow("A," & area, "NoFolder, ")
                  ClickTileButton(mainWindow, "A", "追加登録")
                  DropFile(mainWindow, WritePptx(NewFolder(), "deck.pptx", 2))
                  ClickTileButton(mainWindow, "NoFolder", "追加登録")
                  ' Deleting a page under the default type is accepted with a confirmation. It is
                  ' refused at registration, because page deletion only applies to PNG sending.
                  Raise(mainWindow.deletePageButton, "OnClick", EventArgs.Empty)
                  ClickTileButton(mainWindow, "A", "追加登録")
                  Await WaitFor(Function() Messages.Count = 4)
                  Assert.Equal({"元ファイルが読み込まれていません。",
                                "送信ボタンにフォルダーが割付されていません。",
                                "このページを送信対象から削除しますか？" & vbCrLf & "元ファイル自体は変更されません。",
                                "ページ単位の削除はPNG送信時のみ反映できます。" & vbCrLf & "ファイルタイプをPngに変更するか、元ファイルを読み込み直してください。"}, Messages)
                  Assert.Empty(Directory.GetFiles(area))
              End Function)
    End Sub
End Class
