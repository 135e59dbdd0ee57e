' Builds the preview for the chosen source file, keeps the display-period, option and wait inputs
' in step, and composes the outgoing file name from them. setSource resets the preview, picks a
' preview builder by file extension, shows the first page and refreshes the name. The real
' DateTimePickers are hidden and remain the value store, while custom panels made of a label and a
' button display their values and open a popup calendar. suppressPeriodInputEvent stops the picker
' and checkbox events raised by code from re-entering the period update. The source, option,
' period and wait handlers each finish in makeSendFilePath, which rebuilds sendFileTextBox from
' kikanStr, optionStr, sourceFileName and the wait setting.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Deletes the converted PNGs whose page number is in deletedPageNumbers, then renumbers the
    ''' remaining pages consecutively from 0001. For example, with pages 1 to 4 and page 2 deleted,
    ''' _0002 is removed and _0001, _0003 and _0004 become _0001, _0002 and _0003.
    ''' </summary>
    Private Sub applyDeletedPagesToConvertedPng(ByVal destinationFolder As String, ByVal sendfileName As String)
        ' With nothing deleted, the files keep their current names and are not renumbered.
        If deletedPageNumbers.Count = 0 Then
            Exit Sub
        End If

        ' The pattern is anchored and built from the escaped name, so regex characters in
        ' sendfileName match literally. It also rejects files the wildcard lets through, such as
        ' name_extra_3.png. Because the group takes any digit run, both _2 and _0002 read as page
        ' 2.
        Dim filePattern As String = "^" & Regex.Escape(sendfileName) & "_(\d+)\.png$"
        Dim pngFiles As List(Of Tuple(Of Integer, String)) = New List(Of Tuple(Of Integer, String))()

        For Each pngFile As String In Directory.GetFiles(destinationFolder, sendfileName & "_*.png")
            Dim match As Match = Regex.Match(Path.GetFileName(pngFile), filePattern, RegexOptions.IgnoreCase)
            If match.Success Then
                Dim pageNo As Integer = 0
                ' A digit run too long for an Integer fails TryParse, so that file is skipped and
                ' left untouched.
                If Integer.TryParse(match.Groups(1).Value, pageNo) Then
                    pngFiles.Add(Tuple.Create(pageNo, pngFile))
                End If
            End If
        Next

        ' Sorting on the number rather than the file name puts page 10 after page 9 even without
        ' zero padding, and this order becomes the new numbering.
        pngFiles = pngFiles.OrderBy(Function(item) item.Item1).ToList()
        Dim keptFiles As List(Of String) = New List(Of String)()

        For Each pngFile As Tuple(Of Integer, String) In pngFiles
            ' deletedPageNumbers must use the same numbering as the file suffixes, because each
            ' page is matched directly against its suffix number.
            If deletedPageNumbers.Contains(pngFile.Item1) Then
                ' A failed delete stops the registration with its error, because the page would
                ' otherwise stay under its old name and be sent.
                File.Delete(pngFile.Item2)
            Else
                keptFiles.Add(pngFile.Item2)
            End If
        Next

        ' Every kept file first goes to a unique temporary name, which frees all final names. As a
        ' result, no move in the second pass targets a file that still exists. This also covers a
        ' page whose number does not change, or an unpadded _2 that becomes _0002.
        Dim renamedFiles As List(Of String) = New List(Of String)()
        For Each pngFile As String In keptFiles
            Dim temporaryPath As String = pngFile & ".renaming_" & Guid.NewGuid().ToString("N")
            File.Move(pngFile, temporaryPath)
            renamedFiles.Add(temporaryPath)
        Next

        ' The index is 0-based and the file numbers are 1-based, so index 0 becomes _0001. Past
        ' 9999 the number grows wider than four digits.
        For pageIndex As Integer = 0 To renamedFiles.Count - 1
            Dim finalPath As String = Path.Combine(destinationFolder, sendfileName & "_" & (pageIndex + 1).ToString("0000") & ".png")
            File.Move(renamedFiles(pageIndex), finalPath)
        Next
    End Sub

    ''' <summary>
    ''' Order matters here. The old preview state is cleared first, the path parts the name builder
    ''' uses are stored next, and the send name is rebuilt last, after the preview attempt has
    ''' succeeded or failed.
    ''' </summary>
    Private Sub setSource(ByVal filepath As String)
        clearPreviewState()
        SourceTextBox.Text = filepath
        Me.sourceFilePath = filepath
        Me.sourceFileName = Path.GetFileNameWithoutExtension(Me.sourceFilePath)
        Me.sourceExtension = Path.GetExtension(Me.sourceFilePath)
        updateExcelScalePanelVisibility()

        ' Excel sources skip the loading progress display in this method. Every other extension,
        ' including unknown ones, shows it and closes it in the Finally block.
        Dim showLoadingProgress As Boolean = Not isExcelExtension(Me.sourceExtension)
        If showLoadingProgress Then
            showExcelProgress("ファイルを読み込み中")
            updateExcelProgress(5, "ファイルを確認しています")
        End If

        Cursor.Current = Cursors.WaitCursor
        Try

            ' LCase lets upper-case extensions such as .PDF match. An unknown extension adds no
            ' pages and falls through to the empty-preview branch.
            Select Case LCase(Me.sourceExtension)
                Case ".jpg", ".bmp", ".png", ".gif"
                    If showLoadingProgress Then updateExcelProgress(70, "画像を読み込んでいます")
                    ' An image needs no conversion, so its single preview page points at the
                    ' source file itself.
                    previewPages.Add(New PreviewPageInfo(1, Me.sourceFilePath, "画像"))
                Case ".pdf"
                    If showLoadingProgress Then updateExcelProgress(18, "PDFをプレビュー変換しています")
                    ' When PDF2PNG.exe is missing from homeDir, only a message is shown and no
                    ' pages are added. The method still continues normally, so the navigation is
                    ' updated for an empty list.
                    If Not File.Exists(Path.Combine(homeDir, "PDF2PNG.exe")) Then
                        MessageBox.Show("iCV_BoardAssist.exeと同じフォルダーにPDF2PNG.exeが必要です。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        Dim previewDir As String = createPreviewSessionDir()
                        previewPages.AddRange(createPdfPreviewPages(Me.sourceFilePath, previewDir))
                        If showLoadingProgress Then updateExcelProgress(88, "PDFプレビューを読み込んでいます")
                    End If
                Case ".ppt", ".pptx"
                    If showLoadingProgress Then updateExcelProgress(18, "PowerPointをプレビュー変換しています")
                    Try
                        Dim previewDir As String = createPreviewSessionDir()
                        previewPages.AddRange(createPowerPointPreviewPages(Me.sourceFilePath, previewDir))
                        If showLoadingProgress Then updateExcelProgress(88, "PowerPointプレビューを読み込んでいます")
                    Catch comex As COMException
                        MessageBox.Show("このPCにはPowerPointがインストールされていないか、ファイルを開けないためプレビューできません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Case ".xlsx", ".xlsm", ".xls", ".xlsb"
                    Try
                        Dim previewDir As String = createPreviewSessionDir()
                        previewPages.AddRange(createExcelPreviewPages(Me.sourceFilePath, previewDir))
                    Catch comex As COMException
                        MessageBox.Show("このPCにはExcelがインストールされていないか、Excelファイルを開けないため変換できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Catch ex As Exception
                        MessageBox.Show("Excelファイルの確認画像を作成できませんでした。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Case Else

            End Select

            ' At least one page means the first one is shown. Otherwise the navigation is
            ' refreshed to reflect that there is nothing to show.
            If previewPages.Count > 0 Then
                previewCurrentIndex = 0
                showCurrentPreviewPage()
            Else
                updatePreviewNavigation()
            End If
        Catch ex As Exception
            MessageBox.Show("プレビューの作成中にエラーが発生しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' After a failure, the pages and the deleted-page marks are dropped together, the
            ' index is set to -1 for "no page", and the displayed image is released. Together
            ' these keep the navigation from pointing at stale pages.
            previewPages.Clear()
            deletedPageNumbers.Clear()
            previewCurrentIndex = -1
            disposePreviewImage()
            updatePreviewNavigation()
        Finally
            Cursor.Current = Cursors.Default
            ' Progress is pushed to 100 and then held for 120 ms so the final message is visible
            ' before the dialog closes. This pause blocks the UI thread.
            If showLoadingProgress Then
                updateExcelProgress(100, "プレビューの準備が完了しました")
                Threading.Thread.Sleep(120)
                closeExcelProgress()
            End If
        End Try
        ' This runs after both success and failure, so the send name always follows the new source
        ' file name.
        makeSendFilePath()

    End Sub

    ''' <summary>
    ''' One handler serves all six option buttons. A switch raises CheckedChanged on both the button
    ''' being cleared and the one being set, so only the newly checked button continues, and the
    ''' name is rebuilt once per switch.
    ''' </summary>
    Private Sub opRadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles opRadioButton0.CheckedChanged, opRadioButton1.CheckedChanged, opRadioButton2.CheckedChanged, opRadioButton3.CheckedChanged, opRadioButton4.CheckedChanged, opRadioButton5.CheckedChanged
        Dim checkedRadioButton As RadioButton = TryCast(sender, RadioButton)
        If checkedRadioButton Is Nothing OrElse Not checkedRadioButton.Checked Then
            Exit Sub
        End If

        ' The button's Tag is the option text. A button without a Tag clears the option, which
        ' drops the "op" part from the name.
        optionStr = If(checkedRadioButton.Tag Is Nothing, String.Empty, CStr(checkedRadioButton.Tag))
        makeSendFilePath()
        ' The preview is redrawn after an option change. When there are no pages, the picture box
        ' is invalidated instead.
        If previewPages.Count > 0 Then
            showCurrentPreviewPage()
        Else
            monitorPictureBox.Invalidate()
        End If
    End Sub


    Private Sub initializePeriodInputs()
        ' The flag makes the ValueChanged and CheckedChanged events raised by these assignments
        ' exit early in updatePeriodFromInputs. Finally makes sure the flag is cleared even if an
        ' assignment throws. The refresh calls below then do the work those events skipped.
        suppressPeriodInputEvent = True
        Try
            StartDatePicker.Value = DateTime.Today
            EndDatePicker.Value = DateTime.Today
            UnlimitedPeriodCheckBox.Checked = True
            StartDatePicker.Enabled = False
            EndDatePicker.Enabled = False
            kikanStr = ""
        Finally
            suppressPeriodInputEvent = False
        End Try
        updateDateCalendarButtonState()
        refreshDateInputTexts()
        makeSendFilePath()
    End Sub

    ''' <summary>
    ''' Rebuilds kikanStr from the controls. When the start date is after the end date,
    ''' changedControl decides which date gives way. If the end picker is moved to day 5 while the
    ''' start is day 10, the start is pulled back to day 5. Any other change pushes the end forward
    ''' to the start.
    ''' </summary>
    Private Sub updatePeriodFromInputs(Optional ByVal changedControl As Control = Nothing)
        If suppressPeriodInputEvent Then
            Exit Sub
        End If

        ' Correcting a picker value raises ValueChanged again. Without the flag, that event would
        ' re-enter this method in the middle of the update.
        suppressPeriodInputEvent = True
        Try
            Dim isUnlimited As Boolean = UnlimitedPeriodCheckBox.Checked
            ' Unlimited mode disables both pickers. showDateCalendarPopup checks Enabled, so the
            ' calendar also stays closed in this mode.
            StartDatePicker.Enabled = Not isUnlimited
            EndDatePicker.Enabled = Not isUnlimited
            updateDateCalendarButtonState()

            If isUnlimited Then
                kikanStr = ""
            Else
                Dim startDate As DateTime = StartDatePicker.Value.Date
                Dim endDate As DateTime = EndDatePicker.Value.Date
                If startDate > endDate Then
                    If changedControl Is EndDatePicker Then
                        StartDatePicker.Value = endDate
                        startDate = endDate
                    Else
                        EndDatePicker.Value = startDate
                        endDate = startDate
                    End If
                End If

                ' kikanStr has the form start-end, each date as yyyy/MM/dd. makeSendFilePath
                ' strips the slashes, and setPeriodInputsFromKikan parses the same shape back.
                kikanStr = startDate.ToString("yyyy/MM/dd") & "-" & endDate.ToString("yyyy/MM/dd")
            End If
        Finally
            suppressPeriodInputEvent = False
        End Try

        refreshDateInputTexts()
        makeSendFilePath()
    End Sub

    Private Sub StartDatePicker_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartDatePicker.ValueChanged
        updatePeriodFromInputs(StartDatePicker)
    End Sub

    Private Sub EndDatePicker_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles EndDatePicker.ValueChanged
        updatePeriodFromInputs(EndDatePicker)
    End Sub

    Private Sub UnlimitedPeriodCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles UnlimitedPeriodCheckBox.CheckedChanged
        updatePeriodFromInputs(UnlimitedPeriodCheckBox)
    End Sub

    Private Sub initializeCustomDateCalendar()
        ' The pickers stay on the form but hidden, holding the values that the custom panels show
        ' and that the popup writes.
        StartDatePicker.Visible = False
        EndDatePicker.Visible = False
        StartDateLabel.AccessibleDescription = "DateStateLabel"
        EndDateLabel.AccessibleDescription = "DateStateLabel"

        ' Each panel is created only once, so calling this again just refreshes and lays out the
        ' panels without adding duplicates.
        If startDateInputPanel Is Nothing Then
            startDateInputPanel = createDateInputPanel(StartDatePicker, startDateTextBox, startDateCalendarButton, "開始日をカレンダーから選択")
            DisplayPeriodGroupBox.Controls.Add(startDateInputPanel)
        End If

        If endDateInputPanel Is Nothing Then
            endDateInputPanel = createDateInputPanel(EndDatePicker, endDateTextBox, endDateCalendarButton, "終了日をカレンダーから選択")
            DisplayPeriodGroupBox.Controls.Add(endDateInputPanel)
        End If

        refreshDateInputTexts()
        updateDateCalendarButtonState()
        layoutQuickSettingsPanel()
        startDateInputPanel.BringToFront()
        endDateInputPanel.BringToFront()
    End Sub

    ''' <summary>
    ''' The ByRef label and button receive the newly created controls, which lets the caller store
    ''' them in its own fields. VB lambdas cannot capture ByRef parameters, so the handlers below
    ''' use local copies.
    ''' </summary>
    Private Function createDateInputPanel(ByVal picker As DateTimePicker, ByRef textBox As Label, ByRef calendarButton As Button, ByVal tooltipText As String) As Panel
        Dim inputPanel As Panel = New Panel()
        inputPanel.AccessibleDescription = "DateInputVisual"
        inputPanel.BackColor = UiTheme.PrimarySoftColor
        inputPanel.BorderStyle = BorderStyle.None
        inputPanel.Size = New Size(150, 30)
        AddHandler inputPanel.Paint, AddressOf dateInputPanel_Paint

        textBox = New Label()
        textBox.AccessibleDescription = "DateInputVisual"
        textBox.BackColor = UiTheme.PrimarySoftColor
        textBox.ForeColor = UiTheme.TextColor
        textBox.Font = UiTheme.BaseFont
        textBox.TextAlign = ContentAlignment.MiddleLeft
        textBox.Padding = New Padding(6, 0, 2, 0)
        textBox.AutoSize = False
        textBox.Cursor = Cursors.Default
        inputPanel.Controls.Add(textBox)

        calendarButton = New Button()
        calendarButton.AccessibleDescription = "DateInputVisual"
        calendarButton.Text = "▼"
        calendarButton.Name = picker.Name & "CalendarButton"
        calendarButton.TabStop = False
        calendarButton.Font = New Font("Yu Gothic UI", 8.5F, FontStyle.Regular)
        calendarButton.FlatStyle = FlatStyle.Flat
        calendarButton.FlatAppearance.BorderSize = 0
        calendarButton.BackColor = UiTheme.PrimarySoftColor
        calendarButton.ForeColor = UiTheme.PrimaryColor
        calendarButton.UseVisualStyleBackColor = False
        ToolTip1.SetToolTip(calendarButton, tooltipText)

        Dim targetTextBox As Label = textBox
        Dim targetCalendarButton As Button = calendarButton
        AddHandler targetCalendarButton.Click, Sub(sender As Object, e As EventArgs)
                                                   showDateCalendarPopup(picker, targetCalendarButton)
                                               End Sub
        inputPanel.Controls.Add(targetCalendarButton)
        AddHandler inputPanel.Resize, Sub(sender As Object, e As EventArgs)
                                          layoutDateInputPanel(inputPanel, targetTextBox, targetCalendarButton)
                                      End Sub
        layoutDateInputPanel(inputPanel, targetTextBox, targetCalendarButton)
        Return inputPanel
    End Function

    ''' <summary>
    ''' The button is 34 pixels wide and fills the panel height on the right. The label fills the
    ''' rest with a 1-pixel inset, so the painted border stays visible. A 150x30 panel gives a
    ''' button at x 116 of size 34x30 and a label at (1,1) of size 115x28.
    ''' </summary>
    Private Sub layoutDateInputPanel(ByVal panel As Panel, ByVal textBox As Label, ByVal calendarButton As Button)
        If panel Is Nothing OrElse textBox Is Nothing OrElse calendarButton Is Nothing Then
            Exit Sub
        End If

        ' The Math.Max guards keep sizes positive and positions non-negative while the panel is
        ' still tiny or collapsed.
        calendarButton.Size = New Size(34, Math.Max(1, panel.ClientSize.Height))
        calendarButton.Location = New Point(Math.Max(0, panel.ClientSize.Width - calendarButton.Width), 0)
        textBox.Location = New Point(1, 1)
        textBox.Size = New Size(Math.Max(20, calendarButton.Left - 1), Math.Max(1, panel.ClientSize.Height - 2))
        textBox.BringToFront()
        calendarButton.BringToFront()
    End Sub

    ''' <summary>
    ''' Draws a 1-pixel border in the color stored in the panel's Tag by
    ''' updateDateCalendarButtonState, or in the theme border color when no Color is stored.
    ''' </summary>
    Private Sub dateInputPanel_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim inputPanel As Panel = TryCast(sender, Panel)
        If inputPanel Is Nothing OrElse inputPanel.ClientSize.Width <= 1 OrElse inputPanel.ClientSize.Height <= 1 Then
            Exit Sub
        End If

        ' Subtracting 1 keeps the right and bottom edges of the rectangle inside the client area.
        ' Without it, those two edges would be clipped away.
        Dim rect As Rectangle = New Rectangle(0, 0, inputPanel.ClientSize.Width - 1, inputPanel.ClientSize.Height - 1)
        Dim borderColor As Color = UiTheme.BorderColor
        If inputPanel.Tag IsNot Nothing AndAlso TypeOf inputPanel.Tag Is Color Then
            borderColor = CType(inputPanel.Tag, Color)
        End If

        Using pen As Pen = New Pen(borderColor)
            e.Graphics.DrawRectangle(pen, rect)
        End Using
    End Sub

    ''' <summary>
    ''' The labels can be missing before initializeCustomDateCalendar has run, so each one is
    ''' checked before its text is set.
    ''' </summary>
    Private Sub refreshDateInputTexts()
        If startDateTextBox IsNot Nothing Then
            startDateTextBox.Text = StartDatePicker.Value.ToString("yyyy/MM/dd")
        End If
        If endDateTextBox IsNot Nothing Then
            endDateTextBox.Text = EndDatePicker.Value.ToString("yyyy/MM/dd")
        End If
    End Sub

    ''' <summary>
    ''' In unlimited mode the date controls only look disabled through these colors. The calendar
    ''' buttons themselves stay enabled and rely on the picker.Enabled check in
    ''' showDateCalendarPopup to refuse opening.
    ''' </summary>
    Private Sub updateDateCalendarButtonState()
        Dim isEnabled As Boolean = Not UnlimitedPeriodCheckBox.Checked
        Dim neutralBackColor As Color = UiTheme.PrimarySoftColor
        Dim disabledBackColor As Color = Color.FromArgb(43, 49, 55)
        Dim enabledForeColor As Color = UiTheme.TextColor
        Dim disabledForeColor As Color = Color.FromArgb(103, 112, 120)
        Dim enabledAccentForeColor As Color = UiTheme.PrimaryColor
        Dim disabledAccentForeColor As Color = Color.FromArgb(92, 101, 108)
        Dim enabledBorderColor As Color = UiTheme.BorderColor
        Dim disabledBorderColor As Color = Color.FromArgb(58, 66, 72)

        If startDateCalendarButton IsNot Nothing Then
            startDateCalendarButton.Enabled = True
            startDateCalendarButton.Cursor = If(isEnabled, Cursors.Hand, Cursors.Default)
            startDateCalendarButton.BackColor = If(isEnabled, neutralBackColor, disabledBackColor)
            startDateCalendarButton.ForeColor = If(isEnabled, enabledAccentForeColor, disabledAccentForeColor)
            startDateCalendarButton.FlatAppearance.BorderColor = If(isEnabled, enabledBorderColor, disabledBorderColor)
            startDateCalendarButton.FlatAppearance.MouseOverBackColor = If(isEnabled, UiTheme.SelectionColor, disabledBackColor)
            startDateCalendarButton.FlatAppearance.MouseDownBackColor = If(isEnabled, UiTheme.SelectionColor, disabledBackColor)
        End If

        If endDateCalendarButton IsNot Nothing Then
            endDateCalendarButton.Enabled = True
            endDateCalendarButton.Cursor = If(isEnabled, Cursors.Hand, Cursors.Default)
            endDateCalendarButton.BackColor = If(isEnabled, neutralBackColor, disabledBackColor)
            endDateCalendarButton.ForeColor = If(isEnabled, enabledAccentForeColor, disabledAccentForeColor)
            endDateCalendarButton.FlatAppearance.BorderColor = If(isEnabled, enabledBorderColor, disabledBorderColor)
            endDateCalendarButton.FlatAppearance.MouseOverBackColor = If(isEnabled, UiTheme.SelectionColor, disabledBackColor)
            endDateCalendarButton.FlatAppearance.MouseDownBackColor = If(isEnabled, UiTheme.SelectionColor, disabledBackColor)
        End If

        If startDateTextBox IsNot Nothing Then
            startDateTextBox.BackColor = If(isEnabled, neutralBackColor, disabledBackColor)
            startDateTextBox.ForeColor = If(isEnabled, enabledForeColor, disabledForeColor)
        End If

        If endDateTextBox IsNot Nothing Then
            endDateTextBox.BackColor = If(isEnabled, neutralBackColor, disabledBackColor)
            endDateTextBox.ForeColor = If(isEnabled, enabledForeColor, disabledForeColor)
        End If

        If startDateInputPanel IsNot Nothing Then
            startDateInputPanel.BackColor = If(isEnabled, neutralBackColor, disabledBackColor)
            ' The Tag carries the border color to dateInputPanel_Paint, and Invalidate makes the
            ' panel repaint with it.
            startDateInputPanel.Tag = If(isEnabled, enabledBorderColor, disabledBorderColor)
            startDateInputPanel.Invalidate()
        End If

        If endDateInputPanel IsNot Nothing Then
            endDateInputPanel.BackColor = If(isEnabled, neutralBackColor, disabledBackColor)
            endDateInputPanel.Tag = If(isEnabled, enabledBorderColor, disabledBorderColor)
            endDateInputPanel.Invalidate()
        End If

        StartDateLabel.ForeColor = If(isEnabled, UiTheme.TextColor, disabledForeColor)
        EndDateLabel.ForeColor = If(isEnabled, UiTheme.TextColor, disabledForeColor)

        refreshDateInputTexts()
    End Sub

    ''' <summary>
    ''' Opens the calendar below the date panel and flips it above when it would cross the bottom of
    ''' the working area. It is then clamped into the working area on the left and top.
    ''' </summary>
    Private Sub showDateCalendarPopup(ByVal picker As DateTimePicker, ByVal popupButton As Button)
        If picker Is Nothing OrElse popupButton Is Nothing OrElse Not picker.Enabled Then
            Exit Sub
        End If

        Using calendarForm As New DateCalendarPopupForm(picker.Value.Date)
            ' The popup is aligned to the whole date panel, or to the button itself if the button
            ' has no parent.
            Dim ownerControl As Control = If(popupButton.Parent IsNot Nothing, popupButton.Parent, popupButton)
            Dim screenArea As Rectangle = Screen.FromControl(ownerControl).WorkingArea
            Dim desiredLocation As Point = ownerControl.PointToScreen(New Point(0, ownerControl.Height + 4))
            Dim popupLeft As Integer = desiredLocation.X
            Dim popupTop As Integer = desiredLocation.Y

            If popupLeft + calendarForm.Width > screenArea.Right Then
                popupLeft = screenArea.Right - calendarForm.Width
            End If
            If popupTop + calendarForm.Height > screenArea.Bottom Then
                popupTop = ownerControl.PointToScreen(New Point(0, -calendarForm.Height - 2)).Y
            End If
            If popupLeft < screenArea.Left Then
                popupLeft = screenArea.Left
            End If
            If popupTop < screenArea.Top Then
                popupTop = screenArea.Top
            End If

            calendarForm.Location = New Point(popupLeft, popupTop)

            Dim popupResult As DialogResult = calendarForm.ShowDialog(Me)
            If popupResult = System.Windows.Forms.DialogResult.OK Then
                ' Setting Value raises ValueChanged, which runs updatePeriodFromInputs with this
                ' picker as the changed control, so the order correction and the name rebuild
                ' follow from it.
                picker.Value = calendarForm.SelectedDate
            End If
        End Using
    End Sub

    Private Sub applyDatePickerCalendarStyle(ByVal picker As DateTimePicker)
        ' The message needs the picker's window handle. Any failure is swallowed, which leaves the
        ' calendar in its default style.
        If picker Is Nothing OrElse Not picker.IsHandleCreated Then
            Exit Sub
        End If

        Try
            Dim currentStyle As Integer = SendMessage(picker.Handle, DTM_GETMCSTYLE, IntPtr.Zero, IntPtr.Zero).ToInt32()
            ' Both flags hide the "today" marks in the drop-down calendar, and existing style bits
            ' are kept.
            Dim newStyle As Integer = currentStyle Or MCS_NOTODAYCIRCLE Or MCS_NOTODAY
            SendMessage(picker.Handle, DTM_SETMCSTYLE, IntPtr.Zero, New IntPtr(newStyle))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Loads a stored period of the form start-end. A blank text switches to unlimited. Text that
    ''' does not split into two parsable dates leaves both the controls and kikanStr unchanged.
    ''' </summary>
    Private Sub setPeriodInputsFromKikan(ByVal periodText As String)
        suppressPeriodInputEvent = True
        Try
            If String.IsNullOrWhiteSpace(periodText) Then
                UnlimitedPeriodCheckBox.Checked = True
                StartDatePicker.Enabled = False
                EndDatePicker.Enabled = False
                kikanStr = ""
            Else
                ' Splitting on "-" means only the first two parts are read, and any further parts
                ' are ignored.
                Dim parts() As String = periodText.Split(New Char() {"-"c})
                If parts.Length >= 2 Then
                    Dim startDate As DateTime
                    Dim endDate As DateTime
                    If DateTime.TryParse(parts(0), startDate) AndAlso DateTime.TryParse(parts(1), endDate) Then
                        ' A reversed range is repaired by moving the end up to the start, so
                        ' kikanStr never describes a backwards period.
                        If endDate < startDate Then
                            endDate = startDate
                        End If
                        StartDatePicker.Value = startDate.Date
                        EndDatePicker.Value = endDate.Date
                        UnlimitedPeriodCheckBox.Checked = False
                        StartDatePicker.Enabled = True
                        EndDatePicker.Enabled = True
                        ' kikanStr is rebuilt from the parsed dates rather than copied from the
                        ' input, so it always takes the method's own format.
                        kikanStr = startDate.ToString("yyyy/MM/dd") & "-" & endDate.ToString("yyyy/MM/dd")
                    End If
                End If
            End If
        Finally
            suppressPeriodInputEvent = False
        End Try

        updateDateCalendarButtonState()
        refreshDateInputTexts()
        makeSendFilePath()
    End Sub

    Private Sub WaitTrackBar_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles WaitTrackBar.ValueChanged
        ' The tooltip shows the current value in seconds, and the name is rebuilt because a custom
        ' wait adds a _wait part.
        ToolTip1.SetToolTip(WaitTrackBar, WaitTrackBar.Value.ToString & "秒")
        updateWaitControls()

        makeSendFilePath()
    End Sub

    Private Sub WaitTrackBar_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles WaitTrackBar.MouseDown
        ' Touching the slider switches off the default wait. The checkbox's CheckedChanged handler
        ' then updates the label and the name. Scroll covers keyboard and wheel changes, which
        ' MouseDown does not catch.
        If DefaultWaitCheckBox.Checked Then
            DefaultWaitCheckBox.Checked = False
        End If
    End Sub

    Private Sub WaitTrackBar_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles WaitTrackBar.Scroll
        If DefaultWaitCheckBox.Checked Then
            DefaultWaitCheckBox.Checked = False
        End If
    End Sub

    Private Sub DefaultWaitCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DefaultWaitCheckBox.CheckedChanged
        updateWaitControls()
        makeSendFilePath()
    End Sub

    Private Sub updateWaitControls()
        ' The slider stays usable in default mode, so the user can drag it, and that turns the
        ' default off.
        WaitTrackBar.Enabled = True

        If DefaultWaitCheckBox.Checked Then
            WaitLabel.Text = "設定値：デフォルト"
            ToolTip1.SetToolTip(WaitLabel, "デフォルト時はファイル名末尾に _waitXs を付けません。")
        Else
            WaitLabel.Text = "設定値：" & WaitTrackBar.Value.ToString & "秒"
            ToolTip1.SetToolTip(WaitLabel, "表示時間：" & WaitTrackBar.Value.ToString & "秒")
        End If
    End Sub




    '送出ファイル名の決定
    Private Sub makeSendFilePath()
        ' Builds [period without slashes_][op<option>_]<source name with spaces as
        ' underscores>[_wait<N>s]. For example, no period, option 3, source "my file" and a
        ' 5-second custom wait give op3_my_file_wait5s. sourceFileName must already hold a string,
        ' even an empty one, because Replace is called on it.
        Dim sendfileName As String = ""
        If kikanStr <> "" Then
            sendfileName = sendfileName & kikanStr.Replace("/", "") & "_"
        End If
        If optionStr <> "" Then
            sendfileName = sendfileName & "op" & optionStr & "_"
        End If
        sendfileName = sendfileName & Me.sourceFileName.Replace(" ", "_")
        If Not DefaultWaitCheckBox.Checked Then
            sendfileName = sendfileName & "_wait" & WaitTrackBar.Value.ToString & "s"
        End If
        sendFileTextBox.Text = sendfileName
    End Sub

    ''' <summary>
    ''' Holding Shift while over the send button turns the source box red. MouseMove follows Shift
    ''' being pressed or released, and MouseLeave restores the normal color.
    ''' </summary>
    Private Sub sendButton_MouseHover(ByVal sender As Object, ByVal e As EventArgs)
        If Control.ModifierKeys = Keys.Shift Then
            SourceTextBox.BackColor = Color.Red
        End If
    End Sub

    Private Sub sendButton_MouseMove(ByVal sender As Object, ByVal e As EventArgs)
        If Control.ModifierKeys = Keys.Shift Then
            SourceTextBox.BackColor = Color.Red
        Else
            SourceTextBox.BackColor = UiTheme.SurfaceColor
        End If
    End Sub

    Private Sub sendButton_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        SourceTextBox.BackColor = UiTheme.SurfaceColor
    End Sub

End Class
