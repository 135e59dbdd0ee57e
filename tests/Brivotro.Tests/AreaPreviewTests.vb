''' <summary>
''' Checks area A's preview. Two PNGs with TS-stamped names and a wait.dat are placed in A's folder.
''' A handler for AreaPreviewForm is queued before its プレビュー button is clicked, because the asserts
''' right after Raise expect the dialog to have already run and closed. The handler reads the label
''' texts, clicks 削除 and reads them again. The preview must list only the two images in name order,
''' and the delete must remove the _a image from both the list and the disk, leaving wait.dat.
''' </summary>
Public Class AreaPreviewTests
    <Fact>
    Public Sub PreviewListsTheRegisteredImagesAndDeletesOne()
        RunUi(Async Function()
                  Dim area = NewFolder()
                  WritePng(area, "TS20261215090000_a.png", 40, 30)
                  WritePng(area, "TS20261215090001_b.png", 40, 30)
                  File.WriteAllText(Path.Combine(area, "wait.dat"), "10")
                  Dim mainWindow = Await ShowMainWindow("A," & area)
                  Dim listedBefore As String() = Nothing
                  Dim listedAfter As String() = Nothing
                  Dim listed = Function(dialog As Form) AllControls(dialog).OfType(Of Label)().Select(Function(label) label.Text).ToArray()
                  OnDialog(Of Brivotro.AreaPreviewForm)(Sub(dialog)
                                                           listedBefore = listed(dialog)
                                                           Raise(AllControls(dialog).OfType(Of Button)().First(Function(button) button.Text = "削除"), "OnClick", EventArgs.Empty)
                                                           listedAfter = listed(dialog)
                                                           dialog.Close()
                                                       End Sub)
                  Raise(TileButton(mainWindow, "A", "プレビュー"), "OnClick", EventArgs.Empty)
                  Assert.Equal({"TS20261215090000_a.png", "TS20261215090001_b.png"}, listedBefore)
                  Assert.Equal({"TS20261215090001_b.png"}, listedAfter)
                  Assert.Equal({"TS20261215090001_b.png", "wait.dat"}, Directory.GetFiles(area).Select(Function(filePath) Path.GetFileName(filePath)).OrderBy(Function(name) name))
              End Function)
    End Sub
End Class
