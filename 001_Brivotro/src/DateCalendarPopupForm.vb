''' <summary>
''' Pop-up month calendar that returns one chosen day. The constructor builds a header with previous
''' and next buttons around the month title, and a 7-column grid. The grid's first row holds weekday
''' names and the other six rows hold 42 reusable day buttons. renderMonth alone maps currentMonth
''' onto those buttons; it runs once at startup and after each month change. Clicking a visible day
''' stores it in SelectedDate and closes with OK, while Escape closes with Cancel and leaves
''' SelectedDate at the starting date.
''' </summary>
Public Class DateCalendarPopupForm
    Inherits Form

    ''' <summary>
    ''' Always the first day of the shown month, so AddMonths never has to clamp a day such as the
    ''' 31st.
    ''' </summary>
    Private currentMonth As DateTime
    Private ReadOnly initialDate As DateTime
    Private ReadOnly monthTitleLabel As Label
    Private ReadOnly dayGrid As TableLayoutPanel
    Private ReadOnly dayButtons As New List(Of Button)()

    ''' <summary>
    ''' Starts as the passed date with its time removed and changes only when a day button is
    ''' clicked.
    ''' </summary>
    Public Property SelectedDate As Date

    Public Sub New(value As Date)
        Me.initialDate = value.Date
        Me.SelectedDate = value.Date
        Me.currentMonth = New DateTime(value.Year, value.Month, 1)

        Me.Text = "日付を選択"
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        ' The form is not centered automatically; where it appears depends on the Location set
        ' before it is shown.
        Me.StartPosition = FormStartPosition.Manual
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(318, 294)
        Me.BackColor = UiTheme.SurfaceColor
        Me.Font = UiTheme.BaseFont
        ' Lets the form's KeyDown handler receive Escape before the focused child control does.
        Me.KeyPreview = True

        Dim header As New Panel()
        header.Dock = DockStyle.Top
        header.Height = 42
        header.Padding = New Padding(8, 6, 8, 4)
        header.BackColor = UiTheme.SurfaceColor

        Dim previousButton As New Button()
        previousButton.Text = "◀"
        previousButton.Dock = DockStyle.Left
        previousButton.Width = 44
        previousButton.TabStop = False
        UiTheme.StyleButton(previousButton)
        AddHandler previousButton.Click, Sub()
                                             currentMonth = currentMonth.AddMonths(-1)
                                             renderMonth()
                                         End Sub

        Dim nextButton As New Button()
        nextButton.Text = "▶"
        nextButton.Dock = DockStyle.Right
        nextButton.Width = 44
        nextButton.TabStop = False
        UiTheme.StyleButton(nextButton)
        AddHandler nextButton.Click, Sub()
                                         currentMonth = currentMonth.AddMonths(1)
                                         renderMonth()
                                     End Sub

        monthTitleLabel = New Label()
        monthTitleLabel.Dock = DockStyle.Fill
        monthTitleLabel.TextAlign = ContentAlignment.MiddleCenter
        monthTitleLabel.Font = UiTheme.StrongFont
        monthTitleLabel.ForeColor = UiTheme.TextColor

        ' Docked controls are laid out in reverse order of adding. The Fill title is added first
        ' so it gets the space left between the two buttons. For the same reason, the grid is
        ' added before the header below, so it fills what the header leaves.
        header.Controls.Add(monthTitleLabel)
        header.Controls.Add(nextButton)
        header.Controls.Add(previousButton)

        dayGrid = New TableLayoutPanel()
        dayGrid.Dock = DockStyle.Fill
        dayGrid.ColumnCount = 7
        dayGrid.RowCount = 7
        dayGrid.Padding = New Padding(8, 2, 8, 8)
        dayGrid.BackColor = UiTheme.SurfaceColor

        For column = 0 To 6
            ' Seven equal columns; 7 × 14.285714 comes to about 100 percent.
            dayGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 14.285714F))
        Next

        ' Row 0 is a fixed 28-pixel row for weekday names; rows 1 to 6 share the rest equally.
        dayGrid.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        For row = 1 To 6
            dayGrid.RowStyles.Add(New RowStyle(SizeType.Percent, 16.666666F))
        Next

        Dim weekNames = New String() {"日", "月", "火", "水", "木", "金", "土"}
        For column = 0 To 6
            Dim weekLabel As New Label()
            weekLabel.Text = weekNames(column)
            weekLabel.Dock = DockStyle.Fill
            weekLabel.TextAlign = ContentAlignment.MiddleCenter
            weekLabel.Font = UiTheme.SectionFont
            weekLabel.ForeColor = UiTheme.MutedTextColor
            dayGrid.Controls.Add(weekLabel, column, 0)
        Next

        ' Six rows of seven cover every month. The latest possible start is Saturday (column 6),
        ' and a 31-day month starting then ends at index 36, in the sixth row.
        For index = 0 To 41
            Dim dayButton As New Button()
            dayButton.Dock = DockStyle.Fill
            dayButton.Margin = New Padding(2)
            dayButton.TabStop = False
            dayButton.FlatStyle = FlatStyle.Flat
            dayButton.FlatAppearance.BorderSize = 0
            dayButton.FlatAppearance.MouseOverBackColor = UiTheme.SelectionColor
            dayButton.FlatAppearance.MouseDownBackColor = UiTheme.PrimarySoftColor
            dayButton.BackColor = UiTheme.SurfaceColor
            dayButton.ForeColor = UiTheme.TextColor
            dayButton.Font = UiTheme.BaseFont
            dayButton.UseVisualStyleBackColor = False
            AddHandler dayButton.Click, AddressOf dayButton_Click
            dayButtons.Add(dayButton)
            ' Index 10, for example, goes to column 3 of row 2, one row below the weekday names.
            dayGrid.Controls.Add(dayButton, index Mod 7, 1 + (index \ 7))
        Next

        Me.Controls.Add(dayGrid)
        Me.Controls.Add(header)

        AddHandler Me.KeyDown, AddressOf calendar_KeyDown
        renderMonth()
    End Sub

    Private Sub renderMonth()
        monthTitleLabel.Text = currentMonth.ToString("yyyy年 M月")

        ' DayOfWeek counts Sunday as 0, matching the weekday header order, so this is the column
        ' of the 1st.
        Dim startColumn = CInt(currentMonth.DayOfWeek)
        Dim dayCount = DateTime.DaysInMonth(currentMonth.Year, currentMonth.Month)

        For index = 0 To dayButtons.Count - 1
            Dim dayButton = dayButtons(index)
            ' If the 1st falls on a Wednesday, startColumn is 3, so indexes 0 to 2 give 0 or less
            ' and are hidden, and index 3 shows 1.
            Dim dayNumber = index - startColumn + 1

            If dayNumber >= 1 AndAlso dayNumber <= dayCount Then
                Dim targetDate = New Date(currentMonth.Year, currentMonth.Month, dayNumber)
                dayButton.Text = dayNumber.ToString()
                dayButton.Tag = targetDate
                dayButton.Enabled = True
                dayButton.Visible = True
                ' Colors are reset on every render so a reused button does not keep an earlier
                ' appearance.
                dayButton.BackColor = UiTheme.SurfaceColor
                dayButton.ForeColor = UiTheme.TextColor
                dayButton.FlatAppearance.BorderSize = 0
            Else
                dayButton.Text = ""
                dayButton.Tag = Nothing
                dayButton.Enabled = False
                ' Hidden buttons also lose their Tag, which the click handler checks before
                ' accepting a click.
                dayButton.Visible = False
            End If
        Next
    End Sub

    Private Sub dayButton_Click(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing OrElse btn.Tag Is Nothing Then Return

        ' Tag holds the Date set by renderMonth; .Date drops any time part.
        Me.SelectedDate = CDate(btn.Tag).Date
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub calendar_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

End Class
