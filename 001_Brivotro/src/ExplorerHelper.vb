Imports System.Runtime.InteropServices
Public Class ExplorerHelper
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function FindWindow(lpClassName As String, lpWindowName As String) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    Public Shared Sub OpenOrActivateExplorer(folderPath As String)
        Dim isOpened As Boolean = False

        ' 開いているエクスプローラープロセスをチェック
        Dim processes = Process.GetProcessesByName("explorer")
        ' Only each explorer process's main window is checked. It matches when its title is the
        ' last segment of the path, trailing separators ignored. A drive root has no such segment
        ' and always opens a new window.
        Dim folderName As String = IO.Path.GetFileName(folderPath.TrimEnd("\"c, "/"c))
        For Each p In processes
            Try
                ' 対象フォルダを持つウィンドウを探す
                If folderName <> "" AndAlso String.Equals(p.MainWindowTitle, folderName, StringComparison.OrdinalIgnoreCase) Then
                    SetForegroundWindow(p.MainWindowHandle)
                    isOpened = True
                    Exit For
                End If
            Catch ex As Exception
                ' 無視
            End Try
        Next

        ' 新規で開く
        If Not isOpened Then
            ' A new window is opened only when no title matched.
            Process.Start("explorer.exe", folderPath)
        End If
    End Sub
End Class
