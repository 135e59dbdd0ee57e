Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Threading.Tasks

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test body inside a message loop on a UI thread of its own, where Form1 is the program's
''' default instance as My.Forms gives it, and answers the program's message boxes and dialogs
''' from a Windows Forms timer, which keeps ticking inside their modal loops.
''' </summary>
Public Module FormTestHost
    ''' <summary>The folder of the entry assembly, which the program takes as its own.</summary>
    Public ReadOnly HomeDir As String = Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location)
    Public ReadOnly Messages As New List(Of String)()
    Public MessageAnswer As DialogResult = DialogResult.Yes
    Private ReadOnly dialogHandlers As New List(Of Func(Of Form, Boolean))()
    Private ReadOnly answeredBoxes As New HashSet(Of Form)()

    Private uiMarshaller As Control

    ''' <summary>
    ''' Runs the body on the one UI thread of the test run, inside its message loop, and waits for
    ''' it. Mono's Windows Forms keeps state for the whole process, so every test shares that
    ''' thread; the forms a test leaves open are disposed after it.
    ''' </summary>
    Public Sub RunUi(body As Func(Of Task))
        If uiMarshaller Is Nothing Then StartUiThread()
        Dim done As New ManualResetEventSlim()
        Dim work As Task = Nothing
        uiMarshaller.BeginInvoke(New MethodInvoker(
            Sub()
                Messages.Clear()
                dialogHandlers.Clear()
                answeredBoxes.Clear()
                MessageAnswer = DialogResult.Yes
                Brivotro.My.Settings.Reset()
                For Each configFile In {"areaConfig.dat", "optionConfig.dat", "typeConfig.dat"}
                    File.Delete(Path.Combine(HomeDir, configFile))
                Next
                work = body()
                work.ContinueWith(Sub(finished)
                                      For Each openForm In Application.OpenForms.Cast(Of Form)().ToList()
                                          openForm.Dispose()
                                      Next
                                      Brivotro.My.MyProject.Forms.Form1 = Nothing
                                      done.Set()
                                  End Sub, TaskScheduler.FromCurrentSynchronizationContext())
            End Sub))
        Assert.True(done.Wait(120000), "the test did not finish; messages: " & String.Join(" | ", Messages))
        If work.IsFaulted Then ExceptionDispatchInfo.Capture(work.Exception.InnerException).Throw()
    End Sub

    Private Sub StartUiThread()
        Dim ready As New ManualResetEventSlim()
        Dim uiThread As New Thread(
            Sub()
                uiMarshaller = New Control()
                uiMarshaller.CreateControl()
                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                Dim answerTimer As New System.Windows.Forms.Timer() With {.Interval = 50}
                AddHandler answerTimer.Tick, AddressOf AnswerOpenForms
                answerTimer.Start()
                ready.Set()
                Application.Run()
            End Sub)
        uiThread.IsBackground = True
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.Start()
        ready.Wait()
    End Sub

    ''' <summary>Runs the handler once, on the first shown form of type T (with this title).</summary>
    Public Sub OnDialog(Of T As Form)(handler As Action(Of T), Optional title As String = Nothing)
        dialogHandlers.Add(Function(openForm)
                               If TypeOf openForm IsNot T OrElse Not openForm.Visible OrElse (title IsNot Nothing AndAlso openForm.Text <> title) Then Return False
                               ' Posted, so that the timer that answers message boxes keeps ticking
                               ' while the handler runs.
                               uiMarshaller.BeginInvoke(handler, openForm)
                               Return True
                           End Function)
    End Sub

    Private Sub AnswerOpenForms(sender As Object, e As EventArgs)
        For Each openForm In Application.OpenForms.Cast(Of Form)().ToList()
            If openForm.GetType().Name = "MessageBoxForm" Then
                If answeredBoxes.Add(openForm) Then
                    Messages.Add(CStr(openForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(openForm)))
                    openForm.DialogResult = MessageAnswer
                End If
                Continue For
            End If
            For Each handler In dialogHandlers.ToList()
                If handler(openForm) Then
                    dialogHandlers.Remove(handler)
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>Lets the message loop run while the test waits.</summary>
    Public Function Pump(milliseconds As Integer) As Task
        Return Task.Delay(milliseconds)
    End Function

    Public Async Function WaitFor(condition As Func(Of Boolean), Optional timeoutMilliseconds As Integer = 20000) As Task
        Dim watch = Stopwatch.StartNew()
        Do Until condition()
            Assert.True(watch.ElapsedMilliseconds < timeoutMilliseconds, "timed out; messages: " & String.Join(" | ", Messages))
            Await Task.Delay(20)
        Loop
    End Function

    ''' <summary>Shows the program's main window with these areaConfig.dat lines.</summary>
    Public Async Function ShowMainWindow(ParamArray areaLines As String()) As Task(Of Brivotro.Form1)
        File.WriteAllLines(Path.Combine(HomeDir, "areaConfig.dat"), areaLines, Text.Encoding.GetEncoding("Shift_JIS"))
        Dim mainWindow = Brivotro.My.MyProject.Forms.Form1
        mainWindow.Show()
        Await WaitFor(Function() mainWindow.Opacity >= 1.0)
        Return mainWindow
    End Function

    ''' <summary>Raises a control's event as the user's input would, through its On method.</summary>
    Public Sub Raise(target As Control, onMethod As String, args As EventArgs)
        GetType(Control).GetMethod(onMethod, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {args})
    End Sub

    Public Sub DropFile(mainWindow As Brivotro.Form1, filePath As String)
        Dim data As New DataObject(DataFormats.FileDrop, New String() {filePath})
        Raise(mainWindow.monitorPictureBox, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    Public Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(AllControls(child)))
    End Function

    ''' <summary>The button with this text on the area tile named areaName.</summary>
    Public Function TileButton(mainWindow As Brivotro.Form1, areaName As String, buttonText As String) As Button
        Dim tile = AllControls(mainWindow.AreaGroupBox).OfType(Of Panel)().First(Function(panel) panel.Controls.OfType(Of Label)().Any(Function(label) label.Text = areaName))
        Return AllControls(tile).OfType(Of Button)().First(Function(button) button.Text = buttonText)
    End Function

    Public Sub ClickTileButton(mainWindow As Brivotro.Form1, areaName As String, buttonText As String, Optional mouseButton As MouseButtons = MouseButtons.Left)
        Raise(TileButton(mainWindow, areaName, buttonText), "OnMouseDown", New MouseEventArgs(mouseButton, 1, 5, 5, 0))
    End Sub

    Public Sub ClickMenu(mainWindow As Brivotro.Form1, itemText As String)
        Dim menu = mainWindow.Controls.OfType(Of MenuStrip)().First()
        Dim items = menu.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(top) top.DropDownItems.OfType(Of ToolStripMenuItem)())
        items.First(Function(item) item.Text = itemText).PerformClick()
    End Sub

    Public Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "brivotro-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Presses or releases Shift on the X display, as the user's keyboard would.</summary>
    Public Async Function HoldShift(window As Form, held As Boolean) As Task
        window.Activate()
        Await Pump(100)
        Process.Start("xdotool", If(held, "keydown", "keyup") & " shift").WaitForExit()
        Await WaitFor(Function() ((Control.ModifierKeys And Keys.Shift) = Keys.Shift) = held)
    End Function
End Module
