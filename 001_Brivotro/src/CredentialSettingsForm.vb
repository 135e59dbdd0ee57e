''' <summary>
''' Modal dialog for editing the stored credential settings. The constructor builds the controls and
''' fills them from CredentialSettingsData.LoadSettings, and nothing is written until Save is
''' clicked. Save requires a non-blank user name, builds a fresh settings object, saves it and
''' closes with OK. A save error shows a message and leaves the dialog open with the input intact.
''' The reset button changes only the controls, so cancelling after a reset leaves the file as it
''' was.
''' </summary>
Public Class CredentialSettingsForm
    Inherits Form

    Private autoRegisterCheckBox As CheckBox
    Private userNameTextBox As TextBox
    Private passwordTextBox As TextBox
    Private showPasswordCheckBox As CheckBox
    Private saveButton As Button
    Private cancelDialogButton As Button
    Private resetButton As Button

    Public Sub New()
        ' The controls must exist before LoadCurrentSettings assigns to them, so these two calls
        ' cannot be swapped.
        Me.InitializeUi()
        Me.LoadCurrentSettings()
    End Sub

    Private Sub InitializeUi()
        Me.Text = "資格情報設定"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        ' Every control below has a fixed pixel position inside this 430×250 client area; resizing
        ' one means moving its neighbours by hand.
        Me.ClientSize = New Size(430, 250)

        Dim infoLabel As New Label() With {
            .AutoSize = False,
            .Location = New Point(18, 14),
            .Size = New Size(394, 42),
            .Text = "\\PC名\共有名 形式のネットワークパスだけを対象に、Windows資格情報を自動登録します。ローカルパスは無視します。"
        }

        autoRegisterCheckBox = New CheckBox() With {
            .Location = New Point(20, 61),
            .Size = New Size(360, 24),
            .Text = "送信時に資格情報が未登録なら自動登録する"
        }

        Dim userLabel As New Label() With {
            .AutoSize = True,
            .Location = New Point(20, 102),
            .Text = "ユーザー名："
        }

        userNameTextBox = New TextBox() With {
            .Location = New Point(112, 98),
            .Size = New Size(284, 23)
        }

        Dim passwordLabel As New Label() With {
            .AutoSize = True,
            .Location = New Point(20, 139),
            .Text = "パスワード："
        }

        passwordTextBox = New TextBox() With {
            .Location = New Point(112, 135),
            .Size = New Size(284, 23),
            .UseSystemPasswordChar = True
        }

        showPasswordCheckBox = New CheckBox() With {
            .Location = New Point(112, 164),
            .Size = New Size(150, 24),
            .Text = "パスワードを表示"
        }
        ' Toggling the box switches the password field between masked and plain text.
        AddHandler showPasswordCheckBox.CheckedChanged, AddressOf showPasswordCheckBox_CheckedChanged

        resetButton = New Button() With {
            .Location = New Point(18, 205),
            .Size = New Size(110, 30),
            .Text = "既定値に戻す"
        }
        AddHandler resetButton.Click, AddressOf resetButton_Click

        saveButton = New Button() With {
            .Location = New Point(238, 205),
            .Size = New Size(80, 30),
            .Text = "保存"
        }
        AddHandler saveButton.Click, AddressOf saveButton_Click

        cancelDialogButton = New Button() With {
            .Location = New Point(326, 205),
            .Size = New Size(80, 30),
            .Text = "キャンセル",
            .DialogResult = DialogResult.Cancel
        }

        Me.Controls.Add(infoLabel)
        Me.Controls.Add(autoRegisterCheckBox)
        Me.Controls.Add(userLabel)
        Me.Controls.Add(userNameTextBox)
        Me.Controls.Add(passwordLabel)
        Me.Controls.Add(passwordTextBox)
        Me.Controls.Add(showPasswordCheckBox)
        Me.Controls.Add(resetButton)
        Me.Controls.Add(saveButton)
        Me.Controls.Add(cancelDialogButton)

        ' Enter runs the save handler and Esc presses the cancel button, even while a text box has
        ' focus.
        Me.AcceptButton = saveButton
        Me.CancelButton = cancelDialogButton
        UiTheme.ApplyForm(Me)
        UiTheme.StyleButton(resetButton)
        UiTheme.StylePrimaryButton(saveButton)
        UiTheme.StyleButton(cancelDialogButton)
    End Sub

    Private Sub LoadCurrentSettings()
        Dim data = CredentialSettingsData.LoadSettings()
        Me.autoRegisterCheckBox.Checked = data.AutoRegister
        Me.userNameTextBox.Text = data.UserName
        Me.passwordTextBox.Text = data.Password
    End Sub

    Private Sub saveButton_Click(sender As Object, e As EventArgs)
        ' Only the user name is trimmed; the password keeps leading and trailing spaces exactly as
        ' typed.
        Dim userName = Me.userNameTextBox.Text.Trim()
        If userName = "" Then
            MessageBox.Show("ユーザー名を入力してください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.userNameTextBox.Focus()
            Return
        End If

        ' A new object carries every field, so Save rewrites all three keys instead of merging
        ' with the existing file.
        Dim data As New CredentialSettingsData() With {
            .AutoRegister = Me.autoRegisterCheckBox.Checked,
            .UserName = userName,
            .Password = Me.passwordTextBox.Text
        }

        Try
            data.Save()
            ' OK is returned only after Save succeeds; if Save throws, these two lines are skipped
            ' and the dialog stays open.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MessageBox.Show("資格情報設定を保存できませんでした。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub resetButton_Click(sender As Object, e As EventArgs)
        Me.autoRegisterCheckBox.Checked = False
        ' These match the defaults in CredentialSettingsData, so a reset and a missing settings
        ' file show the same values.
        Me.userNameTextBox.Text = "icv_user"
        Me.passwordTextBox.Text = "password"
    End Sub

    Private Sub showPasswordCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        ' Checked shows the password as plain text; unchecked masks it again.
        Me.passwordTextBox.UseSystemPasswordChar = Not Me.showPasswordCheckBox.Checked
    End Sub
End Class
