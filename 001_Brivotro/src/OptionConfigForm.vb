' Shows a read-only grid of the fixed highlight choices, each a Japanese label paired with a color
' keyword. Save writes the four colored entries, in Shift_JIS, to the options path exposed by
' Form1, then closes with OK. The saved lines come from a constant array, not from the grid. Load
' builds the columns and rows, applies UiTheme styling, and hides and disables the row-editing
' buttons. It then pins Save and Cancel to the panel's right edge and moves them again whenever
' the panel resizes. The row-editing handlers act on the first selected row and address cells by
' the column names set in Load.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Public Class OptionConfigForm
    Private Sub OptionConfigForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Columns are rebuilt from scratch, so any designer-defined columns are replaced and the
        ' names used by the up/down handlers are guaranteed to exist.
        OptionGridView.Columns.Clear()
        OptionGridView.AllowUserToAddRows = False
        OptionGridView.MultiSelect = False
        OptionGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        OptionGridView.RowHeadersVisible = True
        OptionGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        OptionGridView.AllowUserToResizeRows = False
        OptionGridView.ScrollBars = ScrollBars.Both
        OptionGridView.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        OptionGridView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        OptionGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        OptionGridView.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.False

        '項目を連ねる
        Dim cName As New DataGridViewTextBoxColumn()
        cName.HeaderText = "ハイライト名"
        ' The names OptionName and OptionPath are the keys btnUp_Click and btnDown_Click use to
        ' read cell values.
        cName.Name = "OptionName"
        cName.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        Dim cPath As New DataGridViewTextBoxColumn()
        cPath.HeaderText = "キーワード"
        cPath.Name = "OptionPath"
        cPath.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        OptionGridView.Columns.AddRange(New DataGridViewColumn() {cName, cPath})

        ' The first row, the none choice, is shown only in the grid; it is not among the lines
        ' Save writes.
        OptionGridView.Rows.Clear()

        'ハイライトの選択肢を連ねる
        OptionGridView.Rows.Add("なし", "（付加なし）")
        OptionGridView.Rows.Add("赤枠", "Red")
        OptionGridView.Rows.Add("黄枠", "Yellow")
        OptionGridView.Rows.Add("青枠", "Blue")
        OptionGridView.Rows.Add("緑枠", "Green")

        ' Set after the rows are added, so users can select rows but not edit cells.
        OptionGridView.ReadOnly = True

        UiTheme.ApplyForm(Me)
        UiTheme.StyleDataGridView(OptionGridView)
        BackColor = UiTheme.AppBackgroundColor
        ControlPanel.BackColor = UiTheme.SurfaceColor
        ControlPanel.Dock = DockStyle.Bottom
        ControlPanel.Height = 52
        BtnAdd.Visible = False
        btnRemove.Visible = False
        btnClear.Visible = False
        btnUp.Visible = False
        btnDown.Visible = False
        btnSave.Dock = DockStyle.None
        btnCancel.Dock = DockStyle.None
        btnSave.Text = "保存"
        btnCancel.Text = "キャンセル"
        btnSave.Size = New Drawing.Size(88, 32)
        btnCancel.Size = New Drawing.Size(88, 32)
        btnSave.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnCancel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Save sits 188 px from the right and Cancel 96 px, so two 88 px buttons leave a 4 px gap
        ' (188 - 88 - 96 = 4).
        btnSave.Location = New Drawing.Point(ControlPanel.Width - 188, 10)
        btnCancel.Location = New Drawing.Point(ControlPanel.Width - 96, 10)
        AddHandler ControlPanel.Resize, Sub(resizeSender, resizeArgs)
                                              ' Math.Max floors Save at x = 8 and Cancel at x =
                                              ' 100, so on a narrow panel they stop at the left
                                              ' edge and keep the 4 px gap (8 + 88 + 4 = 100).
                                              btnSave.Location = New Drawing.Point(Math.Max(8, ControlPanel.ClientSize.Width - 188), 10)
                                              btnCancel.Location = New Drawing.Point(Math.Max(100, ControlPanel.ClientSize.Width - 96), 10)
                                          End Sub
        UiTheme.StylePrimaryButton(btnSave)
        UiTheme.StyleButton(btnCancel)
        BtnAdd.Enabled = False
        btnRemove.Enabled = False
        btnClear.Enabled = False
        btnUp.Enabled = False
        btnDown.Enabled = False
        ' A one-time fit of the columns to the rows just added and to the themed fonts.
        OptionGridView.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        ' Widens a narrow form to 520 px; the height is also reset to 300 in that case.
        If ClientSize.Width < 520 Then
            ClientSize = New Drawing.Size(520, 300)
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnAdd.Click
        ' A new blank row goes above the selected row, or is appended when nothing is selected.
        Dim index As Integer = If(OptionGridView.SelectedRows.Count > 0, _
                                OptionGridView.SelectedRows(0).Index, _
                                OptionGridView.Rows.Count)
        OptionGridView.Rows.Insert(index, "", "")
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        ' MultiSelect is off, so this loop removes at most one row.
        For Each r As DataGridViewRow In OptionGridView.SelectedRows
            OptionGridView.Rows.Remove(r)
        Next
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        OptionGridView.Rows.Clear()
    End Sub

    Private Sub btnUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.Click
        If OptionGridView.SelectedRows.Count = 0 Then Return
        Dim idx As Integer = OptionGridView.SelectedRows(0).Index
        If idx = 0 Then Return
        ' Moving a row is a remove and reinsert of its two cell values, e.g. index 2 reinserted at
        ' 1, followed by reselecting the moved row.
        Dim vals() As Object = {OptionGridView.Rows(idx).Cells("OptionName").Value, _
                                OptionGridView.Rows(idx).Cells("OptionPath").Value}
        OptionGridView.Rows.RemoveAt(idx)
        OptionGridView.Rows.Insert(idx - 1, vals)
        OptionGridView.Rows(idx - 1).Selected = True
    End Sub

    Private Sub btnDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.Click
        If OptionGridView.SelectedRows.Count = 0 Then Return
        Dim idx As Integer = OptionGridView.SelectedRows(0).Index
        ' The last row cannot move down; the same remove-and-reinsert swap follows.
        If idx >= OptionGridView.Rows.Count - 1 Then Return
        Dim vals() As Object = {OptionGridView.Rows(idx).Cells("OptionName").Value, _
                                OptionGridView.Rows(idx).Cells("OptionPath").Value}
        OptionGridView.Rows.RemoveAt(idx)
        OptionGridView.Rows.Insert(idx + 1, vals)
        OptionGridView.Rows(idx + 1).Selected = True
    End Sub

    ' 固定のハイライト設定を設定ファイルに書き出し
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim fixedBodies As String() = {
        "赤枠,Red",
        "黄枠,Yellow",
        "青枠,Blue",
        "緑枠,Green"
    }
        ' Overwrites the file with one "label,keyword" line per color.
        File.WriteAllLines(My.Forms.Form1.OptionConfigPath, fixedBodies, Encoding.GetEncoding("Shift_JIS"))
        ' Setting DialogResult lets a ShowDialog caller tell a save from a cancel.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub
    ' キャンセルボタンでフォームクローズ
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
