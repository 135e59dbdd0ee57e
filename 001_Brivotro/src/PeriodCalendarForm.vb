' A modal dialog for choosing a display period on a two-by-two month calendar, or for marking the
' period as unlimited. The constructor builds every control in code and seeds the selection from
' the caller's dates. After the dialog returns OK, the caller reads SelectedStartDate,
' SelectedEndDate and IsUnlimited. Checking unlimited only disables the calendar, so the date
' properties still return the last selection.
Imports System.Drawing
Imports System.Windows.Forms

Public Class PeriodCalendarForm
    Inherits Form

    Private ReadOnly periodCalendar As MonthCalendar
    Private ReadOnly unlimitedCheckBox As CheckBox
    Private ReadOnly okButton As Button
    Private ReadOnly cancelActionButton As Button
    Private ReadOnly infoLabel As Label

    Public ReadOnly Property SelectedStartDate As Date
        Get
            ' .Date drops any time-of-day part, so callers get whole days.
            Return periodCalendar.SelectionStart.Date
        End Get
    End Property

    Public ReadOnly Property SelectedEndDate As Date
        Get
            Return periodCalendar.SelectionEnd.Date
        End Get
    End Property

    Public ReadOnly Property IsUnlimited As Boolean
        Get
            Return unlimitedCheckBox.Checked
        End Get
    End Property

    Public Sub New(startDate As Date, endDate As Date, unlimited As Boolean)
        Text = "表示期間をカレンダーで指定"
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(560, 460)

        infoLabel = New Label With {
            .AutoSize = False,
            .Location = New Point(18, 12),
            .Size = New Size(524, 36),
            .Text = "カレンダー上で開始日から終了日までをドラッグして選択してください。",
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' Four months are visible at once; the selection may span up to 3660 days, ten 366-day
        ' years.
        periodCalendar = New MonthCalendar With {
            .Location = New Point(18, 50),
            .CalendarDimensions = New Size(2, 2),
            .FirstDayOfWeek = System.Windows.Forms.Day.Monday,
            .MaxSelectionCount = 3660,
            .ShowToday = False,
            .ShowTodayCircle = False
        }

        ' A reversed range collapses to a single day at the start date.
        If endDate < startDate Then
            endDate = startDate
        End If

        ' If SetSelectionRange throws for the given dates, the selection falls back to today
        ' alone.
        Try
            periodCalendar.SetSelectionRange(startDate.Date, endDate.Date)
        Catch ex As Exception
            periodCalendar.SetSelectionRange(Date.Today, Date.Today)
        End Try

        unlimitedCheckBox = New CheckBox With {
            .AutoSize = True,
            .Location = New Point(18, 388),
            .Text = "無期限",
            .Checked = unlimited
        }

        AddHandler unlimitedCheckBox.CheckedChanged, AddressOf unlimitedCheckBox_CheckedChanged

        ' Because the button's DialogResult is set, clicking it closes the dialog with that result
        ' and needs no Click handler.
        okButton = New Button With {
            .Text = "OK",
            .Size = New Size(90, 30),
            .Location = New Point(354, 418),
            .DialogResult = System.Windows.Forms.DialogResult.OK
        }

        cancelActionButton = New Button With {
            .Text = "キャンセル",
            .Size = New Size(90, 30),
            .Location = New Point(452, 418),
            .DialogResult = System.Windows.Forms.DialogResult.Cancel
        }

        Controls.Add(infoLabel)
        Controls.Add(periodCalendar)
        Controls.Add(unlimitedCheckBox)
        Controls.Add(okButton)
        Controls.Add(cancelActionButton)

        ' Enter and Esc act as OK and Cancel.
        AcceptButton = okButton
        CancelButton = cancelActionButton

        UiTheme.ApplyForm(Me)
        infoLabel.ForeColor = UiTheme.MutedTextColor
        UiTheme.StylePrimaryButton(okButton)
        UiTheme.StyleButton(cancelActionButton)

        ' Needed because Checked was set in the initializer before the handler was attached, so
        ' CheckedChanged never ran for the initial value.
        updateCalendarEnabledState()
    End Sub

    Private Sub unlimitedCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        updateCalendarEnabledState()
    End Sub

    Private Sub updateCalendarEnabledState()
        periodCalendar.Enabled = Not unlimitedCheckBox.Checked
    End Sub
End Class
