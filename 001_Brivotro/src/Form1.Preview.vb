' Turns Excel workbooks into numbered PNG output files, and turns PDF, PowerPoint and Excel files
' into preview page images for a paged viewer on the form. Office files are driven through COM
' automation. Each routine starts the application, exports page images, and always closes, quits
' and releases its COM objects in a Finally block. Preview state is shared across the helpers:
' previewPages, previewCurrentIndex, deletedPageNumbers and previewSessionDir. The navigation
' buttons change previewCurrentIndex and then call showCurrentPreviewPage, which loads the image
' and lets updatePreviewNavigation clamp the index and restyle the controls.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Excel to PNG"
    ''' <summary>
    ''' Exports every target sheet to PNGs in a temporary folder, then copies them to
    ''' destinationFolder as sendfileName_0001.png onward. It skips any 1-based page number in
    ''' excludedPages and renumbers the rest without gaps. For example, five pages with {2} excluded
    ''' become _0001 to _0004, taken from pages 1, 3, 4 and 5. Exceptions still propagate to the
    ''' caller, but only after the Finally block has shut Excel down and removed the temporary
    ''' folder.
    ''' </summary>
    Private Sub convertExcelToPng(ByVal excelFilePath As String, ByVal destinationFolder As String, ByVal sendfileName As String, ByVal outputDpi As Integer, Optional ByVal excludedPages As HashSet(Of Integer) = Nothing)
        If Not Directory.Exists(destinationFolder) Then
            Directory.CreateDirectory(destinationFolder)
        End If

        Dim excelApp As Object = Nothing
        Dim workbook As Object = Nothing
        Dim worksheet As Object = Nothing
        Dim sheets As List(Of ExcelSheetInfo) = Nothing
        ' A GUID-named subfolder under workDir keeps each run's intermediate PNGs apart, and the
        ' Finally block deletes it whether or not the export succeeds.
        Dim excelWorkFolder As String = Path.Combine(workDir, "excel_direct_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(excelWorkFolder)
        showExcelProgress("Excelを直接PNG変換中")

        Try
            updateExcelProgress(3, "Excelを起動しています")
            excelApp = CreateObject("Excel.Application")
            setExcelFastMode(excelApp)

            updateExcelProgress(8, "Excelファイルを開いています")
            ' The arguments 0 and True open the workbook without updating external links and as
            ' read-only, and Close(False) later discards any changes.
            workbook = excelApp.Workbooks.Open(excelFilePath, 0, True)

            updateExcelProgress(15, "印刷範囲を確認しています")
            sheets = getExcelTargetSheets(workbook)

            ' An empty sheet list aborts before any export, and the Finally block still closes
            ' Excel.
            If sheets.Count = 0 Then
                Throw New Exception("印刷範囲が設定された表示ワークシートがありません。Excel側で印刷範囲を設定してください。")
            End If

            Dim excelPngs As New List(Of String)()
            For i = 0 To sheets.Count - 1
                Dim targetSheet As ExcelSheetInfo = sheets(i)
                ' Progress runs from 18 to 85 across the sheets. With three sheets, the first pass
                ' reports 18 + CInt(1/3*67) = 40 and the last reports 85.
                updateExcelProgress(18 + CInt((i + 1) / sheets.Count * 67R), "ページを直接画像化しています (" & (i + 1).ToString() & "/" & sheets.Count.ToString() & ") " & targetSheet.SheetName)
                ' The worksheet is looked up by name on each pass and released at the end of that
                ' pass. The Finally block also passes it to releaseComObject, which covers an
                ' exception thrown mid-loop.
                worksheet = workbook.Worksheets(targetSheet.SheetName)

                ' Each sheet gets its own prefix (sheet0001, sheet0002 and so on) inside the
                ' shared work folder, and 2048 is passed alongside outputDpi.
                Dim pages As List(Of String) = exportExcelPrintAreaPagesDirect(excelApp, worksheet, targetSheet.PrintArea, excelWorkFolder, "sheet" & (i + 1).ToString("0000"), outputDpi, 2048)
                excelPngs.AddRange(pages)
                releaseComObject(worksheet)
            Next

            If excelPngs.Count = 0 Then
                Throw New Exception("Excelの画像を作成できませんでした。")
            End If

            Dim pageCounter As Integer = 0
            For i = 0 To excelPngs.Count - 1
                Dim logicalPageNumber As Integer = i + 1
                ' logicalPageNumber counts pages across all sheets in export order, so exclusions
                ' refer to that overall position, not to a page within one sheet.
                If excludedPages IsNot Nothing AndAlso excludedPages.Contains(logicalPageNumber) Then
                    Continue For
                End If

                pageCounter += 1
                Dim destinationPath As String = Path.Combine(destinationFolder, sendfileName & "_" & pageCounter.ToString("0000") & ".png")
                File.Copy(excelPngs(i), destinationPath, True)
                ' Progress fills 86 to 99 over the copied pages. With four pages, the first
                ' reports 86 + CInt(1/4*13) = 89. The final 100 is sent after the loop.
                updateExcelProgress(86 + CInt(pageCounter / Math.Max(1, excelPngs.Count) * 13R), "PNGを保存しています (" & pageCounter.ToString() & ")")
            Next

            updateExcelProgress(100, "Excel変換が完了しました")
        Finally
            ' Each cleanup step has its own Try, so a failing Close still lets Quit, the COM
            ' releases and the folder deletion run.
            Try
                If workbook IsNot Nothing Then
                    workbook.Close(False)
                End If
            Catch ex As Exception
            End Try

            Try
                If excelApp IsNot Nothing Then
                    excelApp.Quit()
                End If
            Catch ex As Exception
            End Try

            releaseComObject(worksheet)
            releaseComObject(workbook)
            releaseComObject(excelApp)

            Try
                If Directory.Exists(excelWorkFolder) Then
                    Directory.Delete(excelWorkFolder, True)
                End If
            Catch ex As Exception
            End Try

            closeExcelProgress()
        End Try

    End Sub

#End Region
#Region "Preview helpers"
    ''' <summary>
    ''' Detaches the image from the PictureBox before disposing it, so the control never keeps a
    ''' reference to a disposed image. Invalidate then repaints the empty area.
    ''' </summary>
    Private Sub disposePreviewImage()
        If monitorPictureBox.Image IsNot Nothing Then
            Dim oldImage As System.Drawing.Image = monitorPictureBox.Image
            monitorPictureBox.Image = Nothing
            oldImage.Dispose()
        End If
        monitorPictureBox.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns the preview to its empty state. The index becomes -1 and the deleted numbers are
    ''' cleared. The session folder is deleted together with every page image in it, and deletion
    ''' errors are ignored. An empty previewSessionDir means there is no session folder to remove.
    ''' </summary>
    Private Sub clearPreviewState()
        disposePreviewImage()
        previewPages.Clear()
        deletedPageNumbers.Clear()
        previewCurrentIndex = -1

        If previewSessionDir <> "" Then
            Try
                If Directory.Exists(previewSessionDir) Then
                    Directory.Delete(previewSessionDir, True)
                End If
            Catch ex As Exception
            End Try
        End If

        previewSessionDir = ""
        updatePreviewNavigation()
    End Sub

    ''' <summary>
    ''' Each call creates a new GUID-named folder and overwrites previewSessionDir, so
    ''' clearPreviewState removes only the most recently created folder.
    ''' </summary>
    Private Function createPreviewSessionDir() As String
        If Not Directory.Exists(workDir) Then
            Directory.CreateDirectory(workDir)
        End If

        previewSessionDir = Path.Combine(workDir, "preview_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(previewSessionDir)
        Return previewSessionDir
    End Function

    ''' <summary>
    ''' Reads the number after the last underscore, so "report_0012.png" gives 12. Names without
    ''' that suffix fall through to Integer.MaxValue and sort after every numbered page.
    ''' </summary>
    Private Function getPreviewPageNumberFromFile(ByVal filePath As String) As Integer
        Dim pageMatch As Match = Regex.Match(Path.GetFileName(filePath), "_(\d+)\.png$", RegexOptions.IgnoreCase)
        If pageMatch.Success Then
            Dim pageNumber As Integer = 0
            If Integer.TryParse(pageMatch.Groups(1).Value, pageNumber) Then
                Return pageNumber
            End If
        End If

        Return Integer.MaxValue
    End Function

    Private Function createPdfPreviewPages(ByVal pdfFilePath As String, ByVal previewFolder As String) As List(Of PreviewPageInfo)
        Dim pages As New List(Of PreviewPageInfo)()
        Dim sourcePdfPath As String = Path.Combine(previewFolder, "preview_source.pdf")
        ' The fixed copy name matches the preview_source_*.png pattern that is searched after
        ' rendering.
        File.Copy(pdfFilePath, sourcePdfPath, True)

        ' Large documents render at a lower resolution: 40 or more pages use 96 dpi, fewer use
        ' 120.
        Dim previewDpi As Integer = If(tryGetPdfPageCount(sourcePdfPath) >= 40, 96, 120)
        runPdf2Png(sourcePdfPath, previewFolder, previewDpi, False, 18, 87, "PDFをプレビュー変換しています")

        ' Sorting by the numeric suffix keeps _10 after _2, where plain name order would reverse
        ' them. Pages are then renumbered from 1 in that order.
        Dim pageFiles As List(Of String) = Directory.GetFiles(previewFolder, "preview_source_*.png").OrderBy(Function(pagePath As String) getPreviewPageNumberFromFile(pagePath)).ToList()
        Dim counter As Integer = 0
        For Each pageFile As String In pageFiles
            counter += 1
            pages.Add(New PreviewPageInfo(counter, pageFile, "PDF " & counter.ToString() & "ページ"))
        Next

        ' If nothing was rendered, the method throws rather than returning an empty preview.
        If pages.Count = 0 Then
            Throw New Exception("PDFのプレビュー画像を作成できませんでした。")
        End If

        Return pages
    End Function

    Private Function createPowerPointPreviewPages(ByVal pptFilePath As String, ByVal previewFolder As String) As List(Of PreviewPageInfo)
        Dim pages As New List(Of PreviewPageInfo)()
        Dim powerPointApp As Microsoft.Office.Interop.PowerPoint.Application = Nothing
        Dim powerPointPresentation As Microsoft.Office.Interop.PowerPoint.Presentation = Nothing

        Try
            powerPointApp = New Microsoft.Office.Interop.PowerPoint.Application()
            powerPointPresentation = powerPointApp.Presentations.Open(pptFilePath, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)

            ' Slide dimensions in points are doubled and then floored at 1280×720. A 960×540 slide
            ' exports at 1920×1080, while a 500×300 slide exports at 1280×720.
            Dim widthPx As Integer = Math.Max(1280, CInt(powerPointPresentation.PageSetup.SlideWidth * 2.0))
            Dim heightPx As Integer = Math.Max(720, CInt(powerPointPresentation.PageSetup.SlideHeight * 2.0))

            ' Slide indexes are 1-based and become OriginalPageNumber directly. Each slide is
            ' released in its own Finally, so a failed export does not leave that reference open.
            For slideIndex = 1 To powerPointPresentation.Slides.Count
                Dim pptSlide As Microsoft.Office.Interop.PowerPoint.Slide = Nothing
                Try
                    pptSlide = powerPointPresentation.Slides(slideIndex)
                    Dim previewImagePath As String = Path.Combine(previewFolder, "ppt_" & slideIndex.ToString("0000") & ".png")
                    pptSlide.Export(previewImagePath, "PNG", widthPx, heightPx)
                    pages.Add(New PreviewPageInfo(slideIndex, previewImagePath, "スライド " & slideIndex.ToString()))
                Finally
                    If pptSlide IsNot Nothing Then
                        Try
                            Marshal.ReleaseComObject(pptSlide)
                        Catch ex As Exception
                        End Try
                    End If
                End Try
            Next
        Finally
            Try
                If powerPointPresentation IsNot Nothing Then
                    powerPointPresentation.Close()
                End If
            Catch ex As Exception
            End Try

            Try
                If powerPointApp IsNot Nothing Then
                    powerPointApp.Quit()
                End If
            Catch ex As Exception
            End Try

            If powerPointPresentation IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(powerPointPresentation)
                Catch ex As Exception
                End Try
            End If

            If powerPointApp IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(powerPointApp)
                Catch ex As Exception
                End Try
            End If
        End Try

        ' A presentation with no slides returns an empty list; unlike the PDF and Excel paths,
        ' this path does not throw.
        Return pages
    End Function

    ''' <summary>
    ''' Follows the same COM pattern as convertExcelToPng, but writes images straight into
    ''' previewFolder at a fixed 144 dpi with 1800 passed in place of 2048. The counter runs across
    ''' sheets in the same order as logicalPageNumber: sheets of 3 and 2 pages give 1 to 5, each
    ''' labelled with its sheet name.
    ''' </summary>
    Private Function createExcelPreviewPages(ByVal excelFilePath As String, ByVal previewFolder As String) As List(Of PreviewPageInfo)
        Dim pages As New List(Of PreviewPageInfo)()
        Dim excelApp As Object = Nothing
        Dim workbook As Object = Nothing
        Dim worksheet As Object = Nothing
        Dim sheets As List(Of ExcelSheetInfo) = Nothing
        showExcelProgress("Excelプレビューを作成中")

        Try
            updateExcelProgress(5, "Excelを起動しています")
            excelApp = CreateObject("Excel.Application")
            setExcelFastMode(excelApp)

            updateExcelProgress(12, "Excelファイルを開いています")
            workbook = excelApp.Workbooks.Open(excelFilePath, 0, True)

            updateExcelProgress(20, "印刷範囲を確認しています")
            sheets = getExcelTargetSheets(workbook)

            If sheets.Count = 0 Then
                Throw New Exception("印刷範囲が設定された表示ワークシートがありません。Excel側で印刷範囲を設定してください。")
            End If

            Dim counter As Integer = 0
            For index = 0 To sheets.Count - 1
                Dim sheetInfo As ExcelSheetInfo = sheets(index)
                ' Progress spans 24 to 97. With two sheets, the passes report 24 + CInt(0.5*73) =
                ' 60 and then 97.
                updateExcelProgress(24 + CInt((index + 1) / sheets.Count * 73R), "ページを直接画像化しています (" & (index + 1).ToString() & "/" & sheets.Count.ToString() & ") " & sheetInfo.SheetName)
                worksheet = workbook.Worksheets(sheetInfo.SheetName)

                Dim posterPages As List(Of String) = exportExcelPrintAreaPagesDirect(excelApp, worksheet, sheetInfo.PrintArea, previewFolder, "excel_s" & (index + 1).ToString("0000"), 144, 1800)

                For Each pagePath As String In posterPages
                    counter += 1
                    pages.Add(New PreviewPageInfo(counter, pagePath, sheetInfo.SheetName & " - " & counter.ToString() & "ページ"))
                Next

                releaseComObject(worksheet)
            Next

            If pages.Count = 0 Then
                Throw New Exception("Excelのプレビュー画像を作成できませんでした。")
            End If

            updateExcelProgress(100, "プレビューの作成が完了しました")
        Finally
            Try
                If workbook IsNot Nothing Then
                    workbook.Close(False)
                End If
            Catch ex As Exception
            End Try

            Try
                If excelApp IsNot Nothing Then
                    excelApp.Quit()
                End If
            Catch ex As Exception
            End Try

            releaseComObject(worksheet)
            releaseComObject(workbook)
            releaseComObject(excelApp)
            closeExcelProgress()
        End Try

        Return pages
    End Function

    ''' <summary>
    ''' Always clears the old image first. An out-of-range index, or an image that fails to load,
    ''' leaves the box blank instead of raising an error.
    ''' </summary>
    Private Sub showCurrentPreviewPage()
        disposePreviewImage()
        monitorPictureBox.SizeMode = PictureBoxSizeMode.Normal

        If previewCurrentIndex < 0 OrElse previewCurrentIndex >= previewPages.Count Then
            updatePreviewNavigation()
            Return
        End If

        Dim page As PreviewPageInfo = previewPages(previewCurrentIndex)
        Try
            ' 一度ロックしたPictureBox.Imageを保持すると、後続の送信処理と元ファイル削除が失敗するため Bitmap にコピーする
            monitorPictureBox.Image = createPreviewDisplayImage(page.ImagePath)
        Catch ex As Exception
            monitorPictureBox.Image = Nothing
        End Try
        updatePreviewNavigation()
    End Sub

    ''' <summary>
    ''' Returns an independent Bitmap copy with the highlight frame drawn on it. The source image is
    ''' disposed as soon as the copy exists.
    ''' </summary>
    Private Function createPreviewDisplayImage(ByVal imagePath As String) As Image
        Using sourceImage As System.Drawing.Image = System.Drawing.Image.FromFile(imagePath)
            Dim displayBitmap As New Bitmap(sourceImage)
            applyHighlightOverlayToBitmap(displayBitmap)
            Return displayBitmap
        End Using
    End Function

    ''' <summary>
    ''' Draws a frame whose thickness scales with the image. For a 1280×720 page, the stroke is
    ''' max(8, 720\28) = 25 and the inset is max(4, 12) = 12, so the rectangle spans 1255×695 from
    ''' (12,12).
    ''' </summary>
    Private Sub applyHighlightOverlayToBitmap(ByVal targetBitmap As Bitmap)
        If targetBitmap Is Nothing Then Return

        Dim overlayColor As Color = getSelectedHighlightPreviewColor()
        ' Any optionStr other than the four named colours yields Color.Empty, which leaves the
        ' image unmarked.
        If overlayColor = Color.Empty Then Return

        Using g As Graphics = Graphics.FromImage(targetBitmap)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

            Dim strokeWidth As Integer = Math.Max(8, Math.Min(targetBitmap.Width, targetBitmap.Height) \ 28)
            Dim inset As Integer = Math.Max(4, strokeWidth \ 2)
            ' An alpha of 210 out of 255 keeps the frame slightly translucent over the page.
            Using overlayPen As Pen = New Pen(Color.FromArgb(210, overlayColor), strokeWidth)
                g.DrawRectangle(overlayPen, inset, inset, Math.Max(1, targetBitmap.Width - inset * 2 - 1), Math.Max(1, targetBitmap.Height - inset * 2 - 1))
            End Using
        End Using
    End Sub

    Private Function getSelectedHighlightPreviewColor() As Color
        Select Case optionStr
            Case "Red"
                Return Color.FromArgb(220, 58, 47)
            Case "Yellow"
                Return Color.FromArgb(232, 188, 20)
            Case "Blue"
                Return Color.FromArgb(40, 112, 207)
            Case "Green"
                Return Color.FromArgb(36, 143, 79)
            Case Else
                Return Color.Empty
        End Select
    End Function

    ''' <summary>
    ''' Clamps previewCurrentIndex into range before reading it. This lets callers set -1, or an
    ''' index past the end after a deletion, and rely on this method to correct it.
    ''' </summary>
    Private Sub updatePreviewNavigation()
        If previewPages.Count = 0 Then
            previewPageLabel.Text = "ページ 0 / 0"
            setPreviewButtonState(prevPageButton, False, False)
            setPreviewButtonState(nextPageButton, False, False)
            ' With no pages, every button is styled inactive; the danger flag is passed but only
            ' affects active styling.
            setPreviewButtonState(deletePageButton, False, True)
            Return
        End If

        If previewCurrentIndex < 0 Then
            previewCurrentIndex = 0
        End If

        If previewCurrentIndex >= previewPages.Count Then
            previewCurrentIndex = previewPages.Count - 1
        End If

        previewPageLabel.Text = "ページ " & (previewCurrentIndex + 1).ToString() & " / " & previewPages.Count.ToString()
        setPreviewButtonState(prevPageButton, previewCurrentIndex > 0, False)
        setPreviewButtonState(nextPageButton, previewCurrentIndex < previewPages.Count - 1, False)
        setPreviewButtonState(deletePageButton, True, True)

        Dim currentPage As PreviewPageInfo = previewPages(previewCurrentIndex)
        ' The tooltip shows OriginalPageNumber, which stays fixed after deletions, while the
        ' label's position number shifts.
        ToolTip1.SetToolTip(previewPageLabel, currentPage.DisplayName & "（元ページ " & currentPage.OriginalPageNumber.ToString() & "）")
    End Sub

    ''' <summary>
    ''' Buttons are never disabled. The active flag is stored in Tag and shown only through styling,
    ''' and the click handlers read Tag to ignore presses on inactive buttons.
    ''' </summary>
    Private Sub setPreviewButtonState(ByVal targetButton As Button, ByVal active As Boolean, ByVal dangerStyle As Boolean)
        If targetButton Is Nothing Then Return
        targetButton.Enabled = True
        targetButton.Tag = active

        If active Then
            If dangerStyle Then
                UiTheme.StyleDangerButton(targetButton)
            Else
                UiTheme.StyleSoftPrimaryButton(targetButton)
            End If

            targetButton.ForeColor = If(dangerStyle, UiTheme.DangerColor, UiTheme.TextColor)
            targetButton.Cursor = Cursors.Hand
        Else
            UiTheme.StyleButton(targetButton)
            targetButton.BackColor = UiTheme.SurfaceSubtleColor
            targetButton.ForeColor = UiTheme.MutedTextColor
            targetButton.FlatAppearance.BorderColor = UiTheme.BorderColor
            targetButton.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub prevPageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles prevPageButton.Click
        ' A Tag of Nothing does not block the click, but the index check that follows still stops
        ' a move past the first page.
        If prevPageButton.Tag IsNot Nothing AndAlso Not CBool(prevPageButton.Tag) Then Return
        If previewCurrentIndex <= 0 Then Return
        previewCurrentIndex -= 1
        showCurrentPreviewPage()
    End Sub

    Private Sub nextPageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nextPageButton.Click
        If nextPageButton.Tag IsNot Nothing AndAlso Not CBool(nextPageButton.Tag) Then Return
        If previewCurrentIndex >= previewPages.Count - 1 Then Return
        previewCurrentIndex += 1
        showCurrentPreviewPage()
    End Sub

    ''' <summary>
    ''' After confirmation, records the page's OriginalPageNumber in deletedPageNumbers and removes
    ''' it from previewPages; the source file is untouched. Deleting the last of three pages moves
    ''' the index from 2 to 1. Deleting the only page sets it to -1, which showCurrentPreviewPage
    ''' renders as empty.
    ''' </summary>
    Private Sub deletePageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles deletePageButton.Click
        If deletePageButton.Tag IsNot Nothing AndAlso Not CBool(deletePageButton.Tag) Then Return
        If previewCurrentIndex < 0 OrElse previewCurrentIndex >= previewPages.Count Then Return

        Dim currentPage As PreviewPageInfo = previewPages(previewCurrentIndex)
        Dim answer As DialogResult = MessageBox.Show("このページを送信対象から削除しますか？" & vbCrLf & "元ファイル自体は変更されません。", "ページ削除", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If answer <> System.Windows.Forms.DialogResult.Yes Then Return

        deletedPageNumbers.Add(currentPage.OriginalPageNumber)
        previewPages.RemoveAt(previewCurrentIndex)

        If previewCurrentIndex >= previewPages.Count Then
            previewCurrentIndex = previewPages.Count - 1
        End If

        showCurrentPreviewPage()
    End Sub

#End Region
End Class
