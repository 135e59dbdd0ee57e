' Loads, edits and saves the Excel output settings held in form-level values, and captures a
' worksheet print area as a bitmap along with its size in points. The settings live in a key=value
' text file. loadExcelPrintConfig falls back through two older file locations, remaps scale-mode
' indexes from files that lack the version marker, and then rewrites everything to the current
' path through saveExcelPrintConfig. showExcelPrintSettingsDialog copies the values into a modal
' dialog and, only on OK, writes them back, saves them and reloads the current Excel source. The
' capture and size helpers call Excel through late-bound COM, which Option Strict Off permits, and
' release the range objects they obtain.
Option Strict Off

Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Reads the settings file into the form's Excel values and the main scale-mode combo box.
    ''' Unknown keys, blank lines and lines starting with # are skipped. Any read or parse exception
    ''' silently ends parsing, keeping whatever was applied so far.
    ''' </summary>
    Private Sub loadExcelPrintConfig()
        ' 新名の設定ファイルが無ければ旧名 "Brivotro\excelOutputConfig.dat"、
        ' さらに無ければ旧々名 "excelPrintConfig.dat" を順に見る（後段で新名に移行保存）。
        Dim settingsPath As String = ExcelPrintConfigPath
        ' Lookup order is the current path, then the previous one, then the legacy one.
        ' settingsPath keeps the current path when none of them exists, so the check below
        ' returns.
        If Not File.Exists(settingsPath) Then
            If File.Exists(PreviousNameExcelPrintConfigPath) Then
                settingsPath = PreviousNameExcelPrintConfigPath
            ElseIf File.Exists(LegacyExcelPrintConfigPath) Then
                settingsPath = LegacyExcelPrintConfigPath
            End If
        End If
        ' With no file at all, the values keep their existing contents and nothing is written.
        If Not File.Exists(settingsPath) Then Return

        Try
            Dim lines As String() = File.ReadAllLines(settingsPath, Encoding.UTF8)
            ' The version marker is checked across the whole file before the loop, so its position
            ' among the lines doesn't matter.
            Dim isV1_1_3_2 As Boolean = lines.Any(Function(s) s.Trim().Equals("ConfigVersion=1.1.3.2", StringComparison.OrdinalIgnoreCase))

            For Each line As String In lines
                If String.IsNullOrWhiteSpace(line) OrElse line.TrimStart().StartsWith("#") Then Continue For
                Dim equalIndex As Integer = line.IndexOf("="c)
                ' A line with no '=', or with '=' as its first character, has no key and is
                ' ignored. Values may themselves contain '=' because only the first one splits the
                ' line.
                If equalIndex <= 0 Then Continue For

                ' Keys match case-insensitively, so ScaleMode, scalemode and SCALEMODE all reach
                ' the same case.
                Dim key As String = line.Substring(0, equalIndex).Trim().ToLowerInvariant()
                Dim value As String = line.Substring(equalIndex + 1).Trim()

                Select Case key
                    Case "scalemode"
                        Dim mode As Integer
                        If Integer.TryParse(value, mode) Then
                            ' Files without the marker use an older index order. For example, a
                            ' stored 3 loads as index 4, and any unrecognised number, including a
                            ' negative one, becomes 1.
                            If Not isV1_1_3_2 Then
                                Select Case mode
                                    Case 0
                                        mode = 0
                                    Case 1
                                        mode = 2
                                    Case 2
                                        mode = 3
                                    Case 3
                                        mode = 4
                                    Case 4
                                        mode = 5
                                    Case Else
                                        mode = 1
                                End Select
                            End If
                            ' An index outside the combo box list is dropped rather than applied.
                            ' The suppress flag brackets only the assignment itself.
                            If mode >= 0 AndAlso mode < ExcelScaleModeComboBox.Items.Count Then
                                suppressExcelScaleModeEvent = True
                                ExcelScaleModeComboBox.SelectedIndex = mode
                                suppressExcelScaleModeEvent = False
                            End If
                        End If
                    Case "papersize"
                        ' Stored as-is; a name the dialog doesn't list falls back to A4 both in
                        ' the dialog and in getPaperSizeMm.
                        excelPaperSizeName = value
                    Case "orientation"
                        ' Only the exact landscape text is kept; any other value becomes portrait.
                        If value = "横" Then
                            excelOrientationName = "横"
                        Else
                            excelOrientationName = "縦"
                        End If
                    Case "margintopmm"
                        ' Invariant culture keeps '.' as the decimal separator regardless of the
                        ' user's locale. If parsing fails, TryParse still writes 0 into the
                        ' margin.
                        Double.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, excelMarginTopMm)
                    Case "marginbottommm"
                        Double.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, excelMarginBottomMm)
                    Case "marginleftmm"
                        Double.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, excelMarginLeftMm)
                    Case "marginrightmm"
                        Double.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, excelMarginRightMm)
                    Case "centerhorizontal"
                        ' Any text other than True or False leaves the flag False, since TryParse
                        ' writes False on failure.
                        Boolean.TryParse(value, excelCenterHorizontally)
                    Case "centervertical"
                        Boolean.TryParse(value, excelCenterVertically)
                    Case "includepapermargins"
                        ' The stored value is ignored; this setting is forced on here and again
                        ' after the loop.
                        excelIncludePaperMargins = True
                    Case "customscalepercent"
                        Dim percent As Integer
                        ' Clamped to 10–400, the same range as the dialog's spinner: 500 becomes
                        ' 400 and 5 becomes 10.
                        If Integer.TryParse(value, percent) Then excelCustomScalePercent = Math.Max(10, Math.Min(400, percent))
                End Select
            Next

        Catch ex As Exception
        End Try

        ' Runs even when parsing threw, so the margin-inclusion flag and a valid orientation hold
        ' after every load that found a file.
        excelIncludePaperMargins = True
        If excelOrientationName <> "横" Then excelOrientationName = "縦"
        ' 旧名（Brivotro\excelOutputConfig.dat）または旧々名（excelPrintConfig.dat）から読み込んだ場合、
        ' 次回起動から新名（taldeNo\excelOutputConfig.dat）に統一されるよう直ちに書き込む。
        saveExcelPrintConfig()
    End Sub

    ''' <summary>
    ''' Writes every setting as key=value in a fixed order and tags the file with the version
    ''' marker, so the next load skips index remapping. The directory is created first, and any I/O
    ''' failure is swallowed, leaving the settings unsaved.
    ''' </summary>
    Private Sub saveExcelPrintConfig()
        Try
            Dim directoryPath As String = Path.GetDirectoryName(ExcelPrintConfigPath)
            If Not String.IsNullOrEmpty(directoryPath) AndAlso Not Directory.Exists(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            Dim lines As New List(Of String)()
            lines.Add("# iCV_BoardAssist Excel output settings")
            lines.Add("ConfigVersion=1.1.3.2")
            ' The combo's current index is saved, so -1 is written if nothing is selected; the
            ' loader then rejects it as out of range.
            lines.Add("ScaleMode=" & ExcelScaleModeComboBox.SelectedIndex.ToString())
            lines.Add("PaperSize=" & excelPaperSizeName)
            lines.Add("Orientation=" & excelOrientationName)
            ' Invariant formatting mirrors the invariant parsing in loadExcelPrintConfig, so
            ' values round-trip across locales.
            lines.Add("MarginTopMm=" & excelMarginTopMm.ToString(System.Globalization.CultureInfo.InvariantCulture))
            lines.Add("MarginBottomMm=" & excelMarginBottomMm.ToString(System.Globalization.CultureInfo.InvariantCulture))
            lines.Add("MarginLeftMm=" & excelMarginLeftMm.ToString(System.Globalization.CultureInfo.InvariantCulture))
            lines.Add("MarginRightMm=" & excelMarginRightMm.ToString(System.Globalization.CultureInfo.InvariantCulture))
            lines.Add("CenterHorizontal=" & excelCenterHorizontally.ToString())
            lines.Add("CenterVertical=" & excelCenterVertically.ToString())
            lines.Add("IncludePaperMargins=True")
            lines.Add("CustomScalePercent=" & excelCustomScalePercent.ToString())

            ' Written as UTF-8 without a byte order mark; the loader's Encoding.UTF8 reads the
            ' file either way.
            File.WriteAllLines(ExcelPrintConfigPath, lines.ToArray(), New UTF8Encoding(False))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a right-aligned spinner for the dialog; whole-number spinners step by 5 and decimal
    ''' ones by 1.
    ''' </summary>
    Private Function makeNumericUpDown(value As Decimal, minimum As Decimal, maximum As Decimal, decimalPlaces As Integer) As NumericUpDown
        Dim numericUpDown As New NumericUpDown()
        numericUpDown.Minimum = minimum
        numericUpDown.Maximum = maximum
        numericUpDown.DecimalPlaces = decimalPlaces
        numericUpDown.Increment = If(decimalPlaces = 0, 5D, 1D)
        ' Minimum and Maximum are set before Value, and the value is clamped, because
        ' NumericUpDown throws when Value falls outside that range. A stored 60 mm margin
        ' therefore shows as 50.
        numericUpDown.Value = Math.Max(minimum, Math.Min(maximum, value))
        numericUpDown.Width = 95
        numericUpDown.TextAlign = HorizontalAlignment.Right
        Return numericUpDown
    End Function

    ''' <summary>
    ''' Shows a modal editor seeded from the current values. Cancel or closing the window leaves
    ''' every value and the file untouched, while OK copies all controls back, saves, and reloads
    ''' the source.
    ''' </summary>
    Private Sub showExcelPrintSettingsDialog()
        Using ExcelPrintSettingsForm As New Form()
            ExcelPrintSettingsForm.Text = "Excel 出力設定"
            ExcelPrintSettingsForm.FormBorderStyle = FormBorderStyle.FixedDialog
            ExcelPrintSettingsForm.StartPosition = FormStartPosition.CenterParent
            ExcelPrintSettingsForm.MaximizeBox = False
            ExcelPrintSettingsForm.MinimizeBox = False
            ExcelPrintSettingsForm.ShowInTaskbar = False
            ExcelPrintSettingsForm.ClientSize = New Size(485, 480)

            Dim excelSettingsRoot As TableLayoutPanel = New TableLayoutPanel()
            excelSettingsRoot.Dock = DockStyle.Top
            excelSettingsRoot.AutoSize = True
            excelSettingsRoot.Padding = New Padding(12)
            excelSettingsRoot.ColumnCount = 2
            excelSettingsRoot.RowCount = 0
            excelSettingsRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
            excelSettingsRoot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            Dim scaleModeComboBox As New ComboBox()
            scaleModeComboBox.DropDownStyle = ComboBoxStyle.DropDownList
            scaleModeComboBox.Items.AddRange(New Object() {"元（100%）", "1ページ（フィット）", "1ページ（余白あり）", "横幅揃え", "縦幅揃え", "指定倍率"})
            ' Clamped into the six entries, so an unselected main combo (-1) starts the dialog at
            ' index 0.
            scaleModeComboBox.SelectedIndex = Math.Max(0, Math.Min(5, ExcelScaleModeComboBox.SelectedIndex))
            scaleModeComboBox.Dock = DockStyle.Fill

            Dim paperSizeComboBox As New ComboBox()
            paperSizeComboBox.DropDownStyle = ComboBoxStyle.DropDownList
            paperSizeComboBox.Items.AddRange(New Object() {"A4", "A3", "B4", "B5", "Letter"})
            ' Setting SelectedItem to a name that isn't in the list leaves the index at -1, hence
            ' the fallback to the first entry just below.
            paperSizeComboBox.SelectedItem = excelPaperSizeName
            If paperSizeComboBox.SelectedIndex < 0 Then paperSizeComboBox.SelectedIndex = 0
            paperSizeComboBox.Dock = DockStyle.Fill

            Dim orientationComboBox As New ComboBox()
            orientationComboBox.DropDownStyle = ComboBoxStyle.DropDownList
            orientationComboBox.Items.AddRange(New Object() {"縦", "横"})
            orientationComboBox.SelectedItem = excelOrientationName
            If orientationComboBox.SelectedIndex < 0 Then orientationComboBox.SelectedIndex = 0
            orientationComboBox.Dock = DockStyle.Fill

            ' The custom scale uses 10–400, matching the loader's clamp; margins use 0–50 mm with
            ' one decimal place.
            Dim scaleNumericUpDown As NumericUpDown = makeNumericUpDown(excelCustomScalePercent, 10, 400, 0)

            Dim topNumericUpDown As NumericUpDown = makeNumericUpDown(excelMarginTopMm, 0, 50, 1)
            Dim bottomNumericUpDown As NumericUpDown = makeNumericUpDown(excelMarginBottomMm, 0, 50, 1)
            Dim leftNumericUpDown As NumericUpDown = makeNumericUpDown(excelMarginLeftMm, 0, 50, 1)
            Dim rightNumericUpDown As NumericUpDown = makeNumericUpDown(excelMarginRightMm, 0, 50, 1)

            Dim marginPresetComboBox As New ComboBox()
            marginPresetComboBox.DropDownStyle = ComboBoxStyle.DropDownList
            marginPresetComboBox.Items.AddRange(New Object() {"カスタム", "余白なし", "狭い（5mm）", "標準（15mm）", "広い（25mm）"})
            ' Starts on the first entry so the stored margins show unchanged; only picking another
            ' preset overwrites them.
            marginPresetComboBox.SelectedIndex = 0
            marginPresetComboBox.Width = 150
            AddHandler marginPresetComboBox.SelectedIndexChanged,
                Sub(sender As Object, args As EventArgs)
                    Dim presetMm As Decimal
                    Select Case marginPresetComboBox.SelectedIndex
                        Case 1
                            presetMm = 0D
                        Case 2
                            presetMm = 5D
                        Case 3
                            presetMm = 15D
                        Case 4
                            presetMm = 25D
                        Case Else
                            ' The first entry applies nothing, so the four spinners keep whatever
                            ' the user typed.
                            Return
                    End Select
                    ' All four margins get the same preset value; for example, the 15 mm entry
                    ' sets top, bottom, left and right to 15.0.
                    topNumericUpDown.Value = presetMm
                    bottomNumericUpDown.Value = presetMm
                    leftNumericUpDown.Value = presetMm
                    rightNumericUpDown.Value = presetMm
                End Sub

            Dim centerHorizontallyCheckBox As New CheckBox() With {.Text = "左右中央", .Checked = excelCenterHorizontally, .AutoSize = True}
            Dim centerVerticallyCheckBox As New CheckBox() With {.Text = "上下中央", .Checked = excelCenterVertically, .AutoSize = True}
            Dim centerPanel As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight}
            centerPanel.Controls.Add(centerHorizontallyCheckBox)
            centerPanel.Controls.Add(centerVerticallyCheckBox)

            Dim marginPanel As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True}
            marginPanel.Controls.Add(New Label() With {.Text = "上", .AutoSize = True, .Padding = New Padding(0, 5, 0, 0)})
            marginPanel.Controls.Add(topNumericUpDown)
            marginPanel.Controls.Add(New Label() With {.Text = "下", .AutoSize = True, .Padding = New Padding(4, 5, 0, 0)})
            marginPanel.Controls.Add(bottomNumericUpDown)
            marginPanel.Controls.Add(New Label() With {.Text = "左", .AutoSize = True, .Padding = New Padding(0, 5, 0, 0)})
            marginPanel.Controls.Add(leftNumericUpDown)
            marginPanel.Controls.Add(New Label() With {.Text = "右", .AutoSize = True, .Padding = New Padding(4, 5, 0, 0)})
            marginPanel.Controls.Add(rightNumericUpDown)

            Dim addRow As Action(Of String, Control) =
                Sub(labelText As String, inputControl As Control)
                    ' Each call grows the grid by one row, putting the label in column 0 and the
                    ' input in column 1, so rows appear in call order.
                    excelSettingsRoot.RowCount += 1
                    excelSettingsRoot.Controls.Add(New Label() With {.Text = labelText, .AutoSize = True, .Anchor = AnchorStyles.Left, .Padding = New Padding(0, 10, 0, 8)}, 0, excelSettingsRoot.RowCount - 1)
                    excelSettingsRoot.Controls.Add(inputControl, 1, excelSettingsRoot.RowCount - 1)
                End Sub

            addRow.Invoke("出力方式", scaleModeComboBox)
            addRow.Invoke("指定倍率（%）", scaleNumericUpDown)
            addRow.Invoke("用紙サイズ", paperSizeComboBox)
            addRow.Invoke("用紙方向", orientationComboBox)
            addRow.Invoke("余白プリセット", marginPresetComboBox)
            addRow.Invoke("余白（mm）", marginPanel)
            addRow.Invoke("中央配置", centerPanel)

            Dim descriptionLabel As New Label()
            descriptionLabel.Text = "※「1ページ（フィット）」は印刷範囲そのものを1枚にフィットして出力します。その他は用紙サイズ・余白を反映した白背景のページとして出力します。"
            descriptionLabel.AutoSize = False
            descriptionLabel.Height = 45
            descriptionLabel.Dock = DockStyle.Top
            descriptionLabel.Padding = New Padding(12, 3, 12, 0)

            Dim buttonFlowLayoutPanel As New FlowLayoutPanel()
            buttonFlowLayoutPanel.Dock = DockStyle.Bottom
            buttonFlowLayoutPanel.Height = 48
            buttonFlowLayoutPanel.FlowDirection = FlowDirection.RightToLeft
            buttonFlowLayoutPanel.Padding = New Padding(8)

            Dim okButton As New Button()
            okButton.Text = "OK"
            okButton.DialogResult = DialogResult.OK
            okButton.Width = 90

            Dim cancelDialogButton As New Button()
            cancelDialogButton.Text = "キャンセル"
            cancelDialogButton.DialogResult = DialogResult.Cancel
            cancelDialogButton.Width = 90

            buttonFlowLayoutPanel.Controls.Add(okButton)
            buttonFlowLayoutPanel.Controls.Add(cancelDialogButton)
            ExcelPrintSettingsForm.Controls.Add(buttonFlowLayoutPanel)
            ExcelPrintSettingsForm.Controls.Add(descriptionLabel)

            ' Docking is laid out starting from the last-added control, so the settings grid
            ' claims the top edge first, the description label sits beneath it, and the buttons
            ' hold the bottom.
            ExcelPrintSettingsForm.Controls.Add(excelSettingsRoot)

            ' Enter triggers OK and Escape triggers Cancel, each closing the dialog through its
            ' DialogResult.
            ExcelPrintSettingsForm.AcceptButton = okButton
            ExcelPrintSettingsForm.CancelButton = cancelDialogButton

            AddHandler scaleModeComboBox.SelectedIndexChanged,
                Sub(sender As Object, args As EventArgs)
                    scaleNumericUpDown.Enabled = True
                End Sub
            scaleNumericUpDown.Enabled = True
            UiTheme.ApplyForm(ExcelPrintSettingsForm)
            excelSettingsRoot.BackColor = UiTheme.SurfaceColor
            descriptionLabel.BackColor = UiTheme.SurfaceColor
            descriptionLabel.ForeColor = UiTheme.MutedTextColor
            buttonFlowLayoutPanel.BackColor = UiTheme.SurfaceColor
            marginPanel.BackColor = UiTheme.SurfaceColor
            centerPanel.BackColor = UiTheme.SurfaceColor
            UiTheme.StylePrimaryButton(okButton)
            UiTheme.StyleButton(cancelDialogButton)
            ' ShowDialog(Me) centres on and blocks this form. Any result other than OK returns
            ' before the values change, and Using still disposes the dialog.
            If ExcelPrintSettingsForm.ShowDialog(Me) <> DialogResult.OK Then Return

            ' The suppress flag is set only around this assignment, as in the loader.
            suppressExcelScaleModeEvent = True
            ExcelScaleModeComboBox.SelectedIndex = scaleModeComboBox.SelectedIndex
            suppressExcelScaleModeEvent = False

            ' The DropDownList style and the earlier index fallbacks guarantee a listed item here,
            ' so these strings are always known names.
            excelPaperSizeName = CStr(paperSizeComboBox.SelectedItem)
            excelOrientationName = CStr(orientationComboBox.SelectedItem)
            ' Decimal spinner values narrow to Double; CInt on the scale spinner loses nothing
            ' because that spinner has no decimal places.
            excelMarginTopMm = CDbl(topNumericUpDown.Value)
            excelMarginBottomMm = CDbl(bottomNumericUpDown.Value)
            excelMarginLeftMm = CDbl(leftNumericUpDown.Value)
            excelMarginRightMm = CDbl(rightNumericUpDown.Value)
            excelCenterHorizontally = centerHorizontallyCheckBox.Checked
            excelCenterVertically = centerVerticallyCheckBox.Checked
            excelIncludePaperMargins = True
            excelCustomScalePercent = CInt(scaleNumericUpDown.Value)
            ' Saved before reloading, so the file already holds the new values.
            saveExcelPrintConfig()

            ' Only an existing Excel source is reloaded; a non-Excel source, or one removed from
            ' disk, is left as it is.
            If isExcelExtension(sourceExtension) AndAlso sourceFilePath <> "" AndAlso File.Exists(sourceFilePath) Then
                setSource(sourceFilePath)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns portrait dimensions in millimetres, with no orientation applied; any unlisted name
    ''' yields A4 (210 × 297).
    ''' </summary>
    Private Sub getPaperSizeMm(paperName As String, ByRef widthMm As Double, ByRef heightMm As Double)
        Select Case paperName
            Case "A3"
                widthMm = 297
                heightMm = 420
            Case "B4"
                widthMm = 257
                heightMm = 364
            Case "B5"
                widthMm = 182
                heightMm = 257
            Case "Letter"
                widthMm = 215.9
                heightMm = 279.4
            Case Else
                widthMm = 210
                heightMm = 297
        End Select
    End Sub

    ''' <summary>
    ''' Uses 72 points per inch over 25.4 mm per inch: A4's 210 mm width gives about 595.3 points,
    ''' and a 15 mm margin about 42.5.
    ''' </summary>
    Private Function mmToPoint(mm As Double) As Double
        Return mm * 72 / 25.4
    End Function

    ''' <summary>
    ''' Copies a single contiguous print range as a picture through the clipboard and returns an
    ''' independent Bitmap owned by the caller. On failure it throws, with the last clipboard error
    ''' attached.
    ''' </summary>
    Private Function captureExcelPrintAreaBitmap(excelApp As Object, worksheet As Object, printArea As String) As Bitmap
        Dim printRange As Object = Nothing
        Dim clipboardImage As Image = Nothing
        Dim result As Bitmap = Nothing

        Try
            printRange = worksheet.Range(printArea)
            Try
                ' A multi-area range throws to the caller because only COMException is caught
                ' here; a COM error while reading Areas just skips this check.
                If CInt(printRange.Areas.Count) <> 1 Then Throw New Exception("複数の非連続範囲が印刷範囲に設定されています。1つの連続した印刷範囲にしてください。")
            Catch comError As COMException
            End Try

            ' The sheet is activated, the range selected and screen updating turned on before
            ' copying. The Finally block turns screen updating off again regardless of its earlier
            ' state.
            worksheet.Activate()
            printRange.Select()
            Try
                excelApp.ScreenUpdating = True
            Catch ignored As Exception
            End Try

            Dim clipboardException As Exception = Nothing
            ' Makes up to four attempts with growing waits of 100, 180, 260 and 340 ms. An attempt
            ' that throws waits a further 100 ms, and its exception is kept for the final message.
            For attempt As Integer = 1 To 4
                Try
                    Try
                        ' Clearing first ensures an image found afterwards came from this copy
                        ' rather than from earlier clipboard contents.
                        Clipboard.Clear()
                    Catch ignoredClear As Exception
                    End Try
                    printRange.CopyPicture(1, 2)
                    ' DoEvents pumps pending messages so the clipboard change can land before the
                    ' check.
                    Application.DoEvents()
                    Thread.Sleep(100 + ((attempt - 1) * 80))
                    If Clipboard.ContainsImage() Then
                        clipboardImage = Clipboard.GetImage()
                        If clipboardImage IsNot Nothing Then
                            ' A new Bitmap copy is returned so the clipboard image itself can be
                            ' disposed in Finally without invalidating the result.
                            result = New Bitmap(clipboardImage)
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    clipboardException = ex
                    Thread.Sleep(100)
                End Try
            Next

            ' Reached only when all four attempts produced no image; the last recorded exception,
            ' if any, becomes the inner exception.
            If result Is Nothing Then
                If clipboardException IsNot Nothing Then
                    Throw New Exception("Excel印刷範囲を画像として取得できませんでした。" & vbCrLf & clipboardException.Message, clipboardException)
                End If
                Throw New Exception("Excel印刷範囲を画像として取得できませんでした。")
            End If

            Return result

        Finally
            ' Cleanup runs on both success and failure: the clipboard is emptied, the temporary
            ' image disposed and the range released.
            Try
                Clipboard.Clear()
            Catch ignoredClear As Exception
            End Try
            If clipboardImage IsNot Nothing Then
                clipboardImage.Dispose()
            End If
            releaseComObject(printRange)
            Try
                excelApp.ScreenUpdating = False
            Catch ignored As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Reads the print area's width and height in points. Returns True only when both are positive
    ''' and False on any failure, releasing the range either way. An out parameter may already hold
    ''' a value when False follows a partial read.
    ''' </summary>
    Private Function getExcelPrintAreaPointSize(worksheet As Object, printArea As String, ByRef widthPoint As Double, ByRef heightPoint As Double) As Boolean
        Dim printRange As Object = Nothing
        Try
            printRange = worksheet.Range(printArea)
            widthPoint = CDbl(printRange.Width)
            heightPoint = CDbl(printRange.Height)
            Return widthPoint > 0 AndAlso heightPoint > 0
        Catch ignored As Exception
            Return False
        Finally
            releaseComObject(printRange)
        End Try
    End Function

End Class
