<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OptionConfigForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OptionGridView = New System.Windows.Forms.DataGridView
        Me.ControlPanel = New System.Windows.Forms.Panel
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnRemove = New System.Windows.Forms.Button
        Me.BtnAdd = New System.Windows.Forms.Button
        Me.btnDown = New System.Windows.Forms.Button
        Me.btnUp = New System.Windows.Forms.Button
        Me.btnClear = New System.Windows.Forms.Button
        CType(Me.OptionGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ControlPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'OptionGridView
        '
        Me.OptionGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.OptionGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OptionGridView.Location = New System.Drawing.Point(0, 0)
        Me.OptionGridView.Name = "OptionGridView"
        Me.OptionGridView.RowTemplate.Height = 21
        Me.OptionGridView.Size = New System.Drawing.Size(427, 227)
        Me.OptionGridView.TabIndex = 1
        '
        'ControlPanel
        '
        Me.ControlPanel.Controls.Add(Me.btnCancel)
        Me.ControlPanel.Controls.Add(Me.btnSave)
        Me.ControlPanel.Controls.Add(Me.btnRemove)
        Me.ControlPanel.Controls.Add(Me.BtnAdd)
        Me.ControlPanel.Controls.Add(Me.btnDown)
        Me.ControlPanel.Controls.Add(Me.btnUp)
        Me.ControlPanel.Controls.Add(Me.btnClear)
        Me.ControlPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.ControlPanel.Location = New System.Drawing.Point(364, 0)
        Me.ControlPanel.Name = "ControlPanel"
        Me.ControlPanel.Size = New System.Drawing.Size(63, 227)
        Me.ControlPanel.TabIndex = 5
        '
        'btnCancel
        '
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnCancel.Location = New System.Drawing.Point(0, 171)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(63, 28)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "取消"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnSave.Location = New System.Drawing.Point(0, 199)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(63, 28)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "更新"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnRemove.Location = New System.Drawing.Point(0, 112)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(63, 28)
        Me.btnRemove.TabIndex = 2
        Me.btnRemove.Text = "削除"
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'BtnAdd
        '
        Me.BtnAdd.Dock = System.Windows.Forms.DockStyle.Top
        Me.BtnAdd.Location = New System.Drawing.Point(0, 84)
        Me.BtnAdd.Name = "BtnAdd"
        Me.BtnAdd.Size = New System.Drawing.Size(63, 28)
        Me.BtnAdd.TabIndex = 1
        Me.BtnAdd.Text = "追加"
        Me.BtnAdd.UseVisualStyleBackColor = True
        '
        'btnDown
        '
        Me.btnDown.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnDown.Location = New System.Drawing.Point(0, 56)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(63, 28)
        Me.btnDown.TabIndex = 6
        Me.btnDown.Text = "↓"
        Me.btnDown.UseVisualStyleBackColor = True
        '
        'btnUp
        '
        Me.btnUp.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnUp.Location = New System.Drawing.Point(0, 28)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(63, 28)
        Me.btnUp.TabIndex = 5
        Me.btnUp.Text = "↑"
        Me.btnUp.UseVisualStyleBackColor = True
        '
        'btnClear
        '
        Me.btnClear.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnClear.Location = New System.Drawing.Point(0, 0)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(63, 28)
        Me.btnClear.TabIndex = 4
        Me.btnClear.Text = "クリア"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'OptionConfigForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(427, 227)
        Me.Controls.Add(Me.ControlPanel)
        Me.Controls.Add(Me.OptionGridView)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 250)
        Me.Name = "OptionConfigForm"
        Me.Text = "ハイライト設定"
        CType(Me.OptionGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ControlPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OptionGridView As System.Windows.Forms.DataGridView
    Friend WithEvents ControlPanel As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents BtnAdd As System.Windows.Forms.Button
    Friend WithEvents btnDown As System.Windows.Forms.Button
    Friend WithEvents btnUp As System.Windows.Forms.Button
    Friend WithEvents btnClear As System.Windows.Forms.Button
End Class
