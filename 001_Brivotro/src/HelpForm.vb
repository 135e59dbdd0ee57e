' Shows one of two views in a single form: a help manual made of embedded page images stacked in a
' scrolling panel, or a version-history grid filled from an embedded XML resource. The constructor
' flag fixes which view the Load handler builds after it clears out the designer's controls. In
' manual mode, FitManualPages scales every page to the panel width. It runs after building, again
' on Shown once the form has its final size, and on each panel resize, with a flag blocking
' re-entry. A user close only hides the form, so the built instance can be shown again.
Imports System.IO
Imports System.Reflection

Public Class HelpForm
    ''' <summary>
    ''' Parameterless construction opens the help manual rather than the history.
    ''' </summary>
    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>
    ''' The flag is read-only for the instance's lifetime, so one form never switches between the
    ''' two views.
    ''' </summary>
    Public Sub New(ByVal showVersionHistory As Boolean)
        Me.InitializeComponent()
        Me.historyOnly = showVersionHistory
    End Sub

    Private Sub HelpForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.Text = If(Me.historyOnly, "iCV_BoardAssist バージョン履歴", "iCV_BoardAssist 操作ガイド")
        Me.BackColor = UiTheme.AppBackgroundColor
        Me.Font = UiTheme.BaseFont

        If Me.historyOnly Then
            Me.MinimumSize = New Size(700, 420)
            Me.ClientSize = New Size(880, 480)
        Else
            Me.MinimumSize = New Size(700, 530)
            Me.ClientSize = New Size(1240, 820)
        End If

        ' The collection is copied to an array first because removing controls while enumerating
        ' Controls directly would change it mid-loop.
        For Each ctl As Control In Me.Controls.Cast(Of Control).ToArray()
            Me.Controls.Remove(ctl)
            ctl.Dispose()
        Next

        If Me.historyOnly Then
            Me.BuildVersionHistory()
        Else
            Me.BuildHelpManual()
        End If
    End Sub

    ''' <summary>
    ''' Pages are refitted here because the panel's size during Load may not match the size finally
    ''' shown.
    ''' </summary>
    Private Sub HelpForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        If Not Me.historyOnly Then
            Me.FitManualPages()

            If Me.manualFlow IsNot Nothing Then
                UiTheme.ApplyScrollableTheme(Me.manualFlow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only user closes are turned into a hide. Other reasons, such as application shutdown, still
    ''' close and dispose the form.
    ''' </summary>
    Private Sub HelpForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            MyBase.Hide()
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Looks for up to six numbered images and adds them in index order. A missing number is simply
    ''' skipped, so a gap still shows the remaining pages.
    ''' </summary>
    Private Sub BuildHelpManual()
        Me.manualFlow = New FlowLayoutPanel()
        Me.manualFlow.Dock = DockStyle.Fill
        Me.manualFlow.FlowDirection = FlowDirection.TopDown
        Me.manualFlow.WrapContents = False
        Me.manualFlow.AutoScroll = True
        Me.manualFlow.BackColor = UiTheme.AppBackgroundColor
        Me.manualFlow.Padding = New Padding(18, 18, 18, 28)
        AddHandler Me.manualFlow.Resize, AddressOf Me.manualFlow_Resize
        Me.Controls.Add(Me.manualFlow)

        For i As Integer = 1 To 6
            ' For example, i = 3 gives "help_manual_03.png".
            Dim imageName As String = "help_manual_" & i.ToString("00") & ".png"
            Dim pageImage As Image = LoadEmbeddedHelpImage(imageName)

            If pageImage Is Nothing Then
                Continue For
            End If

            Dim pagePictureBox As New PictureBox()
            pagePictureBox.Image = pageImage
            pagePictureBox.SizeMode = PictureBoxSizeMode.Zoom
            pagePictureBox.BackColor = Color.White
            pagePictureBox.BorderStyle = BorderStyle.None
            pagePictureBox.Margin = New Padding(0, 0, 0, 12)
            pagePictureBox.TabStop = False
            Me.manualPages.Add(pagePictureBox)
            Me.manualFlow.Controls.Add(pagePictureBox)
        Next

        ' The label is added directly to the panel and not to manualPages, so FitManualPages never
        ' tries to size it.
        If Me.manualPages.Count = 0 Then
            Dim messageLabel As New Label()
            messageLabel.AutoSize = True
            messageLabel.ForeColor = UiTheme.TextColor
            messageLabel.Text = "ヘルプ画像を読み込めませんでした。"
            Me.manualFlow.Controls.Add(messageLabel)
        End If

        Me.FitManualPages()
    End Sub

    ''' <summary>
    ''' Builds a one-column table: a fixed 78-pixel header row holding the version and title labels,
    ''' with the grid filling the rest.
    ''' </summary>
    Private Sub BuildVersionHistory()
        Dim layout As New TableLayoutPanel()
        layout.Dock = DockStyle.Fill
        layout.ColumnCount = 1
        layout.RowCount = 2
        layout.BackColor = UiTheme.AppBackgroundColor
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Me.Controls.Add(layout)

        Dim titlePanel As New Panel()
        titlePanel.Dock = DockStyle.Fill
        titlePanel.BackColor = UiTheme.AppBackgroundColor
        titlePanel.Margin = New Padding(0)
        titlePanel.Padding = New Padding(14, 14, 10, 8)

        Dim verLabel As New Label()
        verLabel.Dock = DockStyle.Top
        verLabel.Height = 24
        verLabel.TextAlign = ContentAlignment.MiddleLeft
        verLabel.BackColor = UiTheme.AppBackgroundColor
        verLabel.ForeColor = UiTheme.MutedTextColor
        verLabel.Font = UiTheme.BaseFont
        Dim currentVersion As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()
        verLabel.Text = "現在のバージョン：Ver." & currentVersion

        Dim titleLabel As New Label()
        titleLabel.Dock = DockStyle.Top
        titleLabel.Height = 32
        titleLabel.TextAlign = ContentAlignment.MiddleLeft
        titleLabel.BackColor = UiTheme.AppBackgroundColor
        titleLabel.ForeColor = UiTheme.PrimaryColor
        titleLabel.Font = UiTheme.PreviewTitleFont
        titleLabel.Text = "バージョン履歴"

        ' With Dock Top, the control added last is docked first and lands at the very top, so the
        ' title sits above the version label.
        titlePanel.Controls.Add(verLabel)
        titlePanel.Controls.Add(titleLabel)
        layout.Controls.Add(titlePanel, 0, 0)

        Me.historyGrid = New DataGridView()
        Me.historyGrid.Dock = DockStyle.Fill
        Me.historyGrid.Margin = New Padding(10, 0, 10, 12)
        Me.historyGrid.AllowUserToAddRows = False
        Me.historyGrid.AllowUserToDeleteRows = False
        Me.historyGrid.AllowUserToResizeRows = False
        Me.historyGrid.AllowUserToOrderColumns = False
        Me.historyGrid.ReadOnly = True
        Me.historyGrid.RowHeadersVisible = False
        Me.historyGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.historyGrid.MultiSelect = False
        ' Columns are defined by hand, and LoadVersionHistory adds row values by position in this
        ' same Version, ReleaseDate, Changes order.
        Me.historyGrid.AutoGenerateColumns = False
        ' Row auto-sizing together with wrapping lets a multi-line change list make its row taller
        ' than the 64-pixel minimum.
        Me.historyGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        Me.historyGrid.RowTemplate.MinimumHeight = 64
        Me.historyGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.historyGrid.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        Me.historyGrid.ScrollBars = ScrollBars.Vertical
        UiTheme.StyleDataGridView(Me.historyGrid)

        Dim versionColumn As New DataGridViewTextBoxColumn()
        versionColumn.Name = "Version"
        versionColumn.HeaderText = "バージョン"
        versionColumn.Width = 150
        versionColumn.SortMode = DataGridViewColumnSortMode.NotSortable

        Dim dateColumn As New DataGridViewTextBoxColumn()
        dateColumn.Name = "ReleaseDate"
        dateColumn.HeaderText = "更新日"
        dateColumn.Width = 125
        dateColumn.SortMode = DataGridViewColumnSortMode.NotSortable

        Dim changesColumn As New DataGridViewTextBoxColumn()
        changesColumn.Name = "Changes"
        changesColumn.HeaderText = "主な変更内容"
        changesColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        changesColumn.MinimumWidth = 210
        changesColumn.SortMode = DataGridViewColumnSortMode.NotSortable
        changesColumn.DefaultCellStyle.WrapMode = DataGridViewTriState.True

        Me.historyGrid.Columns.AddRange(versionColumn, dateColumn, changesColumn)
        layout.Controls.Add(Me.historyGrid, 0, 1)

        Me.LoadVersionHistory()
    End Sub

    ''' <summary>
    ''' Takes the first manifest resource whose name ends in ".VersionHistory.xml", ignoring case,
    ''' and turns each root "entry" element into one grid row.
    ''' </summary>
    Private Sub LoadVersionHistory()
        Try
            Dim currentAssembly As Assembly = Assembly.GetExecutingAssembly()
            Dim resourceName As String = currentAssembly.GetManifestResourceNames().FirstOrDefault(
                Function(name) name.EndsWith(".VersionHistory.xml", StringComparison.OrdinalIgnoreCase))

            If String.IsNullOrEmpty(resourceName) Then
                Throw New FileNotFoundException("VersionHistory.xml")
            End If

            Using resourceStream As Stream = currentAssembly.GetManifestResourceStream(resourceName)
                If resourceStream Is Nothing Then
                    Throw New FileNotFoundException(resourceName)
                End If

                Dim document As XDocument = XDocument.Load(resourceStream)
                For Each entry As XElement In document.Root.Elements("entry")
                    ' Converting an absent attribute with CStr yields Nothing, so a missing
                    ' version shows just "Ver." and a missing date leaves the cell empty.
                    Dim versionText As String = CStr(entry.Attribute("version"))
                    Dim releaseDate As String = CStr(entry.Attribute("date"))
                    Dim changeLines As New List(Of String)()
                    For Each changeElement As XElement In entry.Elements("change")
                        changeLines.Add("・" & changeElement.Value.Trim())
                    Next

                    ' For example, version "1.2" with two change elements becomes "Ver.1.2", the
                    ' date, and two bullet lines joined by CRLF.
                    Me.historyGrid.Rows.Add("Ver." & versionText, releaseDate, String.Join(vbCrLf, changeLines.ToArray()))
                Next
            End Using

            ' Clearing the selection keeps the first row from appearing highlighted when the grid
            ' opens.
            Me.historyGrid.ClearSelection()
        Catch ex As Exception
            Me.historyGrid.Rows.Clear()
            Me.historyGrid.Rows.Add("―", "―", "バージョン履歴を読み込めませんでした。")
            Me.historyGrid.ClearSelection()
        End Try
    End Sub

    Private Sub manualFlow_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Me.FitManualPages()
    End Sub

    Private Sub FitManualPages()
        ' Resizing pages can itself resize the panel, for example when a scroll bar appears, and
        ' that raises Resize again. The flag stops that nested call.
        If Me.manualFlow Is Nothing OrElse Me.resizingPages Then
            Return
        End If

        Me.resizingPages = True
        Me.manualFlow.SuspendLayout()

        Try
            ' Space for a scroll bar is always reserved so widths stay stable whether or not it is
            ' visible. A 1240-pixel panel gives 1240 - 36 - 17 - 8 = 1179, assuming a 17-pixel
            ' scroll bar.
            Dim availableWidth As Integer = Me.manualFlow.ClientSize.Width - Me.manualFlow.Padding.Left - Me.manualFlow.Padding.Right - SystemInformation.VerticalScrollBarWidth - 8
            ' The page width is clamped to the range 280 to 1372. A narrow window still scrolls
            ' horizontally rather than shrinking pages further.
            Dim pageWidth As Integer = Math.Max(280, Math.Min(1372, availableWidth))

            For Each pageBox As PictureBox In Me.manualPages
                If pageBox.Image Is Nothing Then
                    Continue For
                End If

                ' "/" is floating-point division, so the aspect ratio is not truncated. A
                ' 1000×1414 image at width 1179 gets height CInt(1667.1) = 1667.
                Dim pageHeight As Integer = CInt(pageWidth * (pageBox.Image.Height / pageBox.Image.Width))
                ' Pages already at the target size are left untouched to avoid needless layout
                ' work.
                If pageBox.Width <> pageWidth OrElse pageBox.Height <> pageHeight Then
                    ' The height is floored at 1 so an extremely wide image never gets a zero
                    ' height.
                    pageBox.Size = New Size(pageWidth, Math.Max(1, pageHeight))
                End If
            Next
        Finally
            ' Layout resumes and the guard resets in Finally, so an exception cannot leave the
            ' panel suspended or block later fits.
            Me.manualFlow.ResumeLayout(True)
            Me.resizingPages = False
        End Try
    End Sub

    ''' <summary>
    ''' The "." prefix check matches the file name after any namespace part of the resource name.
    ''' Any exception, or no match, returns Nothing.
    ''' </summary>
    Private Function LoadEmbeddedHelpImage(ByVal fileName As String) As Image
        Try
            Dim currentAssembly As Assembly = Assembly.GetExecutingAssembly()
            Dim resourceNames As String() = currentAssembly.GetManifestResourceNames()
            For Each resourceName As String In resourceNames
                If Not resourceName.EndsWith("." & fileName, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Using resourceStream As Stream = currentAssembly.GetManifestResourceStream(resourceName)
                    If resourceStream Is Nothing Then
                        Return Nothing
                    End If

                    ' GDI+ needs the source stream alive for the life of an image created from it.
                    ' Copying into a new Bitmap lets both the stream and the source image be
                    ' disposed here.
                    Using sourceImage As Image = Image.FromStream(resourceStream)
                        Return New Bitmap(sourceImage)
                    End Using
                End Using
            Next
        Catch
        End Try

        Return Nothing
    End Function

    Private ReadOnly historyOnly As Boolean
    Private manualFlow As FlowLayoutPanel
    Private historyGrid As DataGridView
    ''' <summary>
    ''' This list holds only the successfully loaded page boxes that FitManualPages resizes. It
    ''' stays empty in history mode.
    ''' </summary>
    Private ReadOnly manualPages As New List(Of PictureBox)()
    ''' <summary>
    ''' This is true only while FitManualPages is running, which is what lets the guard skip nested
    ''' calls.
    ''' </summary>
    Private resizingPages As Boolean = False
End Class
