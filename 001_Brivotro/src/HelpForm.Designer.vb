<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class HelpForm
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
        Me.components = New System.ComponentModel.Container()
        Me.HelpRichTextBox = New System.Windows.Forms.RichTextBox()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.コピーToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.行の折り返しWToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem_search = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripTextBox_keyword = New System.Windows.Forms.ToolStripTextBox()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'HelpRichTextBox
        '
        Me.HelpRichTextBox.BackColor = System.Drawing.Color.White
        Me.HelpRichTextBox.ContextMenuStrip = Me.ContextMenuStrip1
        Me.HelpRichTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.HelpRichTextBox.Location = New System.Drawing.Point(0, 0)
        Me.HelpRichTextBox.Name = "HelpRichTextBox"
        Me.HelpRichTextBox.ReadOnly = True
        Me.HelpRichTextBox.Size = New System.Drawing.Size(1180, 760)
        Me.HelpRichTextBox.TabIndex = 1
        Me.HelpRichTextBox.Text = "help"
        Me.HelpRichTextBox.WordWrap = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.コピーToolStripMenuItem, Me.行の折り返しWToolStripMenuItem, Me.ToolStripMenuItem_search})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(180, 76)
        Me.ContextMenuStrip1.Text = "検索ワード"
        '
        'コピーToolStripMenuItem
        '
        Me.コピーToolStripMenuItem.Name = "コピーToolStripMenuItem"
        Me.コピーToolStripMenuItem.Size = New System.Drawing.Size(179, 24)
        Me.コピーToolStripMenuItem.Text = "コピー(&C)"
        '
        '行の折り返しWToolStripMenuItem
        '
        Me.行の折り返しWToolStripMenuItem.Checked = True
        Me.行の折り返しWToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.行の折り返しWToolStripMenuItem.Name = "行の折り返しWToolStripMenuItem"
        Me.行の折り返しWToolStripMenuItem.Size = New System.Drawing.Size(179, 24)
        Me.行の折り返しWToolStripMenuItem.Text = "行の折り返し(&W)"
        '
        'ToolStripMenuItem_search
        '
        Me.ToolStripMenuItem_search.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripTextBox_keyword})
        Me.ToolStripMenuItem_search.Name = "ToolStripMenuItem_search"
        Me.ToolStripMenuItem_search.Size = New System.Drawing.Size(179, 24)
        Me.ToolStripMenuItem_search.Text = "検索"
        '
        'ToolStripTextBox_keyword
        '
        Me.ToolStripTextBox_keyword.Name = "ToolStripTextBox_keyword"
        Me.ToolStripTextBox_keyword.Size = New System.Drawing.Size(100, 27)
        Me.ToolStripTextBox_keyword.Text = "検索ワードを入れてください"
        '
        'HelpForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1180, 760)
        Me.Controls.Add(Me.HelpRichTextBox)
        Me.Name = "HelpForm"
        Me.MinimumSize = New System.Drawing.Size(900, 650)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "iCV_BoardAssist ヘルプ"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HelpRichTextBox As System.Windows.Forms.RichTextBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents コピーToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents 行の折り返しWToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem_search As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripTextBox_keyword As ToolStripTextBox
End Class
