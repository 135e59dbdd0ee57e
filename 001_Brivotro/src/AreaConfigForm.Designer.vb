<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AreaConfigForm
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
        Me.components = New System.ComponentModel.Container()
        Me.AreaGridView = New System.Windows.Forms.DataGridView()
        Me.BtnAdd = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.ControlPanel = New System.Windows.Forms.Panel()
        Me.btnDown = New System.Windows.Forms.Button()
        Me.btnUp = New System.Windows.Forms.Button()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.AreaGridView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ControlPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'AreaGridView
        '
        Me.AreaGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.AreaGridView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AreaGridView.Location = New System.Drawing.Point(0, 0)
        Me.AreaGridView.Name = "AreaGridView"
        Me.AreaGridView.RowTemplate.Height = 21
        Me.AreaGridView.Size = New System.Drawing.Size(661, 261)
        Me.AreaGridView.TabIndex = 0
        '
        'BtnAdd
        '
        Me.BtnAdd.Dock = System.Windows.Forms.DockStyle.Top
        Me.BtnAdd.Location = New System.Drawing.Point(0, 84)
        Me.BtnAdd.Name = "BtnAdd"
        Me.BtnAdd.Size = New System.Drawing.Size(63, 28)
        Me.BtnAdd.TabIndex = 1
        Me.BtnAdd.Text = "追加"
        Me.ToolTip1.SetToolTip(Me.BtnAdd, "選択中のエリアの手前に新規のエリアを追加します。")
        Me.BtnAdd.UseVisualStyleBackColor = True
        '
        'btnRemove
        '
        Me.btnRemove.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnRemove.Location = New System.Drawing.Point(0, 112)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(63, 28)
        Me.btnRemove.TabIndex = 2
        Me.btnRemove.Text = "削除"
        Me.ToolTip1.SetToolTip(Me.btnRemove, "選択中のエリアをリストから削除します。")
        Me.btnRemove.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnSave.Location = New System.Drawing.Point(0, 233)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(63, 28)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "更新"
        Me.ToolTip1.SetToolTip(Me.btnSave, "編集内容を保存し、エリアボタンを更新します。")
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnCancel.Location = New System.Drawing.Point(0, 205)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(63, 28)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "取消"
        Me.ToolTip1.SetToolTip(Me.btnCancel, "編集を中断し、フォームを閉じます。")
        Me.btnCancel.UseVisualStyleBackColor = True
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
        Me.ControlPanel.Location = New System.Drawing.Point(598, 0)
        Me.ControlPanel.Name = "ControlPanel"
        Me.ControlPanel.Size = New System.Drawing.Size(63, 261)
        Me.ControlPanel.TabIndex = 4
        '
        'btnDown
        '
        Me.btnDown.Dock = System.Windows.Forms.DockStyle.Top
        Me.btnDown.Location = New System.Drawing.Point(0, 56)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(63, 28)
        Me.btnDown.TabIndex = 6
        Me.btnDown.Text = "↓"
        Me.ToolTip1.SetToolTip(Me.btnDown, "選択中のエリアを下へ移動します。")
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
        Me.ToolTip1.SetToolTip(Me.btnUp, "選択中のエリアを上へ移動します。")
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
        Me.ToolTip1.SetToolTip(Me.btnClear, "編集中のリストをクリアします。")
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'AreaConfigForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(661, 261)
        Me.Controls.Add(Me.ControlPanel)
        Me.Controls.Add(Me.AreaGridView)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 300)
        Me.Name = "AreaConfigForm"
        Me.Text = "表示先エリア設定"
        CType(Me.AreaGridView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ControlPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents AreaGridView As DataGridView
    Friend WithEvents BtnAdd As Button
    Friend WithEvents btnRemove As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents ControlPanel As Panel
    Friend WithEvents btnDown As Button
    Friend WithEvents btnUp As Button
    Friend WithEvents btnClear As Button
    Friend WithEvents ToolTip1 As ToolTip
End Class
