Imports System.IO

''' <summary>
''' Modal dialog that lists the images registered in one area folder, each with a delete button.
''' </summary>
Public Class AreaPreviewForm
    Inherits Form

    ''' <summary>
    ''' Set once in the constructor. Every rebuild rereads this folder from disk, so the list always
    ''' shows what the folder holds at that moment.
    ''' </summary>
    Private ReadOnly folderPath As String
    Private listPanel As FlowLayoutPanel
    Private closeButton As Button

    Public Sub New(areaName As String, areaFolderPath As String)
        folderPath = areaFolderPath
        Me.Text = "登録済み画像 - " & areaName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(560, 480)

        ' With top-down flow and no wrapping, the rows form a single column. Each row is 110 px
        ' high plus its margins, so about three rows fit in the 410 px panel before the scroll bar
        ' appears.
        listPanel = New FlowLayoutPanel() With {
            .Location = New Point(12, 12),
            .Size = New Size(536, 410),
            .AutoScroll = True,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False
        }

        ' Because DialogResult is Cancel, a click closes the modal dialog without any handler.
        ' Setting CancelButton below makes Esc close it the same way.
        closeButton = New Button() With {
            .Location = New Point(468, 436),
            .Size = New Size(80, 30),
            .Text = "閉じる",
            .DialogResult = DialogResult.Cancel
        }

        Me.Controls.Add(listPanel)
        Me.Controls.Add(closeButton)
        Me.CancelButton = closeButton
        UiTheme.ApplyForm(Me)
        UiTheme.StyleButton(closeButton)
        ' Runs after both controls are added, because LoadImages fills listPanel.
        LoadImages()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the folder: the image kinds that registration writes, in name order.
    ''' </summary>
    Private Sub LoadImages()
        ' The loop works on a copy from ToList, because disposing a control removes it from
        ' listPanel.Controls and would change the collection during the loop.
        For Each oldControl As Control In listPanel.Controls.Cast(Of Control)().ToList()
            oldControl.Dispose()
        Next

        Dim imageFiles As New List(Of String)()
        If Directory.Exists(folderPath) Then
            ' Extensions are lowercased before matching, so "A.PNG" is listed but ".jpeg" is not.
            ' Names are sorted without regard to case, so "a.png" comes before "B.png".
            imageFiles = Directory.GetFiles(folderPath).Where(Function(filePath) {".png", ".jpg", ".bmp", ".gif"}.Contains(Path.GetExtension(filePath).ToLowerInvariant())).OrderBy(Function(filePath) Path.GetFileName(filePath), StringComparer.OrdinalIgnoreCase).ToList()
        End If

        ' The message tells a missing folder apart from an empty one, and shows the path only when
        ' the folder is missing.
        If imageFiles.Count = 0 Then
            listPanel.Controls.Add(New Label() With {
                .AutoSize = True,
                .Font = UiTheme.PreviewSubFont,
                .ForeColor = UiTheme.MutedTextColor,
                .Text = If(Directory.Exists(folderPath), "登録済みの画像はありません。", "フォルダーが見つかりません。" & vbCrLf & folderPath)
            })
            Return
        End If

        For Each imagePath As String In imageFiles
            listPanel.Controls.Add(CreateImageRow(imagePath))
        Next
    End Sub

    Private Function CreateImageRow(imagePath As String) As Panel
        Dim row As New Panel() With {
            .Size = New Size(510, 110),
            .BackColor = UiTheme.SurfaceSubtleColor
        }

        ' The thumbnail is a copy in memory, so the file is not kept open and can be deleted.
        Dim thumbnail As New PictureBox() With {
            .Location = New Point(6, 6),
            .Size = New Size(160, 98),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = UiTheme.PreviewBackgroundColor
        }
        ' If loading fails, the thumbnail stays blank but the row is still added, so the file can
        ' still be deleted.
        Try
            Using sourceImage As Image = Image.FromFile(imagePath)
                thumbnail.Image = New Bitmap(sourceImage)
            End Using
        Catch ex As Exception
        End Try

        Dim nameLabel As New Label() With {
            .AutoSize = False,
            .Location = New Point(178, 10),
            .Size = New Size(320, 50),
            .Font = UiTheme.StrongFont,
            .ForeColor = UiTheme.TextColor,
            .Text = Path.GetFileName(imagePath)
        }

        Dim deleteButton As New Button() With {
            .Location = New Point(418, 70),
            .Size = New Size(80, 30),
            .Text = "削除",
            .Tag = imagePath
        }
        AddHandler deleteButton.Click, AddressOf deleteButton_Click
        UiTheme.StyleDangerButton(deleteButton)

        row.Controls.Add(thumbnail)
        row.Controls.Add(nameLabel)
        row.Controls.Add(deleteButton)
        Return row
    End Function

    Private Sub deleteButton_Click(sender As Object, e As EventArgs)
        Dim imagePath As String = CStr(CType(sender, Button).Tag)
        If MessageBox.Show(Path.GetFileName(imagePath) & " を削除しますか？", "確認", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' On failure an error box shows the system message, and the list is still rebuilt.
        Try
            File.Delete(imagePath)
        Catch ex As Exception
            MessageBox.Show("画像を削除できませんでした。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The list is rebuilt from disk rather than by removing one row, so it matches the folder
        ' whether or not the delete succeeded.
        LoadImages()
    End Sub
End Class
