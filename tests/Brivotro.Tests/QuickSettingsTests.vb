''' <summary>
''' Checks how the quick-setting controls rewrite the send name in sendFileTextBox. Period buttons
''' and the calendar add a period prefix, highlight radio buttons add a colour prefix and frame the
''' preview, and clearing DefaultWaitCheckBox adds a wait suffix taken from WaitTrackBar. The parts
''' are joined as period, highlight, base name, wait, as the reset test shows. Registration stores
''' the period as the newest history button, and closing the window saves the wait and bounds into
''' My.Settings and removes the tmp work folder.
''' </summary>
Public Class QuickSettingsTests
    ''' <summary>
    ''' Builds the expected period prefix: both dates as yyyyMMdd joined by a hyphen and followed by
    ''' an underscore. A one-day period on day D therefore gives "D-D_".
    ''' </summary>
    Private Shared Function Period(startDate As Date, endDate As Date) As String
        Return startDate.ToString("yyyyMMdd") & "-" & endDate.ToString("yyyyMMdd") & "_"
    End Function

    <Fact>
    Public Sub PeriodButtonsCalendarAndUnlimitedBoxSetTheSendName()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePng(NewFolder(), "notice.png", 20, 10))
                  Assert.Equal("notice", mainWindow.sendFileTextBox.Text)
                  Raise(mainWindow.tomorrowButton, "OnClick", EventArgs.Empty)
                  Assert.Equal(Period(Date.Today.AddDays(1), Date.Today.AddDays(1)) & "notice", mainWindow.sendFileTextBox.Text)
                  ' A start after the end, chosen in the calendar, pushes the end forward.
                  Dim later = Date.Today.AddDays(3)
                  OnDialog(Of Brivotro.DateCalendarPopupForm)(
                      Sub(calendar)
                          ' Day buttons carry their Date in Tag. When three days ahead falls in
                          ' the next month, the calendar is first moved forward with the ▶ button.
                          If later.Month <> Date.Today.Month Then Raise(AllControls(calendar).OfType(Of Button)().First(Function(button) button.Text = "▶"), "OnClick", EventArgs.Empty)
                          Raise(AllControls(calendar).OfType(Of Button)().First(Function(button) later.Equals(button.Tag)), "OnClick", EventArgs.Empty)
                      End Sub)
                  ' The dialog handler above is registered before this click, which opens the
                  ' calendar.
                  Raise(AllControls(mainWindow).OfType(Of Button)().First(Function(button) button.Name = "StartDatePickerCalendarButton"), "OnClick", EventArgs.Empty)
                  Await WaitFor(Function() mainWindow.sendFileTextBox.Text = Period(later, later) & "notice")
                  ' Checking the box removes the period prefix and leaves the base name as it was.
                  mainWindow.UnlimitedPeriodCheckBox.Checked = True
                  Assert.Equal("notice", mainWindow.sendFileTextBox.Text)
              End Function)
    End Sub

    <Fact>
    Public Sub RegisteredPeriodBecomesTheNewestHistoryButton()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePng(NewFolder(), "notice.png", 20, 10))
                  Raise(mainWindow.todayButton, "OnClick", EventArgs.Empty)
                  ClickTileButton(mainWindow, "A", "追加登録")
                  Await WaitFor(Function() Messages.Contains("追加登録が完了しました。"))
                  Dim today = Date.Today.ToString("yyyy/MM/dd")
                  ' The button shows the dates with slashes and a full-width tilde, while kikan3
                  ' stores them joined by a hyphen.
                  Assert.Equal(today & " ～ " & today, mainWindow.kikan3Button.Text)
                  Assert.Equal(today & "-" & today, Brivotro.My.Settings.kikan3)
                  mainWindow.UnlimitedPeriodCheckBox.Checked = True
                  ' The history button applies its saved period even after the unlimited box was
                  ' checked, which turns the prefix back on.
                  Raise(mainWindow.kikan3Button, "OnClick", EventArgs.Empty)
                  Assert.Equal(Period(Date.Today, Date.Today) & "notice", mainWindow.sendFileTextBox.Text)
              End Function)
    End Sub

    <Fact>
    Public Sub HighlightChoiceNamesAndFramesThePreview()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePng(NewFolder(), "notice.png", 200, 100))
                  ' Pixel (4, 50) lies on the left edge, halfway down the 200 x 100 image, where a
                  ' highlight frame changes its colour.
                  Dim corner = Function() CType(mainWindow.monitorPictureBox.Image, Bitmap).GetPixel(4, 50).ToArgb()
                  Dim blank = corner()
                  mainWindow.opRadioButton1.Checked = True
                  Assert.Equal("opRed_notice", mainWindow.sendFileTextBox.Text)
                  Assert.NotEqual(blank, corner())
                  mainWindow.opRadioButton0.Checked = True
                  Assert.Equal("notice", mainWindow.sendFileTextBox.Text)
                  Assert.Equal(blank, corner())
              End Function)
    End Sub

    <Fact>
    Public Sub BasicResetRestoresPeriodHighlightAndDisplayTime()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePng(NewFolder(), "notice.png", 20, 10))
                  Raise(mainWindow.todayButton, "OnClick", EventArgs.Empty)
                  mainWindow.opRadioButton3.Checked = True
                  mainWindow.DefaultWaitCheckBox.Checked = False
                  ' The 5 is the track bar's value at this point, since this test never sets it.
                  Assert.Equal(Period(Date.Today, Date.Today) & "opBlue_notice_wait5s", mainWindow.sendFileTextBox.Text)
                  Raise(AllControls(mainWindow).OfType(Of Button)().First(Function(button) button.Text = "基本設定に戻す"), "OnClick", EventArgs.Empty)
                  Assert.Equal("notice", mainWindow.sendFileTextBox.Text)
                  Assert.True(mainWindow.UnlimitedPeriodCheckBox.Checked AndAlso mainWindow.opRadioButton0.Checked AndAlso mainWindow.DefaultWaitCheckBox.Checked)
              End Function)
    End Sub

    <Fact>
    Public Sub ClosingKeepsDisplayTimeAndBoundsAndRemovesTheWorkFolder()
        RunUi(Async Function()
                  Dim mainWindow = Await ShowMainWindow("A," & NewFolder())
                  DropFile(mainWindow, WritePptx(NewFolder(), "deck.pptx", 1))
                  Assert.True(Directory.Exists(Path.Combine(HomeDir, "tmp")))
                  mainWindow.DefaultWaitCheckBox.Checked = False
                  ' With the default box cleared, the track bar value 12 becomes the wait12s
                  ' suffix, and settings.wait must hold 12 after closing.
                  mainWindow.WaitTrackBar.Value = 12
                  Assert.Equal("deck_wait12s", mainWindow.sendFileTextBox.Text)
                  mainWindow.Bounds = New Rectangle(30, 40, 1100, 800)
                  Await Pump(200)
                  ' Bounds are read back after the pause because the window may not take the
                  ' requested rectangle exactly.
                  Dim bounds = mainWindow.Bounds
                  mainWindow.Close()
                  Dim settings = Brivotro.My.Settings
                  Assert.Equal({12, bounds.Width, bounds.Height, bounds.X, bounds.Y}, {settings.wait, settings.FormWidth, settings.FormHeight, settings.FormLocationX, settings.FormLocationY})
                  Assert.False(Directory.Exists(Path.Combine(HomeDir, "tmp")))
              End Function)
    End Sub
End Class
