' Sets up the highlight-option radio buttons and the file-type label, and takes a source file from
' an open dialog or from a drop on the monitor picture box, passing its path to setSource. For
' Excel sources it turns the combo box choice into an ExcelScaleMode, lists the visible sheets
' that have a print area, and writes page setup for each sheet while Excel print communication is
' off, reporting progress as it goes. COM objects are released through releaseComObject, including
' in Finally blocks, so an exception partway through does not leave references held. Changing the
' scale mode saves the print config and reloads the current Excel source, so the new setting takes
' effect at once. Converted PNG pages are collected by base name and ordered by page number.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resets the highlight group: hides opRadioButton5, lays out five choices in two rows, and
    ''' stores a colour name in each Tag (empty for "none"). It ends with "none" checked and
    ''' optionStr empty.
    ''' </summary>
    Public Sub LoadOptionConfig()

        ' モニター用
        opRadioButton5.Visible = False
        ' Unchecking as well as hiding keeps the hidden choice from staying selected.
        opRadioButton5.Checked = False

        opRadioButton0.Visible = True
        opRadioButton1.Visible = True
        opRadioButton2.Visible = True
        opRadioButton3.Visible = True
        opRadioButton4.Visible = True

        opRadioButton0.Text = "なし"
        opRadioButton0.Tag = ""
        opRadioButton1.Text = "赤枠"
        opRadioButton1.Tag = "Red"
        opRadioButton2.Text = "黄枠"
        opRadioButton2.Tag = "Yellow"
        opRadioButton3.Text = "青枠"
        opRadioButton3.Tag = "Blue"
        opRadioButton4.Text = "緑枠"
        opRadioButton4.Tag = "Green"

        opRadioButton0.Location = New Point(14, 34)
        opRadioButton1.Location = New Point(86, 34)
        opRadioButton2.Location = New Point(158, 34)
        opRadioButton3.Location = New Point(14, 68)
        opRadioButton4.Location = New Point(86, 68)

        ToolTip1.SetToolTip(opRadioButton0, "ハイライトなし")
        ToolTip1.SetToolTip(opRadioButton1, "赤枠ハイライト")
        ToolTip1.SetToolTip(opRadioButton2, "黄枠ハイライト")
        ToolTip1.SetToolTip(opRadioButton3, "青枠ハイライト")
        ToolTip1.SetToolTip(opRadioButton4, "緑枠ハイライト")

        opRadioButton1.Checked = False
        opRadioButton2.Checked = False
        opRadioButton3.Checked = False
        opRadioButton4.Checked = False

        ' The other buttons are cleared first, then "none" is checked. optionStr is cleared to
        ' match that choice's empty Tag.
        opRadioButton0.Checked = True
        optionStr = ""

    End Sub

    ''' <summary>
    ''' Reads the type config as Shift_JIS and shows its first line in sendFileTypeLabel. An empty
    ''' file leaves the label unchanged, and any read error, such as a missing file, falls back to
    ''' "Source".
    ''' </summary>
    Public Sub LoadTypeConfig()

        Try
            Using reader As New StreamReader(TypeConfigPath, System.Text.Encoding.GetEncoding("Shift_JIS"))

                ' ファイルの内容をすべて読み込む
                Dim text As String = reader.ReadToEnd.Trim

                ' ファイルの内容が空でないとき
                If text <> "" Then
                    ' エラー無く、ファイルの読み込みが終ったときの処理

                    '改行で区切って配列に格納する
                    Dim splitStr As String() = Split(text, vbCrLf)

                    ' Only the first line is used. Because the split is on vbCrLf, a file with
                    ' LF-only line endings puts the whole text into splitStr(0).
                    sendFileTypeLabel.Text = "ファイルタイプ：" + splitStr(0)
                End If
            End Using

        Catch ex As Exception
            sendFileTypeLabel.Text = "ファイルタイプ：Source"
        End Try


    End Sub
    Private Sub refButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles refButton.Click

        ' ファイルを選択するダイアログボックスの初期設定や開始はこのコードで行っています
        Dim ofd As New OpenFileDialog()

        ' ダイアログボックスのタイトルを設定
        ofd.Title = "ファイルを選択してください"

        ' ファイルのフィルタを設定
        ofd.Filter = "対応ファイル (*.pdf;*.pptx;*.ppt;*.xlsx;*.xlsm;*.xls;*.xlsb;*.jpg;*.png;*.bmp;*.gif)|*.pdf;*.pptx;*.ppt;*.xlsx;*.xlsm;*.xls;*.xlsb;*.jpg;*.png;*.bmp;*.gif" &
                     "|Excelファイル (*.xlsx;*.xlsm;*.xls;*.xlsb)|*.xlsx;*.xlsm;*.xls;*.xlsb" &
                     "|PowerPointファイル (*.pptx;*.ppt)|*.pptx;*.ppt" &
                     "|PDFファイル (*.pdf)|*.pdf" &
                     "|画像ファイル (*.jpg;*.png;*.bmp;*.gif)|*.jpg;*.png;*.bmp;*.gif" &
             "|すべてのファイル (*.*)|*.*"

        ' The saved folder is only checked for being null or empty, not for existing on disk.
        If Not String.IsNullOrEmpty(My.Settings.lastSelectedFolder) Then
            ' 最後に選択したフォルダが存在する場合

            ofd.InitialDirectory = My.Settings.lastSelectedFolder
        Else
            '最後に選択したフォルダーの記録がない場合

            ' ダイアログボックスの初期フォルダーを設定
            ofd.InitialDirectory = "C:\"
        End If

        ' ファイルが選択された場合に実行
        If ofd.ShowDialog() = DialogResult.OK Then

            Dim filePath As String = ofd.FileName

            ' 選択されたフォルダを設定に保存
            My.Settings.lastSelectedFolder = Path.GetDirectoryName(filePath)
            ' The folder is saved before setSource runs, so it is kept even if loading the file
            ' fails.
            My.Settings.Save()

            setSource(ofd.FileName)
        End If
    End Sub
    Private Sub monitorPictureBox_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles monitorPictureBox.DragEnter
        ' ファイルがドラッグされた場合に処理
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' The loop sets Effect once per file, so the last file decides. For example, dragging
            ' a.pdf and then b.txt gives None, even though only the first file is used on drop.
            Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())

            ' 複数のファイルがドラッグされている場合
            For Each file As String In files
                ' ドラッグされたファイルのパスを取得

                ' 拡張子で分岐する
                Dim extension As String = Path.GetExtension(file).ToLower()

                Select Case LCase(extension)
                    Case ".pptx", ".ppt", ".xlsx", ".xlsm", ".xls", ".xlsb", ".jpg", ".png", ".bmp", ".gif", ".pdf"
                        ' 対応ファイルの時
                        ' また、 ドラッグ中が マウスアイコンの後ろに ＋アイコンが出る
                        e.Effect = DragDropEffects.Copy
                    Case Else
                        'マウスカーソルの後ろに不許可マークが出る
                        e.Effect = DragDropEffects.None
                End Select
            Next
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub monitorPictureBox_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles monitorPictureBox.DragDrop
        ' ドラッグされたファイルをソースに設定
        Dim fileNames As String() = CType(e.Data.GetData(DataFormats.FileDrop, False), String())

        ' Only fileNames(0) is loaded; any other dropped files are ignored.
        Debug.WriteLine("fileNames(0)=" + fileNames(0))

        setSource(fileNames(0))

    End Sub


    ''' <summary>
    ''' The match ignores case, so ".XLSX" returns True. The text must include the leading dot, as
    ''' Path.GetExtension returns it.
    ''' </summary>
    Private Function isExcelExtension(extensionText As String) As Boolean

        Select Case LCase(extensionText)
            Case ".xlsx", ".xlsm", ".xls", ".xlsb"
                Return True
            Case Else
                Return False
        End Select

    End Function

    Private Sub initializeExcelScaleModeComboBox()

        ' The flag keeps SelectedIndexChanged from saving config and reloading the source while
        ' the items are rebuilt and the default, index 1 (fit to one page), is selected.
        suppressExcelScaleModeEvent = True

        ExcelScaleModeComboBox.Items.Clear()
        ExcelScaleModeComboBox.Items.Add("元（100%）")
        ExcelScaleModeComboBox.Items.Add("1ページ（フィット）")
        ExcelScaleModeComboBox.Items.Add("1ページ（余白あり）")
        ExcelScaleModeComboBox.Items.Add("横幅揃え")
        ExcelScaleModeComboBox.Items.Add("縦幅揃え")
        ExcelScaleModeComboBox.Items.Add("指定倍率")

        ExcelScaleModeComboBox.SelectedIndex = 1

        suppressExcelScaleModeEvent = False

    End Sub

    ''' <summary>
    ''' Index order must match the order of items added in initializeExcelScaleModeComboBox. No
    ''' selection (-1) or any other index falls back to FitOnePage.
    ''' </summary>
    Private Function getSelectedExcelScaleMode() As ExcelScaleMode

        Select Case ExcelScaleModeComboBox.SelectedIndex
            Case 0
                Return ExcelScaleMode.OriginalMode
            Case 1
                Return ExcelScaleMode.FitOnePage
            Case 2
                Return ExcelScaleMode.FitOnePageWithMargin
            Case 3
                Return ExcelScaleMode.FitWidth
            Case 4
                Return ExcelScaleMode.FitHeight
            Case 5
                Return ExcelScaleMode.CustomPercent
            Case Else
                Return ExcelScaleMode.FitOnePage
        End Select

    End Function

    Private Sub updateExcelScalePanelVisibility()

        ExcelScalePanel.Visible = isExcelExtension(sourceExtension)

    End Sub
    ''' <summary>
    ''' Walks the worksheets by 1-based COM index and keeps only visible sheets whose print area
    ''' from getExcelPrintArea is not empty, recording each sheet's name and area.
    ''' </summary>
    Private Function getExcelTargetSheets(workbook As Object) As List(Of ExcelSheetInfo)

        Dim sheets As New List(Of ExcelSheetInfo)

        Dim worksheet As Object = Nothing

        Dim i As Integer

        Try
            For i = 1 To CInt(workbook.Worksheets.Count)

                worksheet = workbook.Worksheets(i)

                ' -1 = xlSheetVisible
                If CInt(worksheet.Visible) = -1 Then

                    Dim printArea As String = getExcelPrintArea(worksheet)

                    If printArea <> "" Then
                        sheets.Add(New ExcelSheetInfo(CStr(worksheet.Name), printArea))
                    End If

                End If

                ' Each sheet is released inside the loop; the Finally covers a sheet still held
                ' when an exception interrupts an iteration.
                releaseComObject(worksheet)

            Next
        Finally
            releaseComObject(worksheet)
        End Try

        Return sheets

    End Function

    ''' <summary>
    ''' OriginalMode leaves page setup untouched. FitOnePageWithMargin only sets a 1×1 fit, keeping
    ''' the existing margins, orientation and headers. Every other mode sets the print area, picks
    ''' orientation from the range size, zeroes the margins, clears headers, footers and headings,
    ''' and then applies its own scaling.
    ''' </summary>
    Private Sub applyExcelScaleMode(worksheet As Object, printArea As String, scaleMode As ExcelScaleMode)

        If scaleMode = ExcelScaleMode.OriginalMode Then Exit Sub

        Dim pageSetup As Object = Nothing
        Dim targetRange As Object = Nothing

        Try
            pageSetup = worksheet.PageSetup

            If scaleMode = ExcelScaleMode.FitOnePageWithMargin Then

                pageSetup.Zoom = False
                pageSetup.FitToPagesWide = 1
                pageSetup.FitToPagesTall = 1

                Exit Sub

            End If

            ' Range(printArea) needs a valid reference; if it throws, the Finally still releases
            ' pageSetup.
            targetRange = worksheet.Range(printArea)

            pageSetup.PrintArea = printArea

            ' 印刷範囲の幅と高さを比較して、用紙向きを決定（幅が高さ以上のときは横に印刷）
            Dim width_ As Double = 0
            Dim height_ As Double = 0

            ' A failed size read is ignored: width and height stay 0 and the orientation is left
            ' as it was.
            Try
                width_ = CDbl(targetRange.Width)
                height_ = CDbl(targetRange.Height)
            Catch ex As Exception

            End Try


            If width_ > 0 AndAlso height_ > 0 Then
                ' For example, a 600×400 point range becomes landscape and a 400×600 range becomes
                ' portrait. A square range also becomes landscape.
                If width_ >= height_ Then
                    ' 2 = xlLandscape
                    pageSetup.Orientation = 2
                Else
                    ' 1 = xlPortrait
                    pageSetup.Orientation = 1
                End If
            End If

            ' マージンを0にする
            pageSetup.LeftMargin = 0
            pageSetup.RightMargin = 0
            pageSetup.TopMargin = 0
            pageSetup.BottomMargin = 0
            pageSetup.HeaderMargin = 0
            pageSetup.FooterMargin = 0
            pageSetup.CenterHorizontally = False
            pageSetup.CenterVertically = False

            ' ページヘッダーとページフッターを削除する
            pageSetup.LeftHeader = ""         ' 上左
            pageSetup.CenterHeader = ""         ' 上中央
            pageSetup.RightHeader = ""         ' 上右
            pageSetup.LeftFooter = ""         ' 下左
            pageSetup.CenterFooter = ""         ' 下中央
            pageSetup.RightFooter = ""         ' 下右

            ' A1等の行・列見出しを印刷しない
            pageSetup.PrintHeadings = False

            ' Zoom is cleared before the fit settings below, because Excel only honours FitToPages
            ' when Zoom is False. The custom percent mode sets Zoom again.
            pageSetup.Zoom = False

            Select Case scaleMode

                Case ExcelScaleMode.FitOnePage
                    pageSetup.FitToPagesWide = 1
                    pageSetup.FitToPagesTall = 1

                Case ExcelScaleMode.FitWidth
                    pageSetup.FitToPagesWide = 1
                    ' Setting False for one axis leaves the page count on that axis free, so only
                    ' the other axis is fitted to one page.
                    pageSetup.FitToPagesTall = False

                Case ExcelScaleMode.FitHeight
                    pageSetup.FitToPagesWide = False
                    pageSetup.FitToPagesTall = 1

                Case ExcelScaleMode.CustomPercent
                    ' Assigning a percentage to Zoom turns fit-to-pages off again, so this mode
                    ' scales by excelCustomScalePercent alone.
                    pageSetup.Zoom = excelCustomScalePercent

            End Select

        Finally
            releaseComObject(targetRange)
            releaseComObject(pageSetup)
        End Try

    End Sub

    ''' <summary>
    ''' Applies the selected mode to each listed sheet, looked up by name. Print communication is
    ''' turned off for the batch and turned back on in Finally, even after an error.
    ''' </summary>
    Private Sub applyExcelScaleModeToWorkbook(excelApp As Object, workbook As Object, targetSheets As List(Of ExcelSheetInfo), Optional progressStart As Integer = -1, Optional progressEnd As Integer = -1)

        If targetSheets Is Nothing OrElse targetSheets.Count = 0 Then Exit Sub

        Dim worksheet As Object = Nothing
        Dim scaleMode As ExcelScaleMode = getSelectedExcelScaleMode()
        Dim count As Integer = 0

        Try

            setExcelPrintCommunication(excelApp, False)

            For Each sheetInfo As ExcelSheetInfo In targetSheets
                count += 1

                If progressStart >= 0 AndAlso progressEnd >= progressStart Then
                    ' Progress is shown only when progressStart >= 0 and progressEnd >=
                    ' progressStart, so the -1 defaults turn it off. For example, with start 20,
                    ' end 60 and 4 sheets, sheet 2 reports 20 + CInt(1/4×40) = 30 before and 40
                    ' after.
                    Dim beforeValue As Integer = progressStart + CInt((count - 1) / Math.Max(1, targetSheets.Count) * (progressEnd - progressStart))
                    updateExcelProgress(beforeValue, "ページ割り付けを設定しています (" & count.ToString() & "/" & targetSheets.Count.ToString() & ") " & sheetInfo.SheetName)
                End If

                worksheet = workbook.Worksheets(sheetInfo.SheetName)

                applyExcelScaleMode(worksheet, sheetInfo.PrintArea, scaleMode)

                releaseComObject(worksheet)

                If progressStart >= 0 AndAlso progressEnd >= progressStart Then
                    Dim afterValue As Integer = progressStart + CInt(count / Math.Max(1, targetSheets.Count) * (progressEnd - progressStart))
                    updateExcelProgress(afterValue, "ページ割り付け完了 (" & count.ToString() & "/" & targetSheets.Count.ToString() & ") " & sheetInfo.SheetName)
                End If

            Next

        Finally
            setExcelPrintCommunication(excelApp, True)
            releaseComObject(worksheet)
        End Try

    End Sub

    Private Function collectConvertedPngFiles(outputFolder As String, outputBaseName As String) As List(Of String)

        ' Matches files named base_*.png and sorts them by the value getPreviewPageNumberFromFile
        ' returns rather than by file name text. Any other file starting with the base name and an
        ' underscore is matched too.
        Return Directory.GetFiles(outputFolder, outputBaseName & "_*.png").OrderBy(Function(path) getPreviewPageNumberFromFile(path)).ToList()

    End Function

    Private Sub ExcelScaleModeComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ExcelScaleModeComboBox.SelectedIndexChanged

        ' Ignores the change events raised while the combo box is being filled.
        If suppressExcelScaleModeEvent Then Exit Sub

        saveExcelPrintConfig()

        ' The current source is reloaded only when it is an Excel file that still exists, so the
        ' new scaling is applied. The config is saved before the reload, whether or not a reload
        ' happens.
        If isExcelExtension(sourceExtension) AndAlso sourceFilePath <> "" AndAlso File.Exists(sourceFilePath) Then
            setSource(sourceFilePath)
        End If

    End Sub

    Private Sub ExcelPrintSettingsButton_Click(sender As Object, e As EventArgs) Handles ExcelPrintSettingsButton.Click

        showExcelPrintSettingsDialog()

    End Sub

End Class
