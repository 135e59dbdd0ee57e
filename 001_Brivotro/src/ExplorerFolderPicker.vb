' Lets the user pick a folder through the shell's COM file-open dialog and returns the chosen
' folder's file-system path, or Nothing. Show creates the dialog object, switches it into
' folder-picking mode, optionally opens it at an existing starting folder, shows it modally, then
' reads the selected item's path through IShellItem. Any exception along that path falls back to
' the Windows Forms FolderBrowserDialog, using the same title and starting folder. A Finally block
' releases the COM objects Show acquired, whatever the outcome.
Option Explicit On
Option Infer Off

Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend NotInheritable Class ExplorerFolderPicker
    <Flags>
    Private Enum FileOpenOptions As UInteger
        OverwritePrompt = &H2
        StrictFileTypes = &H4
        NoChangeDir = &H8
        PickFolders = &H20
        ForceFileSystem = &H40
        AllNonStorageItems = &H80
        NoValidate = &H100
        AllowMultiSelect = &H200
        PathMustExist = &H800
        FileMustExist = &H1000
        CreatePrompt = &H2000
        ShareAware = &H4000
        NoReadOnlyReturn = &H8000
        NoTestFileCreate = &H10000
        HideMRUPlaces = &H20000
        HidePinnedPlaces = &H40000
        NoDereferenceLinks = &H100000
        DontAddToRecent = &H2000000
        ForceShowHidden = &H10000000
        DefaultNoMiniMode = &H20000000
        ForcePreviewPaneOn = &H40000000
    End Enum

    ''' <summary>
    ''' The sequential Unicode layout makes an array of these marshal as pairs of wide-string
    ''' pointers for SetFileTypes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure FilterSpec
        <MarshalAs(UnmanagedType.LPWStr)>
        Public Name As String

        <MarshalAs(UnmanagedType.LPWStr)>
        Public [Spec] As String
    End Structure

    Private Enum ShellItemDisplayName As UInteger
        ''' <summary>
        ''' Asks GetDisplayName for a file-system path. COM allocates the returned string, so it
        ''' must be freed with FreeCoTaskMem, as Show does.
        ''' </summary>
        FileSystemPath = &H80058000UI
    End Enum

    ''' <summary>
    ''' Methods of an IUnknown-based interface bind by declaration order, so members must not be
    ''' reordered, removed or inserted, or calls reach the wrong slot.
    ''' </summary>
    <ComImport, Guid("43826D1E-E718-42EE-BC55-A1E261C37BFE"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellItem
        Sub BindToHandler(pbc As IntPtr, ByRef bhid As Guid, ByRef riid As Guid, ByRef ppv As IntPtr)
        Sub GetParent(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
        Sub GetDisplayName(sigdnName As ShellItemDisplayName, ByRef ppszName As IntPtr)
        Sub GetAttributes(sfgaoMask As UInteger, ByRef psfgaoAttribs As UInteger)
        Sub Compare(<MarshalAs(UnmanagedType.Interface)> psi As IShellItem, hint As UInteger, ByRef piOrder As Integer)
    End Interface

    <ComImport, Guid("42F85136-DB7E-439C-85F1-E4075D135FC8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IFileDialog
        ''' <summary>
        ''' PreserveSig makes Show return its HRESULT instead of throwing, so the caller can
        ''' separate the one code it treats as "no selection" from real failures.
        ''' </summary>
        <PreserveSig>
        Function Show(hwndParent As IntPtr) As Integer
        Sub SetFileTypes(cFileTypes As UInteger, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=0)> rgFilterSpec As FilterSpec())
        Sub SetFileTypeIndex(iFileType As UInteger)
        Sub GetFileTypeIndex(ByRef piFileType As UInteger)
        Sub Advise(pfde As IntPtr, ByRef pdwCookie As UInteger)
        Sub Unadvise(dwCookie As UInteger)
        Sub SetOptions(fos As FileOpenOptions)
        Sub GetOptions(ByRef pfos As FileOpenOptions)
        Sub SetDefaultFolder(<MarshalAs(UnmanagedType.Interface)> psi As IShellItem)
        Sub SetFolder(<MarshalAs(UnmanagedType.Interface)> psi As IShellItem)
        Sub GetFolder(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
        Sub GetCurrentSelection(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
        Sub SetFileName(<MarshalAs(UnmanagedType.LPWStr)> pszName As String)
        Sub GetFileName(ByRef pszName As IntPtr)
        Sub SetTitle(<MarshalAs(UnmanagedType.LPWStr)> pszTitle As String)
        Sub SetOkButtonLabel(<MarshalAs(UnmanagedType.LPWStr)> pszText As String)
        Sub SetFileNameLabel(<MarshalAs(UnmanagedType.LPWStr)> pszLabel As String)
        Sub GetResult(<MarshalAs(UnmanagedType.Interface)> ByRef ppsi As IShellItem)
        Sub AddPlace(<MarshalAs(UnmanagedType.Interface)> psi As IShellItem, fdap As UInteger)
        Sub SetDefaultExtension(<MarshalAs(UnmanagedType.LPWStr)> pszDefaultExtension As String)
        Sub Close(hr As Integer)
        Sub SetClientGuid(ByRef guid As Guid)
        Sub ClearClientData()
        Sub SetFilter(pFilter As IntPtr)
    End Interface

    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SHCreateItemFromParsingName(
        <MarshalAs(UnmanagedType.LPWStr)> path As String,
        pbc As IntPtr,
        ByRef riid As Guid,
        <MarshalAs(UnmanagedType.Interface)> ByRef shellItem As IShellItem) As Integer
    End Function

    ''' <summary>
    ''' The private constructor means the class is used only through its Shared Show.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Show(owner As IWin32Window, initialPath As String, title As String) As String
        Dim dialogObject As Object = Nothing
        Dim fileDialog As IFileDialog = Nothing
        Dim initialFolder As IShellItem = Nothing
        Dim result As IShellItem = Nothing

        Try
            ' Resolves and creates the dialog by class ID. If this fails it throws, and control
            ' lands in the fallback branch.
            Dim fileOpenDialogType As Type = Type.GetTypeFromCLSID(New Guid("DC1C5A9C-E88A-4DDE-A5A1-60F82A20AEF7"))
            dialogObject = Activator.CreateInstance(fileOpenDialogType)
            fileDialog = CType(dialogObject, IFileDialog)

            ' Reading the dialog's current options and Or-ing in flags keeps its defaults while
            ' adding folder picking.
            Dim options As FileOpenOptions
            fileDialog.GetOptions(options)
            options = options Or FileOpenOptions.PickFolders Or FileOpenOptions.ForceFileSystem Or FileOpenOptions.PathMustExist Or FileOpenOptions.ShareAware
            fileDialog.SetOptions(options)
            fileDialog.SetTitle(title)
            fileDialog.SetOkButtonLabel("フォルダーの選択")

            ' A blank or nonexistent path is skipped, so the dialog opens at its own default
            ' location.
            If Not String.IsNullOrWhiteSpace(initialPath) AndAlso IO.Directory.Exists(initialPath) Then
                Dim itemGuid As Guid = GetType(IShellItem).GUID
                ' The folder is set only when the HRESULT is zero and the item is non-null.
                ' Otherwise the start folder is silently left unset.
                If SHCreateItemFromParsingName(initialPath, IntPtr.Zero, itemGuid, initialFolder) = 0 AndAlso initialFolder IsNot Nothing Then
                    fileDialog.SetFolder(initialFolder)
                End If
            End If

            ' With no owner, the dialog is shown with a zero handle and so has no owner window.
            Dim ownerHandle As IntPtr = If(owner Is Nothing, IntPtr.Zero, owner.Handle)
            Dim hr As Integer = fileDialog.Show(ownerHandle)

            ' This HRESULT returns Nothing directly and does not trigger the fallback dialog.
            If hr = &H800704C7 Then
                Return Nothing
            End If

            If hr <> 0 Then
                ' This throw sits inside the Try, so any other failure code sends the user to the
                ' FolderBrowserDialog fallback instead of reaching the caller.
                Marshal.ThrowExceptionForHR(hr)
            End If

            fileDialog.GetResult(result)
            If result Is Nothing Then Return Nothing

            Dim pathPtr As IntPtr = IntPtr.Zero
            Try
                result.GetDisplayName(ShellItemDisplayName.FileSystemPath, pathPtr)
                If pathPtr = IntPtr.Zero Then Return Nothing
                Return Marshal.PtrToStringUni(pathPtr)
            Finally
                If pathPtr <> IntPtr.Zero Then
                    Marshal.FreeCoTaskMem(pathPtr)
                End If
            End Try
        Catch ex As Exception
            ' Reached for any exception above, including creation, cast and marshalling failures.
            ' The user then sees a second, older-style dialog.
            Using dialog As New FolderBrowserDialog()
                dialog.Description = title
                dialog.ShowNewFolderButton = True
                If Not String.IsNullOrWhiteSpace(initialPath) AndAlso IO.Directory.Exists(initialPath) Then
                    dialog.SelectedPath = initialPath
                End If
                ' Cancelling or closing this dialog returns Nothing, the same result as a
                ' cancelled shell dialog.
                If dialog.ShowDialog(owner) = DialogResult.OK Then
                    Return dialog.SelectedPath
                End If
            End Using

            Return Nothing
        Finally
            ' fileDialog is not released separately because it shares dialogObject's runtime
            ' wrapper, so releasing dialogObject last covers both.
            If result IsNot Nothing AndAlso Marshal.IsComObject(result) Then
                Marshal.FinalReleaseComObject(result)
            End If
            If initialFolder IsNot Nothing AndAlso Marshal.IsComObject(initialFolder) Then
                Marshal.FinalReleaseComObject(initialFolder)
            End If
            If dialogObject IsNot Nothing AndAlso Marshal.IsComObject(dialogObject) Then
                Marshal.FinalReleaseComObject(dialogObject)
            End If
        End Try
    End Function
End Class
