<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TypeConfigForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        optSource = New RadioButton()
        optPng = New RadioButton()
        txtDpi = New TextBox()
        btnSave = New Button()
        btnCancel = New Button()
        SuspendLayout()
        ' 
        ' optSource
        ' 
        optSource.AutoSize = True
        optSource.Location = New Point(12, 12)
        optSource.Name = "optSource"
        optSource.Size = New Size(74, 19)
        optSource.TabIndex = 0
        optSource.TabStop = True
        optSource.Text = "Source"
        optSource.UseVisualStyleBackColor = True
        ' 
        ' optPng
        ' 
        optPng.AutoSize = True
        optPng.Location = New Point(12, 52)
        optPng.Name = "optPng"
        optPng.Size = New Size(52, 19)
        optPng.TabIndex = 1
        optPng.TabStop = True
        optPng.Text = "Png"
        optPng.UseVisualStyleBackColor = True
        ' 
        ' txtDpi
        ' 
        txtDpi.Location = New Point(70, 51)
        txtDpi.Name = "txtDpi"
        txtDpi.Size = New Size(66, 22)
        txtDpi.TabIndex = 2
        txtDpi.Text = "200"
        ' 
        ' btnSave
        ' 
        btnSave.Location = New Point(153, 6)
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(65, 31)
        btnSave.TabIndex = 3
        btnSave.Text = "更新"
        btnSave.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(153, 45)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(65, 32)
        btnCancel.TabIndex = 4
        btnCancel.Text = "取消"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' TypeConfigForm
        ' 
        AutoScaleDimensions = New SizeF(120F, 120F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(233, 86)
        Controls.Add(btnCancel)
        Controls.Add(btnSave)
        Controls.Add(txtDpi)
        Controls.Add(optPng)
        Controls.Add(optSource)
        MaximizeBox = False
        MinimizeBox = False
        Name = "TypeConfigForm"
        Text = "ファイルタイプ設定"
        ResumeLayout(False)
        PerformLayout()
    End Sub
    Friend WithEvents optSource As RadioButton
    Friend WithEvents optPng As RadioButton
    Friend WithEvents txtDpi As TextBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
End Class
