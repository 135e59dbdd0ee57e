' Turns an Excel print area into PNG page images, converts PDFs to PNGs through an external
' converter process, and shows a progress dialog on its own thread while that work runs.
' exportExcelPrintAreaPagesDirect captures the print area once as a bitmap, then either scales it
' whole or slices it into a row-major page grid laid out on paper with margins. runPdf2Png
' launches the converter, polls the output folder and reports through updateExcelProgress. The
' dialog lives in shared excelProgress fields: showExcelProgress must run first,
' updateExcelProgress may then be called any number of times, and closeExcelProgress tears the
' dialog down and clears the fields. The remaining helpers drive Excel through late-bound COM
' calls on Object, which Option Strict Off allows, and release each COM reference they obtain.
Option Strict Off
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "ExcelAddIn"

    ''' <summary>
    ''' Returns the written file paths in page order: one path in FitOnePage mode, otherwise
    ''' pageRowCount times pageColumnCount paths. The output folder is created if it is missing.
    ''' </summary>
    Private Function exportExcelPrintAreaPagesDirect(excelApp As Object, worksheet As Object, printArea As String, outputFolder As String, baseName As String, outputDpi As Integer, maxLongSidePixels As Integer) As List(Of String)
        Dim result As New List(Of String)
        If Not Directory.Exists(outputFolder) Then
            Directory.CreateDirectory(outputFolder)
        End If

        Dim printAreaWidthPoint As Double = 0
        Dim printAreaHeightPoint As Double = 0
        ' The point size maps page slices from sheet points onto bitmap pixels, and without it no
        ' page grid can be computed. The failure is fatal even in FitOnePage mode, which does not
        ' use the size.
        If Not getExcelPrintAreaPointSize(worksheet, printArea, printAreaWidthPoint, printAreaHeightPoint) Then
            Throw New Exception("Excel印刷範囲のサイズを取得できませんでした。")
        End If

        ' The print area is captured once and every page is cut from this one bitmap; Using
        ' disposes it after the last page is written.
        Using printAreaBitmap As Bitmap = captureExcelPrintAreaBitmap(excelApp, worksheet, printArea)
            If getSelectedExcelScaleMode() = ExcelScaleMode.FitOnePage Then
                Dim sourceWidth As Integer = printAreaBitmap.Width
                Dim sourceHeight As Integer = printAreaBitmap.Height
                ' Source pixels are scaled by outputDpi/96, treating the capture as 96 dpi; for
                ' example, 192 dpi doubles a 1000x700 capture to 2000x1400. The 0.25 floor keeps
                ' tiny or zero dpi values from collapsing the image.
                Dim fullPageScale As Double = Math.Max(0.25, outputDpi / 96.0)
                Dim fullOutputWidth As Integer = Math.Max(1, CInt(sourceWidth * fullPageScale))
                Dim fullOutputHeight As Integer = Math.Max(1, CInt(sourceHeight * fullPageScale))

                ' A positive maxLongSidePixels caps the longer side while keeping the aspect
                ' ratio: with a cap of 1600, 2000x1400 gets rate 0.8 and becomes 1600x1120. Zero
                ' or a negative value means no cap.
                If maxLongSidePixels > 0 Then
                    Dim longSide As Integer = Math.Max(fullOutputWidth, fullOutputHeight)
                    If longSide > maxLongSidePixels Then
                        Dim resizeRate As Double = maxLongSidePixels / longSide
                        fullOutputWidth = Math.Max(1, CInt(fullOutputWidth * resizeRate))
                        fullOutputHeight = Math.Max(1, CInt(fullOutputHeight * resizeRate))
                    End If
                End If

                Dim fullOutputFilePath As String = Path.Combine(outputFolder, baseName & "_0001.png")
                ' When the size is unchanged (96 dpi and no cap hit), the capture is saved
                ' directly and no resample is done.
                If fullOutputWidth = sourceWidth AndAlso fullOutputHeight = sourceHeight Then
                    printAreaBitmap.Save(fullOutputFilePath, Imaging.ImageFormat.Png)
                Else
                    Using resizedBitmap As New Bitmap(fullOutputWidth, fullOutputHeight, Imaging.PixelFormat.Format32bppArgb)
                        Using g As Graphics = Graphics.FromImage(resizedBitmap)
                            ' Clearing to white first gives an opaque background behind any
                            ' transparent pixels of the capture.
                            g.Clear(Color.White)
                            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            g.DrawImage(printAreaBitmap,
                                        New Rectangle(0, 0, fullOutputWidth, fullOutputHeight),
                                        New Rectangle(0, 0, sourceWidth, sourceHeight),
                                        GraphicsUnit.Pixel)
                        End Using
                        resizedBitmap.Save(fullOutputFilePath, Imaging.ImageFormat.Png)
                    End Using
                End If
                ' The single image uses the same _0001 suffix as the paged path, so callers see
                ' one naming scheme.
                result.Add(fullOutputFilePath)
                Return result
            End If

            ' The 210 x 297 mm portrait defaults stay in effect unless getPaperSizeMm changes them
            ' from excelPaperSizeName.
            Dim paperWidthMm As Double = 210
            Dim paperHeightMm As Double = 297
            getPaperSizeMm(excelPaperSizeName, paperWidthMm, paperHeightMm)

            ' Any orientation name other than 横 renders portrait. Landscape swaps width and
            ' height, so every later calculation works on the rotated paper.
            Dim renderOrientation As String = If(excelOrientationName = "横", "横", "縦")
            If renderOrientation = "横" Then
                Dim widthWork As Double = paperWidthMm
                paperWidthMm = paperHeightMm
                paperHeightMm = widthWork
            End If

            ' Negative margins are clamped to zero, and a pair that fills or exceeds the paper
            ' dimension is dropped entirely: 110 + 110 mm side margins on 210 mm paper become 0 +
            ' 0, which keeps the printable size positive.
            Dim marginLeftMm As Double = Math.Max(0, excelMarginLeftMm)
            Dim marginRightMm As Double = Math.Max(0, excelMarginRightMm)
            Dim marginTopMm As Double = Math.Max(0, excelMarginTopMm)
            Dim marginBottomMm As Double = Math.Max(0, excelMarginBottomMm)
            If marginLeftMm + marginRightMm >= paperWidthMm Then
                marginLeftMm = 0
                marginRightMm = 0
            End If
            If marginTopMm + marginBottomMm >= paperHeightMm Then
                marginTopMm = 0
                marginBottomMm = 0
            End If

            Dim printableWidthPoint As Double = mmToPoint(paperWidthMm - marginLeftMm - marginRightMm)
            Dim printableHeightPoint As Double = mmToPoint(paperHeightMm - marginTopMm - marginBottomMm)
            If printableWidthPoint <= 0 OrElse printableHeightPoint <= 0 Then
                Throw New Exception("用紙サイズと余白の設定が不正です。")
            End If

            ' sheetScale converts sheet points to paper points. FitOnePageWithMargin takes the
            ' smaller ratio so both dimensions fit. FitWidth and FitHeight fit one axis and let
            ' the other overflow onto more pages. CustomPercent uses the percentage with a 10%
            ' floor, and every other mode prints at 100%.
            Dim sheetScale As Double = 1.0
            Select Case getSelectedExcelScaleMode()
                Case ExcelScaleMode.FitOnePageWithMargin
                    sheetScale = Math.Min(printableWidthPoint / printAreaWidthPoint,
                                          printableHeightPoint / printAreaHeightPoint)
                Case ExcelScaleMode.FitWidth
                    sheetScale = printableWidthPoint / printAreaWidthPoint
                Case ExcelScaleMode.FitHeight
                    sheetScale = printableHeightPoint / printAreaHeightPoint
                Case ExcelScaleMode.CustomPercent
                    sheetScale = Math.Max(0.1, excelCustomScalePercent / 100.0)
                Case Else
                    sheetScale = 1.0
            End Select
            ' Guards against a zero or negative ratio, so the divisions below never divide by it.
            If sheetScale <= 0 Then
                sheetScale = 1.0
            End If

            ' These give how many sheet points fit on one page: a printable 500 pt at scale 0.5
            ' covers 1000 pt of sheet.
            Dim sheetPageWidthPoint As Double = printableWidthPoint / sheetScale
            Dim sheetPageHeightPoint As Double = printableHeightPoint / sheetScale
            If sheetPageWidthPoint <= 0 Then sheetPageWidthPoint = printAreaWidthPoint
            If sheetPageHeightPoint <= 0 Then sheetPageHeightPoint = printAreaHeightPoint

            ' Page counts round up so any remainder gets its own page: 1500 pt of sheet over 1000
            ' pt per page gives 2 columns.
            Dim pageColumnCount As Integer = Math.Max(1, CInt(Math.Ceiling(printAreaWidthPoint / sheetPageWidthPoint)))
            Dim pageRowCount As Integer = Math.Max(1, CInt(Math.Ceiling(printAreaHeightPoint / sheetPageHeightPoint)))
            ' Forcing a 1x1 grid for FitOnePageWithMargin means floating-point rounding in the
            ' ratio cannot add a second page.
            If getSelectedExcelScaleMode() = ExcelScaleMode.FitOnePageWithMargin Then
                pageColumnCount = 1
                pageRowCount = 1
            End If

            ' Page pixels come from the paper size in mm at outputDpi: 210 mm at 300 dpi is 210 /
            ' 25.4 * 300, about 2480 px. The same long-side cap then applies to the whole page, so
            ' margins and content shrink together.
            Dim outputWidth As Integer = Math.Max(1, CInt(paperWidthMm / 25.4 * outputDpi))
            Dim outputHeight As Integer = Math.Max(1, CInt(paperHeightMm / 25.4 * outputDpi))
            If maxLongSidePixels > 0 Then
                Dim longSide As Integer = Math.Max(outputWidth, outputHeight)
                If longSide > maxLongSidePixels Then
                    Dim resizeRate As Double = maxLongSidePixels / longSide
                    outputWidth = Math.Max(1, CInt(outputWidth * resizeRate))
                    outputHeight = Math.Max(1, CInt(outputHeight * resizeRate))
                End If
            End If

            ' Margins are converted in proportion to the final page size, so they stay correct
            ' after capping: 20 mm of 210 mm on a 2480 px page is 236 px.
            Dim outputMarginLeft As Integer = CInt(outputWidth * (marginLeftMm / paperWidthMm))
            Dim outputMarginRight As Integer = CInt(outputWidth * (marginRightMm / paperWidthMm))
            Dim outputMarginTop As Integer = CInt(outputHeight * (marginTopMm / paperHeightMm))
            Dim outputMarginBottom As Integer = CInt(outputHeight * (marginBottomMm / paperHeightMm))
            Dim printableWidth As Integer = Math.Max(1, outputWidth - outputMarginLeft - outputMarginRight)
            Dim printableHeight As Integer = Math.Max(1, outputHeight - outputMarginTop - outputMarginBottom)

            Dim pageIndex As Integer = 0
            For pageRow As Integer = 0 To pageRowCount - 1
                For pageColumn As Integer = 0 To pageColumnCount - 1
                    pageIndex += 1
                    ' Each page takes the next block of sheet points, left to right and then top
                    ' to bottom. The last column or row is narrower when the print area does not
                    ' divide evenly.
                    Dim sourcePointLeft As Double = pageColumn * sheetPageWidthPoint
                    Dim sourcePointTop As Double = pageRow * sheetPageHeightPoint
                    Dim sourcePointWidth As Double = Math.Min(sheetPageWidthPoint, printAreaWidthPoint - sourcePointLeft)
                    Dim sourcePointHeight As Double = Math.Min(sheetPageHeightPoint, printAreaHeightPoint - sourcePointTop)

                    ' Points map to bitmap pixels in proportion to the print area. The start is
                    ' floored and the size rounded up so adjacent slices leave no gap, and the
                    ' start is clamped inside the bitmap.
                    Dim sourceX As Integer = Math.Max(0, Math.Min(printAreaBitmap.Width - 1,
                        CInt(Math.Floor(sourcePointLeft / printAreaWidthPoint * printAreaBitmap.Width))))
                    Dim sourceY As Integer = Math.Max(0, Math.Min(printAreaBitmap.Height - 1,
                        CInt(Math.Floor(sourcePointTop / printAreaHeightPoint * printAreaBitmap.Height))))
                    Dim sourceWidth As Integer = Math.Max(1,
                        CInt(Math.Ceiling(sourcePointWidth / printAreaWidthPoint * printAreaBitmap.Width)))
                    Dim sourceHeight As Integer = Math.Max(1,
                        CInt(Math.Ceiling(sourcePointHeight / printAreaHeightPoint * printAreaBitmap.Height)))
                    ' Trimming the size stops the rounded-up width or height from reading past the
                    ' right or bottom edge of the capture.
                    If sourceX + sourceWidth > printAreaBitmap.Width Then
                        sourceWidth = printAreaBitmap.Width - sourceX
                    End If
                    If sourceY + sourceHeight > printAreaBitmap.Height Then
                        sourceHeight = printAreaBitmap.Height - sourceY
                    End If

                    ' Destination size scales with the fraction of a full page this slice covers,
                    ' so a half-width last column draws at half the printable width instead of
                    ' being stretched. The Min keeps it within the printable area.
                    Dim destWidth As Integer = Math.Max(1, CInt(printableWidth * (sourcePointWidth / sheetPageWidthPoint)))
                    Dim destHeight As Integer = Math.Max(1, CInt(printableHeight * (sourcePointHeight / sheetPageHeightPoint)))
                    destWidth = Math.Min(destWidth, printableWidth)
                    destHeight = Math.Min(destHeight, printableHeight)
                    ' Files are numbered from 0001 in row-major page order.
                    Dim outputFilePath As String = Path.Combine(outputFolder, baseName & "_" & pageIndex.ToString("0000") & ".png")
                    ' Each page is a full paper-sized image, with the slice drawn inside the
                    ' margins on white.
                    Using resizedBitmap As New Bitmap(outputWidth, outputHeight, Imaging.PixelFormat.Format32bppArgb)
                        Try
                            ' The resolution is set to 96 dpi, and a failure here is ignored
                            ' because the pixels are not affected.
                            resizedBitmap.SetResolution(96.0F, 96.0F)
                        Catch ex As Exception
                        End Try
                        Using g As Graphics = Graphics.FromImage(resizedBitmap)
                            g.Clear(Color.White)
                            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            Dim offsetX As Integer = outputMarginLeft
                            Dim offsetY As Integer = outputMarginTop
                            ' Centering applies only when the slice is smaller than the printable
                            ' area, and it splits the leftover space evenly.
                            If excelCenterHorizontally AndAlso destWidth < printableWidth Then
                                offsetX += (printableWidth - destWidth) \ 2
                            End If
                            If excelCenterVertically AndAlso destHeight < printableHeight Then
                                offsetY += (printableHeight - destHeight) \ 2
                            End If
                            g.DrawImage(printAreaBitmap,
                                        New Rectangle(offsetX, offsetY, destWidth, destHeight),
                                        New Rectangle(sourceX, sourceY, sourceWidth, sourceHeight),
                                        GraphicsUnit.Pixel)
                        End Using
                        resizedBitmap.Save(outputFilePath, Imaging.ImageFormat.Png)
                    End Using
                    result.Add(outputFilePath)
                Next
            Next
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns a PDF's page count found by a text scan, or 0 when it cannot tell; runPdf2Png treats
    ''' 0 as an unknown total.
    ''' </summary>
    Private Function tryGetPdfPageCount(pdfFilePath As String) As Integer
        Try
            Dim pdfFileInfo As New FileInfo(pdfFilePath)
            ' At most the first 16 MiB are read. The read loops because FileStream.Read may return
            ' fewer bytes than asked, and FileShare.ReadWrite allows reading while another process
            ' still has the file open for writing.
            Dim readLength As Integer = CInt(Math.Min(pdfFileInfo.Length, 16L * 1024L * 1024L))
            If readLength <= 0 Then
                Return 0
            End If
            Dim pdfBytes As Byte() = New Byte(readLength - 1) {}
            Dim totalRead As Integer = 0
            Using sourceStream As New FileStream(pdfFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                While totalRead < readLength
                    Dim nowRead As Integer = sourceStream.Read(pdfBytes, totalRead, readLength - totalRead)
                    If nowRead <= 0 Then
                        Exit While
                    End If
                    totalRead += nowRead
                End While
            End Using

            ' Code page 28591 maps each byte to exactly one character, so the binary PDF bytes
            ' survive as text for the regex.
            Dim pdfText As String = Encoding.GetEncoding(28591).GetString(pdfBytes, 0, totalRead)
            Dim pageCount As Integer = 0
            ' The pattern finds a /Type /Pages dictionary and its /Count within 4096 characters
            ' without crossing endobj. Page-tree nodes nest, so the largest count, the root's
            ' total, is kept: counts of 12, 5 and 7 give 12. Values outside 1 to 10000 are
            ' ignored.
            For Each pageMatch As Match In Regex.Matches(pdfText, "/Type\s*/Pages\b(?:(?!endobj).){0,4096}?/Count\s+(\d+)", RegexOptions.Singleline)
                Dim countValue As Integer = 0
                If Integer.TryParse(pageMatch.Groups(1).Value, countValue) AndAlso countValue > 0 AndAlso countValue <= 10000 Then
                    pageCount = Math.Max(pageCount, countValue)
                End If
            Next
            Return pageCount
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs the external converter from homeDir on one PDF and blocks until all pages are written,
    ''' the process exits or progress stalls. When progressStart is not negative, page progress is
    ''' mapped onto the range from progressStart to progressEnd of the shared progress dialog.
    ''' </summary>
    Private Sub runPdf2Png(pdfFilePath As String,
                           outputFolder As String,
                           outputDpi As Integer,
                           Optional firstPageOnly As Boolean = False,
                           Optional progressStart As Integer = -1,
                           Optional progressEnd As Integer = -1,
                           Optional progressMessage As String = "PDFを画像化しています")
        Dim pdf2PngPath As String = Path.Combine(homeDir, "PDF2PNG.exe")
        If Not File.Exists(pdf2PngPath) Then
            Throw New FileNotFoundException("iCV_BoardAssist.exeと同じフォルダーにPDF2PNG.exeが必要です。", pdf2PngPath)
        End If
        If Not Directory.Exists(outputFolder) Then
            Directory.CreateDirectory(outputFolder)
        End If

        ' firstPageOnly skips the scan and expects exactly one image. Otherwise totalPages may be
        ' 0, which switches the loop and the final checks to count-only mode.
        Dim totalPages As Integer = If(firstPageOnly, 1, tryGetPdfPageCount(pdfFilePath))
        Dim baseName As String = Path.GetFileNameWithoutExtension(pdfFilePath)
        ' Output is recognized by the pattern baseName_*.png in the output folder, so any matching
        ' file there is counted.
        Dim outputPattern As String = baseName & "_*.png"
        Dim startInfo As New ProcessStartInfo()
        startInfo.FileName = pdf2PngPath
        ' Arguments are the quoted PDF path, the quoted output folder and the dpi, plus 1 when
        ' only the first page is wanted.
        startInfo.Arguments = String.Format("""{0}"" ""{1}"" {2}", pdfFilePath, outputFolder, outputDpi)
        If firstPageOnly Then
            startInfo.Arguments &= " 1"
        End If
        startInfo.CreateNoWindow = True
        startInfo.UseShellExecute = False

        Using pdf2PngProcess As New Process()
            pdf2PngProcess.StartInfo = startInfo
            pdf2PngProcess.Start()
            Dim lastOutputCount As Integer = -1
            Dim lastOutputChangeAt As Date = Date.UtcNow
            Dim allFilesReadyAt As Date = Date.MinValue
            Dim killedAfterAllFilesReady As Boolean = False
            Dim outputCount As Integer = 0
            Try
                'PDF2PNG.exeは全ページ出力後も終了しないプログラムのため、生成完了で区切る
                While True
                    Try
                        ' If listing the folder throws an IOException, the previous count is kept
                        ' for this pass.
                        outputCount = Directory.GetFiles(outputFolder, outputPattern).Length
                    Catch ex As IOException
                    End Try
                    ' Progress updates only when the count changes, and each change restarts the
                    ' 180-second stall timer.
                    If outputCount <> lastOutputCount Then
                        lastOutputCount = outputCount
                        lastOutputChangeAt = Date.UtcNow
                        If progressStart >= 0 Then
                            Dim progressValue As Integer = progressStart
                            If totalPages > 0 Then
                                ' For a range of 10 to 60 with 4 pages and 1 image, this gives 10
                                ' + floor(0.25 * 50) = 22. The value is held below progressEnd
                                ' until the completion update at the end.
                                progressValue += CInt(Math.Floor(Math.Min(outputCount, totalPages) / totalPages * (progressEnd - progressStart)))
                                progressValue = Math.Min(progressValue, progressEnd - 1)
                            End If
                            Dim countMessage As String = If(totalPages > 0, outputCount.ToString() & "/" & totalPages.ToString(), outputCount.ToString() & "枚出力済み")
                            updateExcelProgress(progressValue, progressMessage & " (" & countMessage & ")")
                        End If
                    End If
                    ' Once the count reaches the total and areExcelPngFilesReady agrees, the files
                    ' must stay ready for 1.2 seconds before the loop ends, and the timer resets
                    ' if readiness drops. The process then gets 1.5 seconds to exit on its own
                    ' before it is killed.
                    If totalPages > 0 AndAlso outputCount >= totalPages Then
                        If areExcelPngFilesReady(outputFolder, baseName, totalPages) Then
                            If allFilesReadyAt = Date.MinValue Then
                                allFilesReadyAt = Date.UtcNow
                            End If
                            If (Date.UtcNow - allFilesReadyAt).TotalMilliseconds >= 1200 Then
                                If Not pdf2PngProcess.HasExited Then
                                    If Not pdf2PngProcess.WaitForExit(1500) Then
                                        pdf2PngProcess.Kill()
                                        killedAfterAllFilesReady = True
                                        pdf2PngProcess.WaitForExit(1500)
                                    End If
                                End If
                                Exit While
                            End If
                        Else
                            allFilesReadyAt = Date.MinValue
                        End If
                    End If
                    ' A process that exits on its own ends the polling, and the checks after the
                    ' loop decide whether the result is complete.
                    If pdf2PngProcess.HasExited Then
                        Exit While
                    End If
                    ' If the file count does not change for 180 seconds, the conversion is aborted
                    ' and the error reports the count reached so far.
                    If (Date.UtcNow - lastOutputChangeAt).TotalSeconds >= 180 Then
                        Throw New TimeoutException("PDF2PNG.exeの変換が3分間進まなかったため中止しました。" & vbCrLf &
                                                   "出力済み画像=" & outputCount.ToString &
                                                   If(totalPages > 0, "/" & totalPages.ToString, " (総ページ数不明)") & vbCrLf &
                                                   "PDF変換プログラムまたはPDF内の特定ページを確認してください。")
                    End If
                    Thread.Sleep(150)
                End While

                ' A nonzero exit code fails the run only if this code did not kill the process and
                ' the pages are not all present. A kill can leave a nonzero code, which must not
                ' count as a failure.
                If pdf2PngProcess.HasExited AndAlso pdf2PngProcess.ExitCode <> 0 AndAlso Not killedAfterAllFilesReady Then
                    If totalPages <= 0 OrElse Not areExcelPngFilesReady(outputFolder, baseName, totalPages) Then
                        Throw New Exception("PDF2PNG.exeの変換に失敗しました。終了コード=" & pdf2PngProcess.ExitCode.ToString &
                                            "、出力済み=" & outputCount.ToString & "枚")
                    End If
                End If
                ' With a known total, every page must be ready; without one, at least one image is
                ' required.
                If totalPages > 0 Then
                    If Not areExcelPngFilesReady(outputFolder, baseName, totalPages) Then
                        Throw New Exception("PDFのページが揃っていません。" & vbCrLf &
                                            "出力済み=" & outputCount.ToString & "/" & totalPages.ToString & "ページ")
                    End If
                Else
                    If outputCount <= 0 Then
                        Throw New Exception("PDFのPNG画像が1枚も生成されませんでした。")
                    End If
                End If
            Finally
                Try
                    ' However the Try is left, including by an exception, a converter that is
                    ' still running is killed so it does not outlive this call.
                    If Not pdf2PngProcess.HasExited Then
                        pdf2PngProcess.Kill()
                        pdf2PngProcess.WaitForExit(1500)
                    End If
                Catch ex As Exception
                End Try
            End Try
        End Using
        ' This final update sets the bar's target to progressEnd, the only place that value is
        ' reached.
        If progressStart >= 0 Then
            updateExcelProgress(progressEnd, progressMessage & " 完了")
        End If
    End Sub

    ''' <summary>
    ''' Shows a topmost progress dialog on its own STA thread with its own message loop, so it keeps
    ''' painting while the calling thread is busy with COM or file work. Any previous dialog is
    ''' closed first.
    ''' </summary>
    Private Sub showExcelProgress(titleText As String)
        closeExcelProgress()
        ' These shared fields are written by the calling thread and read by the dialog's timer.
        ' Resetting them here keeps a previous run's values from showing.
        excelProgressBaseMessage = "準備中..."
        excelProgressPercent = 0
        excelProgressStartedAt = Date.Now
        excelProgressReadyEvent = New ManualResetEvent(False)

        excelProgressThread = New Thread(
            Sub()
                Dim progressForm As New Form()
                progressForm.Text = titleText
                progressForm.StartPosition = FormStartPosition.CenterScreen
                progressForm.FormBorderStyle = FormBorderStyle.FixedDialog
                progressForm.ControlBox = False
                progressForm.MaximizeBox = False
                progressForm.MinimizeBox = False
                progressForm.ClientSize = New Size(460, 105)
                progressForm.TopMost = True
                progressForm.ShowInTaskbar = False
                ' The form is disabled and has no control box, so the user cannot close it or
                ' interact with it; only closeExcelProgress ends it.
                progressForm.Enabled = False
                progressForm.UseWaitCursor = True

                Dim progressTitleLabel As New System.Windows.Forms.Label()
                progressTitleLabel.Text = "作業中..."
                progressTitleLabel.Font = New Font("ＭＳ ゴシック", 10, FontStyle.Bold)
                progressTitleLabel.TextAlign = ContentAlignment.MiddleCenter
                progressTitleLabel.Bounds = New Rectangle(12, 8, 436, 20)

                Dim progressBarControl As New ProgressBar()
                progressBarControl.Style = ProgressBarStyle.Continuous
                progressBarControl.Value = 0
                progressBarControl.Bounds = New Rectangle(12, 32, 436, 24)

                Dim progressLabel As New System.Windows.Forms.Label()
                progressLabel.Text = "準備中..."
                progressLabel.Font = New Font("ＭＳ ゴシック", 10, FontStyle.Regular)
                progressLabel.TextAlign = ContentAlignment.MiddleCenter
                progressLabel.Bounds = New Rectangle(12, 62, 436, 20)

                progressForm.Controls.Add(progressTitleLabel)
                progressForm.Controls.Add(progressBarControl)
                progressForm.Controls.Add(progressLabel)
                Dim progressTimer As New System.Windows.Forms.Timer()
                progressTimer.Interval = 250
                ' On every 250 ms tick the bar creeps up by 1 toward 95, plus one more while it is
                ' below the reported target, so it keeps moving between updates. It jumps to 100
                ' only when the target reaches 100. For example, a bar at 40 with a target of 60
                ' goes to 42.
                AddHandler progressTimer.Tick, Sub(sender As Object, e As EventArgs)
                    If progressBarControl.IsDisposed OrElse progressLabel.IsDisposed Then
                        Return
                    End If
                    Dim targetPercent As Integer = Math.Max(0, Math.Min(100, excelProgressPercent))
                    If targetPercent >= 100 Then
                        progressBarControl.Value = 100
                    Else
                        If progressBarControl.Value < 95 Then
                            progressBarControl.Value += 1
                        End If
                        If progressBarControl.Value < 95 AndAlso targetPercent > 0 AndAlso progressBarControl.Value < targetPercent Then
                            progressBarControl.Value += 1
                        End If
                    End If
                    progressLabel.Text = excelProgressBaseMessage
                End Sub
                progressTimer.Start()
                ' closeExcelProgress finds the timer through the form's Tag to stop and dispose it.
                progressForm.Tag = progressTimer

                ' Publishing the controls to fields lets updateExcelProgress and
                ' closeExcelProgress reach them from other threads.
                excelProgressForm = progressForm
                excelProgressBar = progressBarControl
                excelProgressLabel = progressLabel
                excelProgressTimer = progressTimer
                progressForm.Show()
                progressForm.BringToFront()
                ' The ready event is set only after the form is shown and its messages are pumped
                ' once, so a caller that gets the signal has a visible dialog.
                Application.DoEvents()
                excelProgressReadyEvent.Set()
                ' Application.Run keeps this thread's message loop alive until the form closes.
                Application.Run(progressForm)
            End Sub)
        ' The thread is a background thread, so a dialog left open does not keep the process
        ' alive, and WinForms requires the STA apartment.
        excelProgressThread.IsBackground = True
        excelProgressThread.SetApartmentState(ApartmentState.STA)
        excelProgressThread.Start()

        Try
            ' The wait is bounded to 3 seconds. After that the caller proceeds even if the dialog
            ' is not up, and updates are stored but not posted until excelProgressForm is set.
            excelProgressReadyEvent.WaitOne(3000)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the clamped percent and message in the shared fields, then uses BeginInvoke to post
    ''' one step of the timer's creep logic to the dialog's thread, so the caller never blocks on
    ''' the dialog. If the dialog does not exist yet, only the fields change and the timer picks
    ''' them up later.
    ''' </summary>
    Private Sub updateExcelProgress(percent As Integer, message As String)
        percent = Math.Max(0, Math.Min(100, percent))
        excelProgressPercent = percent
        excelProgressBaseMessage = message
        ' The local copies keep the checks and the posted lambda working on the same objects even
        ' if closeExcelProgress clears the fields in the meantime.
        Dim progressForm As Form = excelProgressForm
        Dim progressBarControl As ProgressBar = excelProgressBar
        Dim progressLabel As System.Windows.Forms.Label = excelProgressLabel
        If progressForm Is Nothing OrElse progressForm.IsDisposed Then
            Return
        End If
        Try
            progressForm.BeginInvoke(New Action(
                Sub()
                    If progressBarControl Is Nothing OrElse progressLabel Is Nothing OrElse
                       progressBarControl.IsDisposed OrElse progressLabel.IsDisposed Then
                        Return
                    End If
                    If excelProgressPercent >= 100 Then
                        progressBarControl.Value = 100
                    Else
                        If progressBarControl.Value < 95 Then
                            progressBarControl.Value += 1
                        End If
                        If progressBarControl.Value < 95 AndAlso excelProgressPercent > 0 AndAlso progressBarControl.Value < excelProgressPercent Then
                            progressBarControl.Value += 1
                        End If
                    End If
                    progressLabel.Text = excelProgressBaseMessage
                End Sub))
        Catch ex As Exception
        End Try
        ' DoEvents pumps the calling thread's own messages, which keeps its windows responsive
        ' during long work between updates.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Posts timer disposal and Close to the dialog's thread and waits up to 1.5 seconds for that
    ''' thread to end. It then disposes the ready event and clears every shared field, so a later
    ''' showExcelProgress starts fresh. With no dialog, it only clears the fields.
    ''' </summary>
    Private Sub closeExcelProgress()
        Dim progressForm As Form = excelProgressForm
        Try
            If progressForm IsNot Nothing AndAlso Not progressForm.IsDisposed Then
                Try
                    progressForm.BeginInvoke(New Action(
                        Sub()
                            Try
                                Dim progressTimer As System.Windows.Forms.Timer = TryCast(progressForm.Tag, System.Windows.Forms.Timer)
                                If progressTimer IsNot Nothing Then
                                    progressTimer.Stop()
                                    progressTimer.Dispose()
                                    progressForm.Tag = Nothing
                                End If
                            Catch ex As Exception
                            End Try
                            ' Closing the form ends Application.Run on the progress thread and
                            ' lets it exit. The form is enabled first, because a disabled form
                            ' ignores Close under Mono.
                            progressForm.Enabled = True
                            progressForm.Close()
                        End Sub))
                Catch ex As Exception
                End Try
            End If
            ' The Join is bounded; if the thread has not ended by then, the fields are cleared
            ' anyway.
            If excelProgressThread IsNot Nothing AndAlso excelProgressThread.IsAlive Then
                excelProgressThread.Join(1500)
            End If
        Catch ex As Exception
        Finally
            Try
                If excelProgressReadyEvent IsNot Nothing Then
                    excelProgressReadyEvent.Dispose()
                End If
            Catch ex As Exception
            End Try
            excelProgressTimer = Nothing
            excelProgressBar = Nothing
            excelProgressLabel = Nothing
            excelProgressForm = Nothing
            excelProgressThread = Nothing
            excelProgressReadyEvent = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' ByRef lets the Finally block set the caller's variable to Nothing even if the release
    ''' throws, so the same reference is not released twice. FinalReleaseComObject drops all runtime
    ''' references to the COM object at once, while a non-COM object is only set to Nothing.
    ''' </summary>
    Private Sub releaseComObject(ByRef comObject As Object)
        If comObject Is Nothing Then
            Return
        End If
        Try
            If Runtime.InteropServices.Marshal.IsComObject(comObject) Then
                Runtime.InteropServices.Marshal.FinalReleaseComObject(comObject)
            End If
        Catch ex As Exception
        Finally
            comObject = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the sheet's trimmed PrintArea, or an empty string when none is set or reading it
    ''' fails.
    ''' </summary>
    Private Function getExcelPrintArea(worksheet As Object) As String
        Dim pageSetup As Object = Nothing
        Try
            pageSetup = worksheet.PageSetup
            Dim printArea As String = CStr(pageSetup.PrintArea)
            If printArea Is Nothing Then
                Return ""
            End If
            Return printArea.Trim()
        Catch ex As Exception
            Return ""
        Finally
            releaseComObject(pageSetup)
        End Try
    End Function

    ''' <summary>
    ''' Each property has its own Try, so one unsupported or rejected setting does not stop the rest
    ''' from being applied.
    ''' </summary>
    Private Sub setExcelFastMode(excelApp As Object)
        Try
            excelApp.Visible = False
        Catch ex As Exception
        End Try
        Try
            excelApp.DisplayAlerts = False
        Catch ex As Exception
        End Try
        Try
            excelApp.ScreenUpdating = False
        Catch ex As Exception
        End Try
        Try
            excelApp.EnableEvents = False
        Catch ex As Exception
        End Try
        Try
            excelApp.AskToUpdateLinks = False
        Catch ex As Exception
        End Try
        Try
            excelApp.DisplayStatusBar = False
        Catch ex As Exception
        End Try
        Try
            excelApp.Calculation = -4135 'xlCalculationManual: 計算を止めて処理を高速化
        Catch ex As Exception
        End Try
        Try
            excelApp.CalculateBeforeSave = False
        Catch ex As Exception
        End Try
        Try
            excelApp.AutomationSecurity = 3 'msoAutomationSecurityForceDisable: マクロを実行させない
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Errors from setting PrintCommunication are ignored, so callers can toggle it on any Excel
    ''' instance without guarding.
    ''' </summary>
    Private Sub setExcelPrintCommunication(excelApp As Object, enabled As Boolean)
        Try
            excelApp.PrintCommunication = enabled
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Points the sheet's print area at printArea and sets up one page with no margins, headers,
    ''' footers or headings. It returns the range's width-to-height ratio, or 1 when either side is
    ''' zero, so 600 x 400 pt gives 1.5. Errors reach the caller after both COM references are
    ''' released.
    ''' </summary>
    Private Function setExcelPrintAreaToOnePage(worksheet As Object, printArea As String) As Double
        Dim pageSetup As Object = Nothing
        Dim sourceRange As Object = Nothing
        Dim printAreaRatio As Double = 1
        Try
            pageSetup = worksheet.PageSetup
            pageSetup.PrintArea = printArea
            sourceRange = worksheet.Range(printArea)
            Dim sourceWidth As Double = sourceRange.Width
            Dim sourceHeight As Double = sourceRange.Height
            If sourceWidth > 0 AndAlso sourceHeight > 0 Then
                printAreaRatio = sourceWidth / sourceHeight
            End If
            ' Ranges that are wider than tall, or square, go landscape and taller ones go
            ' portrait, matching the page shape to the content.
            If sourceWidth >= sourceHeight Then
                pageSetup.Orientation = 2 'xlLandscape
            Else
                pageSetup.Orientation = 1 'xlPortrait
            End If
            ' Zoom must be False for FitToPagesWide and FitToPagesTall to take effect.
            pageSetup.Zoom = False
            pageSetup.FitToPagesWide = 1
            pageSetup.FitToPagesTall = 1
            pageSetup.LeftMargin = 0
            pageSetup.RightMargin = 0
            pageSetup.TopMargin = 0
            pageSetup.BottomMargin = 0
            pageSetup.HeaderMargin = 0
            pageSetup.FooterMargin = 0
            pageSetup.CenterHorizontally = False
            pageSetup.CenterVertically = False
            pageSetup.LeftHeader = ""
            pageSetup.CenterHeader = ""
            pageSetup.RightHeader = ""
            pageSetup.LeftFooter = ""
            pageSetup.CenterFooter = ""
            pageSetup.RightFooter = ""
            pageSetup.PrintHeadings = False
            Return printAreaRatio
        Finally
            releaseComObject(sourceRange)
            releaseComObject(pageSetup)
        End Try
    End Function

#End Region

End Class
