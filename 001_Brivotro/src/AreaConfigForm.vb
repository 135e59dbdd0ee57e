' Edits a list of named folder areas in a grid and keeps them in a Shift_JIS text file at
' Form1.AreaConfigPath, one "name,path" line per area. Load builds the name, path and
' browse-button columns, then fills rows from the file. The add, remove, clear and up/down buttons
' change only the grid, and the browse button writes a picked folder into the row's path cell.
' Only the OK button writes the file: it drops incomplete rows and escapes commas in names so the
' file reads back the same way. Cancel closes without writing, so the file stays as it was.
Imports System.IO
Imports System.Text

Public Class AreaConfigForm

    Private Sub AreaConfigForm_Load(sender As Object, e As EventArgs) _
        Handles MyBase.Load

        '----------------------------
        ' DataGridView 初期設定
        '----------------------------
        AreaGridView.Columns.Clear()
        ' With no placeholder new row, Rows.Count counts only real entries; the add handler's
        ' append index and the down handler's last-row check rely on this.
        AreaGridView.AllowUserToAddRows = False
        AreaGridView.MultiSelect = False
        ' Full-row single selection lets the add, up and down handlers work from SelectedRows(0)
        ' alone.
        AreaGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        AreaGridView.RowHeadersVisible = True                                                   ' ←左端行ヘッダー（▶）を表示

        AreaGridView.RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders
        AreaGridView.AllowUserToResizeRows = False

        AreaGridView.ScrollBars = ScrollBars.Both
        AreaGridView.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        AreaGridView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' ←Dock.Fill だと DataGridView.Anchor を設定する意味なくなるため。
        AreaGridView.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' AreaPath の Width を100（ピクセル単位）に指定すると勝手に後で拡張される！

        '----------------------------
        ' テキスト列：AreaName
        '----------------------------
        Dim colName As New DataGridViewTextBoxColumn()
        colName.HeaderText = "エリア名"
        colName.Name = "AreaName"
        colName.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells  ' ← データと見出しに合わせて自動幅調整
        ' ※AreaPath列の Fill（残り幅すべてを使用） により、AreaName列は幅が自動的に狭くなる

        '----------------------------
        ' テキスト列：AreaPath
        '----------------------------
        Dim colPath As New DataGridViewTextBoxColumn()
        colPath.HeaderText = "フォルダパス"
        colPath.Name = "AreaPath"
        colPath.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill ' ← 残り幅すべてを使用

        '----------------------------
        ' ボタン列：Browse
        '----------------------------
        Dim colBtn As New DataGridViewButtonColumn()
        colBtn.HeaderText = "参照"
        colBtn.Name = "Browse"
        colBtn.Text = "..."              ' ← ボタン見出しを定数表示
        colBtn.UseColumnTextForButtonValue = True
        colBtn.Width = 50
        colBtn.ToolTipText = "フォルダを参照して指定します。"

        ' 列追加
        AreaGridView.Columns.AddRange(New DataGridViewColumn() {
            colName,        ' エリア名（自動幅）
            colPath,        ' フォルダパス（残り幅すべてを使用）
            colBtn          ' 参照ボタン（固定幅 50px）
        })

        ' The theme is applied after the columns exist so it reaches all three, and the
        ' button-column colours below are set after StyleDataGridView so they are the last values
        ' applied.
        UiTheme.ApplyForm(Me)
        UiTheme.StyleDataGridView(AreaGridView)
        colBtn.FlatStyle = FlatStyle.Flat
        colBtn.DefaultCellStyle.BackColor = UiTheme.SurfaceSubtleColor
        colBtn.DefaultCellStyle.ForeColor = UiTheme.TextColor
        colBtn.DefaultCellStyle.SelectionBackColor = UiTheme.SelectionColor
        colBtn.DefaultCellStyle.SelectionForeColor = UiTheme.TextColor

        '----------------------------
        ' 現在の設定ファイルを読み込む
        '----------------------------
        Dim configFile As String = Form1.AreaConfigPath
        If File.Exists(configFile) Then
            ' Shift_JIS here must match the encoding used when saving, or Japanese names would not
            ' read back.
            Dim lines = File.ReadAllLines(configFile, System.Text.Encoding.GetEncoding("Shift_JIS"))
            For Each line In lines
                ' 空白行はスキップ
                If String.IsNullOrWhiteSpace(line) Then Continue For
                ' Names are saved with their commas replaced, so the first comma ends the name and
                ' the rest of the line, commas included, is the path.
                Dim parts = line.Split(New Char() {","c}, 2)
                ' A line with no comma at all is dropped; the worked case "A、B,C:\x,y" gives name
                ' "A、B" and path "C:\x,y".
                If parts.Length < 2 Then Continue For
                ' Rows.Add fills the first two columns in order; the button cell shows the
                ' column's fixed "..." text.
                AreaGridView.Rows.Add(parts(0).Trim(), parts(1).Trim())
            Next
        End If
    End Sub
    '---------------------------
    ' フォルダ選択時のハンドラ
    '---------------------------
    Private Sub AreaGridView_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles AreaGridView.CellContentClick
        ' 無効なセルがクリックされた場合は無視する
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        ' Convert.ToString turns an empty cell's Nothing into "", so the Trim on the path cannot
        ' fail on a new row.
        Dim colName As String = AreaGridView.Columns(e.ColumnIndex).Name
        Dim cellPath As String =
            Convert.ToString(AreaGridView.Rows(e.RowIndex).Cells("AreaPath").Value) _
            .Trim()

        If colName = "Browse" Then
            ' The picker opens at the row's current path, so browsing starts where the entry
            ' already points.
            Dim selectedPath = ExplorerFolderPicker.Show(Me, cellPath, "フォルダを選択してください")
            ' A cancelled or blank pick leaves the existing path untouched.
            If Not String.IsNullOrWhiteSpace(selectedPath) Then
                AreaGridView.Rows(e.RowIndex).Cells("AreaPath").Value = selectedPath
            End If
        End If
    End Sub

    '---------------------------
    ' 追加ボタンの処理（選択行の前に挿入／未選択なら末尾）
    '---------------------------
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        Dim index As Integer
        ' ---- 選択行があればその位置に、なければ末尾に挿入 ----
        If AreaGridView.SelectedRows.Count > 0 Then
            ' Inserting at the selected index puts the new row above the selection; with row 2
            ' selected, the new row becomes 2 and the old one moves to 3.
            index = AreaGridView.SelectedRows(0).Index
        Else
            index = AreaGridView.Rows.Count
        End If
        ' The empty row is dropped on save unless both name and path are filled in.
        AreaGridView.Rows.Insert(index, "", "")
    End Sub
    '---------------------------
    ' 削除ボタン（条件判定なし）
    '---------------------------
    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        ' MultiSelect is off, so this removes at most the one selected row.
        For Each row As DataGridViewRow In AreaGridView.SelectedRows
            AreaGridView.Rows.Remove(row)
        Next
    End Sub
    '---------------------------
    ' クリアボタン（すべて行削除）
    '---------------------------
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ' Only the grid is emptied; the file is overwritten only if OK is pressed afterwards.
        AreaGridView.Rows.Clear()
    End Sub

    '---------------------------
    ' ↑ボタン（選択行を上へ）
    '---------------------------
    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        If AreaGridView.SelectedRows.Count = 0 Then Return
        Dim index = AreaGridView.SelectedRows(0).Index
        If index = 0 Then Return

        ' ----------- AreaName と AreaPath を保持して入れ替え -----------
        Dim copy = New Object() {
            AreaGridView.Rows(index).Cells("AreaName").Value,
            AreaGridView.Rows(index).Cells("AreaPath").Value
        }
        ' The row is rebuilt from its name and path values; the button cell needs no copy because
        ' it shows the column text.
        AreaGridView.Rows.RemoveAt(index)
        ' After removing row 3, inserting at 2 places it before the row that was at 2, which
        ' shifts to 3.
        AreaGridView.Rows.Insert(index - 1, copy)
        ' Reselecting the moved row lets repeated clicks keep moving the same entry.
        AreaGridView.Rows(index - 1).Selected = True
    End Sub

    '---------------------------
    ' ↓ボタン（選択行を下へ）
    '---------------------------
    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        If AreaGridView.SelectedRows.Count = 0 Then Return
        Dim index = AreaGridView.SelectedRows(0).Index
        If index >= AreaGridView.Rows.Count - 1 Then Return

        Dim copy = New Object() {
            AreaGridView.Rows(index).Cells("AreaName").Value,
            AreaGridView.Rows(index).Cells("AreaPath").Value
        }
        AreaGridView.Rows.RemoveAt(index)
        ' After the removal, the row that followed now sits at index, so inserting at index+1
        ' places the moved row after it: A,B,C with A selected becomes B,A,C.
        AreaGridView.Rows.Insert(index + 1, copy)
        AreaGridView.Rows(index + 1).Selected = True
    End Sub

    '---------------------------
    ' OKボタン　エリア設定の保存除外条件追加
    '---------------------------
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim lines As New List(Of String)

        For Each row As DataGridViewRow In AreaGridView.Rows
            If row.IsNewRow Then Continue For
            ' Commas in names become "、" so that the load handler's first-comma split always ends
            ' the name; paths keep their commas.
            Dim name As String = Convert.ToString(row.Cells("AreaName").Value).Replace(",", "、")
            Dim path As String = Convert.ToString(row.Cells("AreaPath").Value)
            ' Rows missing either field are skipped, so blank rows from the add button vanish on
            ' save.
            If name <> "" AndAlso path <> "" Then
                lines.Add(name & "," & path)
            End If
        Next

        ' ★設定ファイル保存
        File.WriteAllLines(Form1.AreaConfigPath, lines, Encoding.GetEncoding("Shift_JIS"))
        ' The OK result tells the caller of ShowDialog that the file was rewritten.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    '---------------------------
    ' キャンセルボタン
    '---------------------------
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' No write happens on this path, so the file keeps whatever it held before the form
        ' opened.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

End Class
