' Stand-in for PowerPoint (Microsoft.Office.Interop.PowerPoint), which is not on these machines.
' It reads the .pptx package for the slide order and the slide size, and exports each slide as a
' blank white PNG: it renders no slide content.
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Core
    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum
End Namespace

Namespace Microsoft.Office.Interop.PowerPoint
    Public Class Application
        Public ReadOnly Property Presentations As New Presentations()

        ''' <summary>
        ''' Quit does nothing in this stub, whereas PowerPoint's Quit closes the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Presentations
        ''' <summary>
        ''' Reads the slide list and size of a .pptx package. A file that is not one raises a
        ''' COMException, as PowerPoint does.
        ''' </summary>
        Public Function Open(FileName As String, Optional [ReadOnly] As Core.MsoTriState = Core.MsoTriState.msoFalse, Optional Untitled As Core.MsoTriState = Core.MsoTriState.msoFalse, Optional WithWindow As Core.MsoTriState = Core.MsoTriState.msoTrue) As Presentation
            ' The ReadOnly, Untitled and WithWindow arguments are ignored here, while PowerPoint
            ' honours them when it opens a file.
            Try
                Using package As ZipArchive = ZipFile.OpenRead(FileName)
                    Dim p As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
                    Dim r As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
                    Dim presentationXml As XDocument = ReadPart(package, "ppt/presentation.xml")
                    Dim relationships As XDocument = ReadPart(package, "ppt/_rels/presentation.xml.rels")
                    Dim slideSize As XElement = presentationXml.Root.Element(p + "sldSz")
                    Dim result As New Presentation()
                    result.PageSetup.SlideWidth = CSng(CLng(slideSize.Attribute("cx").Value) / 12700.0)
                    result.PageSetup.SlideHeight = CSng(CLng(slideSize.Attribute("cy").Value) / 12700.0)
                    Dim slideIds As XElement = presentationXml.Root.Element(p + "sldIdLst")
                    If slideIds IsNot Nothing Then
                        For Each slideId As XElement In slideIds.Elements(p + "sldId")
                            Dim relationshipId As String = slideId.Attribute(r + "id").Value
                            Dim target As String = relationships.Root.Elements().First(Function(rel) rel.Attribute("Id").Value = relationshipId).Attribute("Target").Value
                            If package.GetEntry("ppt/" & target.TrimStart("/"c).Replace("ppt/", "")) Is Nothing Then
                                Throw New InvalidDataException("missing slide part " & target)
                            End If
                            result.Slides.Add(New Slide(result, result.Slides.Count + 1))
                        Next
                    End If
                    Return result
                End Using
            Catch ex As Exception
                Throw New COMException("PowerPoint could not open the file: " & ex.Message)
            End Try
        End Function

        Private Shared Function ReadPart(package As ZipArchive, partName As String) As XDocument
            Using stream As Stream = package.GetEntry(partName).Open()
                Return XDocument.Load(stream)
            End Using
        End Function
    End Class

    Public Class Presentation
        Public ReadOnly Property PageSetup As New PageSetup()
        Public ReadOnly Property Slides As New Slides()

        ''' <summary>
        ''' Close does nothing in this stub; in PowerPoint it closes the presentation.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class PageSetup
        Public Property SlideWidth As Single
        Public Property SlideHeight As Single
    End Class

    Public Class Slides
        Inherits List(Of Slide)

        ''' <summary>1-based, as PowerPoint's Slides collection is.</summary>
        Default Public Overloads ReadOnly Property Item(index As Integer) As Slide
            Get
                Return MyBase.Item(index - 1)
            End Get
        End Property
    End Class

    Public Class Slide
        Private ReadOnly owner As Presentation

        Public Sub New(presentation As Presentation, index As Integer)
            owner = presentation
            SlideIndex = index
        End Sub

        Public ReadOnly Property SlideIndex As Integer

        ''' <summary>
        ''' Writes a blank white image of ScaleWidth x ScaleHeight pixels, or of the slide size at
        ''' 96 DPI where they are 0.
        ''' </summary>
        Public Sub Export(FileName As String, FilterName As String, Optional ScaleWidth As Integer = 0, Optional ScaleHeight As Integer = 0)
            ' FilterName is ignored and the file is always written as PNG, whereas PowerPoint
            ' picks the image format from FilterName.
            Dim width As Integer = If(ScaleWidth > 0, ScaleWidth, CInt(owner.PageSetup.SlideWidth * 96 / 72))
            Dim height As Integer = If(ScaleHeight > 0, ScaleHeight, CInt(owner.PageSetup.SlideHeight * 96 / 72))
            Using image As New Bitmap(width, height)
                Using g As Graphics = Graphics.FromImage(image)
                    g.Clear(Color.White)
                End Using
                Using stream As FileStream = File.Create(FileName)
                    image.Save(stream, Imaging.ImageFormat.Png)
                End Using
            End Using
        End Sub
    End Class
End Namespace
