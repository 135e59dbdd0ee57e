Partial Class Form1
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(Form1))
        SourceTextBox = New DarkPaddedTextBox()
        sendFileTextBox = New DarkPaddedTextBox()
        AreaGroupBox = New DarkGroupBox()
        OptionGroupBox = New DarkGroupBox()
        opRadioButton1 = New DarkRadioButton()
        opRadioButton4 = New DarkRadioButton()
        opRadioButton0 = New DarkRadioButton()
        opRadioButton3 = New DarkRadioButton()
        opRadioButton5 = New DarkRadioButton()
        opRadioButton2 = New DarkRadioButton()
        SendFileLabel = New Label()
        SourceLabel = New Label()
        PeriodGroupBox = New DarkGroupBox()
        month2Button = New Button()
        week2Button = New Button()
        kikan3Button = New Button()
        kikan2Button = New Button()
        kikan1Button = New Button()
        Year1Button = New Button()
        foreverButton = New Button()
        month1Button = New Button()
        nextMonthButton = New Button()
        week1Button = New Button()
        nextWeekButton = New Button()
        thisNendoButton = New Button()
        tomorrowButton = New Button()
        thisYearButton = New Button()
        thisMonthButton = New Button()
        thisWeekButton = New Button()
        todayButton = New Button()
        monitorPictureBox = New PictureBox()
        PreviewNavPanel = New Panel()
        prevPageButton = New Button()
        previewPageLabel = New Label()
        nextPageButton = New Button()
        deletePageButton = New Button()
        refButton = New Button()
        WaitTrackBar = New DarkSlider()
        WaitLabel = New Label()
        DefaultWaitCheckBox = New DarkCheckBox()
        ExcelScalePanel = New Panel()
        ExcelScaleModeComboBox = New ComboBox()
        ExcelPrintSettingsButton = New Button()
        ExcelScaleLabel = New Label()
        ToolTip1 = New ToolTip(components)
        sendFileTypeLabel = New Label()
        DisplayPeriodGroupBox = New DarkGroupBox()
        StartDateLabel = New Label()
        StartDatePicker = New DateTimePicker()
        EndDateLabel = New Label()
        EndDatePicker = New DateTimePicker()
        UnlimitedPeriodCheckBox = New DarkCheckBox()
        PeriodInputHelpLabel = New Label()
        CredCheckBox = New DarkCheckBox()
        SourceFilePanel = New Panel()
        ContPanel = New Panel()
        WaitPanel = New Panel()
        SendFilePanel = New Panel()
        SplitContainer1 = New SplitContainer()
        OptionGroupBox.SuspendLayout()
        PeriodGroupBox.SuspendLayout()
        CType(monitorPictureBox, ComponentModel.ISupportInitialize).BeginInit()
        PreviewNavPanel.SuspendLayout()
        DisplayPeriodGroupBox.SuspendLayout()
        SourceFilePanel.SuspendLayout()
        ExcelScalePanel.SuspendLayout()
        ContPanel.SuspendLayout()
        WaitPanel.SuspendLayout()
        SendFilePanel.SuspendLayout()
        CType(SplitContainer1, ComponentModel.ISupportInitialize).BeginInit()
        SplitContainer1.Panel1.SuspendLayout()
        SplitContainer1.Panel2.SuspendLayout()
        SplitContainer1.SuspendLayout()
        SuspendLayout()
        ' 
        ' SourceTextBox
        ' 
        SourceTextBox.Dock = DockStyle.Fill
        SourceTextBox.Location = New Point(77, 0)
        SourceTextBox.Margin = New Padding(2)
        SourceTextBox.Name = "SourceTextBox"
        SourceTextBox.Size = New Size(267, 22)
        SourceTextBox.TabIndex = 12
        ToolTip1.SetToolTip(SourceTextBox, "読み込まれたファイルパスが表示されます。")
        ' 
        ' sendFileTextBox
        ' 
        sendFileTextBox.Dock = DockStyle.Fill
        sendFileTextBox.Location = New Point(92, 0)
        sendFileTextBox.Margin = New Padding(2)
        sendFileTextBox.Name = "sendFileTextBox"
        sendFileTextBox.Size = New Size(654, 22)
        sendFileTextBox.TabIndex = 15
        ToolTip1.SetToolTip(sendFileTextBox, "表示期間などの情報を追加された送信ファイル名を表示します。")
        ' 
        ' AreaGroupBox
        ' 
        AreaGroupBox.BackColor = SystemColors.Control
        AreaGroupBox.Dock = DockStyle.Fill
        AreaGroupBox.Location = New Point(0, 34)
        AreaGroupBox.Margin = New Padding(2)
        AreaGroupBox.Name = "AreaGroupBox"
        AreaGroupBox.Padding = New Padding(2)
        AreaGroupBox.Size = New Size(751, 201)
        AreaGroupBox.TabIndex = 17
        AreaGroupBox.TabStop = False
        AreaGroupBox.Text = "表示先エリア"
        ToolTip1.SetToolTip(AreaGroupBox, "各エリアでフォルダ確認、登録済み画像のプレビュー、上書き登録、追加登録ができます。")
        ' 
        ' OptionGroupBox
        ' 
        OptionGroupBox.Controls.Add(opRadioButton1)
        OptionGroupBox.Controls.Add(opRadioButton4)
        OptionGroupBox.Controls.Add(opRadioButton0)
        OptionGroupBox.Controls.Add(opRadioButton3)
        OptionGroupBox.Controls.Add(opRadioButton5)
        OptionGroupBox.Controls.Add(opRadioButton2)
        OptionGroupBox.Dock = DockStyle.Top
        OptionGroupBox.Location = New Point(0, 586)
        OptionGroupBox.Margin = New Padding(2)
        OptionGroupBox.Name = "OptionGroupBox"
        OptionGroupBox.Padding = New Padding(2)
        OptionGroupBox.Size = New Size(300, 92)
        OptionGroupBox.TabIndex = 18
        OptionGroupBox.TabStop = False
        OptionGroupBox.Text = "ハイライト設定"
        ToolTip1.SetToolTip(OptionGroupBox, "表示時の枠ハイライトを選択します。" & vbCrLf & "ここをShiftキーを押しながら右クリックすると、種別オプションボタンの割付設定画面が出ます。" & vbCrLf)
        ' 
        ' opRadioButton1
        ' 
        opRadioButton1.AutoSize = True
        opRadioButton1.Location = New Point(29, 27)
        opRadioButton1.Margin = New Padding(2)
        opRadioButton1.Name = "opRadioButton1"
        opRadioButton1.Size = New Size(58, 19)
        opRadioButton1.TabIndex = 0
        opRadioButton1.Text = "赤枠"
        opRadioButton1.UseVisualStyleBackColor = True
        ' 
        ' opRadioButton4
        ' 
        opRadioButton4.AutoSize = True
        opRadioButton4.Location = New Point(170, 57)
        opRadioButton4.Margin = New Padding(2)
        opRadioButton4.Name = "opRadioButton4"
        opRadioButton4.Size = New Size(38, 19)
        opRadioButton4.TabIndex = 0
        opRadioButton4.Text = "緑枠"
        opRadioButton4.UseVisualStyleBackColor = True
        ' 
        ' opRadioButton0
        ' 
        opRadioButton0.AutoSize = True
        opRadioButton0.Checked = False
        opRadioButton0.Location = New Point(29, 18)
        opRadioButton0.Margin = New Padding(2)
        opRadioButton0.Name = "opRadioButton0"
        opRadioButton0.Size = New Size(58, 19)
        opRadioButton0.TabIndex = 0
        opRadioButton0.TabStop = False
        opRadioButton0.Text = "標準"
        opRadioButton0.UseVisualStyleBackColor = True
        opRadioButton0.Visible = False
        ' 
        ' opRadioButton3
        ' 
        opRadioButton3.AutoSize = True
        opRadioButton3.Location = New Point(29, 57)
        opRadioButton3.Margin = New Padding(2)
        opRadioButton3.Name = "opRadioButton3"
        opRadioButton3.Size = New Size(37, 19)
        opRadioButton3.TabIndex = 0
        opRadioButton3.Text = "青枠"
        opRadioButton3.UseVisualStyleBackColor = True
        ' 
        ' opRadioButton5
        ' 
        opRadioButton5.AutoSize = True
        opRadioButton5.Location = New Point(205, 64)
        opRadioButton5.Margin = New Padding(2)
        opRadioButton5.Name = "opRadioButton5"
        opRadioButton5.Size = New Size(38, 19)
        opRadioButton5.TabIndex = 0
        opRadioButton5.Text = "C"
        opRadioButton5.UseVisualStyleBackColor = True
        opRadioButton5.Visible = False
        ' 
        ' opRadioButton2
        ' 
        opRadioButton2.AutoSize = True
        opRadioButton2.Location = New Point(170, 27)
        opRadioButton2.Margin = New Padding(2)
        opRadioButton2.Name = "opRadioButton2"
        opRadioButton2.Size = New Size(58, 19)
        opRadioButton2.TabIndex = 0
        opRadioButton2.Text = "黄枠"
        opRadioButton2.UseVisualStyleBackColor = True
        ' 
        ' SendFileLabel
        ' 
        SendFileLabel.AutoSize = True
        SendFileLabel.Dock = DockStyle.Left
        SendFileLabel.Location = New Point(5, 0)
        SendFileLabel.Margin = New Padding(2, 0, 2, 0)
        SendFileLabel.Name = "SendFileLabel"
        SendFileLabel.Size = New Size(87, 15)
        SendFileLabel.TabIndex = 19
        SendFileLabel.Text = "送信ファイル名："
        ' 
        ' SourceLabel
        ' 
        SourceLabel.AutoSize = True
        SourceLabel.Dock = DockStyle.Left
        SourceLabel.Location = New Point(5, 0)
        SourceLabel.Margin = New Padding(2, 0, 2, 0)
        SourceLabel.Name = "SourceLabel"
        SourceLabel.Size = New Size(72, 15)
        SourceLabel.TabIndex = 19
        SourceLabel.Text = "元ファイル："
        ' 
        ' PeriodGroupBox
        ' 
        PeriodGroupBox.Controls.Add(week2Button)
        PeriodGroupBox.Controls.Add(kikan3Button)
        PeriodGroupBox.Controls.Add(kikan2Button)
        PeriodGroupBox.Controls.Add(kikan1Button)
        PeriodGroupBox.Controls.Add(Year1Button)
        PeriodGroupBox.Controls.Add(month1Button)
        PeriodGroupBox.Controls.Add(nextMonthButton)
        PeriodGroupBox.Controls.Add(week1Button)
        PeriodGroupBox.Controls.Add(nextWeekButton)
        PeriodGroupBox.Controls.Add(thisNendoButton)
        PeriodGroupBox.Controls.Add(tomorrowButton)
        PeriodGroupBox.Controls.Add(thisYearButton)
        PeriodGroupBox.Controls.Add(thisMonthButton)
        PeriodGroupBox.Controls.Add(thisWeekButton)
        PeriodGroupBox.Controls.Add(todayButton)
        PeriodGroupBox.Dock = DockStyle.Right
        PeriodGroupBox.Location = New Point(390, 12)
        PeriodGroupBox.Margin = New Padding(2)
        PeriodGroupBox.Name = "PeriodGroupBox"
        PeriodGroupBox.Padding = New Padding(2)
        PeriodGroupBox.Size = New Size(349, 262)
        PeriodGroupBox.TabIndex = 20
        PeriodGroupBox.TabStop = False
        PeriodGroupBox.Text = "期間の簡単指定"
        ToolTip1.SetToolTip(PeriodGroupBox, "よく使う期間をワンクリックで開始日・終了日に設定します。")
        ' 
        ' month2Button
        ' 
        month2Button.Location = New Point(175, 106)
        month2Button.Margin = New Padding(2)
        month2Button.Name = "month2Button"
        month2Button.Size = New Size(80, 25)
        month2Button.TabIndex = 3
        month2Button.Text = "2か月後まで"
        month2Button.Visible = False
        month2Button.UseVisualStyleBackColor = True
        ' 
        ' week2Button
        ' 
        week2Button.Location = New Point(5, 119)
        week2Button.Margin = New Padding(2)
        week2Button.Name = "week2Button"
        week2Button.Size = New Size(108, 30)
        week2Button.TabIndex = 2
        week2Button.Text = "2週間後まで"
        week2Button.UseVisualStyleBackColor = True
        ' 
        ' kikan3Button
        ' 
        kikan3Button.Location = New Point(8, 225)
        kikan3Button.Margin = New Padding(2)
        kikan3Button.Name = "kikan3Button"
        kikan3Button.Size = New Size(333, 30)
        kikan3Button.TabIndex = 1
        kikan3Button.Text = "前回の指定期間"
        kikan3Button.ForeColor = SystemColors.GrayText
        kikan3Button.TextAlign = ContentAlignment.MiddleLeft
        ToolTip1.SetToolTip(kikan3Button, "前回使用した表示期間です。")
        kikan3Button.UseVisualStyleBackColor = True
        ' 
        ' kikan2Button
        ' 
        kikan2Button.Location = New Point(8, 191)
        kikan2Button.Margin = New Padding(2)
        kikan2Button.Name = "kikan2Button"
        kikan2Button.Size = New Size(333, 30)
        kikan2Button.TabIndex = 1
        kikan2Button.Text = "前々回の指定期間"
        kikan2Button.ForeColor = SystemColors.GrayText
        kikan2Button.TextAlign = ContentAlignment.MiddleLeft
        ToolTip1.SetToolTip(kikan2Button, "2回前に使用した表示期間です。")
        kikan2Button.UseVisualStyleBackColor = True
        ' 
        ' kikan1Button
        ' 
        kikan1Button.Location = New Point(8, 157)
        kikan1Button.Margin = New Padding(2)
        kikan1Button.Name = "kikan1Button"
        kikan1Button.Size = New Size(333, 30)
        kikan1Button.TabIndex = 1
        kikan1Button.Text = "前々々回の指定期間"
        kikan1Button.ForeColor = SystemColors.GrayText
        kikan1Button.TextAlign = ContentAlignment.MiddleLeft
        ToolTip1.SetToolTip(kikan1Button, "3回前に使用した表示期間です。")
        kikan1Button.UseVisualStyleBackColor = True
        ' 
        ' Year1Button
        ' 
        Year1Button.Location = New Point(233, 119)
        Year1Button.Margin = New Padding(2)
        Year1Button.Name = "Year1Button"
        Year1Button.Size = New Size(108, 30)
        Year1Button.TabIndex = 0
        Year1Button.Text = "1年後まで"
        Year1Button.UseVisualStyleBackColor = True
        ' 
        ' foreverButton
        ' 
        foreverButton.Location = New Point(138, 19)
        foreverButton.Margin = New Padding(2)
        foreverButton.Name = "foreverButton"
        foreverButton.Size = New Size(206, 26)
        foreverButton.TabIndex = 0
        foreverButton.Text = "無期限"
        foreverButton.Visible = False
        foreverButton.UseVisualStyleBackColor = True
        ' 
        ' month1Button
        ' 
        month1Button.Location = New Point(119, 119)
        month1Button.Margin = New Padding(2)
        month1Button.Name = "month1Button"
        month1Button.Size = New Size(108, 30)
        month1Button.TabIndex = 0
        month1Button.Text = "1か月後まで"
        month1Button.UseVisualStyleBackColor = True
        ' 
        ' nextMonthButton
        ' 
        nextMonthButton.Location = New Point(233, 53)
        nextMonthButton.Margin = New Padding(2)
        nextMonthButton.Name = "nextMonthButton"
        nextMonthButton.Size = New Size(108, 30)
        nextMonthButton.TabIndex = 0
        nextMonthButton.Text = "来月末まで"
        nextMonthButton.UseVisualStyleBackColor = True
        ' 
        ' week1Button
        ' 
        week1Button.Location = New Point(233, 86)
        week1Button.Margin = New Padding(2)
        week1Button.Name = "week1Button"
        week1Button.Size = New Size(108, 30)
        week1Button.TabIndex = 0
        week1Button.Text = "1週間後まで"
        week1Button.UseVisualStyleBackColor = True
        ' 
        ' nextWeekButton
        ' 
        nextWeekButton.Location = New Point(5, 53)
        nextWeekButton.Margin = New Padding(2)
        nextWeekButton.Name = "nextWeekButton"
        nextWeekButton.Size = New Size(108, 30)
        nextWeekButton.TabIndex = 0
        nextWeekButton.Text = "来週末まで"
        nextWeekButton.UseVisualStyleBackColor = True
        ' 
        ' thisNendoButton
        ' 
        thisNendoButton.Location = New Point(119, 86)
        thisNendoButton.Margin = New Padding(2)
        thisNendoButton.Name = "thisNendoButton"
        thisNendoButton.Size = New Size(108, 30)
        thisNendoButton.TabIndex = 0
        thisNendoButton.Text = "年度末まで"
        thisNendoButton.UseVisualStyleBackColor = True
        ' 
        ' tomorrowButton
        ' 
        tomorrowButton.Location = New Point(119, 20)
        tomorrowButton.Margin = New Padding(2)
        tomorrowButton.Name = "tomorrowButton"
        tomorrowButton.Size = New Size(108, 30)
        tomorrowButton.TabIndex = 0
        tomorrowButton.Text = "明日"
        tomorrowButton.UseVisualStyleBackColor = True
        ' 
        ' thisYearButton
        ' 
        thisYearButton.Location = New Point(5, 86)
        thisYearButton.Margin = New Padding(2)
        thisYearButton.Name = "thisYearButton"
        thisYearButton.Size = New Size(108, 30)
        thisYearButton.TabIndex = 0
        thisYearButton.Text = "年末まで"
        thisYearButton.UseVisualStyleBackColor = True
        ' 
        ' thisMonthButton
        ' 
        thisMonthButton.Location = New Point(119, 53)
        thisMonthButton.Margin = New Padding(2)
        thisMonthButton.Name = "thisMonthButton"
        thisMonthButton.Size = New Size(108, 30)
        thisMonthButton.TabIndex = 0
        thisMonthButton.Text = "月末まで"
        thisMonthButton.UseVisualStyleBackColor = True
        ' 
        ' thisWeekButton
        ' 
        thisWeekButton.Location = New Point(233, 20)
        thisWeekButton.Margin = New Padding(2)
        thisWeekButton.Name = "thisWeekButton"
        thisWeekButton.Size = New Size(108, 30)
        thisWeekButton.TabIndex = 0
        thisWeekButton.Text = "週末まで"
        thisWeekButton.UseVisualStyleBackColor = True
        ' 
        ' todayButton
        ' 
        todayButton.Location = New Point(5, 20)
        todayButton.Margin = New Padding(2)
        todayButton.Name = "todayButton"
        todayButton.Size = New Size(108, 30)
        todayButton.TabIndex = 0
        todayButton.Text = "本日"
        todayButton.UseVisualStyleBackColor = True
        ' 
        ' monitorPictureBox
        ' 
        monitorPictureBox.BackColor = Color.LightGray
        monitorPictureBox.Dock = DockStyle.Fill
        monitorPictureBox.Location = New Point(0, 28)
        monitorPictureBox.Margin = New Padding(2)
        monitorPictureBox.Name = "monitorPictureBox"
        monitorPictureBox.Size = New Size(430, ResponsiveBasePreviewHeight)
        monitorPictureBox.SizeMode = PictureBoxSizeMode.Zoom
        monitorPictureBox.TabIndex = 21
        monitorPictureBox.TabStop = False
        ToolTip1.SetToolTip(monitorPictureBox, "ここへPDF / PowerPoint（.pptx / .ppt） / Excel / 画像ファイルをドロップできます。複数ページは◀/▶で切り替えできます。")
        ' 
        ' PreviewNavPanel
        ' 
        PreviewNavPanel.BackColor = SystemColors.ControlLight
        PreviewNavPanel.Controls.Add(previewPageLabel)
        PreviewNavPanel.Controls.Add(prevPageButton)
        PreviewNavPanel.Controls.Add(nextPageButton)
        PreviewNavPanel.Controls.Add(deletePageButton)
        PreviewNavPanel.Dock = DockStyle.Bottom
        PreviewNavPanel.Location = New Point(0, 756)
        PreviewNavPanel.Name = "PreviewNavPanel"
        PreviewNavPanel.Padding = New Padding(8, 6, 8, 6)
        PreviewNavPanel.Size = New Size(430, 94)
        PreviewNavPanel.MinimumSize = New Size(245, 94)
        PreviewNavPanel.TabIndex = 30
        ' 
        ' prevPageButton
        ' 
        prevPageButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        prevPageButton.Font = New Font("Meiryo UI", 10F, FontStyle.Bold)
        prevPageButton.Location = New Point(4, 4)
        prevPageButton.Name = "prevPageButton"
        prevPageButton.Size = New Size(44, 30)
        prevPageButton.TabIndex = 0
        prevPageButton.Text = "◀"
        ToolTip1.SetToolTip(prevPageButton, "前のページを表示します。")
        prevPageButton.UseVisualStyleBackColor = True
        ' 
        ' previewPageLabel
        ' 
        previewPageLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        previewPageLabel.Font = New Font("Meiryo UI", 10F, FontStyle.Bold)
        previewPageLabel.Location = New Point(54, 4)
        previewPageLabel.Name = "previewPageLabel"
        previewPageLabel.Size = New Size(322, 30)
        previewPageLabel.TabIndex = 1
        previewPageLabel.Text = "0 / 0"
        previewPageLabel.TextAlign = ContentAlignment.MiddleCenter
        ' 
        ' nextPageButton
        ' 
        nextPageButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        nextPageButton.Font = New Font("Meiryo UI", 10F, FontStyle.Bold)
        nextPageButton.Location = New Point(382, 4)
        nextPageButton.Name = "nextPageButton"
        nextPageButton.Size = New Size(44, 30)
        nextPageButton.TabIndex = 2
        nextPageButton.Text = "▶"
        ToolTip1.SetToolTip(nextPageButton, "次のページを表示します。")
        nextPageButton.UseVisualStyleBackColor = True
        ' 
        ' deletePageButton
        ' 
        deletePageButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        deletePageButton.Font = New Font("Meiryo UI", 9F, FontStyle.Regular)
        deletePageButton.Location = New Point(4, 38)
        deletePageButton.Name = "deletePageButton"
        deletePageButton.Size = New Size(422, 36)
        deletePageButton.TabIndex = 3
        deletePageButton.Text = "このページを削除（送信対象から除外）"
        ToolTip1.SetToolTip(deletePageButton, "現在のページを送信対象から削除します。元ファイル自体は変更しません。")
        deletePageButton.UseVisualStyleBackColor = True
        ' 
        ' refButton
        ' 
        refButton.Dock = DockStyle.Right
        refButton.Location = New Point(288, 0)
        refButton.Margin = New Padding(2)
        refButton.Name = "refButton"
        refButton.Size = New Size(64, 36)
        refButton.TabIndex = 22
        refButton.Text = "参照"
        ToolTip1.SetToolTip(refButton, "PDF / PowerPoint / Excel / 画像ファイルを選択します。")
        refButton.UseVisualStyleBackColor = True
        ' 
        ' ExcelScalePanel
        ' 
        ExcelScalePanel.Controls.Add(ExcelPrintSettingsButton)
        ExcelScalePanel.Dock = DockStyle.Top
        ExcelScalePanel.Location = New Point(0, 28)
        ExcelScalePanel.Margin = New Padding(2)
        ExcelScalePanel.Name = "ExcelScalePanel"
        ExcelScalePanel.Padding = New Padding(5, 2, 5, 2)
        ExcelScalePanel.Size = New Size(430, 34)
        ExcelScalePanel.TabIndex = 30
        ToolTip1.SetToolTip(ExcelScalePanel, "Excelファイルの出力方法、用紙、余白などを設定します。")
        ExcelScalePanel.Visible = False
        ' 
        ' ExcelScaleModeComboBox
        ' 
        ExcelScaleModeComboBox.Dock = DockStyle.Fill
        ExcelScaleModeComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        ExcelScaleModeComboBox.FormattingEnabled = True
        ExcelScaleModeComboBox.Location = New Point(91, 2)
        ExcelScaleModeComboBox.Margin = New Padding(2)
        ExcelScaleModeComboBox.Name = "ExcelScaleModeComboBox"
        ExcelScaleModeComboBox.Size = New Size(178, 23)
        ExcelScaleModeComboBox.TabIndex = 31
        ExcelScaleModeComboBox.Visible = False
        ToolTip1.SetToolTip(ExcelScaleModeComboBox, "元(100%) / 1ページ / 横幅揃え / 縦幅揃え / 指定倍率 を選択します。")
        ' 
        ' ExcelPrintSettingsButton
        ' 
        ExcelPrintSettingsButton.Dock = DockStyle.Fill
        ExcelPrintSettingsButton.Location = New Point(5, 2)
        ExcelPrintSettingsButton.Margin = New Padding(2)
        ExcelPrintSettingsButton.Name = "ExcelPrintSettingsButton"
        ExcelPrintSettingsButton.Size = New Size(339, 30)
        ExcelPrintSettingsButton.TabIndex = 32
        ExcelPrintSettingsButton.Text = "出力設定"
        ToolTip1.SetToolTip(ExcelPrintSettingsButton, "出力方式、用紙サイズ、向き、倍率、余白、中央配置などを設定します。")
        ExcelPrintSettingsButton.UseVisualStyleBackColor = True
        ' 
        ' ExcelScaleLabel
        ' 
        ExcelScaleLabel.AutoSize = True
        ExcelScaleLabel.Dock = DockStyle.Left
        ExcelScaleLabel.Location = New Point(5, 2)
        ExcelScaleLabel.Margin = New Padding(2, 0, 2, 0)
        ExcelScaleLabel.Name = "ExcelScaleLabel"
        ExcelScaleLabel.Padding = New Padding(0, 4, 0, 0)
        ExcelScaleLabel.Size = New Size(86, 19)
        ExcelScaleLabel.TabIndex = 0
        ExcelScaleLabel.Visible = False
        ExcelScaleLabel.Text = "Excel出力："
        ToolTip1.SetToolTip(ExcelScaleLabel, "Excelファイル時のページ割り付けを選択します。")
        ' 
        ' DefaultWaitCheckBox
        ' 
        DefaultWaitCheckBox.AutoSize = False
        DefaultWaitCheckBox.Dock = DockStyle.Right
        DefaultWaitCheckBox.Location = New Point(259, 0)
        DefaultWaitCheckBox.Name = "DefaultWaitCheckBox"
        DefaultWaitCheckBox.Size = New Size(90, 42)
        DefaultWaitCheckBox.TabIndex = 26
        DefaultWaitCheckBox.Text = "デフォルト"
        DefaultWaitCheckBox.TextAlign = ContentAlignment.MiddleLeft
        DefaultWaitCheckBox.UseVisualStyleBackColor = True
        ToolTip1.SetToolTip(DefaultWaitCheckBox, "デフォルト時はファイル名末尾に表示時間を付加しません。")
        ' 
        ' WaitTrackBar
        ' 
        WaitTrackBar.Dock = DockStyle.Fill
        WaitTrackBar.Location = New Point(75, 0)
        WaitTrackBar.Margin = New Padding(2)
        WaitTrackBar.Maximum = 60
        WaitTrackBar.Minimum = 5
        WaitTrackBar.Name = "WaitTrackBar"
        WaitTrackBar.Size = New Size(184, 42)
        WaitTrackBar.TabIndex = 24
        WaitTrackBar.TickFrequency = 5
        WaitTrackBar.Value = 5
        ' 
        ' WaitLabel
        ' 
        WaitLabel.AutoSize = True
        WaitLabel.Dock = DockStyle.Left
        WaitLabel.Location = New Point(0, 0)
        WaitLabel.Margin = New Padding(2, 0, 2, 0)
        WaitLabel.Name = "WaitLabel"
        WaitLabel.Size = New Size(75, 30)
        WaitLabel.TabIndex = 25
        WaitLabel.Text = "表示時間：" & vbCrLf & "　　（秒）"
        ToolTip1.SetToolTip(WaitLabel, "スライドの表示時間（秒）を指定します。")
        ' 
        ' sendFileTypeLabel
        ' 
        sendFileTypeLabel.AutoSize = True
        sendFileTypeLabel.Dock = DockStyle.Right
        sendFileTypeLabel.Location = New Point(637, 0)
        sendFileTypeLabel.Margin = New Padding(2, 0, 2, 0)
        sendFileTypeLabel.Name = "sendFileTypeLabel"
        sendFileTypeLabel.Padding = New Padding(10, 0, 10, 0)
        sendFileTypeLabel.Size = New Size(109, 15)
        sendFileTypeLabel.TabIndex = 19
        sendFileTypeLabel.Text = "ファイルタイプ："
        ToolTip1.SetToolTip(sendFileTypeLabel, "送信ファイルのタイプが元のファイルのタイプかPNGかを示します。" & vbCrLf & "ここをShiftキーを押しながら右クリックすると、送信ファイルのタイプの設定画面が出ます。" & vbCrLf)
        ' 
        ' DisplayPeriodGroupBox
        ' 
        DisplayPeriodGroupBox.Controls.Add(PeriodGroupBox)
        DisplayPeriodGroupBox.Controls.Add(PeriodInputHelpLabel)
        DisplayPeriodGroupBox.Controls.Add(UnlimitedPeriodCheckBox)
        DisplayPeriodGroupBox.Controls.Add(EndDatePicker)
        DisplayPeriodGroupBox.Controls.Add(EndDateLabel)
        DisplayPeriodGroupBox.Controls.Add(StartDatePicker)
        DisplayPeriodGroupBox.Controls.Add(StartDateLabel)
        DisplayPeriodGroupBox.Dock = DockStyle.Fill
        DisplayPeriodGroupBox.Location = New Point(0, 0)
        DisplayPeriodGroupBox.Margin = New Padding(8)
        DisplayPeriodGroupBox.Name = "DisplayPeriodGroupBox"
        DisplayPeriodGroupBox.Padding = New Padding(12)
        DisplayPeriodGroupBox.Size = New Size(751, 286)
        DisplayPeriodGroupBox.TabIndex = 0
        DisplayPeriodGroupBox.TabStop = False
        DisplayPeriodGroupBox.Text = "表示期間"
        ToolTip1.SetToolTip(DisplayPeriodGroupBox, "表示開始日と表示終了日を直接指定します。日付欄の▼からカレンダーを開けます。")
        ' 
        ' StartDateLabel
        ' 
        StartDateLabel.AutoSize = True
        StartDateLabel.Location = New Point(24, 53)
        StartDateLabel.Name = "StartDateLabel"
        StartDateLabel.Size = New Size(79, 15)
        StartDateLabel.TabIndex = 0
        StartDateLabel.Text = "表示開始日："
        ' 
        ' StartDatePicker
        ' 
        StartDatePicker.CustomFormat = "yyyy/MM/dd"
        StartDatePicker.Format = DateTimePickerFormat.Custom
        StartDatePicker.Location = New Point(119, 48)
        StartDatePicker.Name = "StartDatePicker"
        StartDatePicker.Size = New Size(190, 22)
        StartDatePicker.TabIndex = 1
        ' 
        ' EndDateLabel
        ' 
        EndDateLabel.AutoSize = True
        EndDateLabel.Location = New Point(24, 94)
        EndDateLabel.Name = "EndDateLabel"
        EndDateLabel.Size = New Size(79, 15)
        EndDateLabel.TabIndex = 2
        EndDateLabel.Text = "表示終了日："
        ' 
        ' EndDatePicker
        ' 
        EndDatePicker.CustomFormat = "yyyy/MM/dd"
        EndDatePicker.Format = DateTimePickerFormat.Custom
        EndDatePicker.Location = New Point(119, 89)
        EndDatePicker.Name = "EndDatePicker"
        EndDatePicker.Size = New Size(190, 22)
        EndDatePicker.TabIndex = 3
        ' 
        ' UnlimitedPeriodCheckBox
        ' 
        UnlimitedPeriodCheckBox.AutoSize = True
        UnlimitedPeriodCheckBox.Location = New Point(119, 131)
        UnlimitedPeriodCheckBox.Name = "UnlimitedPeriodCheckBox"
        UnlimitedPeriodCheckBox.Size = New Size(68, 19)
        UnlimitedPeriodCheckBox.TabIndex = 4
        UnlimitedPeriodCheckBox.Text = "無期限"
        UnlimitedPeriodCheckBox.UseVisualStyleBackColor = True
        ToolTip1.SetToolTip(UnlimitedPeriodCheckBox, "チェックすると表示期間をファイル名に付加しません。")
        ' 
        ' PeriodInputHelpLabel
        ' 
        PeriodInputHelpLabel.AutoSize = False
        PeriodInputHelpLabel.ForeColor = SystemColors.GrayText
        PeriodInputHelpLabel.Location = New Point(24, 166)
        PeriodInputHelpLabel.Name = "PeriodInputHelpLabel"
        PeriodInputHelpLabel.Size = New Size(350, 58)
        PeriodInputHelpLabel.TabIndex = 6
        PeriodInputHelpLabel.Text = ""
        PeriodInputHelpLabel.Visible = False
        ' 
        ' CredCheckBox
        ' 
        CredCheckBox.AutoSize = True
        CredCheckBox.Dock = DockStyle.Top
        CredCheckBox.Location = New Point(0, 738)
        CredCheckBox.Name = "CredCheckBox"
        CredCheckBox.Padding = New Padding(10, 0, 0, 0)
        CredCheckBox.Size = New Size(349, 19)
        CredCheckBox.TabIndex = 29
        CredCheckBox.Text = "資格情報登録"
        ToolTip1.SetToolTip(CredCheckBox, "送信時に、送信先iCVへのデフォルト資格情報を、このPCに登録します。")
        CredCheckBox.UseMnemonic = False
        CredCheckBox.UseVisualStyleBackColor = True
        CredCheckBox.Visible = False
        ' 
        ' SourceFilePanel
        ' 
        SourceFilePanel.Controls.Add(refButton)
        SourceFilePanel.Controls.Add(SourceTextBox)
        SourceFilePanel.Controls.Add(SourceLabel)
        SourceFilePanel.Dock = DockStyle.Top
        SourceFilePanel.Location = New Point(0, 0)
        SourceFilePanel.Margin = New Padding(2)
        SourceFilePanel.Name = "SourceFilePanel"
        SourceFilePanel.Padding = New Padding(5, 0, 5, 0)
        SourceFilePanel.Size = New Size(430, 36)
        SourceFilePanel.TabIndex = 26
        ' 
        ' ContPanel
        ' 
        ContPanel.Controls.Add(WaitPanel)
        ContPanel.Controls.Add(OptionGroupBox)
        ContPanel.Controls.Add(PreviewNavPanel)
        ContPanel.Controls.Add(monitorPictureBox)
        ContPanel.Controls.Add(ExcelScalePanel)
        ContPanel.Controls.Add(SourceFilePanel)
        ContPanel.Dock = DockStyle.Right
        ContPanel.Location = New Point(ResponsiveBaseLeftWidth, 0)
        ContPanel.Margin = New Padding(2)
        ContPanel.Name = "ContPanel"
        ContPanel.Size = New Size(430, ResponsiveBaseClientHeight)
        ContPanel.TabIndex = 27
        ' 
        ' WaitPanel
        ' 
        WaitPanel.Controls.Add(WaitTrackBar)
        WaitPanel.Controls.Add(DefaultWaitCheckBox)
        WaitPanel.Controls.Add(WaitLabel)
        WaitPanel.Dock = DockStyle.Top
        WaitPanel.Location = New Point(0, 664)
        WaitPanel.Margin = New Padding(2)
        WaitPanel.Name = "WaitPanel"
        WaitPanel.Size = New Size(300, 58)
        WaitPanel.TabIndex = 28
        ' 
        ' SendFilePanel
        ' 
        SendFilePanel.BackColor = SystemColors.Control
        SendFilePanel.Controls.Add(sendFileTypeLabel)
        SendFilePanel.Controls.Add(sendFileTextBox)
        SendFilePanel.Controls.Add(SendFileLabel)
        SendFilePanel.Dock = DockStyle.Top
        SendFilePanel.Location = New Point(0, 0)
        SendFilePanel.Margin = New Padding(2)
        SendFilePanel.Name = "SendFilePanel"
        SendFilePanel.Padding = New Padding(5, 0, 5, 0)
        SendFilePanel.Size = New Size(751, 34)
        SendFilePanel.TabIndex = 28
        ' 
        ' SplitContainer1
        ' 
        SplitContainer1.BackColor = Color.LightGray
        SplitContainer1.BorderStyle = BorderStyle.FixedSingle
        SplitContainer1.Dock = DockStyle.Fill
        SplitContainer1.Location = New Point(0, 0)
        SplitContainer1.Margin = New Padding(2)
        SplitContainer1.Name = "SplitContainer1"
        SplitContainer1.Orientation = Orientation.Horizontal
        ' 
        ' SplitContainer1.Panel1
        ' 
        SplitContainer1.Panel1.Controls.Add(DisplayPeriodGroupBox)
        SplitContainer1.Panel1MinSize = 450
        ' 
        ' SplitContainer1.Panel2
        ' 
        SplitContainer1.Panel2.Controls.Add(AreaGroupBox)
        SplitContainer1.Panel2.Controls.Add(SendFilePanel)
        SplitContainer1.Size = New Size(ResponsiveBaseLeftWidth, ResponsiveBaseClientHeight)
        SplitContainer1.SplitterDistance = 450
        SplitContainer1.SplitterWidth = 5
        SplitContainer1.TabIndex = 1
        ' 
        ' Form1
        ' 
        AllowDrop = True
        AutoScaleDimensions = New SizeF(120F, 120F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(1210, ResponsiveBaseClientHeight)
        Controls.Add(SplitContainer1)
        Controls.Add(ContPanel)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(2)
        MaximizeBox = True
        MinimumSize = New Size(1120, 720)
        Name = "Form1"
        Text = "iCV_BoardAssist"
        OptionGroupBox.ResumeLayout(False)
        OptionGroupBox.PerformLayout()
        PeriodGroupBox.ResumeLayout(False)
        CType(monitorPictureBox, ComponentModel.ISupportInitialize).EndInit()
        PreviewNavPanel.ResumeLayout(False)
        DisplayPeriodGroupBox.ResumeLayout(False)
        DisplayPeriodGroupBox.PerformLayout()
        SourceFilePanel.ResumeLayout(False)
        SourceFilePanel.PerformLayout()
        ExcelScalePanel.ResumeLayout(False)
        ExcelScalePanel.PerformLayout()
        ContPanel.ResumeLayout(False)
        ContPanel.PerformLayout()
        WaitPanel.ResumeLayout(False)
        WaitPanel.PerformLayout()
        SendFilePanel.ResumeLayout(False)
        SendFilePanel.PerformLayout()
        SplitContainer1.Panel1.ResumeLayout(False)
        SplitContainer1.Panel2.ResumeLayout(False)
        CType(SplitContainer1, ComponentModel.ISupportInitialize).EndInit()
        SplitContainer1.ResumeLayout(False)
        ResumeLayout(False)
    End Sub
End Class
