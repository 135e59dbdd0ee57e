''' <summary>
''' Dialog for a one-line output-type setting stored at Form1.TypeConfigPath. Load reads the saved
''' text into the Source/Png choice and the DPI box, the Source option's handler locks or unlocks
''' that box, and Save validates the input and writes the text back in Shift_JIS, so reading and
''' writing must agree on the format.
''' </summary>
Public Class TypeConfigForm
    Private Sub TypeConfigForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' デフォルト値
        optSource.Checked = True
        txtDpi.Enabled = True
        txtDpi.ReadOnly = True
        txtDpi.Text = "300"

        ' 既存設定の読込
        If System.IO.File.Exists(Form1.TypeConfigPath) Then
            ' Trim drops surrounding whitespace such as a trailing newline, so "Source" followed
            ' by a line break still matches.
            Dim txt = System.IO.File.ReadAllText(Form1.TypeConfigPath, System.Text.Encoding.GetEncoding("Shift_JIS")).Trim()
            If txt.Equals("Source", StringComparison.OrdinalIgnoreCase) Then
                optSource.Checked = True
            ElseIf txt.ToLower().StartsWith("png") Then
                optPng.Checked = True
                Dim dpi = "300"
                If txt.Contains("_") Then
                    ' Only the second underscore-separated piece is used: "Png_600" gives "600",
                    ' and anything after a further underscore is ignored.
                    dpi = txt.Split("_"c)(1)
                End If
                txtDpi.Text = dpi
            End If
        End If

        StartPosition = FormStartPosition.CenterParent
        UiTheme.ApplyForm(Me)
        UiTheme.StylePrimaryButton(btnSave)
        UiTheme.StyleButton(btnCancel)
    End Sub

    Private Sub optSource_CheckedChanged(sender As Object, e As EventArgs) Handles optSource.CheckedChanged
        txtDpi.Enabled = True
        ' The box stays enabled but is read-only while Source is checked, and editable otherwise.
        txtDpi.ReadOnly = optSource.Checked
        txtDpi.BackColor = If(optSource.Checked, UiTheme.SurfaceSubtleColor, UiTheme.SurfaceColor)
        txtDpi.ForeColor = If(optSource.Checked, UiTheme.MutedTextColor, UiTheme.TextColor)
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim content As String
        If optSource.Checked Then
            content = "Source"
        Else
            ' DPI入力非空なら数値チェック
            If txtDpi.Text.Trim() = "" Then
                ' An empty DPI box saves a bare "Png" with no value.
                content = "Png"
            Else
                Dim dpi As Integer
                ' Rejects non-integers and values outside 1 to 1200, such as "0" or "1500"; Return
                ' keeps the dialog open for correction.
                If Not Integer.TryParse(txtDpi.Text.Trim(), dpi) OrElse dpi <= 0 OrElse dpi > 1200 Then
                    MessageBox.Show("DPI値は1～1200の整数で入力してください。", "入力エラー", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                content = "Png_" & dpi.ToString()
            End If
        End If

        ' Overwrites the file in the same encoding Load reads, so "Png_600" loads back as Png with
        ' 600.
        System.IO.File.WriteAllText(Form1.TypeConfigPath, content, System.Text.Encoding.GetEncoding("Shift_JIS"))
        MessageBox.Show("設定を保存しました。", "TypeConfig", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
