' Lays out, styles and paints the main form's period, option, wait and area sections.
' layoutQuickSettingsPanel splits SplitContainer1.Panel1 into a left period area and a right
' settings column, then has layoutPeriodQuickButtons place a three-column grid and three
' full-width buttons, and sizes the period group boxes from the last button's bottom.
' LoadAreaConfig fills areaConfigs from a file, and layoutSendButton rebuilds one tile per entry
' on each AreaGroupBox resize, so the list must be loaded before tiles can appear. Each tile
' button carries a Tag that its handler reads back. Several optional controls are checked for
' Nothing before use.
Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits Form

    Private Sub layoutQuickSettingsPanel()

        ' Every other control is placed relative to quickSettingsPanel, so nothing is laid out
        ' until it exists.
        If quickSettingsPanel Is Nothing Then Exit Sub

        ' Math.Max(1, …) keeps every size positive even while the panel is collapsed or minimized,
        ' so the Size setters below never get zero or negative values.
        Dim panelWidth = Math.Max(1, SplitContainer1.Panel1.ClientSize.Width)
        Dim panelHeight = Math.Max(1, SplitContainer1.Panel1.ClientSize.Height)
        Dim panelGap = 12
        Dim panelTop = 10
        Dim rightAreaTop = 44
        Dim bottomMargin = 10
        Dim availableHeight = Math.Max(1, panelHeight - panelTop - bottomMargin)
        Dim rightAreaHeight = Math.Max(1, panelHeight - rightAreaTop - bottomMargin)
        Const minimumRightPanelWidth As Integer = 268
        Const minimumDisplayAreaWidth As Integer = 430
        ' The right column gets a third of the width, clamped to 268..292, and the left area takes
        ' the rest but never less than 430. With a 900 px panel: 900\3 = 300 is clamped to 292,
        ' and the left width is 900 - 292 - 12 = 596. With a 600 px panel: the right column would
        ' be 268, but 600 - 268 - 12 = 320 is below 430, so the left width becomes 430.
        Dim periodAreaWidth = Math.Min(292, Math.Max(minimumRightPanelWidth, panelWidth \ 3))
        Dim displayAreaWidth = Math.Max(minimumDisplayAreaWidth, panelWidth - periodAreaWidth - panelGap)

        Dim periodButtonGap = 12
        Dim periodButtonAreaWidth = Math.Max(1, displayAreaWidth - periodButtonGap)
        DisplayPeriodGroupBox.Location = New Point(periodButtonGap, rightAreaTop)
        DisplayPeriodGroupBox.Width = periodButtonAreaWidth

        ' The right panel always starts just after the left area and takes whatever is left, so
        ' the left minimum wins when space is short. In the 600 px case above it starts at 442 and
        ' is only 600 - 430 - 12 = 158 wide, narrower than minimumRightPanelWidth.
        quickSettingsPanel.Location = New Point(displayAreaWidth + panelGap, panelTop)
        quickSettingsPanel.Size = New Size(Math.Max(1, panelWidth - displayAreaWidth - panelGap), availableHeight)

        Dim periodTopInset = 28
        Dim periodInputHeight = 84
        Const periodInputSideInset As Integer = 18
        Dim periodInputColumnGap = 18
        ' periodInputHeight (84) is used here as the width of the checkbox column to the left of
        ' the date inputs. Each date input gets half of what remains after the insets and gaps,
        ' clamped to 120..152. With periodButtonAreaWidth 584: (584 - 54 - 84 - 36) \ 2 = 205,
        ' which is capped at 152. The start input then sits at 18 + 84 + 18 = 120, and the end
        ' input at 120 + 152 + 18 = 290.
        Dim periodInputWidth = Math.Max(120, Math.Min(152, (periodButtonAreaWidth - periodInputSideInset * 3 - periodInputHeight - periodInputColumnGap * 2) \ 2))
        Dim calendarColumnWidth = periodInputSideInset + periodInputHeight + periodInputColumnGap
        Dim endDateLeft = calendarColumnWidth + periodInputWidth + periodInputColumnGap

        UnlimitedPeriodCheckBox.Location = New Point(periodInputSideInset, periodTopInset + 25)
        UnlimitedPeriodCheckBox.AutoSize = True
        StartDateLabel.Location = New Point(calendarColumnWidth, periodTopInset)
        StartDateLabel.AutoSize = True
        ' The date input panels are optional. Each one is placed 22 px below its label and is 30
        ' px tall, so its bottom is at 80.
        If Not startDateInputPanel Is Nothing Then
            startDateInputPanel.Location = New Point(calendarColumnWidth, periodTopInset + 22)
            startDateInputPanel.Size = New Size(periodInputWidth, 30)
            layoutDateInputPanel(startDateInputPanel, startDateTextBox, startDateCalendarButton)
        End If
        EndDateLabel.Location = New Point(endDateLeft, periodTopInset)
        EndDateLabel.AutoSize = True
        If Not endDateInputPanel Is Nothing Then
            endDateInputPanel.Location = New Point(endDateLeft, periodTopInset + 22)
            endDateInputPanel.Size = New Size(periodInputWidth, 30)
            layoutDateInputPanel(endDateInputPanel, endDateTextBox, endDateCalendarButton)
        End If

        ' 28 + 58 = 86 puts the quick-button box just below the date inputs, which end at 80.
        Dim quickButtonTop = periodTopInset + 58
        PeriodGroupBox.Dock = DockStyle.None
        PeriodGroupBox.Location = New Point(12, quickButtonTop)
        ' 330 is only a provisional height while the buttons are positioned inside the box. The
        ' height is replaced on the following lines once the last button's bottom is known.
        PeriodGroupBox.Size = New Size(Math.Max(1, periodButtonAreaWidth - 24), 330)
        layoutPeriodQuickButtons()
        ' The box is shrunk to fit the last shortcut button plus 12 px. This must run after
        ' layoutPeriodQuickButtons, and the outer box height below depends on it, so the three
        ' statements keep this order.
        PeriodGroupBox.Height = Math.Max(1, kikan3Button.Bottom + 12)

        DisplayPeriodGroupBox.Height = PeriodGroupBox.Bottom + 10


        ' The right column's inner width is floored at 250, so its sections may overflow when
        ' quickSettingsPanel is narrower than that.
        Dim rightContentWidth = Math.Max(250, quickSettingsPanel.ClientSize.Width)
        Dim rightMargin = 12
        Dim rightSectionLeft = rightMargin
        Dim rightSectionWidth = Math.Max(1, rightContentWidth - rightMargin * 2)
        ' quickSettingsPanel starts at y = 10, so an inner top of 44 - 10 = 34 lines the option
        ' box up with DisplayPeriodGroupBox at y = 44 in Panel1 coordinates.
        Dim rightSectionTop = Math.Max(0, rightAreaTop - panelTop)
        OptionGroupBox.Size = New Size(rightSectionWidth, 108)
        OptionGroupBox.Location = New Point(rightSectionLeft, rightSectionTop)
        OptionGroupBox.Padding = New Padding(10, 10, 10, 8)
        ' The radio buttons sit on a fixed 72 px grid in two rows: three buttons in the first row
        ' and two in the second.
        opRadioButton0.Location = New Point(14, 34)
        opRadioButton1.Location = New Point(86, 34)
        opRadioButton2.Location = New Point(158, 34)
        opRadioButton3.Location = New Point(14, 68)
        opRadioButton4.Location = New Point(86, 68)

        ' With waitGroupBox present, WaitPanel is nested in it and its children are positioned by
        ' hand. Without it, only WaitPanel itself is placed where the group box would go.
        If Not waitGroupBox Is Nothing Then
            waitGroupBox.Size = New Size(rightSectionWidth, 110)
            waitGroupBox.Location = New Point(rightSectionLeft, OptionGroupBox.Bottom + 52)
            waitGroupBox.Padding = New Padding(8, 8, 8, 8)
            WaitPanel.Location = New Point(8, 24)
            WaitPanel.Size = New Size(Math.Max(1, waitGroupBox.ClientSize.Width - 16), 78)
            WaitPanel.Padding = New Padding(0)
            WaitLabel.Dock = DockStyle.None
            WaitLabel.AutoSize = False
            WaitLabel.Location = New Point(4, 3)
            ' The label leaves 102 px on the right for the 92 px checkbox. For a 250 px panel, the
            ' label is 148 wide and the checkbox sits at x = 156. For narrow panels the 90/4
            ' floors can make the two overlap.
            WaitLabel.Size = New Size(Math.Max(90, WaitPanel.ClientSize.Width - 102), 24)
            WaitLabel.TextAlign = ContentAlignment.MiddleLeft
            DefaultWaitCheckBox.Dock = DockStyle.None
            DefaultWaitCheckBox.AutoSize = False
            DefaultWaitCheckBox.Size = New Size(92, 24)
            DefaultWaitCheckBox.Location = New Point(Math.Max(4, WaitPanel.ClientSize.Width - 94), 3)
            DefaultWaitCheckBox.TextAlign = ContentAlignment.MiddleLeft
            WaitTrackBar.Dock = DockStyle.None
            WaitTrackBar.Location = New Point(4, 32)
            WaitTrackBar.Size = New Size(Math.Max(1, WaitPanel.ClientSize.Width - 8), 38)
        Else
            WaitPanel.Size = New Size(rightSectionWidth, 78)
            WaitPanel.Location = New Point(rightSectionLeft, OptionGroupBox.Bottom + 52)
        End If

        If Not basicResetButton Is Nothing Then
            ' The reset button follows whichever wait container exists, 14 px below it.
            Dim resetButtonTop = If(Not waitGroupBox Is Nothing, waitGroupBox.Bottom, WaitPanel.Bottom) + 14
            basicResetButton.Location = New Point(rightSectionLeft, resetButtonTop)
            basicResetButton.Width = rightSectionWidth
            basicResetButton.Height = 42
        End If

        If Not startDateInputPanel Is Nothing Then
            layoutDateInputPanel(startDateInputPanel, startDateTextBox, startDateCalendarButton)
        End If
        If Not endDateInputPanel Is Nothing Then
            layoutDateInputPanel(endDateInputPanel, endDateTextBox, endDateCalendarButton)
        End If

    End Sub

    Private Sub layoutPeriodQuickButtons()

        ' Row spacing is 35 px (30 px button plus 5 px gap), starting at y = 24 inside
        ' PeriodGroupBox.
        If PeriodGroupBox Is Nothing Then Exit Sub

        ' The content width is floored at 300, so each grid button is at least (300 - 12) \ 3 = 96
        ' wide. With a client width of 560: contentWidth = 544, each button is 177 wide, and the
        ' columns start at x = 6, 189 and 372.
        Dim contentWidth = Math.Max(300, PeriodGroupBox.ClientSize.Width - 16)
        Dim gap = 6
        Dim innerButtonWidth = Math.Max(84, (contentWidth - gap * 2) \ 3)
        Dim column0Left = 6
        Dim column1Left = column0Left + innerButtonWidth + gap
        Dim column2Left = column1Left + innerButtonWidth + gap
        Dim buttonHeight = 30
        Dim rowGap = 5
        Dim currentTop = 24

        layoutPeriodQuickRow(column0Left, column1Left, column2Left, currentTop, innerButtonWidth, buttonHeight, todayButton, tomorrowButton, thisWeekButton)
        currentTop += buttonHeight + rowGap
        layoutPeriodQuickRow(column0Left, column1Left, column2Left, currentTop, innerButtonWidth, buttonHeight, nextWeekButton, thisMonthButton, nextMonthButton)
        currentTop += buttonHeight + rowGap
        layoutPeriodQuickRow(column0Left, column1Left, column2Left, currentTop, innerButtonWidth, buttonHeight, thisYearButton, thisNendoButton, week1Button)
        currentTop += buttonHeight + rowGap
        layoutPeriodQuickRow(column0Left, column1Left, column2Left, currentTop, innerButtonWidth, buttonHeight, week2Button, month1Button, Year1Button)
        ' The extra 5 px separates the grid from the shortcut buttons. In the example above, the
        ' grid rows start at y = 24, 59, 94 and 129, and the shortcut buttons at 169, 204 and 239,
        ' so kikan3Button's bottom is 269.
        currentTop += buttonHeight + rowGap + 5

        ' The shortcut buttons span the full content width, unlike the three-column grid above
        ' them.
        Dim shortcutButtonWidth = contentWidth
        Dim shortcutButtons = {kikan1Button, kikan2Button, kikan3Button}
        For Each shortcutButton In shortcutButtons
            shortcutButton.Location = New Point(column0Left, currentTop)
            shortcutButton.Size = New Size(shortcutButtonWidth, buttonHeight)
            currentTop += buttonHeight + rowGap
        Next

    End Sub

    ''' <summary>
    ''' All three buttons share one top edge and one size. Only their left edges differ, which is
    ''' what keeps the grid rows aligned.
    ''' </summary>
    Private Sub layoutPeriodQuickRow(ByVal x0 As Integer, ByVal x1 As Integer, ByVal x2 As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal firstButton As Button, ByVal secondButton As Button, ByVal thirdButton As Button)
        firstButton.Location = New Point(x0, y)
        secondButton.Location = New Point(x1, y)
        thirdButton.Location = New Point(x2, y)
        firstButton.Size = New Size(width, height)
        secondButton.Size = New Size(width, height)
        thirdButton.Size = New Size(width, height)
    End Sub

    Private Sub basicResetButton_Click(sender As Object, e As EventArgs)

        ' The flag is raised only around the period changes. Clearing it in Finally means it
        ' cannot stay set if one of the assignments throws.
        suppressPeriodInputEvent = True
        Try
            StartDatePicker.Value = Date.Today
            EndDatePicker.Value = Date.Today
            UnlimitedPeriodCheckBox.Checked = True
            StartDatePicker.Enabled = False
            EndDatePicker.Enabled = False
            kikanStr = ""
        Finally
            suppressPeriodInputEvent = False
        End Try

        ' The option and wait resets run after the flag is cleared, so their change events fire
        ' normally.
        opRadioButton0.Checked = True
        optionStr = ""

        ' 5 must lie within WaitTrackBar's Minimum..Maximum, or the setter throws
        ' ArgumentOutOfRangeException.
        WaitTrackBar.Value = 5
        DefaultWaitCheckBox.Checked = True
        ' The refresh calls run last so they see the reset values.
        updateDateCalendarButtonState()

        updateWaitControls()
        makeSendFilePath()

    End Sub

    Private Sub applyMainVisualDesign()
        ' The marker strings are set before UiTheme.ApplyForm runs over the form. waitGroupBox is
        ' optional, so it gets the marker only when it exists.
        DisplayPeriodGroupBox.AccessibleDescription = "MainDarkSection"
        PeriodGroupBox.AccessibleDescription = "MainDarkSection"
        OptionGroupBox.AccessibleDescription = "MainDarkSection"
        AreaGroupBox.AccessibleDescription = "MainDarkSection"
        If Not waitGroupBox Is Nothing Then waitGroupBox.AccessibleDescription = "MainDarkSection"

        UiTheme.ApplyForm(Me)
        UiTheme.ApplyMenuStrip(appMenuStrip)
        ' The root chrome is re-laid-out only when both the menu strip and the main content panel
        ' exist.
        If Not appMenuStrip Is Nothing AndAlso Not mainContentPanel Is Nothing Then
            layoutRootChrome()
        End If

        Me.BackColor = UiTheme.AppBackgroundColor
        SplitContainer1.BackColor = UiTheme.AppBackgroundColor
        SplitContainer1.BorderStyle = BorderStyle.None
        SplitContainer1.SplitterWidth = 1
        SplitContainer1.IsSplitterFixed = True
        SplitContainer1.Panel1.BackColor = UiTheme.AppBackgroundColor
        SplitContainer1.Panel2.BackColor = UiTheme.AppBackgroundColor
        SplitContainer1.Panel2.Padding = New Padding(0)
        ContPanel.BackColor = UiTheme.AppBackgroundColor
        If Not mainContentPanel Is Nothing Then mainContentPanel.BackColor = UiTheme.AppBackgroundColor
        If Not areaGroupMarginPanel Is Nothing Then areaGroupMarginPanel.BackColor = UiTheme.AppBackgroundColor
        DisplayPeriodGroupBox.BackColor = UiTheme.AppBackgroundColor
        PeriodGroupBox.BackColor = UiTheme.AppBackgroundColor
        AreaGroupBox.BackColor = UiTheme.AppBackgroundColor
        OptionGroupBox.BackColor = UiTheme.AppBackgroundColor
        SourceFilePanel.BackColor = UiTheme.AppBackgroundColor
        SendFilePanel.BackColor = UiTheme.AppBackgroundColor
        PreviewNavPanel.BackColor = UiTheme.AppBackgroundColor
        ExcelScalePanel.BackColor = UiTheme.AppBackgroundColor
        WaitPanel.BackColor = UiTheme.AppBackgroundColor
        If Not quickSettingsPanel Is Nothing Then quickSettingsPanel.BackColor = UiTheme.AppBackgroundColor
        If Not waitGroupBox Is Nothing Then waitGroupBox.BackColor = UiTheme.AppBackgroundColor
        If Not previewFramePanel Is Nothing Then previewFramePanel.BackColor = UiTheme.SectionBorderColor
        monitorPictureBox.BackColor = UiTheme.PreviewBackgroundColor
        ' SizeMode Normal leaves scaling to the Paint handler, which draws the image fitted and
        ' centred itself.
        monitorPictureBox.BorderStyle = BorderStyle.None
        monitorPictureBox.SizeMode = PictureBoxSizeMode.Normal

        SourceLabel.Font = UiTheme.SectionFont
        SendFileLabel.Font = UiTheme.SectionFont
        WaitLabel.Font = UiTheme.SectionFont
        previewPageLabel.Font = UiTheme.StrongFont
        previewPageLabel.ForeColor = UiTheme.PrimaryColor
        PeriodInputHelpLabel.ForeColor = UiTheme.MutedTextColor
        sendFileTypeLabel.ForeColor = UiTheme.MutedTextColor
        sendFileTypeLabel.Visible = False
        StartDateLabel.ForeColor = UiTheme.TextColor
        EndDateLabel.ForeColor = UiTheme.TextColor
        UnlimitedPeriodCheckBox.ForeColor = UiTheme.TextColor
        DefaultWaitCheckBox.ForeColor = UiTheme.TextColor
        SourceLabel.ForeColor = UiTheme.TextColor
        SendFileLabel.ForeColor = UiTheme.TextColor
        WaitLabel.ForeColor = UiTheme.TextColor
        previewPageLabel.ForeColor = UiTheme.PrimaryColor
        ' opRadioButton5 is not placed by layoutQuickSettingsPanel. Nothing entries in the array
        ' are skipped rather than throwing.
        Dim optionRadioButtons = {opRadioButton0, opRadioButton1, opRadioButton2, opRadioButton3, opRadioButton4, opRadioButton5}
        For Each optionRadio In optionRadioButtons
            If optionRadio Is Nothing Then Continue For
            optionRadio.ForeColor = UiTheme.TextColor
            ' This copies the group box colour assigned a few lines above, so it must run after
            ' that assignment.
            optionRadio.BackColor = OptionGroupBox.BackColor
            optionRadio.UseVisualStyleBackColor = False
        Next

        ' The explicit colours are assigned after StyleButton, so they take precedence over
        ' whatever that call sets on refButton.
        UiTheme.StyleButton(refButton)
        refButton.BackColor = UiTheme.SurfaceSubtleColor
        refButton.ForeColor = UiTheme.TextColor
        refButton.FlatAppearance.BorderColor = UiTheme.BorderColor
        UiTheme.StyleSoftPrimaryButton(ExcelPrintSettingsButton)
        UiTheme.StyleSoftPrimaryButton(prevPageButton)
        UiTheme.StyleSoftPrimaryButton(nextPageButton)
        UiTheme.StyleDangerButton(deletePageButton)
        If Not basicResetButton Is Nothing Then
            UiTheme.StyleButton(basicResetButton)
        End If

        Dim quickButtons = {
            todayButton, tomorrowButton, thisWeekButton, nextWeekButton, thisMonthButton, nextMonthButton,
            thisYearButton, thisNendoButton, week1Button, week2Button, month1Button, Year1Button}
        For Each quickButton In quickButtons
            UiTheme.StyleSoftPrimaryButton(quickButton)
        Next

        Dim shortcutButtons = {kikan1Button, kikan2Button, kikan3Button}
        ' The shortcut buttons get the plain style and left-aligned text, unlike the soft-primary
        ' grid buttons.
        For Each shortcutButton In shortcutButtons
            UiTheme.StyleButton(shortcutButton)
            shortcutButton.TextAlign = ContentAlignment.MiddleLeft
        Next

        ' The history buttons, tiles and calendar state are refreshed after styling. Invalidate
        ' forces the preview to repaint with the new colours.
        updatePeriodHistoryButtons()
        layoutSendButton()
        updateDateCalendarButtonState()
        monitorPictureBox.Invalidate()
    End Sub

    ''' <summary>
    ''' Scales imageSize by the smaller of the two axis ratios, so the image fits entirely while
    ''' keeping its aspect ratio, then centres it. Example: a 400x300 area and an 800x400 image give
    ''' ratios 0.5 and 0.75, so ratio = 0.5. The result is 400x200, offset 0 horizontally and (300 -
    ''' 200) \ 2 = 50 vertically. Empty sizes return Rectangle.Empty. Images smaller than the area
    ''' are scaled up.
    ''' </summary>
    Private Function GetCenteredFitRectangle(ByVal availableRect As Rectangle, ByVal imageSize As Size) As Rectangle
        If imageSize.Width <= 0 OrElse imageSize.Height <= 0 Then Return Rectangle.Empty
        If availableRect.Width <= 0 OrElse availableRect.Height <= 0 Then Return Rectangle.Empty

        Dim widthRatio = availableRect.Width / imageSize.Width
        Dim heightRatio = availableRect.Height / imageSize.Height
        Dim ratio = Math.Min(widthRatio, heightRatio)

        ' CInt rounds to the nearest integer, and the floor of 1 keeps extremely thin images
        ' drawable.
        Dim drawWidth = Math.Max(1, CInt(imageSize.Width * ratio))
        Dim drawHeight = Math.Max(1, CInt(imageSize.Height * ratio))
        Dim drawLeft = availableRect.Left + Math.Max(0, (availableRect.Width - drawWidth) \ 2)
        Dim drawTop = availableRect.Top + Math.Max(0, (availableRect.Height - drawHeight) \ 2)

        Return New Rectangle(drawLeft, drawTop, drawWidth, drawHeight)
    End Function

    Private Sub monitorPictureBox_Paint(sender As Object, e As PaintEventArgs) Handles monitorPictureBox.Paint

        ' PictureBox paints its own image before raising Paint. Clearing here wipes that copy, so
        ' only the fitted image drawn below remains.
        e.Graphics.Clear(UiTheme.PreviewBackgroundColor)

        ' With no image, four centred text blocks are stacked around the vertical middle, inside a
        ' 20 px inset, as a drop hint.
        If monitorPictureBox.Image Is Nothing Then
            Dim placeholderRect = monitorPictureBox.ClientRectangle
            placeholderRect.Inflate(-20, -20)
            Dim centerY = placeholderRect.Top + placeholderRect.Height \ 2
            Dim iconRect = New Rectangle(placeholderRect.Left, centerY - 88, placeholderRect.Width, 34)
            Dim titleRect = New Rectangle(placeholderRect.Left, centerY - 47, placeholderRect.Width, 28)
            Dim formatRect = New Rectangle(placeholderRect.Left, centerY - 10, placeholderRect.Width, 50)
            Dim noteRect = New Rectangle(placeholderRect.Left + 8, centerY + 50, Math.Max(1, placeholderRect.Width - 16), 54)
            TextRenderer.DrawText(e.Graphics, "ファイルをここへドロップ", UiTheme.PreviewTitleFont, iconRect, UiTheme.PrimaryColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
            TextRenderer.DrawText(e.Graphics, "PDF / PowerPoint / Excel / 画像", UiTheme.SectionFont, titleRect, UiTheme.TextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
            TextRenderer.DrawText(e.Graphics, ".pdf  .pptx  .ppt  .xlsx  .xlsm  .xls  .xlsb" & vbCrLf & ".jpg  .png  .bmp  .gif", UiTheme.PreviewSubFont, formatRect, UiTheme.MutedTextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            TextRenderer.DrawText(e.Graphics, "※ Excelは、印刷範囲が設定された表示シートをプレビュー・登録します。", UiTheme.PreviewSubFont, noteRect, UiTheme.MutedTextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            Exit Sub
        End If

        ' An 8 px inset keeps the image off the control edges. An empty fit rectangle means there
        ' is no room left, so nothing is drawn.
        Dim drawRect = monitorPictureBox.ClientRectangle
        drawRect.Inflate(-8, -8)
        Dim imageRect = GetCenteredFitRectangle(drawRect, monitorPictureBox.Image.Size)
        If imageRect = Rectangle.Empty Then Exit Sub

        ' The high-quality modes take effect because they are set before DrawImage and apply to
        ' the scaling it performs.
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        e.Graphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        e.Graphics.DrawImage(monitorPictureBox.Image, imageRect)

    End Sub

    ''' <summary>
    ''' layoutSendButton recomputes the column count from AreaGroupBox's width, so the tiles are
    ''' rebuilt on each resize.
    ''' </summary>
    Private Sub AreaGroupBox_Resize(sender As Object, e As EventArgs) Handles AreaGroupBox.Resize
        layoutSendButton()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' 0xA3 is the Windows message for a left double-click in the non-clickable frame, such as
        ' the title bar.
        Const WM_NCLBUTTONDBLCLK As Integer = &HA3
        ' With Shift held, the help window opens and the message is not passed on, so the default
        ' title-bar double-click action does not run. All other messages go to the base class.
        If m.Msg = WM_NCLBUTTONDBLCLK AndAlso (ModifierKeys And Keys.Shift) = Keys.Shift Then
            showHelpWindow()
            Return
        End If

        MyBase.WndProc(m)
    End Sub

    Private Sub LoadAreaConfig()
        ' Clearing first means a missing file leaves areaConfigs empty, and layoutSendButton then
        ' shows no tiles.
        areaConfigs.Clear()

        If Not File.Exists(AreaConfigPath) Then
            MessageBox.Show("areaConfig.dat が見つかりません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Each line is read as Shift_JIS text of the form name,folder. Lines without a comma
        ' are skipped. The first comma ends the name, so a folder path may contain commas.
        ' Duplicate names are kept.
        Dim lines = File.ReadAllLines(AreaConfigPath, Encoding.GetEncoding("Shift_JIS"))
        For Each line In lines
            Dim parts = line.Split(New Char() {","c}, 2)
            If parts.Length < 2 Then Continue For
            Dim name = parts(0).Trim()
            Dim folder = parts(1).Trim()
            ' The tuple order is (name, folder). layoutSendButton reads Item1 as the tile title
            ' and Item2 as the folder.
            areaConfigs.Add(Tuple.Create(name, folder))
        Next
    End Sub

    Private Sub layoutSendButton()
        ' Rebuilt from scratch on every AreaGroupBox resize, so the tiles follow the current
        ' width and area list. The old tiles are disposed, which releases their window handles.
        For Each oldControl As Control In AreaGroupBox.Controls.Cast(Of Control)().ToArray()
            ' The ToArray copy is needed because disposing a child removes it from
            ' AreaGroupBox.Controls, which would break a live enumeration.
            oldControl.Dispose()
        Next
        AreaGroupBox.Controls.Clear()

        ' With no entries, the group box is left empty and no scroll panel is created.
        If areaConfigs Is Nothing OrElse areaConfigs.Count = 0 Then Exit Sub

        Dim scrollPanel As New Panel()
        scrollPanel.Dock = DockStyle.Fill
        scrollPanel.AutoScroll = True
        scrollPanel.Padding = New Padding(8)
        scrollPanel.BackColor = UiTheme.AppBackgroundColor
        AreaGroupBox.Controls.Add(scrollPanel)

        Dim tileMargin As Integer = 14
        Dim contentWidth As Integer = Math.Max(1, AreaGroupBox.ClientSize.Width - 12)
        Dim totalItems As Integer = areaConfigs.Count
        Dim columns As Integer
        ' Two columns are used only from 640 px of content width, and a single entry always gets
        ' one column. Example: a client width of 700 gives contentWidth 688 and two columns. Each
        ' tile is then (688 - 14 * 3) \ 2 = 323 wide. With 5 entries, rows = Ceiling(2.5) = 3.
        If contentWidth >= 640 Then
            columns = 2
        Else
            columns = 1
        End If

        If totalItems = 1 Then columns = 1

        Dim rows As Integer = CInt(Math.Ceiling(totalItems / columns))

        Dim tileWidth As Integer = Math.Max(260, (contentWidth - tileMargin * (columns + 1)) \ columns)
        Dim tileHeight As Integer = 88

        For i = 0 To totalItems - 1
            ' Items fill rows left to right. With two columns, item 4 is row 2, col 0, placed at
            ' left 14 and top 14 + 2 * 102 = 218.
            Dim row As Integer = i \ columns
            Dim col As Integer = i Mod columns

            Dim tileLeft As Integer = tileMargin + col * (tileWidth + tileMargin)
            Dim tileTop As Integer = tileMargin + row * (tileHeight + tileMargin)

            Dim folder As String = areaConfigs(i).Item2

            Dim tile As New Panel()
            tile.BorderStyle = BorderStyle.FixedSingle
            tile.BackColor = UiTheme.AppBackgroundColor
            tile.Location = New Point(tileLeft, tileTop)
            tile.Size = New Size(tileWidth, tileHeight)
            ' The tile's Tag holds the folder string. Each button gets its own Tag below.
            tile.Tag = folder

            Dim tileLabel As New Label()
            tileLabel.Text = areaConfigs(i).Item1
            tileLabel.Dock = DockStyle.Top
            tileLabel.Height = 30
            tileLabel.Padding = New Padding(10, 0, 6, 0)
            tileLabel.TextAlign = ContentAlignment.MiddleLeft
            tileLabel.Font = UiTheme.StrongFont
            tileLabel.ForeColor = UiTheme.PrimaryColor
            tileLabel.BackColor = UiTheme.PrimarySoftColor
            tileLabel.AutoEllipsis = True
            ToolTip1.SetToolTip(tileLabel, folder)

            Dim actionPanel As New TableLayoutPanel()
            actionPanel.Dock = DockStyle.Fill
            actionPanel.ColumnCount = 3
            actionPanel.RowCount = 1
            actionPanel.Padding = New Padding(6)
            actionPanel.BackColor = UiTheme.AppBackgroundColor
            ' The three percentages add up to 100, giving the buttons equal thirds of the tile
            ' width.
            actionPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333!))
            actionPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3333!))
            actionPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.3334!))
            actionPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))

            Dim previewButton As New Button()
            previewButton.Text = "プレビュー"
            ' previewAreaImages_Click casts this Tag back to Tuple(Of String, String). A different
            ' Tag type makes that handler exit silently.
            previewButton.Tag = Tuple.Create(areaConfigs(i).Item1, folder)
            previewButton.Dock = DockStyle.Fill
            previewButton.Margin = New Padding(4, 5, 4, 5)
            ToolTip1.SetToolTip(previewButton, "登録済み画像を一覧表示し、個別削除できます。")
            AddHandler previewButton.Click, AddressOf previewAreaImages_Click

            Dim sendButton As New Button()
            sendButton.Text = "新規登録"
            ' Both register buttons carry an AreaRegisterTag for the same folder, with True here
            ' and False on the append button. Both buttons share the same mouse handlers and use
            ' MouseDown rather than Click.
            sendButton.Tag = New AreaRegisterTag(folder, True)
            sendButton.Dock = DockStyle.Fill
            sendButton.Margin = New Padding(4, 5, 4, 5)
            ToolTip1.SetToolTip(sendButton, "エリア内の画像を全削除（wait.datは残す）してから登録します。")
            AddHandler sendButton.MouseHover, AddressOf sendButton_MouseHover
            AddHandler sendButton.MouseMove, AddressOf sendButton_MouseMove
            AddHandler sendButton.MouseLeave, AddressOf sendButton_MouseLeave
            AddHandler sendButton.MouseDown, AddressOf sendButton_MouseDown

            Dim appendButton As New Button()
            appendButton.Text = "追加登録"
            appendButton.Tag = New AreaRegisterTag(folder, False)
            appendButton.Dock = DockStyle.Fill
            appendButton.Margin = New Padding(4, 5, 4, 5)
            ToolTip1.SetToolTip(appendButton, "既存データを残したまま追加登録します。")
            AddHandler appendButton.MouseHover, AddressOf sendButton_MouseHover
            AddHandler appendButton.MouseMove, AddressOf sendButton_MouseMove
            AddHandler appendButton.MouseLeave, AddressOf sendButton_MouseLeave
            AddHandler appendButton.MouseDown, AddressOf sendButton_MouseDown

            UiTheme.StyleSoftPrimaryButton(previewButton)
            UiTheme.StylePrimaryButton(sendButton)
            UiTheme.StyleAccentButton(appendButton)

            actionPanel.Controls.Add(previewButton, 0, 0)
            actionPanel.Controls.Add(sendButton, 1, 0)
            actionPanel.Controls.Add(appendButton, 2, 0)

            ' The Fill panel is added before the Top label. Docking then gives the label its 30 px
            ' strip first, and the action panel fills the remaining 58 px.
            tile.Controls.Add(actionPanel)
            tile.Controls.Add(tileLabel)
            scrollPanel.Controls.Add(tile)
        Next

        ' Only a minimum height is set. For the 3-row example it is 3 * 102 + 14 = 320, enough to
        ' scroll to the last row's bottom margin.
        scrollPanel.AutoScrollMinSize = New Size(0, rows * (tileHeight + tileMargin) + tileMargin)
        scrollPanel.PerformLayout()
        AreaGroupBox.PerformLayout()
        UiTheme.ApplyScrollableTheme(scrollPanel)

        ' BeginInvoke throws if no window handle exists, hence the check. The queued pass runs one
        ' more layout after pending messages, once docking and scrollbars have settled.
        If Not scrollPanel.IsDisposed AndAlso scrollPanel.IsHandleCreated Then
            scrollPanel.BeginInvoke(New MethodInvoker(Sub() scrollPanel.PerformLayout()))
        End If
    End Sub


    Private Sub previewAreaImages_Click(sender As Object, e As EventArgs)
        Try
            ' Any other sender or Tag type makes the handler exit without showing anything.
            Dim button = TryCast(sender, Button)
            If button Is Nothing Then Exit Sub

            Dim tileTag = TryCast(button.Tag, Tuple(Of String, String))
            If tileTag Is Nothing Then Exit Sub

            ' Using disposes the modal form after it closes. Errors during construction or display
            ' are shown in a message box instead of propagating.
            Using previewForm As New AreaPreviewForm(tileTag.Item1, tileTag.Item2)
                previewForm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("プレビューを表示できませんでした。" & vbCrLf & ex.Message, "表示先エリア", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub openAreaFolder_Click(sender As Object, e As EventArgs)
        Try
            Dim button = TryCast(sender, Button)
            If button Is Nothing OrElse button.Tag Is Nothing Then Exit Sub

            ' CStr expects the Tag to hold a folder string. An empty string is ignored.
            Dim folder As String = CStr(button.Tag)
            If folder = "" Then Exit Sub

            ' A missing folder is reported and nothing is opened. Errors from opening Explorer are
            ' caught and reported as a warning.
            If Not Directory.Exists(folder) Then
                MessageBox.Show("フォルダーが見つかりません。" & vbCrLf & folder, "表示先エリア", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                Return
            End If

            ExplorerHelper.OpenOrActivateExplorer(folder)
        Catch ex As Exception
            MessageBox.Show("フォルダーを開けませんでした。" & vbCrLf & ex.Message, "表示先エリア", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub OptionGroupBox_MouseDown(sender As Object, e As MouseEventArgs) Handles OptionGroupBox.MouseDown
        ' Shift plus right-click opens the option dialog, but only within the top 24 px of the
        ' box, the strip holding its caption.
        If e.Button = MouseButtons.Right AndAlso (ModifierKeys And Keys.Shift) = Keys.Shift Then
            Dim titleLabelBottom As Integer = 24
            If e.Y < titleLabelBottom Then
                showOptionConfigDialog()
            End If
        End If
    End Sub

End Class
