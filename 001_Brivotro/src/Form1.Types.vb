' Declares private nested data holders for Form1: three classes whose constructors only copy their
' arguments into public fields, and an integer-backed enum of scaling modes.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Collections.Concurrent

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "メソッド指定"

    ''' <summary>
    ''' No validation occurs, so a Nothing or empty path is stored unchanged.
    ''' </summary>
    Private Class AreaRegisterTag
        Public FolderPath As String
        Public Overwrite As Boolean
        Public Sub New(path As String, overwriteMode As Boolean)
            FolderPath = path
            Overwrite = overwriteMode
        End Sub
    End Class
    ''' <summary>
    ''' Nothing here links the page number to the image path or name, so the caller must keep them
    ''' consistent.
    ''' </summary>
    Private Class PreviewPageInfo
        Public OriginalPageNumber As Integer
        Public ImagePath As String
        Public DisplayName As String
        Public Sub New(pageNumber As Integer, path As String, name As String)
            OriginalPageNumber = pageNumber
            ImagePath = path
            DisplayName = name
        End Sub
    End Class
    Private Class ExcelSheetInfo
        Public SheetName As String
        Public PrintArea As String
        Public Sub New(name As String, area As String)
            SheetName = name
            PrintArea = area
        End Sub
    End Class

    ''' <summary>
    ''' The explicit values 0 to 5 matter wherever a mode is cast to or from Integer.
    ''' </summary>
    Private Enum ExcelScaleMode As Integer
        OriginalMode = 0
        FitOnePage = 1
        FitOnePageWithMargin = 2
        FitWidth = 3
        FitHeight = 4
        CustomPercent = 5
    End Enum

#End Region

End Class
