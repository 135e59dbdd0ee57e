' Applies a dark color scheme and fonts to a Windows Forms form and every control beneath it, and
' keeps reapplying them as the UI changes. ApplyForm is the entry point: it colors the tree
' through ApplyControlTree and ApplyControl, sets the native scroll theme on each window handle,
' hooks ControlAdded at every level so later children are styled, and restyles the whole form on
' each Shown and Activated. The color and font fields are shared by all styling methods and by the
' nested menu renderer and color table. Event handlers are always removed before being added, so
' repeated calls keep one subscription per event. The button variant methods start from
' StyleButton and then override its colors.
Imports System.Runtime.InteropServices

Public NotInheritable Class UiTheme
    ''' <summary>
    ''' Passed as the sub-app name to SetWindowTheme by both ApplyNativeTheme and
    ''' ApplyScrollableTheme, so the two paths give handles the same native theme.
    ''' </summary>
    Private Const DarkScrollThemeName As String = "DarkMode_Explorer"

    '########################################
    '# Color Tokens
    '########################################
    Public Shared ReadOnly AppBackgroundColor As Color = Color.FromArgb(29, 36, 42)
    ''' <summary>
    ''' The styling methods below and the nested menu color table read these shared fields, so
    ''' changing one recolors every place that uses it; the placeholder and danger buttons use their
    ''' own literal colors instead.
    ''' </summary>
    Public Shared ReadOnly SurfaceColor As Color = Color.FromArgb(43, 50, 57)
    Public Shared ReadOnly SurfaceSubtleColor As Color = Color.FromArgb(49, 57, 64)
    Public Shared ReadOnly PreviewBackgroundColor As Color = Color.FromArgb(35, 42, 48)
    Public Shared ReadOnly BorderColor As Color = Color.FromArgb(72, 83, 92)
    Public Shared ReadOnly SectionBorderColor As Color = Color.FromArgb(125, 148, 166)
    Public Shared ReadOnly TextColor As Color = Color.FromArgb(238, 242, 245)
    Public Shared ReadOnly MutedTextColor As Color = Color.FromArgb(171, 181, 190)
    Public Shared ReadOnly PrimaryColor As Color = Color.FromArgb(151, 205, 234)
    Public Shared ReadOnly PrimaryHoverColor As Color = Color.FromArgb(66, 92, 111)
    Public Shared ReadOnly PrimarySoftColor As Color = Color.FromArgb(52, 67, 78)
    Public Shared ReadOnly PrimaryButtonColor As Color = Color.FromArgb(236, 241, 244)
    Public Shared ReadOnly PrimaryButtonTextColor As Color = Color.FromArgb(33, 40, 46)
    Public Shared ReadOnly PrimaryButtonHoverColor As Color = Color.FromArgb(214, 224, 230)
    Public Shared ReadOnly AccentColor As Color = Color.FromArgb(31, 38, 44)
    Public Shared ReadOnly AccentHoverColor As Color = Color.FromArgb(48, 58, 66)
    Public Shared ReadOnly DangerColor As Color = Color.FromArgb(242, 126, 121)
    Public Shared ReadOnly DangerSoftColor As Color = Color.FromArgb(67, 45, 46)
    Public Shared ReadOnly SelectionColor As Color = Color.FromArgb(61, 79, 92)

    ''' <summary>
    ''' The same Font objects are handed to every control styled here, so a size or face change
    ''' affects the whole themed UI at once.
    ''' </summary>
    Public Shared ReadOnly BaseFont As Font = New Font("Yu Gothic UI", 9.0F, FontStyle.Regular)
    Public Shared ReadOnly SectionFont As Font = New Font("Yu Gothic UI", 9.0F, FontStyle.Bold)
    Public Shared ReadOnly StrongFont As Font = New Font("Yu Gothic UI", 9.5F, FontStyle.Bold)
    Public Shared ReadOnly PreviewTitleFont As Font = New Font("Yu Gothic UI", 12.0F, FontStyle.Bold)
    Public Shared ReadOnly PreviewSubFont As Font = New Font("Yu Gothic UI", 9.0F, FontStyle.Regular)

    ''' <summary>
    ''' Private so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Callers ignore the returned result, and pszSubIdList is always passed as Nothing.
    ''' </summary>
    <DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetWindowTheme(hwnd As IntPtr, pszSubAppName As String, pszSubIdList As String) As Integer
    End Function

    ''' <summary>
    ''' Walks the tree depth-first, root included, and only sets native themes and HandleCreated
    ''' hooks; it changes no colors.
    ''' </summary>
    Private Shared Sub ApplyNativeThemeRecursive(root As Control)
        If root Is Nothing Then Exit Sub
        ApplyNativeTheme(root)
        For Each child As Control In root.Controls
            ApplyNativeThemeRecursive(child)
        Next
    End Sub

    Private Shared Sub ApplyNativeTheme(control As Control)
        If control Is Nothing Then Exit Sub
        ' Removing first keeps exactly one subscription even though this runs on every Shown and
        ' Activated pass. The window theme belongs to the handle, so a recreated handle raises
        ' HandleCreated and gets the theme again.
        RemoveHandler control.HandleCreated, AddressOf themedControl_HandleCreated
        AddHandler control.HandleCreated, AddressOf themedControl_HandleCreated
        ' With no handle yet there is nothing to theme; the HandleCreated hook above finishes the
        ' job once the handle exists.
        If Not control.IsHandleCreated Then Exit Sub
        ' Form, Panel and FlowLayoutPanel all derive from ScrollableControl, while DataGridView
        ' does not, so DataGridView needs its own check.
        If TypeOf control Is Form OrElse
           TypeOf control Is Panel OrElse
           TypeOf control Is FlowLayoutPanel OrElse
           TypeOf control Is ScrollableControl OrElse
           TypeOf control Is DataGridView Then
            ' A failing native call is swallowed so theming can never stop the form from loading
            ' or showing.
            Try
                SetWindowTheme(control.Handle, DarkScrollThemeName, Nothing)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs when a hooked control gets a handle. ApplyNativeTheme re-subscribes harmlessly through
    ''' its remove-then-add step and, now that the handle exists, applies the theme.
    ''' </summary>
    Private Shared Sub themedControl_HandleCreated(sender As Object, e As EventArgs)
        Dim c = TryCast(sender, Control)
        If c Is Nothing Then Exit Sub
        ApplyNativeTheme(c)
    End Sub

    ''' <summary>
    ''' Unlike ApplyNativeTheme, this forces the handle into existence so the theme takes effect at
    ''' once. It then lays out, invalidates the control with its children and repaints synchronously
    ''' so the new scrollbars show immediately. Any exception is swallowed.
    ''' </summary>
    Public Shared Sub ApplyScrollableTheme(control As ScrollableControl)
        If control Is Nothing OrElse control.IsDisposed Then Exit Sub
        Try
            If Not control.IsHandleCreated Then
                ' CreateControl may still leave no handle, for example on a control that is not
                ' visible, which is why the handle is checked again below.
                control.CreateControl()
            End If
            If control.IsHandleCreated Then
                SetWindowTheme(control.Handle, DarkScrollThemeName, Nothing)
            End If
            control.PerformLayout()
            control.Invalidate(True)
            control.Update()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Colors are applied first, then native themes on existing handles, then ControlAdded hooks
    ''' for future children. Menus are not styled here; ReapplyMenuTheme handles them on the first
    ''' Shown or Activated.
    ''' </summary>
    Public Shared Sub ApplyForm(form As Form)
        If form Is Nothing Then Exit Sub
        form.Font = BaseFont
        form.BackColor = AppBackgroundColor
        ApplyControlTree(form)
        ApplyNativeThemeRecursive(form)
        InstallDynamicThemeHooks(form)
        ' Remove-then-add means calling ApplyForm again on the same form does not make the restyle
        ' passes run twice.
        RemoveHandler form.Shown, AddressOf themedForm_Shown
        AddHandler form.Shown, AddressOf themedForm_Shown
        RemoveHandler form.Activated, AddressOf themedForm_Activated
        AddHandler form.Activated, AddressOf themedForm_Activated
    End Sub

    Private Shared Sub themedForm_Shown(sender As Object, e As EventArgs)
        Dim form = TryCast(sender, Form)
        If form Is Nothing Then Exit Sub
        ' The whole tree is restyled on every show and activation. ApplyControl gives the base
        ' StyleButton only to buttons that are not flat yet, so variant button styles set elsewhere
        ' are kept.
        ApplyControlTree(form)
        ApplyNativeThemeRecursive(form)
        ' Runs after the tree pass, so ApplyMenuStrip's renderer, padding and height win over the
        ' plain ForeColor that ApplyControl gave the MenuStrip.
        ReapplyMenuTheme(form)
    End Sub

    ''' <summary>
    ''' Activated fires each time the form regains focus, so the full tree walk runs on every
    ''' activation and its cost grows with the number of controls.
    ''' </summary>
    Private Shared Sub themedForm_Activated(sender As Object, e As EventArgs)
        Dim form = TryCast(sender, Form)
        If form Is Nothing Then Exit Sub
        ApplyControlTree(form)
        ApplyNativeThemeRecursive(form)
        ReapplyMenuTheme(form)
    End Sub

    ''' <summary>
    ''' Only direct children of the form are checked; a MenuStrip nested inside a panel is not
    ''' restyled here.
    ''' </summary>
    Private Shared Sub ReapplyMenuTheme(form As Form)
        For Each child As Control In form.Controls
            Dim menu = TryCast(child, MenuStrip)
            If menu IsNot Nothing Then
                ApplyMenuStrip(menu)
            End If
        Next
    End Sub

    '########################################
    '# Public Functions
    '########################################
    Public Shared Sub ApplyControlTree(parent As Control)
        ' The parent itself gets only the native theme, not ApplyControl's colors. Each child is
        ' colored before the walk descends into it, so a grandchild that copies its parent's
        ' BackColor (CheckBox, RadioButton, Label) sees the final color. Containers get
        ' ApplyNativeTheme twice, once as a child and once as a parent, which the remove-then-add
        ' step makes harmless.
        If parent Is Nothing Then Exit Sub
        ApplyNativeTheme(parent)
        For Each child As Control In parent.Controls
            ApplyControl(child)
            ApplyNativeTheme(child)
            If child.HasChildren Then
                ApplyControlTree(child)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hooks ControlAdded at every existing level, so a control added anywhere in the tree later is
    ''' styled.
    ''' </summary>
    Private Shared Sub InstallDynamicThemeHooks(parent As Control)
        If parent Is Nothing Then Exit Sub
        RemoveHandler parent.ControlAdded, AddressOf themedControl_Added
        AddHandler parent.ControlAdded, AddressOf themedControl_Added
        For Each child As Control In parent.Controls
            InstallDynamicThemeHooks(child)
        Next
    End Sub

    ''' <summary>
    ''' The new control is styled, its subtree is walked, and then it is hooked so its own future
    ''' children are handled too. A childless control added here gets its native theme only on the
    ''' next Shown or Activated pass.
    ''' </summary>
    Private Shared Sub themedControl_Added(sender As Object, e As ControlEventArgs)
        If e Is Nothing OrElse e.Control Is Nothing Then Exit Sub
        ApplyControl(e.Control)
        If e.Control.HasChildren Then
            ApplyControlTree(e.Control)
        End If
        InstallDynamicThemeHooks(e.Control)
    End Sub

    Private Shared Sub ApplyControl(control As Control)
        If control Is Nothing Then Exit Sub
        ' Controls marked "MainDarkSection" take the app background instead of the surface color
        ' and skip all type-specific styling below, because of the Exit Sub.
        If String.Equals(control.AccessibleDescription, "MainDarkSection", StringComparison.Ordinal) Then
            If TypeOf control Is GroupBox Then
                Dim darkGroup As GroupBox = CType(control, GroupBox)
                darkGroup.Font = StrongFont
                darkGroup.ForeColor = PrimaryColor
                darkGroup.BackColor = AppBackgroundColor
            Else
                control.BackColor = AppBackgroundColor
                control.ForeColor = TextColor
            End If
            Exit Sub
        End If
        ' Controls with these two markers are left exactly as they are; no property is changed.
        If String.Equals(control.AccessibleDescription, "DateInputVisual", StringComparison.Ordinal) OrElse
           String.Equals(control.AccessibleDescription, "DateStateLabel", StringComparison.Ordinal) Then
            Exit Sub
        End If
        ' Buttons are skipped because their ForeColor belongs to the button styling methods.
        ' Setting TextColor here on every pass would overwrite a danger button's DangerColor or
        ' the placeholder's muted text.
        If Not TypeOf control Is Button Then
            control.ForeColor = TextColor
        End If
        If TypeOf control Is Button Then
            Dim b As Button = CType(control, Button)
            ' Placeholder buttons are restyled on every pass, whatever their FlatStyle. Other
            ' buttons get the base style only while not yet flat, and every Style*Button method
            ' sets Flat.
            If String.Equals(b.AccessibleDescription, "HistoryPlaceholder", StringComparison.Ordinal) Then
                StyleHistoryPlaceholderButton(b)
            ElseIf b.FlatStyle <> FlatStyle.Flat Then
                StyleButton(b)
            End If
        ElseIf TypeOf control Is GroupBox Then
            Dim g As GroupBox = CType(control, GroupBox)
            g.Font = StrongFont
            g.ForeColor = PrimaryColor
            g.BackColor = SurfaceColor
        ElseIf TypeOf control Is TextBox Then
            Dim t As TextBox = CType(control, TextBox)
            t.Font = BaseFont
            t.BackColor = SurfaceColor
            t.ForeColor = TextColor
            ' TryCast yields Nothing for a non-string Tag, so the comparison is then False and the
            ' box gets the single border.
            If t.Tag IsNot Nothing AndAlso String.Equals(TryCast(t.Tag, String), "BorderlessDateInput", StringComparison.Ordinal) Then
                t.BorderStyle = BorderStyle.None
            Else
                t.BorderStyle = BorderStyle.FixedSingle
            End If
        ElseIf TypeOf control Is ComboBox Then
            Dim c As ComboBox = CType(control, ComboBox)
            c.Font = BaseFont
            c.BackColor = SurfaceColor
            c.ForeColor = TextColor
            c.FlatStyle = FlatStyle.Flat
        ElseIf TypeOf control Is NumericUpDown Then
            Dim n As NumericUpDown = CType(control, NumericUpDown)
            n.Font = BaseFont
            n.BackColor = SurfaceColor
            n.ForeColor = TextColor
            n.BorderStyle = BorderStyle.FixedSingle
        ElseIf TypeOf control Is DataGridView Then
            StyleDataGridView(CType(control, DataGridView))
        ElseIf TypeOf control Is DateTimePicker Then
            control.Font = BaseFont
            control.ForeColor = TextColor
            control.BackColor = SurfaceColor
        ElseIf TypeOf control Is CheckBox Then
            Dim cb As CheckBox = CType(control, CheckBox)
            cb.Font = BaseFont
            cb.ForeColor = TextColor
            ' Takes the parent's background so the box blends into its container, falling back to
            ' SurfaceColor when it has no parent yet.
            cb.BackColor = If(cb.Parent IsNot Nothing, cb.Parent.BackColor, SurfaceColor)
            cb.UseVisualStyleBackColor = False
        ElseIf TypeOf control Is RadioButton Then
            Dim rb As RadioButton = CType(control, RadioButton)
            rb.Font = BaseFont
            rb.ForeColor = TextColor
            rb.BackColor = If(rb.Parent IsNot Nothing, rb.Parent.BackColor, SurfaceColor)
            rb.UseVisualStyleBackColor = False
        ElseIf TypeOf control Is Label Then
            Dim l As Label = CType(control, Label)
            l.Font = BaseFont
            l.ForeColor = TextColor
            ' Only default or transparent backgrounds are replaced with the parent's; a label with
            ' an explicit BackColor keeps it.
            If l.BackColor = System.Drawing.SystemColors.Control OrElse l.BackColor = Color.Transparent Then
                l.BackColor = l.Parent.BackColor
            End If
        ElseIf TypeOf control Is TrackBar Then
            control.BackColor = SurfaceColor
            control.ForeColor = TextColor
        ElseIf TypeOf control Is Panel Then
            ' As with labels, only panels still on a default or transparent background are
            ' repainted; panels given a color elsewhere keep it. FlowLayoutPanel also lands here,
            ' being a Panel.
            If control.BackColor = SystemColors.Control OrElse
               control.BackColor = SystemColors.ControlLight OrElse
               control.BackColor = Color.Transparent Then
                control.BackColor = SurfaceColor
            End If
        ElseIf TypeOf control Is RichTextBox Then
            Dim rtf As RichTextBox = CType(control, RichTextBox)
            rtf.BackColor = SurfaceColor
            rtf.ForeColor = TextColor
            rtf.BorderStyle = BorderStyle.None
        End If
    End Sub

    ''' <summary>
    ''' Called again on every Shown and Activated pass, and builds a new renderer each time. With
    ''' AutoSize off the height stays fixed at 30.
    ''' </summary>
    Public Shared Sub ApplyMenuStrip(menu As MenuStrip)
        If menu Is Nothing Then Exit Sub
        menu.Font = BaseFont
        menu.BackColor = SurfaceColor
        menu.ForeColor = TextColor
        menu.Padding = New Padding(8, 3, 0, 3)
        menu.RenderMode = ToolStripRenderMode.Professional
        menu.Renderer = New DarkMenuRenderer(New DarkMenuColorTable())
        menu.AutoSize = False
        menu.Height = 30
        ' A menu marked "ManualTopMenu" is not docked, so its position is left to the caller;
        ' every other menu is docked to the top.
        If String.Equals(menu.AccessibleDescription, "ManualTopMenu", StringComparison.Ordinal) Then
            menu.Dock = DockStyle.None
            menu.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Else
            menu.Dock = DockStyle.Top
            menu.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        End If
        For Each item As ToolStripItem In menu.Items
            ApplyMenuItemColors(item)
        Next
    End Sub

    ''' <summary>
    ''' Recurses through DropDownItems, so nested submenus get the same colors. Non-menu items such
    ''' as separators are colored but not descended.
    ''' </summary>
    Private Shared Sub ApplyMenuItemColors(item As ToolStripItem)
        If item Is Nothing Then Exit Sub
        item.ForeColor = TextColor
        item.BackColor = SurfaceColor
        item.Font = BaseFont
        Dim parentItem = TryCast(item, ToolStripMenuItem)
        If parentItem IsNot Nothing Then
            For Each child As ToolStripItem In parentItem.DropDownItems
                ApplyMenuItemColors(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses system rendering rather than the dark renderer, so only font and colors change.
    ''' ApplyForm never calls this, so callers must apply it themselves.
    ''' </summary>
    Public Shared Sub ApplyToolStrip(toolStrip As ToolStrip)
        If toolStrip Is Nothing Then Exit Sub
        toolStrip.Font = BaseFont
        toolStrip.BackColor = SurfaceColor
        toolStrip.ForeColor = TextColor
        toolStrip.RenderMode = ToolStripRenderMode.System
    End Sub

    Private Class DarkMenuRenderer
        Inherits ToolStripProfessionalRenderer

        Public Sub New(colorTable As ProfessionalColorTable)
            MyBase.New(colorTable)
        End Sub

        ''' <summary>
        ''' Forces TextColor for every item before the base class draws, whatever ForeColor the item
        ''' has.
        ''' </summary>
        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            e.TextColor = UiTheme.TextColor
            MyBase.OnRenderItemText(e)
        End Sub
    End Class

    ''' <summary>
    ''' Begin and end colors are set equal, so selection, press and image-margin areas fill flat
    ''' with no gradient.
    ''' </summary>
    Private Class DarkMenuColorTable
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return UiTheme.SurfaceColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return UiTheme.SelectionColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return UiTheme.BorderColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return UiTheme.SelectionColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return UiTheme.SelectionColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
            Get
                Return UiTheme.SurfaceSubtleColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
            Get
                Return UiTheme.SurfaceSubtleColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
            Get
                Return UiTheme.SurfaceColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
            Get
                Return UiTheme.SurfaceColor
            End Get
        End Property

        Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
            Get
                Return UiTheme.SurfaceColor
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return UiTheme.BorderColor
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return UiTheme.SurfaceSubtleColor
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The base look that the variant methods build on. Setting FlatStyle to Flat here is also what
    ''' stops ApplyControl from restyling the button on later passes.
    ''' </summary>
    Public Shared Sub StyleButton(button As Button)
        If button Is Nothing Then Exit Sub
        button.Font = BaseFont
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 1
        button.FlatAppearance.BorderColor = BorderColor
        button.FlatAppearance.MouseOverBackColor = PrimarySoftColor
        button.FlatAppearance.MouseDownBackColor = SelectionColor
        button.BackColor = SurfaceColor
        button.ForeColor = TextColor
        button.UseVisualStyleBackColor = False
    End Sub

    ''' <summary>
    ''' Hover and press colors equal the fill, so the button shows no feedback. It stays Enabled but
    ''' cannot be tabbed to and keeps the default cursor.
    ''' </summary>
    Public Shared Sub StyleHistoryPlaceholderButton(button As Button)
        If button Is Nothing Then Exit Sub
        button.Font = BaseFont
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 1
        Dim placeholderFill As Color = Color.FromArgb(47, 55, 62)
        Dim placeholderText As Color = Color.FromArgb(103, 113, 122)
        Dim placeholderBorder As Color = Color.FromArgb(63, 73, 81)
        button.BackColor = placeholderFill
        button.ForeColor = placeholderText
        button.FlatAppearance.BorderColor = placeholderBorder
        button.FlatAppearance.MouseOverBackColor = placeholderFill
        button.FlatAppearance.MouseDownBackColor = placeholderFill
        button.UseVisualStyleBackColor = False
        button.Enabled = True
        button.TabStop = False
        button.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' StyleButton runs first so border size and flat style come from it; this method then
    ''' overrides font and colors.
    ''' </summary>
    Public Shared Sub StylePrimaryButton(button As Button)
        If button Is Nothing Then Exit Sub
        StyleButton(button)
        button.Font = SectionFont
        button.BackColor = PrimaryButtonColor
        button.ForeColor = PrimaryButtonTextColor
        button.FlatAppearance.BorderColor = PrimaryButtonColor
        button.FlatAppearance.MouseOverBackColor = PrimaryButtonHoverColor
        button.FlatAppearance.MouseDownBackColor = PrimaryButtonHoverColor
    End Sub

    Public Shared Sub StyleAccentButton(button As Button)
        If button Is Nothing Then Exit Sub
        StyleButton(button)
        button.Font = SectionFont
        button.BackColor = AccentColor
        button.ForeColor = TextColor
        button.FlatAppearance.BorderColor = AccentColor
        button.FlatAppearance.MouseOverBackColor = AccentHoverColor
        button.FlatAppearance.MouseDownBackColor = AccentHoverColor
    End Sub

    ''' <summary>
    ''' Keeps StyleButton's BaseFont and press color (SelectionColor), and hover uses the same
    ''' SelectionColor, so hover and press look alike.
    ''' </summary>
    Public Shared Sub StyleSoftPrimaryButton(button As Button)
        If button Is Nothing Then Exit Sub
        StyleButton(button)
        button.BackColor = PrimarySoftColor
        button.ForeColor = TextColor
        button.FlatAppearance.BorderColor = BorderColor
        button.FlatAppearance.MouseOverBackColor = SelectionColor
    End Sub

    Public Shared Sub StyleDangerButton(button As Button)
        If button Is Nothing Then Exit Sub
        StyleButton(button)
        button.BackColor = DangerSoftColor
        button.ForeColor = DangerColor
        button.FlatAppearance.BorderColor = Color.FromArgb(124, 72, 72)
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(82, 53, 54)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(92, 58, 59)
    End Sub

    Public Shared Sub StyleDataGridView(grid As DataGridView)
        If grid Is Nothing Then Exit Sub
        grid.Font = BaseFont
        grid.BackgroundColor = SurfaceColor
        grid.BorderStyle = BorderStyle.FixedSingle
        grid.GridColor = BorderColor
        ' Without this the header colors set below would not take effect, because visual styles
        ' draw the headers.
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        grid.ColumnHeadersDefaultCellStyle.BackColor = SurfaceSubtleColor
        grid.ColumnHeadersDefaultCellStyle.ForeColor = PrimaryColor
        grid.ColumnHeadersDefaultCellStyle.Font = SectionFont
        grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = SelectionColor
        grid.ColumnHeadersDefaultCellStyle.SelectionForeColor = TextColor
        grid.ColumnHeadersHeight = 32
        grid.RowHeadersDefaultCellStyle.BackColor = SurfaceSubtleColor
        grid.RowHeadersDefaultCellStyle.ForeColor = MutedTextColor
        grid.RowHeadersDefaultCellStyle.SelectionBackColor = SelectionColor
        grid.RowHeadersDefaultCellStyle.SelectionForeColor = TextColor
        grid.RowsDefaultCellStyle.BackColor = SurfaceColor
        grid.RowsDefaultCellStyle.ForeColor = TextColor
        grid.RowsDefaultCellStyle.SelectionBackColor = SelectionColor
        grid.RowsDefaultCellStyle.SelectionForeColor = TextColor
        grid.DefaultCellStyle.BackColor = SurfaceColor
        grid.DefaultCellStyle.ForeColor = TextColor
        grid.DefaultCellStyle.SelectionBackColor = SelectionColor
        grid.DefaultCellStyle.SelectionForeColor = TextColor
        grid.DefaultCellStyle.Padding = New Padding(4, 2, 4, 2)
        grid.AlternatingRowsDefaultCellStyle.BackColor = SurfaceSubtleColor
        grid.AlternatingRowsDefaultCellStyle.ForeColor = TextColor
        grid.AlternatingRowsDefaultCellStyle.SelectionBackColor = SelectionColor
        grid.AlternatingRowsDefaultCellStyle.SelectionForeColor = TextColor
        ' Only columns present at call time are touched. Row-level styles, the alternating one
        ' included, take precedence over column styles in DataGridView, so these column back
        ' colors do not hide the SurfaceSubtle stripe on alternate rows.
        For Each column As DataGridViewColumn In grid.Columns
            column.DefaultCellStyle.ForeColor = TextColor
            column.DefaultCellStyle.BackColor = SurfaceColor
            column.DefaultCellStyle.SelectionForeColor = TextColor
            column.DefaultCellStyle.SelectionBackColor = SelectionColor
            Dim buttonColumn = TryCast(column, DataGridViewButtonColumn)
            If buttonColumn IsNot Nothing Then
                buttonColumn.FlatStyle = FlatStyle.Flat
                ' Button columns are set after the generic column settings, so their background
                ' ends up SurfaceSubtle rather than Surface.
                buttonColumn.DefaultCellStyle.BackColor = SurfaceSubtleColor
                buttonColumn.DefaultCellStyle.ForeColor = TextColor
                buttonColumn.DefaultCellStyle.SelectionBackColor = SelectionColor
                buttonColumn.DefaultCellStyle.SelectionForeColor = TextColor
            End If
        Next
        ' The template only affects rows created afterwards; rows already in the grid keep their
        ' height.
        grid.RowTemplate.Height = 28
    End Sub
End Class
