' Holds the main window's shared state: file paths for the tmp work folder and the .dat settings,
' layout widgets and sizing constants, Excel page settings and progress-dialog fields, and preview
' page tracking. Field initializers run in declaration order, so every path built from homeDir
' depends on homeDir being declared first. The constructor makes the form fully transparent and
' double-buffered before the designer builds its controls, so nothing shows until Opacity is
' raised. SignalStartupFadeCompleted raises StartupFadeCompleted only while WaitForStartupSplash
' is set.
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' Win32 date-time picker message base: adding 11 and 12 gives &amp;H100B and &amp;H100C, which
    ''' set and read the style bits (such as MCS_NOTODAY) of the picker's drop-down calendar through
    ''' SendMessage.
    ''' </summary>
    Private Const DTM_FIRST As Integer = &H1000
    Private Const DTM_SETMCSTYLE As Integer = DTM_FIRST + 11
    Private Const DTM_GETMCSTYLE As Integer = DTM_FIRST + 12
    Private Const MCS_NOTODAYCIRCLE As Integer = &H8
    Private Const MCS_NOTODAY As Integer = &H10
    ''' <summary>
    ''' Folder of the entry executable; the settings files below are resolved relative to it rather
    ''' than to the current directory.
    ''' </summary>
    Dim homeDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location)
    ''' <summary>
    ''' Output and work folders resolve to the same tmp subfolder.
    ''' </summary>
    Dim saveDir As String = Path.Combine(homeDir, "tmp")
    Dim workDir As String = Path.Combine(homeDir, "tmp")
    Public AreaConfigPath As String = Path.Combine(homeDir, "areaConfig.dat")
    Public OptionConfigPath As String = Path.Combine(homeDir, "optionConfig.dat")
    Public TypeConfigPath As String = Path.Combine(homeDir, "typeConfig.dat")
    Dim sourceFilePath As String = ""
    Dim sourceFileName As String = ""
    Dim sourceExtension As String = ""
    Dim kikanStr As String = ""
    Private suppressPeriodInputEvent As Boolean = False
    Dim optionStr As String = ""
    Dim kikanLogSize As Integer = 3
    ''' <summary>
    ''' The argument is only the initial capacity (3 - 1 = 2), not a limit on how many entries the
    ''' list can hold.
    ''' </summary>
    Dim kikanLog As List(Of String) = New List(Of String)(kikanLogSize - 1)
    Dim dpi As Integer = 300
    Dim help As HelpForm = New HelpForm()
    Dim versionHistoryHelp As HelpForm = Nothing
    Dim appMenuStrip As MenuStrip = Nothing
    Dim credentialMenuItem As ToolStripMenuItem = Nothing
    Dim startDateCalendarButton As Button = Nothing
    Dim endDateCalendarButton As Button = Nothing
    Dim startDateInputPanel As Panel = Nothing
    Dim endDateInputPanel As Panel = Nothing
    Dim startDateTextBox As Label = Nothing
    Dim endDateTextBox As Label = Nothing
    Dim quickSettingsPanel As Panel = Nothing
    Dim waitGroupBox As GroupBox = Nothing
    Dim basicResetButton As Button = Nothing
    Dim mainContentPanel As Panel = Nothing
    Dim areaGroupMarginPanel As Panel = Nothing
    Dim previewFramePanel As Panel = Nothing
    Private Const ResponsiveBaseClientHeight As Integer = 850
    Private Const ResponsiveBaseLeftWidth As Integer = 780
    Private Const ResponsiveMinimumDropWidth As Integer = 420
    Private Const ResponsiveBasePreviewHeight As Integer = 340
    Dim areaConfigs As New List(Of Tuple(Of String, String))()
    Dim excelProgressForm As Form = Nothing
    Dim excelProgressBar As ProgressBar = Nothing
    Dim excelProgressLabel As Label = Nothing
    Dim excelProgressThread As Threading.Thread = Nothing
    Dim excelProgressTimer As Timer = Nothing
    Dim excelProgressReadyEvent As Threading.ManualResetEvent = Nothing
    Dim excelProgressBaseMessage As String = ""
    Dim excelProgressPercent As Integer = 0
    Dim excelProgressStartedAt As DateTime = DateTime.Now
    Dim suppressExcelScaleModeEvent As Boolean = False
    Dim excelPaperSizeName As String = "A4"
    Dim excelOrientationName As String = "縦"
    Dim excelMarginTopMm As Double = 5.0
    Dim excelMarginBottomMm As Double = 5.0
    Dim excelMarginLeftMm As Double = 5.0
    Dim excelMarginRightMm As Double = 5.0
    Dim excelCenterHorizontally As Boolean = False
    Dim excelCenterVertically As Boolean = False
    Dim excelIncludePaperMargins As Boolean = True
    Dim excelCustomScalePercent As Integer = 100
    ''' <summary>
    ''' Excel output settings have three candidate locations: two under the per-user local
    ''' application data folder and one beside the executable.
    ''' </summary>
    Dim ExcelPrintConfigPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "taldeNo", "excelOutputConfig.dat")
    Dim PreviousNameExcelPrintConfigPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Brivotro", "excelOutputConfig.dat")
    Dim LegacyExcelPrintConfigPath As String = Path.Combine(homeDir, "excelPrintConfig.dat")
    Dim previewPages As New List(Of PreviewPageInfo)()
    Dim deletedPageNumbers As New HashSet(Of Integer)()
    ''' <summary>
    ''' Starts at -1, before the first entry of previewPages.
    ''' </summary>
    Dim previewCurrentIndex As Integer = -1
    Dim previewSessionDir As String = ""
    Public Event StartupFadeCompleted As EventHandler
    Private Sub SignalStartupFadeCompleted()
        ' Returns early once the flag is false, so the event fires at most once for each time the
        ' property is set to True.
        If Not WaitForStartupSplash Then
            Return
        End If

        ' The flag is cleared before raising the event, so a handler that calls back in here does
        ' not raise it again.
        WaitForStartupSplash = False
        RaiseEvent StartupFadeCompleted(Me, EventArgs.Empty)
    End Sub
    Public Property WaitForStartupSplash As Boolean = False
    ''' <summary>
    ''' Length of the main window's fade, in milliseconds.
    ''' </summary>
    Private Const MainFadeDurationMs As Integer = 400
    Private mainFadeTimer As Timer = Nothing
    Private mainFadeWatch As System.Diagnostics.Stopwatch = Nothing
    Private mainFadePending As Boolean = False
    ''' <summary>
    ''' DwmFlush blocks until the desktop window manager finishes its next composition pass.
    ''' </summary>
    Private Declare Function DwmFlush Lib "dwmapi.dll" () As Integer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents UnlimitedPeriodCheckBox As CheckBox
    Friend WithEvents PeriodInputHelpLabel As Label
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents month2Button As Button
    Friend WithEvents week2Button As Button
    Friend WithEvents CredCheckBox As CheckBox

    Public Sub New()
        ' Opacity is set to 0 before InitializeComponent, so the window stays invisible while its
        ' controls are created.
        Opacity = 0.0R
        DoubleBuffered = True
        ' AllPaintingInWmPaint skips the separate background erase; together with the optimized
        ' double buffer this reduces flicker, and UpdateStyles applies the new style bits.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        UpdateStyles()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class
