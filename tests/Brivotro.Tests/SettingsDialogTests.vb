''' <summary>
''' Drives the settings dialogs and checks what each one writes to disk and reads back. Every dialog
''' is answered by an OnDialog handler registered before the menu click, right click or button that
''' opens it. The handler edits controls found by type or text, then raises the save or close
''' button. Two config files are deleted before and after their tests, so each run starts from
''' defaults. The send type and highlight dialogs open on a right mouse down while Shift is held.
''' </summary>
Public Class SettingsDialogTests
    <Fact>
    Public Sub SendTypeSavedAsPngSetsTheLabelAndOutOfRangeDpiIsRefused()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  ' Both values just outside 1 to 1200 are tried. Each is refused with a message,
                  ' and Cancel then closes the dialog with nothing saved.
                  For Each refusedDpi In {"0", "1300"}
                      OnDialog(Of Brivotro.TypeConfigForm)(Sub(dialog)
                                                              dialog.optPng.Checked = True
                                                              dialog.txtDpi.Text = refusedDpi
                                                              Raise(dialog.btnSave, "OnClick", EventArgs.Empty)
                                                              Raise(dialog.btnCancel, "OnClick", EventArgs.Empty)
                                                          End Sub)
                      Await OpenSendTypeDialog(mainWindow)
                  Next
                  ' No typeConfig file exists after two refusals, so a refused save writes
                  ' nothing.
                  Assert.False(File.Exists(mainWindow.TypeConfigPath))
                  Assert.Equal({"DPI値は1～1200の整数で入力してください。", "DPI値は1～1200の整数で入力してください。"}, Messages)
                  OnDialog(Of Brivotro.TypeConfigForm)(Sub(dialog)
                                                          dialog.optPng.Checked = True
                                                          dialog.txtDpi.Text = "150"
                                                          Raise(dialog.btnSave, "OnClick", EventArgs.Empty)
                                                      End Sub)
                  Await OpenSendTypeDialog(mainWindow)
                  ' The label shows the type and DPI joined by an underscore, the same Png_150
                  ' form that other tests write into typeConfig.dat.
                  Assert.Equal("ファイルタイプ：Png_150", mainWindow.sendFileTypeLabel.Text)
              End Function)
    End Sub

    ''' <summary>Shift + right click on the send type label, as its handler asks.</summary>
    Private Async Function OpenSendTypeDialog(mainWindow As Brivotro.Form1) As Task
        Await HoldShift(mainWindow, True)
        ' The mouse down is raised while Shift is held, and the dialog handler set up before this
        ' call answers the dialog.
        Raise(mainWindow.sendFileTypeLabel, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Await HoldShift(mainWindow, False)
    End Function

    <Fact>
    Public Sub ExcelOutputSettingsFromTheMenuAreSavedAndReadBack()
        ' The file sits under LocalApplicationData in a taldeNo folder, outside the test's own
        ' folders.
        Dim configPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "taldeNo", "excelOutputConfig.dat")
        File.Delete(configPath)
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  OnDialog(Of Form)(Sub(dialog)
                                        Dim comboBoxes = AllControls(dialog).OfType(Of ComboBox)().ToList()
                                        comboBoxes.First(Function(box) box.Items.Contains("A3")).SelectedItem = "A3"
                                        comboBoxes.First(Function(box) box.Items.Contains("横")).SelectedItem = "横"
                                        ' The margin boxes are the NumericUpDown controls with one
                                        ' decimal place, and every one of them is set to 10.
                                        For Each margin In AllControls(dialog).OfType(Of NumericUpDown)().Where(Function(box) box.DecimalPlaces = 1)
                                            margin.Value = 10D
                                        Next
                                        Raise(AllControls(dialog).OfType(Of Button)().First(Function(button) button.Text = "OK"), "OnClick", EventArgs.Empty)
                                    End Sub, "Excel 出力設定")
                  ClickMenu(mainWindow, "Excel出力設定(&E)...")
                  ' Saved lines are key=value pairs, so single entries are checked with Contains.
                  Dim saved = File.ReadAllLines(configPath)
                  Assert.Contains("PaperSize=A3", saved)
                  Assert.Contains("Orientation=横", saved)
                  Assert.Contains("MarginLeftMm=10", saved)

                  ' The default Form1 instance is cleared so that the second dialog is opened from
                  ' a new main window.
                  Brivotro.My.MyProject.Forms.Form1 = Nothing
                  mainWindow = Await ShowMainWindow("A," & NewFolder())
                  Dim shown As String() = Nothing
                  OnDialog(Of Form)(Sub(dialog)
                                        shown = AllControls(dialog).OfType(Of ComboBox)().Select(Function(box) CStr(box.SelectedItem)).Concat(
                                                AllControls(dialog).OfType(Of NumericUpDown)().Where(Function(box) box.DecimalPlaces = 1).Select(Function(box) box.Value.ToString())).ToArray()
                                        dialog.Close()
                                    End Sub, "Excel 出力設定")
                  ClickMenu(mainWindow, "Excel出力設定(&E)...")
                  ' Combo box values come first, then the four margins. A3 and 横 come back, while
                  ' the first and last combo boxes show values this test never set.
                  Assert.Equal({"1ページ（フィット）", "A3", "横", "カスタム", "10", "10", "10", "10"}, shown)
              End Function)
        File.Delete(configPath)
    End Sub

    <Fact>
    Public Sub AreaSettingsSavesTheEditedRowsAndTheTilesFollow()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A,/boards/a", "B,/boards/b,2")
                  OnDialog(Of Brivotro.AreaConfigForm)(
                      Sub(dialog)
                          ' Trace: the rows start as A, B. Moving B up gives B, A. Two adds create
                          ' rows 2 and 3, filled as C and a row with an empty name. Removing row 1
                          ' then deletes A.
                          Dim grid = dialog.AreaGridView
                          grid.Rows(1).Selected = True
                          Raise(dialog.btnUp, "OnClick", EventArgs.Empty)
                          grid.ClearSelection()
                          Raise(dialog.BtnAdd, "OnClick", EventArgs.Empty)
                          Raise(dialog.BtnAdd, "OnClick", EventArgs.Empty)
                          grid.Rows(2).SetValues("C", "/boards/c")
                          grid.Rows(3).SetValues("", "/boards/nameless")
                          grid.Rows(1).Selected = True
                          Raise(dialog.btnRemove, "OnClick", EventArgs.Empty)
                          Raise(dialog.btnSave, "OnClick", EventArgs.Empty)
                      End Sub)
                  ClickMenu(mainWindow, "表示先エリア設定(&A)...")
                  ' Only B and C are saved, so the row with an empty name is dropped on save.
                  Assert.Equal({"B,/boards/b,2", "C,/boards/c"}, File.ReadAllLines(mainWindow.AreaConfigPath))
                  Assert.Equal({"B", "C"}, AllControls(mainWindow.AreaGroupBox).OfType(Of Label)().Select(Function(label) label.Text))
                  ' The tile's path is everything after the first comma, so B's third field stays
                  ' part of it as /boards/b,2.
                  Assert.Equal("/boards/b,2", CType(TileButton(mainWindow, "B", "プレビュー").Tag, Tuple(Of String, String)).Item2)
              End Function)
    End Sub

    <Fact>
    Public Sub HighlightSettingsSaveWritesTheFourColours()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  ' Saving the dialog without edits writes its four preset lines.
                  OnDialog(Of Brivotro.OptionConfigForm)(Sub(dialog) Raise(dialog.btnSave, "OnClick", EventArgs.Empty))
                  Await HoldShift(mainWindow, True)
                  ' Like the send type label, the highlight group box opens its dialog on a right
                  ' mouse down while Shift is held.
                  Raise(mainWindow.OptionGroupBox, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 30, 10, 0))
                  Await HoldShift(mainWindow, False)
                  ' The file is read as Shift_JIS, and each line holds a display name and a colour
                  ' name.
                  Assert.Equal({"赤枠,Red", "黄枠,Yellow", "青枠,Blue", "緑枠,Green"}, File.ReadAllLines(mainWindow.OptionConfigPath, Text.Encoding.GetEncoding("Shift_JIS")))
              End Function)
    End Sub

    <Fact>
    Public Sub CredentialSettingsComeBackAndResetRestoresTheDefaults()
        File.Delete(Brivotro.CredentialSettingsData.ConfigPath)
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  Dim shown As Object() = Nothing
                  Dim textBoxes = Function(dialog As Form) AllControls(dialog).OfType(Of TextBox)().ToList()
                  OnDialog(Of Brivotro.CredentialSettingsForm)(
                      Sub(dialog)
                          AllControls(dialog).OfType(Of CheckBox)().First().Checked = True
                          ' The user name is padded with spaces and the password has a space
                          ' inside it. The first comes back trimmed and the second unchanged.
                          textBoxes(dialog)(0).Text = " boarduser "
                          textBoxes(dialog)(1).Text = "p w"
                          Raise(AllControls(dialog).OfType(Of Button)().First(Function(button) button.Text = "保存"), "OnClick", EventArgs.Empty)
                      End Sub)
                  ClickMenu(mainWindow, "資格情報設定(&C)...")
                  OnDialog(Of Brivotro.CredentialSettingsForm)(
                      Sub(dialog)
                          Dim read = Function() New Object() {AllControls(dialog).OfType(Of CheckBox)().First().Checked, textBoxes(dialog)(0).Text, textBoxes(dialog)(1).Text}
                          shown = read()
                          ' The dialog is read once as it reopens and again after the reset
                          ' button, and both readings go into one array.
                          Raise(AllControls(dialog).OfType(Of Button)().First(Function(button) button.Text = "既定値に戻す"), "OnClick", EventArgs.Empty)
                          shown = shown.Concat(read()).ToArray()
                          dialog.Close()
                      End Sub)
                  ClickMenu(mainWindow, "資格情報設定(&C)...")
                  ' The reset restores an unchecked box and the default user name and password.
                  Assert.Equal(New Object() {True, "boarduser", "p w", False, "icv_user", "password"}, shown)
              End Function)
        File.Delete(Brivotro.CredentialSettingsData.ConfigPath)
    End Sub
End Class
