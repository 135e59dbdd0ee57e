' Startup and layout code for the main form. Load builds the menu bar, the left quick-settings
' pane and the preview column by moving designer controls into new panels. It then restores the
' saved window geometry, splitter position and wait value, and stores a date-range string in the
' Tag of each period button. Shown waits for the first idle pass and starts a fade-in driven by a
' timer and a stopwatch, which ends at full opacity with SignalStartupFadeCompleted. After that,
' resize handlers keep re-running the manual layout routines, which depend on the z-order of
' docked controls.
Partial Public Class Form1
    Inherits Form

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.Text = "iCV_BoardAssist"
        Me.MaximizeBox = True

        ' The menu must be built first. layoutRootChrome returns early until appMenuStrip and
        ' mainContentPanel exist, and the quick-settings layout that follows expects
        ' SplitContainer1 to already sit inside mainContentPanel.
        Call initializeMainMenu()
        Call initializeQuickSettingsLayout()
        Call initializeSourceFileLayout()

        ' Holding Shift while the form loads skips the restore step, so the form keeps its
        ' designer size and start position instead of the saved values.
        If ((Control.ModifierKeys And Keys.Shift) = Keys.Shift) Then
        Else
            ' フォームのサイズと位置を復元
            Me.Width = My.Settings.FormWidth
            Me.Height = My.Settings.FormHeight
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(My.Settings.FormLocationX, My.Settings.FormLocationY)
        End If

        ' This runs again after the size restore so the 30 px menu strip and the content panel
        ' match the new client size before the splitter is measured.
        Call layoutRootChrome()

        ' A saved distance that no longer fits beside Panel2 falls back to 270.
        Dim splitterDistance As Integer = My.Settings.SplitterDistance
        If splitterDistance > SplitContainer1.Width - SplitContainer1.Panel2MinSize Then
            splitterDistance = 270
        End If

        ' initializeQuickSettingsLayout has already set Panel1MinSize to 450. The 270 fallback,
        ' and any smaller saved value, therefore ends up as 450.
        SplitContainer1.SplitterDistance = Math.Max(SplitContainer1.Panel1MinSize, splitterDistance)

        Call loadPeriodHistory()

        'ウェイト関連
        If My.Settings.wait <= 0 Then
            WaitTrackBar.Value = 5
            DefaultWaitCheckBox.Checked = True
        Else
            WaitTrackBar.Value = Math.Max(5, Math.Min(60, My.Settings.wait))
            DefaultWaitCheckBox.Checked = False
        End If
        Call updateWaitControls()
        'ドラッグを許可する
        monitorPictureBox.AllowDrop = True
        'オプションの初期化
        optionStr = ""

        '========================================
        '  日付ボタンセット関連
        '========================================
        Dim today As Date = DateTime.Now


        ' Each period button's Tag holds "start-end" as two "yyyy/MM/dd" dates. In a .NET custom
        ' format the "/" is the current culture's date separator.
        todayButton.Tag = today.ToString("yyyy/MM/dd") & "-" &
                                     today.ToString("yyyy/MM/dd")

        Dim tomorrow As Date = DateTime.Now.AddDays(1)
        tomorrowButton.Tag = tomorrow.ToString("yyyy/MM/dd") & "-" &
                                     tomorrow.ToString("yyyy/MM/dd")

        ' DayOfWeek counts from Sunday = 0. On a Sunday, (7 - 0) Mod 7 = 0, so this week ends
        ' today. On a Wednesday (3) the result is 4 days ahead, and nextSunday is always seven
        ' days after that.
        Dim daysUntilSunday As Integer = (7 - today.DayOfWeek) Mod 7
        Dim sunday As Date = today.AddDays(daysUntilSunday)
        Dim nextSunday As Date = sunday.AddDays(7)
        thisWeekButton.Tag = today.ToString("yyyy/MM/dd") & "-" &
                                     sunday.ToString("yyyy/MM/dd")

        nextWeekButton.Tag = today.ToString("yyyy/MM/dd") & "-" &
                                     nextSunday.ToString("yyyy/MM/dd")

        ' monthFirstDate is used only to step into the next month. Adding a month to the 1st
        ' avoids end-of-month clamping: from January 31 the next month starts February 1 and ends
        ' February 28 or 29.
        Dim monthFirstDate = New Date(today.Year, today.Month, 1)
        Dim monthLastDate = New Date(today.Year, today.Month, Date.DaysInMonth(today.Year, today.Month))

        Dim nextMonthFirstDate = monthFirstDate.AddMonths(1)
        Dim nextMonthLastDate = New Date(nextMonthFirstDate.Year, nextMonthFirstDate.Month, Date.DaysInMonth(nextMonthFirstDate.Year, nextMonthFirstDate.Month))


        thisMonthButton.Tag = today.ToString("yyyy/MM/dd") & "-" &
                      monthLastDate.ToString("yyyy/MM/dd")

        nextMonthButton.Tag = today.ToString("yyyy/MM/dd") & "-" &
              nextMonthLastDate.ToString("yyyy/MM/dd")

        Dim yr As Integer = today.Year
        Dim thisYearLastDay = New Date(yr, 12, 31)

        thisYearButton.Tag = today.ToString("yyyy/MM/dd") & "-" &
                                            thisYearLastDay.ToString("yyyy/MM/dd")

        ' This period always ends on March 31. From January to March that is March 31 of the
        ' current year; from April onward it is March 31 of the next year. For example, February
        ' gives this year and May gives next year.
        Dim thisNendoLastDay As Date
        If today.Month < 4 Then
            thisNendoLastDay = New Date(yr, 3, 31)
        Else
            thisNendoLastDay = New Date(yr + 1, 3, 31)
        End If

        thisNendoButton.Tag = today.ToString("yyyy/MM/dd") & "-" &
                                             thisNendoLastDay.ToString("yyyy/MM/dd")
        Call initializePeriodInputs()
        Call initializeCustomDateCalendar()

        '直でセットするボタン関連
        week1Button.Tag = today.ToString("yyyy/MM/dd") & "-" & today.AddDays(7).ToString("yyyy/MM/dd")
        week2Button.Tag = today.ToString("yyyy/MM/dd") & "-" & today.AddDays(14).ToString("yyyy/MM/dd")
        month1Button.Tag = today.ToString("yyyy/MM/dd") & "-" & today.AddMonths(1).ToString("yyyy/MM/dd")
        Year1Button.Tag = today.ToString("yyyy/MM/dd") & "-" & today.AddYears(1).ToString("yyyy/MM/dd")

        Call LoadAreaConfig()   'エリア情報をチェックする関数（次回からの起動以降も対応している）

        Call LoadOptionConfig() 'オプション情報をチェックする関数（次回からの起動以降も対応している）
        Call LoadTypeConfig()
        ' The send buttons are laid out after the area configuration is loaded, in the same order
        ' showAreaConfigDialog uses after its dialog closes.
        Call layoutSendButton()
        Call initializeExcelScaleModeComboBox()
        Call loadExcelPrintConfig()
        Call updateExcelScalePanelVisibility()
        ' The navigation state is applied after the visual design, so inactive page buttons do not
        ' keep the design's active styles.
        Call applyMainVisualDesign()
        Call updatePreviewNavigation()
        Call layoutResponsiveMainForm()
        Call refreshSourceTextBoxLayout()
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' These refresh again here because the window now has its final on-screen size. The fade
        ' is put off to the first idle pass so the form has painted before opacity starts to
        ' change.
        Call updateDateCalendarButtonState()
        Call refreshSourceTextBoxLayout()
        ' The pending flag tells StopMainFadeIn that the idle handler is still attached and must
        ' be detached if the fade is cancelled before idle fires.
        mainFadePending = True
        AddHandler Application.Idle, AddressOf MainFade_ApplicationIdle
    End Sub

    Private Sub MainFade_ApplicationIdle(sender As Object, e As EventArgs)
        ' The handler detaches itself first, so it runs only once even though Application.Idle
        ' fires repeatedly.
        RemoveHandler Application.Idle, AddressOf MainFade_ApplicationIdle
        mainFadePending = False
        If Me.IsDisposed OrElse Me.Disposing OrElse Not Me.Visible Then
            Return
        End If

        ' A synchronous layout and repaint, followed by DwmFlush to wait for the desktop
        ' compositor, lets the first fade frame show finished content. A missing DWM entry point
        ' is ignored, and any other failure here is swallowed so the fade still starts.
        Try
            Me.PerformLayout()
            Me.Refresh()
            Try
                DwmFlush()
            Catch ex As DllNotFoundException
            Catch ex As EntryPointNotFoundException
            End Try
        Catch
        End Try

        Try
            ' BeginInvoke queues the fade start behind the current message. If queuing throws, the
            ' form jumps straight to full opacity and still reports the fade as complete.
            Me.BeginInvoke(New MethodInvoker(AddressOf StartMainFadeIn))
        Catch
            If Not Me.IsDisposed Then
                Me.Opacity = 1.0
                Call SignalStartupFadeCompleted()
            End If
        End Try
    End Sub

    Private Sub StartMainFadeIn()
        ' An existing mainFadeTimer means a fade is already running, and this guard stops a second
        ' timer from being created.
        If Me.IsDisposed OrElse Me.Disposing OrElse mainFadeTimer IsNot Nothing Then
            Return
        End If

        Try
            mainFadeWatch = Stopwatch.StartNew()
            ' A 16 ms interval gives roughly 60 Tick events per second. Tick is the WinForms timer
            ' event and runs on the UI thread, so setting Opacity inside it needs no marshalling.
            mainFadeTimer = New Timer()
            mainFadeTimer.Interval = 16
            AddHandler mainFadeTimer.Tick, AddressOf MainFadeTimer_Tick
            mainFadeTimer.Start()
        Catch
            StopMainFadeIn()
            Me.Opacity = 1.0
            Call SignalStartupFadeCompleted()
        End Try
    End Sub

    Private Sub MainFadeTimer_Tick(sender As Object, e As EventArgs)
        If Me.IsDisposed OrElse Me.Disposing Then
            StopMainFadeIn()
            Return
        End If

        Try
            ' Opacity comes from elapsed time, not from a tick count, so a slow or dropped tick
            ' does not stretch the fade. At half of MainFadeDurationMs the opacity is 0.5, and
            ' Math.Min caps it at 1.0.
            Dim opacityValue As Double = Math.Min(1.0, mainFadeWatch.Elapsed.TotalMilliseconds / MainFadeDurationMs)
            Me.Opacity = opacityValue
            If opacityValue >= 1.0 Then
                StopMainFadeIn()
                Me.Opacity = 1.0
                Call SignalStartupFadeCompleted()
            End If
        Catch
            ' Any error during a step ends the fade at full opacity and still signals completion,
            ' so nothing waiting on that signal is left blocked.
            StopMainFadeIn()
            Me.Opacity = 1.0
            Call SignalStartupFadeCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Each resource is released only if it is still present and then set to Nothing. The method
    ''' can be called repeatedly from the timer, the error paths or the start-up guard.
    ''' </summary>
    Private Sub StopMainFadeIn()
        If mainFadePending Then
            RemoveHandler Application.Idle, AddressOf MainFade_ApplicationIdle
            mainFadePending = False
        End If

        If mainFadeTimer IsNot Nothing Then
            mainFadeTimer.Stop()
            RemoveHandler mainFadeTimer.Tick, AddressOf MainFadeTimer_Tick
            mainFadeTimer.Dispose()
            mainFadeTimer = Nothing
        End If

        If mainFadeWatch IsNot Nothing Then
            mainFadeWatch.Stop()
            mainFadeWatch = Nothing
        End If
    End Sub

    Private Sub Form1_Activated_DateState(sender As Object, e As EventArgs) Handles Me.Activated
        ' Activation can happen before the date input panels exist. Until both are created the
        ' calendar button state is not touched.
        If startDateInputPanel Is Nothing OrElse endDateInputPanel Is Nothing Then
            Return
        End If

        ' The update is queued so it runs after activation processing has finished. The disposal
        ' check covers the form closing before the queued call runs.
        Me.BeginInvoke(New MethodInvoker(Sub()
                                             If Me.IsDisposed Then
                                                 Return
                                             End If
                                             Call updateDateCalendarButtonState()
                                         End Sub))
    End Sub

    Private Sub initializeMainMenu()
        ' A non-null appMenuStrip means the menu and content panel have already been built, so a
        ' second call does nothing.
        If appMenuStrip IsNot Nothing Then
            Return
        End If

        mainContentPanel = New Panel() With {
            .Name = "MainContentPanel",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = UiTheme.AppBackgroundColor
        }
        mainContentPanel.Controls.Add(SplitContainer1)
        mainContentPanel.Controls.Add(ContPanel)
        ContPanel.Dock = DockStyle.Right
        SplitContainer1.Dock = DockStyle.Fill
        ' WinForms docks controls in reverse z-order. ContPanel at index 1 claims the right edge
        ' first, then SplitContainer1 at index 0 fills what is left.
        mainContentPanel.Controls.SetChildIndex(SplitContainer1, 0)
        mainContentPanel.Controls.SetChildIndex(ContPanel, 1)

        ' The strip is not docked. layoutRootChrome positions and sizes it by hand at a fixed 30
        ' px height.
        appMenuStrip = New MenuStrip() With {
            .Name = "MainMenuStrip1",
            .AccessibleDescription = "ManualTopMenu",
            .Dock = DockStyle.None,
            .AutoSize = False,
            .Height = 30,
            .Margin = New Padding(0),
            .Padding = New Padding(8, 3, 0, 3),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }

        Dim settingsMenu As ToolStripMenuItem = New ToolStripMenuItem("設定(&S)")

        Dim areaConfigMenuItem As ToolStripMenuItem = New ToolStripMenuItem("表示先エリア設定(&A)...")
        AddHandler areaConfigMenuItem.Click, Sub(sender As Object, e As EventArgs) showAreaConfigDialog()

        Dim excelPrintConfigMenuItem As ToolStripMenuItem = New ToolStripMenuItem("Excel出力設定(&E)...")
        AddHandler excelPrintConfigMenuItem.Click, Sub(sender As Object, e As EventArgs) showExcelPrintSettingsDialog()

        credentialMenuItem = New ToolStripMenuItem("資格情報設定(&C)...")
        credentialMenuItem.CheckOnClick = False
        AddHandler credentialMenuItem.Click, Sub(sender As Object, e As EventArgs) showCredentialSettingsDialog()

        settingsMenu.DropDownItems.Add(areaConfigMenuItem)
        settingsMenu.DropDownItems.Add(New ToolStripSeparator())
        settingsMenu.DropDownItems.Add(excelPrintConfigMenuItem)
        settingsMenu.DropDownItems.Add(New ToolStripSeparator())
        settingsMenu.DropDownItems.Add(credentialMenuItem)

        Dim menuHelp As ToolStripMenuItem = New ToolStripMenuItem("ヘルプ(&H)")

        Dim helpMenuItem As ToolStripMenuItem = New ToolStripMenuItem("ヘルプを表示(&H)")
        helpMenuItem.ShortcutKeys = Keys.F1
        AddHandler helpMenuItem.Click, Sub(sender As Object, e As EventArgs) showHelpWindow()

        menuHelp.DropDownItems.Add(helpMenuItem)

        Dim versionHistoryMenuItem As ToolStripMenuItem = New ToolStripMenuItem("バージョン履歴(&V)")
        AddHandler versionHistoryMenuItem.Click, Sub(sender As Object, e As EventArgs) showVersionHistoryWindow()

        menuHelp.DropDownItems.Add(New ToolStripSeparator())
        menuHelp.DropDownItems.Add(versionHistoryMenuItem)

        appMenuStrip.Items.Add(settingsMenu)
        appMenuStrip.Items.Add(menuHelp)

        Me.Padding = New Padding(0)
        Me.Controls.Add(mainContentPanel)
        Me.Controls.Add(appMenuStrip)
        ' Registering the strip as the form's MainMenuStrip makes it the menu that receives the
        ' form's menu keyboard handling, such as Alt access keys.
        Me.MainMenuStrip = appMenuStrip
        appMenuStrip.Dock = DockStyle.None
        mainContentPanel.Dock = DockStyle.None
        Me.Controls.SetChildIndex(appMenuStrip, 0)
        Me.Controls.SetChildIndex(mainContentPanel, 1)
        ' Removing the handler before adding it keeps Resize from being subscribed twice.
        ' RemoveHandler on a handler that is not attached is a no-op.
        RemoveHandler Me.Resize, AddressOf Form1_RootLayoutResize
        AddHandler Me.Resize, AddressOf Form1_RootLayoutResize
        Call layoutRootChrome()
    End Sub

    Private Sub Form1_RootLayoutResize(sender As Object, e As EventArgs)
        Call layoutRootChrome()
    End Sub

    Private Sub layoutRootChrome()
        ' This returns until initializeMainMenu has created both controls, which is why the call
        ' at Load time only takes effect after the menu exists.
        If appMenuStrip Is Nothing OrElse mainContentPanel Is Nothing Then
            Return
        End If

        Dim menuHeight As Integer = 30

        appMenuStrip.Dock = DockStyle.None
        appMenuStrip.Location = New Point(0, 0)
        ' Math.Max(1, ...) keeps the sizes positive when the client area collapses. With a
        ' 1000x700 client, the menu is 1000x30 at (0,0) and the content panel is 1000x670 at
        ' (0,30).
        appMenuStrip.Size = New Size(Math.Max(1, Me.ClientSize.Width), menuHeight)

        mainContentPanel.Dock = DockStyle.None
        mainContentPanel.Location = New Point(0, menuHeight)
        mainContentPanel.Size = New Size(Math.Max(1, Me.ClientSize.Width), Math.Max(1, Me.ClientSize.Height - menuHeight))

        Me.Controls.SetChildIndex(appMenuStrip, 0)
        Me.Controls.SetChildIndex(mainContentPanel, 1)

        appMenuStrip.Visible = True
        mainContentPanel.Visible = True

        mainContentPanel.PerformLayout()
        appMenuStrip.Invalidate()
    End Sub

    Private Sub showAreaConfigDialog()
        Using configForm As AreaConfigForm = New AreaConfigForm()
            configForm.ShowDialog(Me)
        End Using

        ' Configuration is reloaded however the dialog closed, and the send buttons are re-laid
        ' out because they depend on the area configuration.
        LoadAreaConfig()
        Call layoutSendButton()
    End Sub

    Private Sub showOptionConfigDialog()
        Using configForm As OptionConfigForm = New OptionConfigForm()
            configForm.ShowDialog(Me)
        End Using

        LoadOptionConfig()
    End Sub

    Private Sub showCredentialSettingsDialog()
        Using credentialForm As CredentialSettingsForm = New CredentialSettingsForm()
            credentialForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub showTypeConfigDialog()
        Using configForm As TypeConfigForm = New TypeConfigForm()
            configForm.ShowDialog(Me)
        End Using

        LoadTypeConfig()
    End Sub

    Private Sub showHelpWindow()

        ' One help window is reused. A closed modeless form is disposed, so a new instance is
        ' created only when none exists or the old one has been closed.
        If help Is Nothing OrElse help.IsDisposed Then
            help = New HelpForm()
        End If

        help.Show()
        help.BringToFront()
        help.Activate()
    End Sub

    Private Sub showVersionHistoryWindow()

        If versionHistoryHelp Is Nothing OrElse versionHistoryHelp.IsDisposed Then
            ' The version history window is a separate HelpForm instance, built with True, and is
            ' kept apart from the plain help window so both can be open together.
            versionHistoryHelp = New HelpForm(True)
        End If

        versionHistoryHelp.Show()
        versionHistoryHelp.BringToFront()
        versionHistoryHelp.Activate()
    End Sub

    Private Sub initializeQuickSettingsLayout()
        ' The panel's existence acts as the run-once guard. The AddHandler calls at the end of
        ' this method depend on it so they are attached only once.
        If quickSettingsPanel IsNot Nothing Then
            Return
        End If

        quickSettingsPanel = New Panel() With {
            .Name = "QuickSettingsPanel",
            .BackColor = UiTheme.AppBackgroundColor,
            .AutoScroll = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        }
        OptionGroupBox.Parent = quickSettingsPanel
        OptionGroupBox.Dock = DockStyle.None

        waitGroupBox = New DarkGroupBox() With {
            .Name = "WaitGroupBox",
            .Text = "表示時間",
            .BackColor = UiTheme.AppBackgroundColor
        }
        quickSettingsPanel.Controls.Add(waitGroupBox)
        ' The designer's WaitPanel is moved into a new group box, and its border is removed
        ' because the group box now draws the frame.
        WaitPanel.Parent = waitGroupBox
        WaitPanel.Dock = DockStyle.None
        WaitPanel.BorderStyle = BorderStyle.None

        basicResetButton = New Button() With {
            .Name = "BasicResetButton",
            .Text = "基本設定に戻す",
            .Size = New Size(132, 40)
        }

        ToolTip1.SetToolTip(basicResetButton, "期間＝無期限、ハイライト＝なし、表示時間＝デフォルト（waitなし）に戻します。")
        AddHandler basicResetButton.Click, AddressOf basicResetButton_Click
        quickSettingsPanel.Controls.Add(basicResetButton)

        SplitContainer1.Panel1.Controls.Add(quickSettingsPanel)
        DisplayPeriodGroupBox.Dock = DockStyle.None
        DisplayPeriodGroupBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        PeriodInputHelpLabel.Visible = False

        SendFilePanel.Parent = SplitContainer1.Panel1
        SendFilePanel.Dock = DockStyle.Top
        SendFilePanel.Height = 44
        SendFilePanel.Padding = New Padding(0)
        SendFilePanel.Margin = New Padding(0)

        SendFileLabel.Text = "送信ファイル名："
        SendFileLabel.Dock = DockStyle.None
        SendFileLabel.AutoSize = True
        SendFileLabel.Location = New Point(12, 14)
        sendFileTextBox.Dock = DockStyle.None
        sendFileTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' SendFileLabel auto-sizes, so its Right edge depends on the rendered label text. The text
        ' box starts 8 px after it.
        sendFileTextBox.Location = New Point(SendFileLabel.Right + 8, 7)
        sendFileTextBox.Height = 30
        Dim paddedTextBox As DarkPaddedTextBox = TryCast(sendFileTextBox, DarkPaddedTextBox)
        If paddedTextBox IsNot Nothing Then
            paddedTextBox.VerticalTextPadding = 4
            paddedTextBox.HorizontalTextPadding = 5
        End If
        RemoveHandler SendFilePanel.Resize, AddressOf SendFilePanel_ResponsiveResize
        AddHandler SendFilePanel.Resize, AddressOf SendFilePanel_ResponsiveResize
        ' Calling the resize handler directly sizes the text box for the panel's current size
        ' before any real Resize event occurs.
        Call SendFilePanel_ResponsiveResize(SendFilePanel, EventArgs.Empty)

        SplitContainer1.Panel1.Controls.SetChildIndex(SendFilePanel, 0)

        If areaGroupMarginPanel Is Nothing Then
            ' The panel's 12 px padding puts a uniform margin around the filled AreaGroupBox
            ' inside Panel2.
            areaGroupMarginPanel = New Panel() With {
                .Name = "AreaGroupMarginPanel",
                .Dock = DockStyle.Fill,
                .Padding = New Padding(12, 12, 12, 12),
                .Margin = New Padding(0),
                .BackColor = UiTheme.AppBackgroundColor
            }
            AreaGroupBox.Parent = areaGroupMarginPanel
            AreaGroupBox.Dock = DockStyle.Fill
            SplitContainer1.Panel2.Controls.Add(areaGroupMarginPanel)
            SplitContainer1.Panel2.Controls.SetChildIndex(areaGroupMarginPanel, 0)
            SplitContainer1.Panel2.PerformLayout()
        End If

        If previewFramePanel Is Nothing Then
            ' A 1 px padding over a border-coloured background leaves a one-pixel frame visible
            ' around the filled picture box.
            previewFramePanel = New Panel() With {
                .Name = "PreviewFramePanel",
                .Dock = DockStyle.Fill,
                .Padding = New Padding(1),
                .Margin = New Padding(0),
                .BackColor = UiTheme.SectionBorderColor
            }
            monitorPictureBox.Parent = previewFramePanel
            monitorPictureBox.Dock = DockStyle.Fill
            monitorPictureBox.Margin = New Padding(0)
            ContPanel.Controls.Add(previewFramePanel)
            ' The fill panel sits at index 0 so it docks last and takes the space left after the
            ' navigation, Excel scale and source panels. Only panels actually parented to
            ' ContPanel are reordered.
            ContPanel.Controls.SetChildIndex(previewFramePanel, 0)
            If PreviewNavPanel.Parent Is ContPanel Then
                ContPanel.Controls.SetChildIndex(PreviewNavPanel, 1)
            End If
            If ExcelScalePanel.Parent Is ContPanel Then
                ContPanel.Controls.SetChildIndex(ExcelScalePanel, 2)
            End If
            If SourceFilePanel.Parent Is ContPanel Then
                ContPanel.Controls.SetChildIndex(SourceFilePanel, 3)
            End If
            ContPanel.PerformLayout()
        End If

        ' Fixing Panel1 keeps the left settings column the same width when the form resizes, and
        ' changes go to Panel2.
        SplitContainer1.FixedPanel = FixedPanel.Panel1
        SplitContainer1.Panel1MinSize = 450
        If SplitContainer1.Height > 500 Then
            SplitContainer1.SplitterDistance = 450
        End If
        AddHandler SplitContainer1.Panel1.Resize, AddressOf quickSettingsPanel_Resize
        AddHandler Me.Resize, AddressOf Form1_ResponsiveResize
        AddHandler ContPanel.Resize, AddressOf ContPanel_ResponsiveResize
        AddHandler PreviewNavPanel.Resize, AddressOf PreviewNavPanel_ResponsiveResize
        Call layoutQuickSettingsPanel()
        Call layoutPreviewArea()
    End Sub

    Private Sub initializeSourceFileLayout()
        ContPanel.Padding = New Padding(0, 0, 3, 0)
        SourceFilePanel.Height = 44
        SourceFilePanel.Padding = New Padding(0)

        SourceLabel.Dock = DockStyle.None
        SourceLabel.AutoSize = True
        SourceLabel.Location = New Point(8, 14)
        SourceTextBox.Dock = DockStyle.None
        SourceTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        SourceTextBox.Location = New Point(SourceLabel.Right + 8, 7)
        SourceTextBox.Height = 30
        SourceTextBox.TextAlign = HorizontalAlignment.Left
        Dim paddedTextBox As DarkPaddedTextBox = TryCast(SourceTextBox, DarkPaddedTextBox)
        If paddedTextBox IsNot Nothing Then
            paddedTextBox.CenterTextVertically = False
            paddedTextBox.VerticalCenterOffset = 0
            paddedTextBox.VerticalTextPadding = 6
            paddedTextBox.HorizontalTextPadding = 5
            paddedTextBox.RefreshTextLayout()
        End If
        refButton.Dock = DockStyle.None
        refButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        refButton.Size = New Size(64, 30)
        ' The reference button keeps an 8 px gap from the right edge and is centred vertically.
        ' With a 600x44 client it lands at (528, 7), and the text box ends 10 px before it but is
        ' never narrower than 80 px.
        refButton.Location = New Point(Math.Max(0, SourceFilePanel.ClientSize.Width - refButton.Width - 8),
                                       Math.Max(0, (SourceFilePanel.ClientSize.Height - refButton.Height) \ 2))
        SourceTextBox.Width = Math.Max(80, refButton.Left - 10 - SourceTextBox.Left)
        RemoveHandler SourceFilePanel.Resize, AddressOf SourceFilePanel_ResponsiveResize
        AddHandler SourceFilePanel.Resize, AddressOf SourceFilePanel_ResponsiveResize
        RemoveHandler SourceTextBox.TextChanged, AddressOf SourceTextBox_TextChanged
        AddHandler SourceTextBox.TextChanged, AddressOf SourceTextBox_TextChanged
        Call refreshSourceTextBoxLayout()
    End Sub

    Private Sub SourceTextBox_TextChanged(sender As Object, e As EventArgs)
        Call refreshSourceTextBoxLayout()
    End Sub

    ''' <summary>
    ''' The padding values are re-applied and the text re-laid out after every text change or panel
    ''' resize. The values match those set in initializeSourceFileLayout, and nothing happens if
    ''' SourceTextBox is not a DarkPaddedTextBox.
    ''' </summary>
    Private Sub refreshSourceTextBoxLayout()
        If SourceTextBox Is Nothing Then
            Return
        End If

        Dim paddedTextBox As DarkPaddedTextBox = TryCast(SourceTextBox, DarkPaddedTextBox)
        If paddedTextBox Is Nothing Then
            Return
        End If

        paddedTextBox.CenterTextVertically = False
        paddedTextBox.VerticalCenterOffset = 0
        paddedTextBox.VerticalTextPadding = 6
        paddedTextBox.HorizontalTextPadding = 5
        paddedTextBox.RefreshTextLayout()
    End Sub

    Private Sub SourceFilePanel_ResponsiveResize(sender As Object, e As EventArgs)
        If SourceFilePanel Is Nothing Then
            Return
        End If

        refButton.Size = New Size(64, 30)
        refButton.Location = New Point(Math.Max(0, SourceFilePanel.ClientSize.Width - refButton.Width - 8),
                                       Math.Max(0, (SourceFilePanel.ClientSize.Height - refButton.Height) \ 2))
        ' Only the vertical position changes; the left edge stays where the label placed it. A 30
        ' px box in a 44 px panel gets y = 7.
        SourceTextBox.Location = New Point(SourceTextBox.Left,
                                           Math.Max(0, (SourceFilePanel.ClientSize.Height - SourceTextBox.Height) \ 2))
        SourceTextBox.Width = Math.Max(80, refButton.Left - 10 - SourceTextBox.Left)
        refreshSourceTextBoxLayout()
    End Sub

    Private Sub SendFilePanel_ResponsiveResize(sender As Object, e As EventArgs)
        If SendFilePanel Is Nothing OrElse sendFileTextBox Is Nothing Then
            Return
        End If

        sendFileTextBox.Location = New Point(sendFileTextBox.Left,
                                             Math.Max(0, (SendFilePanel.ClientSize.Height - sendFileTextBox.Height) \ 2))
        Dim sendRightMargin As Integer = 12
        ' The text box stretches to 12 px from the panel's right edge and never shrinks below 80
        ' px, even if that makes it overflow a very narrow panel.
        sendFileTextBox.Width = Math.Max(80, SendFilePanel.ClientSize.Width - sendFileTextBox.Left - sendRightMargin)
    End Sub

    Private Sub quickSettingsPanel_Resize(sender As Object, e As EventArgs)
        Call layoutQuickSettingsPanel()
    End Sub

    Private Sub Form1_ResponsiveResize(sender As Object, e As EventArgs)
        Call layoutResponsiveMainForm()
    End Sub

    Private Sub ContPanel_ResponsiveResize(sender As Object, e As EventArgs)
        Call layoutPreviewArea()
    End Sub

    Private Sub PreviewNavPanel_ResponsiveResize(sender As Object, e As EventArgs)
        Call layoutPreviewNavigation()
    End Sub

    Private Sub layoutResponsiveMainForm()
        ' While minimized the client area collapses, so layout is skipped to avoid shrinking the
        ' preview column to its minimum for no reason.
        If Me.WindowState = FormWindowState.Minimized Then
            Return
        End If

        Dim clientWidth As Integer = Math.Max(1, Me.ClientSize.Width)
        Dim dropWidth As Integer
        ' From 1200 px wide, the left side keeps ResponsiveBaseLeftWidth and the preview column
        ' takes the rest. Below that, the column is held at ResponsiveMinimumDropWidth, which is
        ' also its floor in both cases.
        If clientWidth >= 1200 Then
            dropWidth = clientWidth - ResponsiveBaseLeftWidth
        Else
            dropWidth = ResponsiveMinimumDropWidth
        End If

        ContPanel.Width = Math.Max(ResponsiveMinimumDropWidth, dropWidth)

        If mainContentPanel IsNot Nothing Then
            mainContentPanel.PerformLayout()
        End If

        Call layoutPreviewArea()
        Call layoutQuickSettingsPanel()
        monitorPictureBox.Invalidate()
    End Sub

    Private Sub layoutPreviewArea()
        If ContPanel Is Nothing OrElse monitorPictureBox Is Nothing OrElse PreviewNavPanel Is Nothing Then
            Return
        End If

        ' Dock, size and z-order are re-applied on every call, so the navigation strip stays 94 px
        ' high at the bottom and the preview frame keeps filling the rest, even after a control
        ' has been reparented.
        PreviewNavPanel.Dock = DockStyle.Bottom
        PreviewNavPanel.MinimumSize = New Size(245, 94)
        PreviewNavPanel.Height = 94
        PreviewNavPanel.Padding = New Padding(8, 6, 8, 6)

        If previewFramePanel IsNot Nothing Then
            previewFramePanel.Dock = DockStyle.Fill
            previewFramePanel.Padding = New Padding(1)
            previewFramePanel.BackColor = UiTheme.SectionBorderColor
            monitorPictureBox.Dock = DockStyle.Fill
            monitorPictureBox.Margin = New Padding(0)
            ContPanel.Controls.SetChildIndex(previewFramePanel, 0)
            If PreviewNavPanel.Parent Is ContPanel Then
                ContPanel.Controls.SetChildIndex(PreviewNavPanel, 1)
            End If
            If ExcelScalePanel.Parent Is ContPanel Then
                ContPanel.Controls.SetChildIndex(ExcelScalePanel, 2)
            End If
            If SourceFilePanel.Parent Is ContPanel Then
                ContPanel.Controls.SetChildIndex(SourceFilePanel, 3)
            End If
        Else
            monitorPictureBox.Dock = DockStyle.Fill
        End If
        ContPanel.PerformLayout()
        Call layoutPreviewNavigation()
    End Sub

    Private Sub layoutPreviewNavigation()
        If PreviewNavPanel Is Nothing Then
            Return
        End If

        Dim navPadding As Integer = 8
        Dim stepButtonWidth As Integer = 44
        Dim topRowY As Integer = 6
        Dim topButtonHeight As Integer = 32
        Dim deletePageY As Integer = 46
        Dim deletePageHeight As Integer = 40
        ' Positions are computed by hand from the panel's client width. For a 300 px panel, prev
        ' sits at (8,6) and next at x = 248. The label spans from 60 to 240, 180 px wide, and the
        ' delete button at (8,46) is 284x40.
        Dim panelWidth As Integer = Math.Max(1, PreviewNavPanel.ClientSize.Width)

        prevPageButton.Location = New Point(navPadding, topRowY)
        prevPageButton.Size = New Size(stepButtonWidth, topButtonHeight)
        nextPageButton.Size = New Size(stepButtonWidth, topButtonHeight)
        ' Math.Max keeps the next button from sliding left of the padding when the panel is
        ' narrower than the buttons, and the label width never drops below 1.
        nextPageButton.Location = New Point(Math.Max(navPadding, panelWidth - navPadding - stepButtonWidth), topRowY)

        Dim pageLeft As Integer = prevPageButton.Right + 8
        Dim pageRight As Integer = nextPageButton.Left - 8
        previewPageLabel.Location = New Point(pageLeft, topRowY)
        previewPageLabel.Size = New Size(Math.Max(1, pageRight - pageLeft), topButtonHeight)

        deletePageButton.Location = New Point(navPadding, deletePageY)
        deletePageButton.Size = New Size(Math.Max(1, panelWidth - (navPadding * 2)), deletePageHeight)
    End Sub
End Class
