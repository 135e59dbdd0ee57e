' Registers a loaded source file into a folder assigned to a send button, and keeps a short
' history of kikan values on three buttons. sendButton_MouseDown reads the folder and overwrite
' flag from the button's Tag, may register a Windows credential for a UNC host, and clears the
' folder when overwriting. It then copies the file as is, converts it to PNG pages through the
' PDF, PowerPoint or Excel helpers, or saves the preview image, while driving the shared progress
' display. It finally calls addKikanLog, which updates kikanLog, redraws kikan1Button to
' kikan3Button and saves their Tags to My.Settings; loadPeriodHistory rebuilds kikanLog from those
' same settings. The send reads form fields such as sourceFilePath, sourceExtension,
' deletedPageNumbers, previewPages, workDir and dpi.
Imports Microsoft.Office.Interop
Imports System.Text.RegularExpressions
Imports System.IO


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Right button opens the assigned folder in Explorer; any other button sends the loaded file
    ''' there. The Tag is either an AreaRegisterTag, which carries both the folder and the overwrite
    ''' flag, or a plain folder string, in which case overwrite stays True and the folder is always
    ''' cleared first.
    ''' </summary>
    Private Sub sendButton_MouseDown(sender As Object, e As MouseEventArgs)
        '　Tagプロパティがフォルダパスの文字列かを確認してからフォルダパスを取得
        Dim btn As Button = TryCast(sender, Button)
        If btn Is Nothing Then
            Exit Sub
        End If
        Dim reg As AreaRegisterTag = TryCast(btn.Tag, AreaRegisterTag)
        Dim folderPath As String = ""
        Dim overwrite As Boolean = True
        If reg IsNot Nothing Then
            folderPath = reg.FolderPath
            overwrite = reg.Overwrite
        ElseIf btn.Tag IsNot Nothing Then
            folderPath = CType(btn.Tag, String)
        End If

        ' Opening the folder is best effort: a missing folder does nothing and any exception is
        ' swallowed.
        If e.Button = MouseButtons.Right Then
            Try
                If folderPath <> "" Then
                    If Directory.Exists(folderPath) Then
                        ExplorerHelper.OpenOrActivateExplorer(folderPath)
                    End If
                End If
            Catch ex As Exception
                ' エラー処理 (オプション)
            End Try
        Else
            ' ファイだけを送信する。
            Dim result As DialogResult


            ' Every early Exit Sub below also skips addKikanLog, so the kikan history is only
            ' recorded when the send reaches its end or when no folder is assigned.
            If sourceFilePath <> "" Then
                Try
                    If folderPath <> "" Then
                        If overwrite Then
                            ' Default button is No, so pressing Enter cancels a destructive
                            ' overwrite.
                            result = MessageBox.Show("エリア内の画像を全削除してから登録します。よろしいですか。", "新規登録", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                            If result <> DialogResult.Yes Then
                                Exit Sub
                            End If
                        End If

                        Cursor.Current = Cursors.WaitCursor
                        Dim settings As CredentialSettingsData = CredentialSettingsData.LoadSettings()
                        ' Credentials are only handled for paths that start with \\ and only when
                        ' AutoRegister is on. An existing entry for the host is left untouched. A
                        ' failure stops the send before any folder is created or any file is
                        ' deleted.
                        If settings.AutoRegister AndAlso IsUncNetworkPath(folderPath) Then
                            Try
                                ' If the host comes back empty, registration is skipped and the
                                ' send goes on.
                                Dim hostName As String = ExtractHostName(folderPath)
                                If hostName <> "" AndAlso Not CredentialManager.CredentialExists(hostName) Then
                                    Dim savedUncCredential As Boolean = CredentialManager.RegisterWindowsCredential(hostName, settings.UserName, settings.Password)
                                    If Not savedUncCredential Then
                                        MessageBox.Show("資格情報の登録に失敗しました。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        Exit Sub
                                    End If
                                End If
                            Catch ex As Exception
                                MessageBox.Show("資格情報の確認中にエラーが発生しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Exit Sub
                            End Try
                        End If
                        ' CreateDirectory runs after credential registration so that a network
                        ' share can be reached when it is created.
                        If Not Directory.Exists(folderPath) Then
                            Directory.CreateDirectory(folderPath)
                        End If

                        Dim coreName As String
                        ' The name is "TS", fourteen timestamp digits, "_" and the text box value.
                        ' getCoreName strips the TS token again, so the box value is what
                        ' identifies the content.
                        coreName = "TS" + Now.ToString("yyyyMMddHHmmss") + "_" + sendFileTextBox.Text
                        ' If every preview page was deleted, nothing is left to send.
                        If deletedPageNumbers.Count > 0 AndAlso previewPages.Count = 0 Then
                            MessageBox.Show("送信対象のページがありません。ファイルを読み込み直すと削除状態をリセットできます。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End If

                        ' Pngに変換しないケース
                        If LCase(sendFileTypeLabel.Text) = "ファイルタイプ：source" AndAlso deletedPageNumbers.Count > 0 Then
                            MessageBox.Show("ページ単位の削除はPNG送信時のみ反映できます。" & vbCrLf &
                                            "ファイルタイプをPngに変更するか、元ファイルを読み込み直してください。", "確認", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Exit Sub
                        End If

                        ' No progress display is shown for Excel sources here; every progress call
                        ' below is guarded by this flag.
                        Dim showResendProgress As Boolean = Not isExcelExtension(sourceExtension)
                        If showResendProgress Then
                            showExcelProgress("コンテンツを登録中")
                            updateExcelProgress(8, "登録の準備をしています")
                        End If
                        Try

                            ' Clearing happens inside the Try, so if deleting fails and the send
                            ' stops, the Finally still closes the progress display.
                            If overwrite Then
                                If showResendProgress Then
                                    updateExcelProgress(15, "エリア内の既存コンテンツを整理しています")
                                End If
                                Dim deleteErrorMessage As String = ""
                                ' wait.dat is kept; any other top-level file that cannot be
                                ' deleted stops the send with the collected file messages.
                                If Not deleteRegisteredContentsExceptWaitDat(folderPath, deleteErrorMessage) Then
                                    MessageBox.Show("既存コンテンツを削除できなかったため、新規登録を中止しました。" & vbCrLf &
                                                    deleteErrorMessage, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                    Exit Sub
                                End If
                            End If

                            ' 元ファイルをコピー 
                            If LCase(sendFileTypeLabel.Text) = "ファイルタイプ：source" Then
                                ' オリジナルファイルを送信
                                If showResendProgress Then
                                    updateExcelProgress(35, "ファイルをコピーしています")
                                End If
                                ' The third argument, True, overwrites an existing file of the
                                ' same name. Because the name carries a seconds timestamp, a clash
                                ' only happens on two sends within the same second.
                                File.Copy(sourceFilePath, folderPath + "\" + coreName + sourceExtension, True)
                                If showResendProgress Then
                                    updateExcelProgress(95, "ファイルを保存しました")
                                End If
                            Else
                                ' fileTypeを取り出し、変換を実施
                                Dim pdfWorkCopyPath As String
                                ' The PDF is copied into workDir first and converted from that
                                ' copy, not from sourceFilePath.
                                pdfWorkCopyPath = workDir + "\" + coreName + sourceExtension
                                Dim lowerExtension As String = LCase(sourceExtension)

                                Select Case lowerExtension
                                    Case ".pdf"
                                        If showResendProgress Then
                                            updateExcelProgress(22, "PDFを登録用画像へ変換しています")
                                        End If
                                        File.Copy(sourceFilePath, pdfWorkCopyPath, True)
                                        ' The label text is split on "_", and the second piece,
                                        ' when present, is parsed as the DPI; for example
                                        ' "..._150" gives 150. Without a second piece, dpi keeps
                                        ' its current field value.
                                        Dim typeWord() As String = sendFileTypeLabel.Text.Split(New Char() {"_"c})
                                        If typeWord.Count >= 2 Then
                                            Integer.TryParse(typeWord(1), dpi)
                                        End If
                                        ' runPdf2Png reports progress from 22 to 87 with the given
                                        ' message. applyDeletedPagesToConvertedPng then removes
                                        ' the pages listed in deletedPageNumbers from the output.
                                        runPdf2Png(pdfWorkCopyPath, folderPath, dpi, False, 22, 87, "PDFを登録用画像へ変換しています")
                                        If showResendProgress Then
                                            updateExcelProgress(88, "PDF画像を整理しています")
                                        End If
                                        applyDeletedPagesToConvertedPng(folderPath, coreName)
                                        If showResendProgress Then
                                            updateExcelProgress(96, "PDFの登録が完了しました")
                                        End If
                                    Case ".pptx", ".ppt"
                                        If showResendProgress Then
                                            updateExcelProgress(18, "PowerPointを登録用画像へ変換しています")
                                        End If
                                        Dim powerPointApp As PowerPoint.Application = Nothing
                                        Dim powerPointPresentation As PowerPoint.Presentation = Nothing
                                        Try
                                            powerPointApp = New PowerPoint.Application
                                            ' The three msoFalse arguments open the presentation
                                            ' not read-only, not untitled and with no window.
                                            powerPointPresentation = powerPointApp.Presentations.Open(sourceFilePath, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse, Microsoft.Office.Core.MsoTriState.msoFalse)
                                            Dim outputPageNumber As Integer = 0
                                            ' Math.Max keeps the divisor at least 1 for an empty
                                            ' presentation.
                                            Dim totalSlides As Integer = Math.Max(1, powerPointPresentation.Slides.Count)

                                            For Each slide As PowerPoint.Slide In powerPointPresentation.Slides
                                                Dim sourceSlideIndex As Integer = slide.SlideIndex
                                                If showResendProgress Then
                                                    ' Progress maps slides onto 20 to 90. For example,
                                                    ' slide 5 of 10 gives 20 + CInt(0.5 × 70) = 55, and
                                                    ' the last slide gives 90. Math.Min caps the value
                                                    ' at 90.
                                                    Dim percent As Integer = 20 + CInt((sourceSlideIndex / totalSlides) * 70)
                                                    updateExcelProgress(Math.Min(90, percent), "PowerPointを画像化しています (" & sourceSlideIndex.ToString & "/" & totalSlides.ToString & ")")
                                                End If
                                                ' Deleted slides are skipped without leaving gaps in
                                                ' the numbering. With slides 1 to 4 and slide 2
                                                ' deleted, the files are coreName_1 from slide 1,
                                                ' coreName_2 from slide 3 and coreName_3 from slide
                                                ' 4.
                                                If Not deletedPageNumbers.Contains(sourceSlideIndex) Then
                                                    outputPageNumber += 1
                                                    Dim slidePath As String = Path.Combine(folderPath, coreName & "_" & outputPageNumber & ".png")
                                                    slide.Export(slidePath, "PNG", 0, 0)
                                                End If
                                            Next

                                            ' Close and Quit come before the release so the
                                            ' PowerPoint process can end.
                                            powerPointPresentation.Close()
                                            powerPointApp.Quit()

                                            releaseComObject(powerPointPresentation)
                                            releaseComObject(powerPointApp)
                                            Console.WriteLine("変換が完了しました。")
                                            If showResendProgress Then
                                                updateExcelProgress(96, "PowerPointの登録が完了しました")
                                            End If
                                        Catch ex As System.Runtime.InteropServices.COMException
                                            ' Any failure during conversion, COM or otherwise,
                                            ' shows the same "PowerPoint not installed" message
                                            ' and stops the send.
                                            MessageBox.Show("このPCにはパワーポイントがインストールされていない為、送信できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Exit Sub
                                        Catch ex As Exception
                                            MessageBox.Show("このPCにはパワーポイントがインストールされていない為、送信できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Exit Sub
                                        Finally
                                            ' After a failure the presentation and PowerPoint are
                                            ' still open here; after a release both are Nothing.
                                            Try
                                                ' Close and Quit are each wrapped separately so that
                                                ' one failing does not keep the other, or the
                                                ' releases, from running.
                                                If powerPointPresentation IsNot Nothing Then powerPointPresentation.Close()
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                If powerPointApp IsNot Nothing Then powerPointApp.Quit()
                                            Catch ex As Exception
                                            End Try
                                            releaseComObject(powerPointPresentation)
                                            releaseComObject(powerPointApp)
                                        End Try

                                    Case ".xlsx", ".xlsm", ".xls", ".xlsb"
                                        Try
                                            ' Excel starts from 300 DPI and is overridden only
                                            ' when the label has a second "_" piece.
                                            ' convertExcelToPng gets deletedPageNumbers, so
                                            ' deletions are applied during conversion.
                                            dpi = 300
                                            Dim typeWord() As String = sendFileTypeLabel.Text.Split(New Char() {"_"c})
                                            If typeWord.Count >= 2 Then
                                                Integer.TryParse(typeWord(1), dpi)
                                            End If
                                            convertExcelToPng(sourceFilePath, folderPath, coreName, dpi, deletedPageNumbers)
                                        Catch ex As System.Runtime.InteropServices.COMException
                                            MessageBox.Show("このPCにはExcelがインストールされていないか、Excelファイルを開けないため送信できません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Exit Sub
                                        Catch ex As Exception
                                            MessageBox.Show("Excelファイルの変換中にエラーが発生しました。" & vbCrLf & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            Exit Sub
                                        End Try


                                    Case ".jpg"
                                        If showResendProgress Then
                                            updateExcelProgress(55, "JPEG画像を登録しています")
                                        End If
                                        Dim imagePath As String = System.IO.Path.Combine(folderPath, coreName & ".jpg")
                                        ' Image types are written by re-encoding
                                        ' monitorPictureBox.Image, not by copying the source file,
                                        ' so the saved file reflects what the preview box holds.
                                        monitorPictureBox.Image.Save(imagePath, System.Drawing.Imaging.ImageFormat.Jpeg)

                                    Case ".bmp"
                                        If showResendProgress Then
                                            updateExcelProgress(55, "BMP画像を登録しています")
                                        End If
                                        Dim imagePath As String = System.IO.Path.Combine(folderPath, coreName & ".bmp")
                                        monitorPictureBox.Image.Save(imagePath, System.Drawing.Imaging.ImageFormat.Bmp)

                                    Case ".png"
                                        If showResendProgress Then
                                            updateExcelProgress(55, "PNG画像を登録しています")
                                        End If
                                        Dim imagePath As String = System.IO.Path.Combine(folderPath, coreName & ".png")
                                        monitorPictureBox.Image.Save(imagePath, System.Drawing.Imaging.ImageFormat.Png)

                                    Case ".gif"
                                        If showResendProgress Then
                                            updateExcelProgress(55, "GIF画像を登録しています")
                                        End If
                                        Dim imagePath As String = System.IO.Path.Combine(folderPath, coreName & ".gif")
                                        monitorPictureBox.Image.Save(imagePath, System.Drawing.Imaging.ImageFormat.Gif)
                                End Select
                            End If
                        Finally
                            ' This runs after success, after an early Exit Sub and after an
                            ' exception alike. The 120 ms sleep keeps the 100% state visible
                            ' briefly before the display closes.
                            If showResendProgress Then
                                updateExcelProgress(100, "登録が完了しました")
                                System.Threading.Thread.Sleep(120)
                                closeExcelProgress()
                            End If
                        End Try

                        ' 処理が成功した後で、Shiftキーが押されている状態かを確認
                        If Control.ModifierKeys = Keys.Shift Then
                            Try
                                File.Delete(sourceFilePath)
                                MessageBox.Show("ファイルが送信され、元ファイルは削除されました。", "成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Catch ex As Exception
                                Debug.WriteLine("元ファイルを削除失敗。")
                                MessageBox.Show("ファイルが送信されましたが、元ファイルは削除できませんでした。" & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End Try
                        Else
                            MessageBox.Show(If(overwrite, "新規登録が完了しました。", "追加登録が完了しました。"), "成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                        Cursor.Current = Cursors.Default
                    Else
                        MessageBox.Show("送信ボタンにフォルダーが割付されていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    ' This is reached after a completed send and also after the "no folder
                    ' assigned" message, but not after an exception.
                    addKikanLog(kikanStr)
                Catch ex As Exception
                    ' The outer catch closes the progress display in case the exception escaped
                    ' while it was open.
                    closeExcelProgress()
                    MessageBox.Show("ファイルの送信中にエラーが発生しました。エラーメッセージ: " & ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                MessageBox.Show("元ファイルが読み込まれていません。", "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the top-level files of a registration folder, leaving wait.dat (matched
    ''' case-insensitively) and all subfolders in place. A blank or missing folder counts as
    ''' success. Each failure is collected as "name : message", one per line, into errorMessage, and
    ''' the remaining files are still attempted, so a False result can leave the folder partly
    ''' cleared.
    ''' </summary>
    Private Function deleteRegisteredContentsExceptWaitDat(ByVal folderPath As String, ByRef errorMessage As String) As Boolean
        errorMessage = ""
        If String.IsNullOrWhiteSpace(folderPath) OrElse Not Directory.Exists(folderPath) Then
            Return True
        End If

        Dim failedFiles As New List(Of String)
        For Each filePath In Directory.GetFiles(folderPath)
            Dim fileName As String = Path.GetFileName(filePath)
            If String.Equals(fileName, "wait.dat", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Try
                ' Attributes are reset first so read-only or hidden files can be deleted.
                File.SetAttributes(filePath, FileAttributes.Normal)
                File.Delete(filePath)
            Catch ex As Exception
                failedFiles.Add(fileName & " : " & ex.Message)
            End Try
        Next

        If failedFiles.Count > 0 Then
            errorMessage = String.Join(vbCrLf, failedFiles.ToArray())
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Deletes every file in folderPath whose getCoreName result equals coreName. For example, with
    ''' core "report", both "TS…_report.png" and "report_3.png" go. Failures are written to the
    ''' console and the loop continues.
    ''' </summary>
    Private Sub deleteCoreMatchFile(ByVal folderPath As String, coreName As String)
        Dim files As String() = Directory.GetFiles(folderPath)
        For Each filePath As String In files
            If getCoreName(Path.GetFileNameWithoutExtension(filePath)) = coreName Then
                Try
                    File.Delete(filePath)
                    Console.WriteLine("ファイルが削除されました: " & filePath)
                Catch ex As Exception
                    Console.WriteLine("ファイルの削除中にエラーが発生しました: " & ex.Message)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits the name on "_" and drops tokens that match any of these: "TS" followed by fourteen
    ''' digits, eight digits + "-" + eight digits, "op" followed by non-space characters, "wait"
    ''' followed by digits and "s", or one to four bare digits. The first three letter checks ignore
    ''' case. The rest are joined with no separator. For example, "report_wait5s_12" gives "report",
    ''' and "a_b" gives "ab".
    ''' </summary>
    Private Function getCoreName(filename As String) As String
        Dim words As List(Of String) = filename.Split("_"c).ToList
        ' The loop walks backwards so that RemoveAt does not shift tokens that have not been
        ' checked yet.
        For i As Integer = words.Count - 1 To 0 Step -1
            Dim pattern As String = "^(?i)TS(\d{14})$|^\d{8}-\d{8}$|^(?i)op(\S+)$|^(?i)wait(\d+)s$|^\d{1,4}$"
            Dim regex As New Regex(pattern)
            Dim match As System.Text.RegularExpressions.Match = regex.Match(words(i))
            If match.Success Then
                words.RemoveAt(i)
            End If
        Next
        Return Join(words.ToArray, "")
    End Function

    ''' <summary>
    ''' Settings are read in the order kikan1, kikan2, kikan3, which matches the oldest-to-newest
    ''' order addKikanLog saves. Blank, placeholder and duplicate entries are skipped. If more than
    ''' kikanLogSize entries remain, the oldest are dropped from the front.
    ''' </summary>
    Private Sub loadPeriodHistory()
        kikanLog.Clear()
        Dim savedHistories As String() = {
            My.Settings.kikan1,
            My.Settings.kikan2,
            My.Settings.kikan3
        }

        For Each history In savedHistories
            If isValidPeriodHistory(history) AndAlso Not kikanLog.Contains(history) Then
                kikanLog.Add(history)
            End If
        Next

        While kikanLog.Count > kikanLogSize
            kikanLog.RemoveAt(0)
        End While

        updatePeriodHistoryButtons()
    End Sub

    ''' <summary>
    ''' Accepts only the exact shape of four, two and two digits separated by "/", then "-", then
    ''' the same shape again. The digits are not checked as a real calendar date. Text containing
    ''' "指定期間" is rejected, and every placeholder caption contains that word.
    ''' </summary>
    Private Function isValidPeriodHistory(ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If
        If value.Contains("指定期間") Then
            Return False
        End If

        Return Regex.IsMatch(value, "^\d{4}/\d{2}/\d{2}-\d{4}/\d{2}/\d{2}$")
    End Function

    Private Function formatPeriodHistoryText(ByVal value As String) As String
        If Not isValidPeriodHistory(value) Then
            Return value
        End If

        ' A valid value contains exactly one "-", so the split always gives two parts. The else
        ' path is only a guard.
        Dim parts As String() = value.Split(New Char() {"-"c})
        If parts.Length = 2 Then
            Return parts(0) & " ～ " & parts(1)
        End If

        Return value
    End Function

    ''' <summary>
    ''' The empty Tag makes kikanButton_Click ignore the button and makes addKikanLog save "" for
    ''' this slot. AccessibleDescription marks the button as a placeholder.
    ''' </summary>
    Private Sub setHistoryButtonPlaceholder(ByVal button As Button, ByVal placeholderText As String)
        button.Text = placeholderText
        button.Tag = ""
        button.AccessibleDescription = "HistoryPlaceholder"
        UiTheme.StyleHistoryPlaceholderButton(button)
    End Sub

    ''' <summary>
    ''' Text shows the value in its " ～ " form, while Tag keeps the raw value that kikanButton_Click
    ''' and the settings use.
    ''' </summary>
    Private Sub setHistoryButtonValue(ByVal button As Button, ByVal value As String)
        button.AccessibleDescription = ""
        UiTheme.StyleSoftPrimaryButton(button)
        button.Text = formatPeriodHistoryText(value)
        button.Tag = value
        button.ForeColor = UiTheme.PrimaryColor
        button.BackColor = UiTheme.PrimarySoftColor
        button.FlatAppearance.BorderColor = UiTheme.BorderColor
        button.Font = UiTheme.SectionFont
        button.Enabled = True
        button.TabStop = True
        button.Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' All three buttons are reset to placeholders first, then filled from the end of kikanLog,
    ''' with the newest value always on kikan3Button. With two entries, kikan1Button stays a
    ''' placeholder, kikan2Button gets the older entry and kikan3Button the newer. With more than
    ''' three entries, only the last three are shown.
    ''' </summary>
    Private Sub updatePeriodHistoryButtons()
        setHistoryButtonPlaceholder(kikan1Button, "前々々回の指定期間")
        setHistoryButtonPlaceholder(kikan2Button, "前々回の指定期間")
        setHistoryButtonPlaceholder(kikan3Button, "前回の指定期間")

        Select Case kikanLog.Count
            Case 1
                setHistoryButtonValue(kikan3Button, kikanLog(0))
            Case 2
                setHistoryButtonValue(kikan2Button, kikanLog(0))
                setHistoryButtonValue(kikan3Button, kikanLog(1))
            Case Is >= 3
                setHistoryButtonValue(kikan1Button, kikanLog(kikanLog.Count - 3))
                setHistoryButtonValue(kikan2Button, kikanLog(kikanLog.Count - 2))
                setHistoryButtonValue(kikan3Button, kikanLog(kikanLog.Count - 1))
        End Select
    End Sub

    Private Sub addKikanLog(ByVal kikan As String)
        '期間ログ(kikanLog)を更新
        If Not isValidPeriodHistory(kikan) Then
            Exit Sub
        End If
        ' Adding the value that is already newest changes nothing and skips the settings save.
        If kikanLog.Count > 0 AndAlso kikanLog(kikanLog.Count - 1) = kikan Then
            Exit Sub
        End If

        ' An existing copy is moved to the end. For example, [A, B, C] plus A gives [B, C, A].
        kikanLog.Remove(kikan)
        kikanLog.Add(kikan)

        While kikanLog.Count > kikanLogSize
            kikanLog.RemoveAt(0)
        End While

        updatePeriodHistoryButtons()
        ' What is saved is the button Tags, not kikanLog itself. So only the three newest values
        ' persist, and placeholder slots are saved as "".
        My.Settings.kikan1 = If(kikan1Button.Tag Is Nothing, "", CStr(kikan1Button.Tag))
        My.Settings.kikan2 = If(kikan2Button.Tag Is Nothing, "", CStr(kikan2Button.Tag))
        My.Settings.kikan3 = If(kikan3Button.Tag Is Nothing, "", CStr(kikan3Button.Tag))
        My.Settings.SplitterDistance = SplitContainer1.SplitterDistance
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Handles the fixed-range buttons and the three history buttons together. A blank Tag is
    ''' ignored, and a history Tag must also pass isValidPeriodHistory. Other Tags go to
    ''' setPeriodInputsFromKikan unchecked.
    ''' </summary>
    Private Sub kikanButton_Click(sender As Object, e As EventArgs) _
        Handles _
            nextMonthButton.Click, nextWeekButton.Click, tomorrowButton.Click, thisYearButton.Click, thisMonthButton.Click, thisWeekButton.Click, todayButton.Click, Year1Button.Click, month1Button.Click, week1Button.Click, thisNendoButton.Click, kikan3Button.Click, kikan2Button.Click, kikan1Button.Click, week2Button.Click

        Dim btn As Button = TryCast(sender, Button)
        If btn Is Nothing OrElse btn.Tag Is Nothing Then
            Exit Sub
        End If

        Dim kikanTag As String = CStr(btn.Tag)
        If String.IsNullOrWhiteSpace(kikanTag) Then
            Exit Sub
        End If
        If (btn Is kikan1Button OrElse btn Is kikan2Button OrElse btn Is kikan3Button) AndAlso Not isValidPeriodHistory(kikanTag) Then
            Exit Sub
        End If

        setPeriodInputsFromKikan(kikanTag)
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        StopMainFadeIn()
        saveExcelPrintConfig()
        disposePreviewImage()

        ' While minimized, nothing is saved and workDir is not deleted.
        If Me.WindowState <> FormWindowState.Minimized Then
            ' 0 is stored when the default wait box is checked; otherwise the trackbar value is
            ' stored.
            My.Settings.wait = If(DefaultWaitCheckBox.Checked, 0, WaitTrackBar.Value)

            ' When maximized, RestoreBounds is saved so the next start uses the normal window size
            ' rather than the full-screen one.
            Dim saveBounds As Rectangle = If(Me.WindowState = FormWindowState.Maximized, Me.RestoreBounds, Me.Bounds)
            My.Settings.FormWidth = saveBounds.Width
            My.Settings.FormHeight = saveBounds.Height
            My.Settings.FormLocationX = saveBounds.X
            My.Settings.FormLocationY = saveBounds.Y
            My.Settings.SplitterDistance = SplitContainer1.SplitterDistance
            My.Settings.Save()

            Try
                ' workDir, which holds the PDF working copies, is deleted recursively. A failure
                ' is only written to the console.
                Directory.Delete(workDir, True)
                Console.WriteLine("フォルダーが削除されました: " & workDir)
            Catch ex As Exception
                Console.WriteLine("フォルダーの削除中にエラーが発生しました: " & ex.Message)
            End Try
        End If

    End Sub

    Private Sub AreaGroupBox_MouseDown(sender As Object, e As MouseEventArgs) Handles AreaGroupBox.MouseDown
        ' Only Shift + right-click inside the top-left 80 × 20 area of the group box opens the
        ' area configuration dialog.
        If e.Button = MouseButtons.Right AndAlso My.Computer.Keyboard.ShiftKeyDown Then
            'Shift + RightButton
            If e.Button = MouseButtons.Right Then
                'Areaボタンの設定ダイアログを表示
                If e.Y < 20 AndAlso e.X < 80 Then
                    showAreaConfigDialog()
                End If
            End If
        End If
    End Sub

    Private Sub sendFileTypeLabel_MouseDown(sender As Object, e As MouseEventArgs) Handles sendFileTypeLabel.MouseDown
        ' Shift + right-click on the file type label opens the type configuration dialog.
        If e.Button = MouseButtons.Right AndAlso My.Computer.Keyboard.ShiftKeyDown Then
            'Shift + RightButton
            If e.Button = MouseButtons.Right Then
                'Sengファイルタイプの設定ダイアログを表示
                showTypeConfigDialog()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A path counts as UNC when it starts with \\ after leading and trailing whitespace is
    ''' trimmed.
    ''' </summary>
    Private Function IsUncNetworkPath(ByVal path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then
            Return False
        End If

        Return path.Trim().StartsWith("\\", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' All leading backslashes are removed before splitting, so "\\host\share\folder" gives "host".
    ''' A path that does not start with \\ gives "".
    ''' </summary>
    Private Function ExtractHostName(ByVal path As String) As String
        ' パスからホスト名を抽出する処理（例：\\hostname\share\folder）
        If path.StartsWith("\\") Then
            Dim trimmedPath = path.TrimStart("\"c)
            Dim parts = trimmedPath.Split("\"c)
            If parts.Length > 0 Then
                Return parts(0)
            End If
        End If
        Return ""
    End Function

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

End Class
