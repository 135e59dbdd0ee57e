' Turns an Excel workbook into PNG preview images by driving Excel through late-bound COM, along
' two routes. createExcelPreview opens the workbook, finds the first visible sheet with a print
' area and hands it to exportExcelPrintAreaDirect, which copies the range as a bitmap through the
' clipboard and saves a scaled PNG. The other route writes sheets to one PDF with
' exportExcelSheetsToOnePdf, then runPdf2PngForExcel runs an external converter from homeDir and
' polls the output folder, using areExcelPngFilesReady to decide when all pages are complete.
' cropExcelPngToPrintArea then trims near-white outer margins from a page PNG. Progress goes to
' updateExcelProgress, and each COM reference is released in a Finally block.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Security.Permissions
Imports Microsoft.VisualBasic
Imports System.Xml.Serialization

Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Replaces the PNG in place with a copy whose near-white outer margins are cut away; a missing
    ''' file, a 1-pixel image, or no detected margin leaves the file untouched.
    ''' </summary>
    Private Sub cropExcelPngToPrintArea(ByVal pngFilePath As String, ByVal printAreaRatio As Double)
        If Not File.Exists(pngFilePath) Then
            Return
        End If

        ' The cropped image goes to a sibling temp file first, so the original is deleted only
        ' after the new PNG has been fully written.
        Dim cropTempPath As String = pngFilePath & ".crop.png"

        Try
            Using sourceImage As New Bitmap(pngFilePath)
                Dim sourceWidth As Integer = sourceImage.Width
                Dim sourceHeight As Integer = sourceImage.Height

                ' Images one pixel wide or tall are skipped, because the margin search and the
                ' "leave at least one pixel" checks below need room on both sides.
                If sourceWidth <= 1 OrElse sourceHeight <= 1 Then
                    Return
                End If

                Using normalizedImage As New Bitmap(sourceWidth, sourceHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                    ' 一度24bppRgbへ正規化してから画素を調べることで、
                    ' 8ビット/チャンネルの RGB 値として安定して取り込める。
                    Using normalizationGraphics As Graphics = Graphics.FromImage(normalizedImage)
                        ' Drawn into the full pixel rectangle, so a source DPI other than 96 does
                        ' not scale the copy.
                        normalizationGraphics.DrawImage(sourceImage, New Rectangle(0, 0, sourceWidth, sourceHeight))
                    End Using

                    ' With 24bpp, each pixel is three bytes in B, G, R order, and each row starts
                    ' at y * stride. Stride may include padding, and its sign depends on row
                    ' order, so its absolute value is used.
                    Dim fullRect As New Rectangle(0, 0, sourceWidth, sourceHeight)
                    Dim bitmapData As System.Drawing.Imaging.BitmapData = normalizedImage.LockBits(fullRect, System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                    Dim stride As Integer = Math.Abs(bitmapData.Stride)
                    Dim byteCount As Integer = stride * sourceHeight
                    Dim pixelBytes(byteCount - 1) As Byte

                    Try
                        Marshal.Copy(bitmapData.Scan0, pixelBytes, 0, byteCount)
                    Finally
                        normalizedImage.UnlockBits(bitmapData)
                    End Try

                    ' A pixel counts as content when any channel is below 248. A line counts as
                    ' content once at least 0.3% of its sampled pixels are non-white, with a
                    ' minimum of 2.
                    Const whiteThreshold As Integer = 248
                    Const contentFraction As Double = 0.003
                    ' Each side may lose at most 8% of the dimension. For example, a 1000x800
                    ' image allows up to 80 columns per side and 64 rows per side.
                    Dim maxHorizontalTrim As Integer = Math.Max(1, CInt(Math.Round(sourceWidth * 0.08)))
                    Dim maxVerticalTrim As Integer = Math.Max(1, CInt(Math.Round(sourceHeight * 0.08)))

                    ' Each search walks inward from an edge, with direction +1 from left or top
                    ' and -1 from right or bottom. It returns how many leading lines were blank.
                    Dim leftTrim As Integer = findExcelOuterMarginVertical(pixelBytes, stride, sourceWidth, sourceHeight, 0, 1, maxHorizontalTrim, whiteThreshold, contentFraction)
                    Dim rightTrim As Integer = findExcelOuterMarginVertical(pixelBytes, stride, sourceWidth, sourceHeight, sourceWidth - 1, -1, maxHorizontalTrim, whiteThreshold, contentFraction)
                    Dim topTrim As Integer = findExcelOuterMarginHorizontal(pixelBytes, stride, sourceWidth, sourceHeight, 0, 1, maxVerticalTrim, whiteThreshold, contentFraction)
                    Dim bottomTrim As Integer = findExcelOuterMarginHorizontal(pixelBytes, stride, sourceWidth, sourceHeight, sourceHeight - 1, -1, maxVerticalTrim, whiteThreshold, contentFraction)

                    ' If the trims from both sides would leave fewer than two columns (or rows),
                    ' that axis is not cropped at all.
                    If leftTrim + rightTrim >= sourceWidth - 1 Then
                        leftTrim = 0
                        rightTrim = 0
                    End If

                    If topTrim + bottomTrim >= sourceHeight - 1 Then
                        topTrim = 0
                        bottomTrim = 0
                    End If

                    ' With nothing to trim, the method returns before writing anything, so the
                    ' Finally block finds no temp file to remove.
                    If leftTrim = 0 AndAlso rightTrim = 0 AndAlso topTrim = 0 AndAlso bottomTrim = 0 Then
                        Return
                    End If

                    Dim trimmedWidth As Integer = sourceWidth - leftTrim - rightTrim
                    Dim trimmedHeight As Integer = sourceHeight - topTrim - bottomTrim

                    If trimmedWidth <= 0 OrElse trimmedHeight <= 0 Then
                        Return
                    End If

                    ' The crop copies from the original sourceImage, not from the normalized 24bpp
                    ' copy, so the saved PNG keeps 32bpp ARGB output. The source DPI is carried
                    ' over when it is valid.
                    Using croppedImage As New Bitmap(trimmedWidth, trimmedHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                        Try
                            If sourceImage.HorizontalResolution > 0.0F AndAlso sourceImage.VerticalResolution > 0.0F Then
                                croppedImage.SetResolution(sourceImage.HorizontalResolution, sourceImage.VerticalResolution)
                            End If
                        Catch ex As Exception
                            ' 解像度が設定できない場合でも表示切り出し自体は継続する
                        End Try

                        Using croppedGraphics As Graphics = Graphics.FromImage(croppedImage)
                            ' The source rectangle starts at (leftTrim, topTrim) and has the
                            ' trimmed size. GraphicsUnit.Pixel keeps it one-to-one with the
                            ' destination.
                            croppedGraphics.DrawImage(sourceImage, New Rectangle(0, 0, trimmedWidth, trimmedHeight), New Rectangle(leftTrim, topTrim, trimmedWidth, trimmedHeight), GraphicsUnit.Pixel)
                        End Using

                        croppedImage.Save(cropTempPath, System.Drawing.Imaging.ImageFormat.Png)
                    End Using
                End Using
            End Using

            ' This runs after every Using block has closed, because the Bitmap constructor keeps
            ' the source file locked until the image is disposed.
            File.Delete(pngFilePath)
            File.Move(cropTempPath, pngFilePath)
        Finally
            ' Cleanup removes the temp file when an error struck between the save and the move.
            ' After a successful move, the temp file no longer exists.
            Try
                If File.Exists(cropTempPath) Then
                    File.Delete(cropTempPath)
                End If
            Catch ex As Exception
                ' 一時ファイルの削除に失敗しても処理は継続する
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Counts blank columns inward from startX, reading only every second row. It returns the index
    ''' of the first column with enough non-white samples, which equals the number of blank columns
    ''' before it.
    ''' </summary>
    Private Function findExcelOuterMarginVertical(ByVal pixelBytes() As Byte, ByVal stride As Integer, ByVal imageWidth As Integer, ByVal imageHeight As Integer, ByVal startX As Integer, ByVal direction As Integer, ByVal maxTrimPixel As Integer, ByVal whiteThreshold As Integer, ByVal contentFraction As Double) As Integer
        ' 行をサンプリングし、非白の画素数が一定数に達した最初のラインを外側余白の境目とする。
        Const sampleStep As Integer = 2
        ' For an 800-pixel-high image, 400 rows are sampled. 400 * 0.003 = 1.2 rounds up to 2, so
        ' two non-white samples mark a column as content.
        Dim sampledRowCount As Integer = CInt(Math.Ceiling(imageHeight / sampleStep))
        Dim requiredCount As Integer = Math.Max(2, CInt(Math.Ceiling(sampledRowCount * contentFraction)))

        ' The scan never goes past maxTrimPixel columns. Stepping past the image bounds ends the
        ' search early.
        For trimPixelIndex As Integer = 0 To maxTrimPixel - 1
            Dim x As Integer = startX + trimPixelIndex * direction
            If x < 0 OrElse x >= imageWidth Then
                Exit For
            End If

            Dim nonWhiteCount As Integer = 0
            For y As Integer = 0 To imageHeight - 1 Step sampleStep
                ' Column x of row y sits at y * stride + x * 3. The bytes read are blue, green and
                ' red, in that order.
                Dim pixelOffset As Integer = y * stride + x * 3
                Dim blue As Integer = pixelBytes(pixelOffset)
                Dim green As Integer = pixelBytes(pixelOffset + 1)
                Dim red As Integer = pixelBytes(pixelOffset + 2)

                ' A sample only has to fall below the threshold on one channel, so pale colored
                ' pixels count as content as well as gray or black ones.
                If red < whiteThreshold OrElse green < whiteThreshold OrElse blue < whiteThreshold Then
                    nonWhiteCount += 1
                    If nonWhiteCount >= requiredCount Then
                        Return trimPixelIndex
                    End If
                End If
            Next
        Next

        ' Returns 0 when no content column is found within maxTrimPixel. That side is then left
        ' uncropped, rather than trimmed by the maximum.
        Return 0
    End Function

    ''' <summary>
    ''' Mirrors the vertical search with rows in place of columns. It samples every second pixel
    ''' across each row, starting from startY and stepping by direction.
    ''' </summary>
    Private Function findExcelOuterMarginHorizontal(ByVal pixelBytes() As Byte, ByVal stride As Integer, ByVal imageWidth As Integer, ByVal imageHeight As Integer, ByVal startY As Integer, ByVal direction As Integer, ByVal maxTrimPixel As Integer, ByVal whiteThreshold As Integer, ByVal contentFraction As Double) As Integer
        Const sampleStep As Integer = 2
        ' For a 1000-pixel-wide image, 500 columns are sampled. 500 * 0.003 = 1.5 rounds up to 2
        ' required samples; at 2000 pixels wide it becomes 3.
        Dim sampledColumnCount As Integer = CInt(Math.Ceiling(imageWidth / sampleStep))
        Dim requiredCount As Integer = Math.Max(2, CInt(Math.Ceiling(sampledColumnCount * contentFraction)))

        For trimPixelIndex As Integer = 0 To maxTrimPixel - 1
            Dim y As Integer = startY + trimPixelIndex * direction
            If y < 0 OrElse y >= imageHeight Then
                Exit For
            End If

            Dim nonWhiteCount As Integer = 0
            ' The row's starting offset is computed once, and each sampled pixel adds x * 3 to it.
            Dim rowIndex As Integer = y * stride
            For x As Integer = 0 To imageWidth - 1 Step sampleStep
                Dim pixelOffset As Integer = rowIndex + x * 3
                Dim blue As Integer = pixelBytes(pixelOffset)
                Dim green As Integer = pixelBytes(pixelOffset + 1)
                Dim red As Integer = pixelBytes(pixelOffset + 2)

                If red < whiteThreshold OrElse green < whiteThreshold OrElse blue < whiteThreshold Then
                    nonWhiteCount += 1
                    If nonWhiteCount >= requiredCount Then
                        Return trimPixelIndex
                    End If
                End If
            Next
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Reports whether at least expectedPageCount files named outputBaseName_*.png exist and
    ''' whether the first that many each begin with a complete PNG signature. Any I/O or other
    ''' exception, or a count of zero or less, yields False.
    ''' </summary>
    Private Function areExcelPngFilesReady(ByVal outputFolder As String, ByVal outputBaseName As String, ByVal expectedPageCount As Integer) As Boolean
        Try
            If expectedPageCount <= 0 Then
                Return False
            End If

            ' The files are sorted by name, and only the first expectedPageCount of them are
            ' checked. Extra matches beyond that count are ignored.
            Dim outputPngFiles() As String = Directory.GetFiles(outputFolder, outputBaseName & "_*.png")
            Array.Sort(outputPngFiles)

            If outputPngFiles.Length < expectedPageCount Then
                Return False
            End If

            For pageIndex As Integer = 0 To expectedPageCount - 1
                ' Opening with FileShare.None fails while another process still has the file open.
                ' That failure surfaces as an IOException and reads as "not ready yet".
                Using fileStream As New FileStream(outputPngFiles(pageIndex), FileMode.Open, FileAccess.Read, FileShare.None)
                    If fileStream.Length < 8 Then
                        Return False
                    End If

                    Dim signature(7) As Byte
                    If fileStream.Read(signature, 0, signature.Length) <> signature.Length Then
                        Return False
                    End If

                    ' These eight bytes are the standard PNG file signature. A file that is still
                    ' empty or partly written fails this check.
                    If signature(0) <> &H89 OrElse
                       signature(1) <> &H50 OrElse
                       signature(2) <> &H4E OrElse
                       signature(3) <> &H47 OrElse
                       signature(4) <> &HD OrElse
                       signature(5) <> &HA OrElse
                       signature(6) <> &H1A OrElse
                       signature(7) <> &HA Then
                        Return False
                    End If
                End Using
            Next

            Return True
        Catch ex As IOException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the converter executable from homeDir on the PDF at outputDpi and polls the output
    ''' folder every 100 ms. Progress is mapped into the range progressStart..progressEnd. The
    ''' method throws on a missing executable, on a 120-second stall, on a nonzero exit code, or if
    ''' the finished PNGs cannot be confirmed.
    ''' </summary>
    Private Sub runPdf2PngForExcel(ByVal pdfFilePath As String, ByVal outputFolder As String, ByVal outputDpi As Integer, ByVal expectedPageCount As Integer, ByVal outputBaseName As String, ByVal progressStart As Integer, ByVal progressEnd As Integer)
        Dim pdf2pngPath As String = Path.Combine(homeDir, "PDF2PNG.exe")

        If Not File.Exists(pdf2pngPath) Then
            Throw New FileNotFoundException("iCV_BoardAssist.exeと同じフォルダーにPDF2PNG.exeが必要です。", pdf2pngPath)
        End If

        Dim startInfo As New System.Diagnostics.ProcessStartInfo()
        startInfo.FileName = pdf2pngPath
        ' The PDF path and the output folder are each wrapped in double quotes so paths with
        ' spaces stay single arguments. The DPI follows as a bare number.
        startInfo.Arguments = String.Format("""{0}"" ""{1}"" {2}", pdfFilePath, outputFolder, outputDpi)
        startInfo.CreateNoWindow = True
        startInfo.UseShellExecute = False

        Using pdf2pngProcess As New Process()
            pdf2pngProcess.StartInfo = startInfo
            pdf2pngProcess.Start()

            ' Starting at -1 guarantees that the first poll counts as a change, so progress is
            ' reported immediately and the stall timer restarts.
            Dim lastObservedPngCount As Integer = -1
            Dim lastProgressChangeAt As DateTime = DateTime.Now
            Dim allPagesReadyAt As DateTime = DateTime.MinValue
            Dim killedAfterCompletedOutput As Boolean = False

            ' The loop ends when the process exits by itself, when the output is judged complete
            ' (Exit Do), or when a stall exception is thrown.
            Do While Not pdf2pngProcess.HasExited
                Dim currentPngCount As Integer = 0

                Try
                    currentPngCount = Directory.GetFiles(outputFolder, outputBaseName & "_*.png").Length
                Catch ex As Exception
                    ' 生成中に一時的に読めない場合は、次の監視ループで再確認する
                End Try

                If currentPngCount <> lastObservedPngCount Then
                    lastObservedPngCount = currentPngCount
                    lastProgressChangeAt = DateTime.Now

                    ' The page count is capped at expectedPageCount before scaling. For example,
                    ' start 50, end 90, 4 pages with 2 present gives 50 + round(2/4 * 40) = 70.
                    Dim stepProgress As Integer = progressStart
                    If expectedPageCount > 0 Then
                        stepProgress += CInt(Math.Round(Math.Min(currentPngCount, expectedPageCount) / expectedPageCount * (progressEnd - progressStart)))
                    End If

                    updateExcelProgress(stepProgress, "PDFをPNGへ変換しています (" & Math.Min(currentPngCount, expectedPageCount).ToString() & "/" & expectedPageCount.ToString() & ")")
                End If

                ' 変換ファイル生成後もPDF2PNG.exeが終了しない場合があるため、
                ' 全ページがPNGシグネチャ付きで存在してもプロセスが残っていれば、停止してから次の工程へ進む
                If expectedPageCount > 0 AndAlso currentPngCount >= expectedPageCount Then
                    ' The "all ready" moment is recorded once. It is cleared whenever the count
                    ' drops or the readiness check fails, so the 1200 ms wait has to pass with the
                    ' output continuously complete.
                    If areExcelPngFilesReady(outputFolder, outputBaseName, expectedPageCount) Then
                        If allPagesReadyAt = DateTime.MinValue Then
                            allPagesReadyAt = DateTime.Now
                            updateExcelProgress(Math.Max(progressStart, progressEnd - 1), "全ページ生成済みです。終了処理を確認しています")
                        End If

                        ' After 1.2 s of complete output, the process gets another 1.5 s to exit
                        ' on its own. Only then is it killed, and killedAfterCompletedOutput makes
                        ' sure its exit code is not treated as a failure.
                        If (DateTime.Now - allPagesReadyAt).TotalMilliseconds >= 1200 Then
                            If Not pdf2pngProcess.WaitForExit(1500) Then
                                Try
                                    pdf2pngProcess.Kill()
                                    killedAfterCompletedOutput = True
                                Catch ex As Exception
                                    ' 終了済みなどで停止に失敗しても、HasExited確認へ進む
                                End Try

                                Try
                                    pdf2pngProcess.WaitForExit(1000)
                                Catch ex As Exception
                                    ' 停止確認の例外は完了判定を中断理由にしない
                                End Try
                            End If

                            ' The loop is left whether the process exited normally or was killed.
                            ' The final areExcelPngFilesReady check below still decides success.
                            Exit Do
                        End If
                    Else
                        ' A failed signature or lock check restarts the 1200 ms completion window
                        ' from zero.
                        allPagesReadyAt = DateTime.MinValue
                    End If
                Else
                    allPagesReadyAt = DateTime.MinValue
                End If

                ' The stall timer measures time since the PNG count last changed, not total run
                ' time. The converter is killed before the exception is raised.
                If (DateTime.Now - lastProgressChangeAt).TotalSeconds >= 120 Then
                    Try
                        If Not pdf2pngProcess.HasExited Then
                            pdf2pngProcess.Kill()
                        End If
                    Catch ex As Exception
                        ' プロセス停止に失敗しても、例外通知と後始末を優先する
                    End Try

                    Throw New Exception("PDF2PNG.exeの変換処理が停止しました。" & vbCrLf &
                                        "生成ページ=" & Math.Max(0, currentPngCount).ToString() & "/" & expectedPageCount.ToString() & vbCrLf &
                                        "2分間進捗がなかったため処理を中止しました。")
                End If

                ' The 100 ms sleep limits the polling rate. DoEvents keeps the form's message
                ' loop, including the progress display, responsive during the wait.
                Thread.Sleep(100)
                Application.DoEvents()
            Loop

            ' The exit code is checked only when the process ended by itself. After a kill, the
            ' exit code says nothing about the conversion.
            If Not killedAfterCompletedOutput AndAlso pdf2pngProcess.HasExited Then
                If pdf2pngProcess.ExitCode <> 0 Then
                    Throw New Exception("PDF2PNG.exeによる画像変換に失敗しました。終了コード=" & pdf2pngProcess.ExitCode.ToString())
                End If
            End If
        End Using

        ' This runs again after the process is gone, so a converter that exited with code 0 but
        ' left missing or truncated pages still fails.
        If Not areExcelPngFilesReady(outputFolder, outputBaseName, expectedPageCount) Then
            Throw New Exception("PDFからPNGへの変換完了を確認できませんでした。")
        End If

        updateExcelProgress(progressEnd, "PDFからPNGへの変換が完了しました")
    End Sub

    ''' <summary>
    ''' Exports the named worksheets to a single file at outputPdfPath. An empty or Nothing list
    ''' throws before Excel is touched.
    ''' </summary>
    Private Sub exportExcelSheetsToOnePdf(ByVal excelApp As Object, ByVal workbook As Object, ByVal sheetNames As List(Of String), ByVal outputPdfPath As String)
        If sheetNames Is Nothing OrElse sheetNames.Count = 0 Then
            Throw New Exception("PDFへ出力するExcelシートがありません。")
        End If

        Dim singleSheet As Object = Nothing
        Dim selectedSheets As Object = Nothing
        Dim activeSheet As Object = Nothing

        Try
            If sheetNames.Count = 1 Then
                ' 1シートだけの場合は Select と ActiveSheet 経由の取得を省き、
                ' シートから直接エクスポートする（選択変更を抑止）
                singleSheet = workbook.Worksheets(sheetNames(0))
                singleSheet.ExportAsFixedFormat(0, outputPdfPath, 0, True, False)
            Else
                ' The names are passed as an array, so Worksheets returns a multi-sheet selection.
                ' Select groups those sheets, and the export is made from the active sheet of that
                ' group.
                Dim sheetNameArray As Object = sheetNames.ToArray()
                selectedSheets = workbook.Worksheets(sheetNameArray)
                selectedSheets.Select()
                activeSheet = excelApp.ActiveSheet
                activeSheet.ExportAsFixedFormat(0, outputPdfPath, 0, True, False)
            End If
        Finally
            ' COM references are released in reverse order of acquisition. Those that were never
            ' assigned are still Nothing when releaseComObject receives them.
            releaseComObject(activeSheet)
            releaseComObject(selectedSheets)
            releaseComObject(singleSheet)
        End Try
    End Sub

    ''' <summary>
    ''' Excelの印刷範囲をWorksheet.Range(...).CopyPicture(xlScreen, xlBitmap) でクリップボードにコピーし、
    ''' System.Drawing で直接PNG保存する。
    ''' </summary>
    Private Sub exportExcelPrintAreaDirect(ByVal excelApp As Object, ByVal worksheet As Object, ByVal printArea As String, ByVal outputPngPath As String, ByVal outputDpi As Integer, ByVal maxLongSidePixels As Integer)
        ' Worksheet.Range(印刷範囲).CopyPicture(xlScreen, xlBitmap) でExcel上の表示状態をビットマップとして
        ' クリップボードにコピーし、System.Drawing で直接PNGへ保存する。
        ' PDF->PNG経由の色変換を避けるため、Bitmap.Save で直接PNGへ保存する。
        Dim printRange As Object = Nothing
        ' copiedImage is the clipboard image. copiedBitmap is a separate Bitmap copied from it,
        ' and both are disposed in Finally.
        Dim copiedImage As Image = Nothing
        Dim copiedBitmap As Bitmap = Nothing

        Try
            printRange = worksheet.Range(printArea)

            ' 複数の非連続範囲が印刷範囲に設定されている場合はエラーにする
            Try
                ' The plain Exception thrown here is not a COMException, so it escapes the catch
                ' below and aborts the export. Only COM failures while reading Areas are ignored.
                If CInt(printRange.Areas.Count) <> 1 Then
                    Throw New Exception("複数の非連続範囲が印刷範囲に設定されています。1つの連続した印刷範囲にしてください。")
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                ' Areas の取得でCOM例外が出ても次へ進む
            End Try

            ' The sheet is activated and the range selected before the copy, so Excel renders it
            ' on screen in the state being captured.
            worksheet.Activate()
            printRange.Select()

            ' CopyPicture 直前に必ず ScreenUpdating を復活させる。
            Try
                excelApp.ScreenUpdating = True
            Catch ex As Exception
            End Try

            Dim success As Boolean = False
            Dim lastError As Exception = Nothing
            ' クリップボードが一時的に使えない場合を考慮し、待ち時間を延ばしながら再試行する
            For attempt As Integer = 1 To 4
                ' Each attempt clears the clipboard first, so a leftover image from an earlier
                ' copy cannot be mistaken for this one.
                Try
                    Try
                        Clipboard.Clear()
                    Catch ex As Exception
                    End Try

                    ' The arguments 1 and 2 are the screen-appearance and bitmap options named in
                    ' the summary above.
                    printRange.CopyPicture(1, 2)
                    Application.DoEvents()
                    ' The wait grows by 80 ms per attempt: 100, 180, 260 and 340 ms, plus 100 ms
                    ' more after an exception.
                    Thread.Sleep(100 + (attempt - 1) * 80)

                    If Clipboard.ContainsImage() Then
                        copiedImage = Clipboard.GetImage()
                        If Not (copiedImage Is Nothing) Then
                            ' Copying into a new Bitmap gives a pixel buffer independent of the
                            ' clipboard object. That buffer is what gets measured, resized and
                            ' saved.
                            copiedBitmap = New Bitmap(copiedImage)
                            success = True
                            Exit For
                        End If
                    End If
                Catch ex As Exception
                    lastError = ex
                    Thread.Sleep(100)
                End Try
            Next

            ' When all four attempts fail, the last exception is attached as the inner exception
            ' if one occurred. Otherwise the clipboard simply never held an image.
            If Not success OrElse copiedBitmap Is Nothing Then
                If Not (lastError Is Nothing) Then
                    Throw New Exception("Excel印刷範囲を画像として取得できませんでした。" & vbCrLf & lastError.Message, lastError)
                Else
                    Throw New Exception("Excel印刷範囲を画像として取得できませんでした。")
                End If
            End If

            Dim copiedWidth As Integer = copiedBitmap.Width
            Dim copiedHeight As Integer = copiedBitmap.Height

            If copiedWidth <= 0 OrElse copiedHeight <= 0 Then
                Throw New Exception("Excel印刷範囲の画像サイズを取得できませんでした。")
            End If

            ' 出力DPI/Excel画面表示96DPIでのスケール倍率を計算する
            Dim resolutionScale As Double = Math.Max(0.25, outputDpi / 96.0)
            ' The clipboard image is treated as 96 DPI and scaled by outputDpi / 96, never below
            ' 0.25. For example, 192 DPI doubles each side and 96 DPI keeps it as is.
            Dim targetWidth As Integer = Math.Max(1, CInt(Math.Round(copiedWidth * resolutionScale)))
            Dim targetHeight As Integer = Math.Max(1, CInt(Math.Round(copiedHeight * resolutionScale)))

            ' A positive maxLongSidePixels caps the longer side while keeping the aspect ratio.
            ' For example, 1500x900 with a cap of 1200 gives a ratio of 0.8 and a result of
            ' 1200x720; zero or less disables the cap.
            If maxLongSidePixels > 0 Then
                Dim longSidePixels As Integer = Math.Max(targetWidth, targetHeight)

                If longSidePixels > maxLongSidePixels Then
                    Dim downScaleRatio As Double = maxLongSidePixels / longSidePixels
                    targetWidth = Math.Max(1, CInt(Math.Round(targetWidth * downScaleRatio)))
                    targetHeight = Math.Max(1, CInt(Math.Round(targetHeight * downScaleRatio)))
                End If
            End If

            Dim outputFolder As String = Path.GetDirectoryName(outputPngPath)
            If Not String.IsNullOrEmpty(outputFolder) AndAlso Not Directory.Exists(outputFolder) Then
                Directory.CreateDirectory(outputFolder)
            End If

            ' When no scaling is needed, the copied bitmap is saved unchanged. This skips a
            ' resampling pass.
            If targetWidth = copiedWidth AndAlso targetHeight = copiedHeight Then
                copiedBitmap.Save(outputPngPath, System.Drawing.Imaging.ImageFormat.Png)
            Else
                ' 任意サイズへリサイズして保存。GDI+の高品質補間で描画してから保存
                Using resizedBitmap As New Bitmap(targetWidth, targetHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                    Try
                        resizedBitmap.SetResolution(96.0F, 96.0F)
                    Catch ex As Exception
                        ' Bitmap 解像度の設定失敗は表示のみへの影響として無視
                    End Try

                    Using resizeGraphics As Graphics = Graphics.FromImage(resizedBitmap)
                        ' SourceCopy writes the pixels as they are, without blending them against
                        ' the transparent background of the new 32bpp bitmap.
                        resizeGraphics.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                        resizeGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                        ' 縮小時のモアレ耐性を優先し高品質補間を採用
                        resizeGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        resizeGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
                        resizeGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                        ' Source and destination rectangles are given in pixels, so the whole
                        ' copied image is stretched to exactly targetWidth x targetHeight.
                        resizeGraphics.DrawImage(copiedBitmap, New Rectangle(0, 0, targetWidth, targetHeight), New Rectangle(0, 0, copiedWidth, copiedHeight), GraphicsUnit.Pixel)
                    End Using

                    resizedBitmap.Save(outputPngPath, System.Drawing.Imaging.ImageFormat.Png)
                End Using
            End If
        Finally
            ' The clipboard is cleared on success and on failure alike, so the captured image does
            ' not stay on the user's clipboard.
            Try
                Clipboard.Clear()
            Catch ex As Exception
            End Try

            If Not copiedBitmap Is Nothing Then
                copiedBitmap.Dispose()
            End If

            If Not copiedImage Is Nothing Then
                copiedImage.Dispose()
            End If

            releaseComObject(printRange)

            Try
                ' ScreenUpdating is set back to False after every export, undoing the True set
                ' before the copy.
                excelApp.ScreenUpdating = False
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Creates a preview PNG from the first visible worksheet that has a print area, at 96 DPI with
    ''' a long side of at most 1200 pixels, and returns its path. It throws if no such sheet exists,
    ''' and Excel is always closed afterward.
    ''' </summary>
    Private Function createExcelPreview(ByVal excelFilePath As String) As String
        ' 進捗ウィンドウを表示した状態でPDFを経由せず、Worksheet.Range(印刷範囲).CopyPicture(xlScreen, xlBitmap) + System.Drawing で
        ' Excel印刷範囲だけをPNG化する。一時ファイル名にはGUIDを使い、Excelはfinallyで必ず終了させる。
        If Not Directory.Exists(workDir) Then
            Directory.CreateDirectory(workDir)
        End If

        Dim excelApp As Object = Nothing
        Dim workbook As Object = Nothing
        Dim worksheet As Object = Nothing
        ' A GUID in "N" format gives a unique name with no hyphens, so repeated previews in
        ' workDir do not overwrite one another.
        Dim outputBaseName As String = "__excel_preview_" & Guid.NewGuid().ToString("N")
        Dim outputPngPath As String = Path.Combine(workDir, outputBaseName & ".png")
        Dim previewCreated As Boolean = False

        showExcelProgress("Excel確認画像を作成中")

        Try
            updateExcelProgress(5, "Excelを起動しています")
            ' Late binding through CreateObject starts a new Excel instance. All later Excel calls
            ' are resolved at run time.
            excelApp = CreateObject("Excel.Application")
            setExcelFastMode(excelApp)

            updateExcelProgress(15, "Excelファイルを開いています")
            ' The workbook is opened with UpdateLinks 0 and ReadOnly True, so links are not
            ' refreshed and the source file is not locked for writing.
            workbook = excelApp.Workbooks.Open(excelFilePath, 0, True)

            Dim worksheetCount As Integer = CInt(workbook.Worksheets.Count)

            For sheetIndex As Integer = 1 To worksheetCount
                worksheet = workbook.Worksheets(sheetIndex)

                ' A Visible value of -1 marks a shown sheet. Hidden sheets are skipped even if
                ' they have a print area.
                If CInt(worksheet.Visible) = -1 Then
                    Dim printArea As String = getExcelPrintArea(worksheet)

                    If printArea <> "" Then
                        updateExcelProgress(45, "印刷範囲を直接画像化しています")
                        exportExcelPrintAreaDirect(excelApp, worksheet, printArea, outputPngPath, 96, 1200)
                        previewCreated = File.Exists(outputPngPath)
                        Exit For
                    End If
                End If

                ' Each checked sheet is released before the next one is fetched. The sheet that
                ' produced the preview leaves the loop through Exit For and is released in
                ' Finally.
                releaseComObject(worksheet)

                ' Sheet checks fill the 20..40 range. For example, sheet 2 of 4 reports 20 +
                ' round(0.5 * 20) = 30.
                Dim stepProgress As Integer = 20 + CInt(Math.Round(sheetIndex / Math.Max(1, worksheetCount) * 20))
                updateExcelProgress(stepProgress, "印刷範囲を確認しています (" & sheetIndex.ToString() & "/" & worksheetCount.ToString() & ")")
            Next

            If Not previewCreated Then
                Throw New Exception("印刷範囲が設定された表示ワークシートがありません。Excel側で印刷範囲を設定してください。")
            End If

            updateExcelProgress(100, "確認画像の作成が完了しました")

            ' The return value is set before Finally runs, so the workbook is closed and Excel is
            ' quit before the caller receives the path.
            Return outputPngPath
        Finally
            ' The workbook is closed without saving and Excel is told to quit. Each step has its
            ' own Try, so a failure in one does not skip the release calls and the closing of the
            ' progress display.
            Try
                If Not workbook Is Nothing Then
                    workbook.Close(False)
                End If
            Catch ex As Exception
            End Try

            Try
                If Not excelApp Is Nothing Then
                    excelApp.Quit()
                End If
            Catch ex As Exception
            End Try

            releaseComObject(worksheet)
            releaseComObject(workbook)
            releaseComObject(excelApp)
            closeExcelProgress()
        End Try
    End Function

End Class
