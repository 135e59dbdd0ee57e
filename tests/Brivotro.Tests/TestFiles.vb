Imports System.IO.Compression
Imports System.Text

''' <summary>Writes the small source files that the tests choose in the program.</summary>
Public Module TestFiles
    ''' <summary>
    ''' Writes a blank bitmap of the given pixel size in PNG format under whatever name is passed,
    ''' so a .jpg name still holds PNG data.
    ''' </summary>
    Public Function WritePng(folder As String, name As String, width As Integer, height As Integer) As String
        Dim filePath = Path.Combine(folder, name)
        Using image As New Bitmap(width, height)
            image.Save(filePath, Imaging.ImageFormat.Png)
        End Using
        Return filePath
    End Function

    ''' <summary>A .pptx package with slideCount slides of 960 x 540 points.</summary>
    Public Function WritePptx(folder As String, name As String, slideCount As Integer) As String
        Dim filePath = Path.Combine(folder, name)
        Using package = ZipFile.Open(filePath, ZipArchiveMode.Create)
            Dim slideIds As New StringBuilder()
            Dim relationships As New StringBuilder()
            For slide = 1 To slideCount
                ' Slide ids start at 256. Each slide's relationship id (rId1, rId2 and so on)
                ' links the id list to slides/slideN.xml.
                slideIds.Append($"<p:sldId id=""{255 + slide}"" r:id=""rId{slide}""/>")
                relationships.Append($"<Relationship Id=""rId{slide}"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/slide"" Target=""slides/slide{slide}.xml""/>")
                ' Each slide is an empty element with no shapes.
                WriteEntry(package, $"ppt/slides/slide{slide}.xml", "<p:sld xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main""/>")
            Next
            ' The slide size is in EMU, at 12700 per point, so 12192000 and 6858000 give 960 x 540
            ' points.
            WriteEntry(package, "ppt/presentation.xml", "<p:presentation xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"">" &
                       $"<p:sldIdLst>{slideIds}</p:sldIdLst><p:sldSz cx=""12192000"" cy=""6858000""/></p:presentation>")
            WriteEntry(package, "ppt/_rels/presentation.xml.rels", $"<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">{relationships}</Relationships>")
        End Using
        Return filePath
    End Function

    Private Sub WriteEntry(package As ZipArchive, entryName As String, text As String)
        ' In create mode a ZipArchive allows only one entry stream open at a time, so Using closes
        ' each stream before the next entry is made.
        Using writer As New StreamWriter(package.CreateEntry(entryName).Open())
            writer.Write(text)
        End Using
    End Sub

    ''' <summary>A PDF with one empty page for each size in points.</summary>
    Public Function WritePdf(folder As String, name As String, ParamArray pageSizes As Size()) As String
        ' Object 1 is the catalog and object 2 the page tree, so page objects start at 3, which is
        ' why each kid reference is index + 3.
        Dim objects As New List(Of String) From {
            "<< /Type /Catalog /Pages 2 0 R >>",
            $"<< /Type /Pages /Kids [{String.Join(" ", pageSizes.Select(Function(size, index) $"{index + 3} 0 R"))}] /Count {pageSizes.Length} >>"
        }
        objects.AddRange(pageSizes.Select(Function(size) $"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {size.Width} {size.Height}] >>"))
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)()
        For index = 0 To objects.Count - 1
            ' Offsets are character counts, which equal byte offsets because all the text is
            ' ASCII. The 9-character header line puts object 1 at offset 9.
            offsets.Add(pdf.Length)
            pdf.Append($"{index + 1} 0 obj" & vbLf & objects(index) & vbLf & "endobj" & vbLf)
        Next
        Dim xrefOffset = pdf.Length
        ' The cross-reference table covers object 0, the head of the free list, plus every object.
        ' Each entry is 20 bytes with a 10-digit offset.
        pdf.Append($"xref" & vbLf & $"0 {objects.Count + 1}" & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset In offsets
            pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        ' startxref gives the table's offset, and /Size counts object 0, so three pages make 5
        ' objects and /Size 6.
        pdf.Append($"trailer" & vbLf & $"<< /Size {objects.Count + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xrefOffset & vbLf & "%%EOF" & vbLf)
        Dim filePath = Path.Combine(folder, name)
        File.WriteAllText(filePath, pdf.ToString(), Encoding.ASCII)
        Return filePath
    End Function
End Module
