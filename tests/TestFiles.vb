Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests write: pictures, metafiles, small .docx and .xlsx files, and a shown main window
''' that runs one conversion.
''' </summary>
Module TestFiles
    ''' <summary>
    ''' Creates a fresh, empty folder under the temp path on each call, because the GUID in "N"
    ''' format (32 hex digits, no hyphens) makes every name unique, so tests never see each other's
    ''' output.
    ''' </summary>
    Function NewFolder() As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "officepic-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    ''' <summary>
    ''' Encodes a w by h bitmap as PNG bytes with only pixel (0,0) set to red, so w and h must both
    ''' be at least 1.
    ''' </summary>
    Function Png(ByVal w As Integer, ByVal h As Integer) As Byte()
        Using bmp As New Bitmap(w, h), ms As New MemoryStream()
            bmp.SetPixel(0, 0, Color.Red)
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' An EMF of nRecords records: the header, MOVETOEX and LINETO records, EOF.
    ''' </summary>
    Function Emf(ByVal nRecords As Integer) As Byte()
        ' The writer is never flushed or disposed; ToArray still reads everything written, since
        ' the writer wrote each Int32 through to the MemoryStream.
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        ' Every value is written as a 4-byte Int32, so the 15 values here plus the 12 added next
        ' give a 108-byte header, matching the 108 in the second slot. The total-size slot adds 16
        ' bytes per drawing record and 20 for the end record: nRecords = 4 gives 108 + 2 * 16 + 20
        ' = 160, the length of the returned array.
        Dim lstValues As New List(Of Integer) From {1, 108, 0, 0, 99, 49, 0, 0, 2645, 1322, &H464D4520, &H10000, 108 + (nRecords - 2) * 16 + 20, nRecords, 1}
        lstValues.AddRange({0, 0, 0, 1920, 1080, 508, 286, 0, 0, 0, 508000, 285750})
        ' Writes nRecords - 2 records that alternate type 27 (odd i) and 54 (even i), each four
        ' Int32s long (16 bytes) with coordinates (3i, 2i). With nRecords = 2 the loop is skipped,
        ' leaving only the header and the end record.
        For i As Integer = 1 To nRecords - 2
            lstValues.AddRange({If(i Mod 2 = 1, 27, 54), 16, i * 3, i * 2})
        Next
        ' The end record is five Int32s, which is 20 bytes, and its last value repeats that size.
        lstValues.AddRange({14, 20, 0, 16, 20})
        lstValues.ForEach(Sub(n) bw.Write(n))
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' A placeable WMF (22-byte header first) drawing one line.
    ''' </summary>
    Function Wmf() As Byte()
        ' Each entry is one 16-bit word, and CUShort requires every value to fit in 0 to 65535.
        ' The first 11 words are the 22-byte placeable header, and word 10 starts at 0 so the loop
        ' below can fill it in.
        Dim arrWords() As Integer = {&HCDD7, &H9AC6, 0, 0, 0, 100, 100, 96, 0, 0, 0,
            1, 9, &H300, 32, 0, 0, 5, 0, 0,
            5, 0, &H20B, 0, 0, 5, 0, &H20C, 100, 100, 5, 0, &H214, 10, 10, 5, 0, &H213, 90, 90, 3, 0, 0}
        ' Word 10 becomes the XOR of words 0 through 9, the header checksum. Any edit to the first
        ' ten words therefore changes it automatically.
        For i As Integer = 0 To 9
            arrWords(10) = arrWords(10) Xor arrWords(i)
        Next
        ' Each word becomes 2 bytes in the machine's byte order, so the 43 words give 86 bytes.
        Return arrWords.SelectMany(Function(n) BitConverter.GetBytes(CUShort(n))).ToArray()
    End Function

    ''' <summary>
    ''' Writes one zip entry per dictionary pair, named by the key. A String value is stored as
    ''' UTF-8 text, and any other value is cast to Byte(). Every caller passes a path inside a
    ''' folder made by NewFolder.
    ''' </summary>
    Private Sub WriteZip(ByVal strPath As String, ByVal dictParts As Dictionary(Of String, Object))
        Using zip As ZipArchive = ZipFile.Open(strPath, ZipArchiveMode.Create)
            For Each part In dictParts
                Using s As Stream = zip.CreateEntry(part.Key).Open()
                    Dim arrBytes() As Byte = If(TypeOf part.Value Is String, Encoding.UTF8.GetBytes(CStr(part.Value)), part.Value)
                    s.Write(arrBytes, 0, arrBytes.Length)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Relationship Ids are numbered rId1, rId2 and so on by position in arrTargets. The callers
    ''' rely on this to pair each r:embed or r:id with its target.
    ''' </summary>
    Private Function Relations(ByVal arrTargets() As String) As String
        Return "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" &
            String.Concat(arrTargets.Select(Function(t, i) $"<Relationship Id=""rId{i + 1}"" Type=""x"" Target=""{t}""/>")) & "</Relationships>"
    End Function

    Private Const NS As String = "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""

    ''' <summary>
    ''' A .docx whose body shows each picture in order, inline or floating.
    ''' </summary>
    Function Docx(ByVal ParamArray arrPictures() As (Picture As Byte(), Inline As Boolean)) As String
        Dim strFile As String = Path.Combine(NewFolder(), "test.docx")
        Dim dictParts As New Dictionary(Of String, Object)
        Dim sbBody As New StringBuilder()
        For i As Integer = 0 To arrPictures.Length - 1
            ' The Inline flag only picks the wrapper element; everything inside it is the same for
            ' both.
            Dim strTag As String = If(arrPictures(i).Inline, "wp:inline", "wp:anchor")
            sbBody.Append($"<w:p><w:r><w:drawing><{strTag}><a:graphic><a:blip r:embed=""rId{i + 1}""/></a:graphic></{strTag}></w:drawing></w:r></w:p>")
            dictParts($"word/media/image{i + 1}") = arrPictures(i).Picture
        Next
        dictParts("word/document.xml") = "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" " &
            "xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" " & NS & "><w:body>" & sbBody.ToString() & "</w:body></w:document>"
        dictParts("word/_rels/document.xml.rels") = Relations(Enumerable.Range(1, arrPictures.Length).Select(Function(i) $"media/image{i}").ToArray())
        WriteZip(strFile, dictParts)
        Return strFile
    End Function

    ''' <summary>
    ''' A .xlsx of named sheets, each with its pictures and then one chart of 5 x 2 default cells
    ''' where bChart is set.
    ''' </summary>
    Function Xlsx(ByVal ParamArray arrSheets() As (Name As String, Pictures As Byte()(), Chart As Boolean)) As String
        Dim strFile As String = Path.Combine(NewFolder(), "test.xlsx")
        Dim dictParts As New Dictionary(Of String, Object)
        Const NS_SHEET As String = "xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""
        Dim sbSheets As New StringBuilder()
        ' Sheets are numbered from 1. Sheet n lives at sheetn.xml, has relationship rIdn in the
        ' workbook, and points to drawingn.xml. Its pictures are stored as xl/media/s{n}p{i}, so
        ' names stay distinct across sheets.
        For n As Integer = 1 To arrSheets.Length
            Dim sheet = arrSheets(n - 1)
            Dim strMedia As String = $"../media/s{n}p"
            Dim sbDrawing As New StringBuilder()
            For i As Integer = 1 To sheet.Pictures.Length
                sbDrawing.Append($"<xdr:oneCellAnchor><xdr:pic><a:blip r:embed=""rId{i}""/></xdr:pic></xdr:oneCellAnchor>")
                dictParts($"xl/media/s{n}p{i}") = sheet.Pictures(i - 1)
            Next
            If sheet.Chart Then
                ' The anchor runs from column 1, row 1 to column 6, row 3 with zero offsets. That
                ' is 6 - 1 = 5 columns by 3 - 1 = 2 rows, the 5 x 2 cells of the summary.
                sbDrawing.Append("<xdr:twoCellAnchor><xdr:from><xdr:col>1</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>1</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:from>" &
                    "<xdr:to><xdr:col>6</xdr:col><xdr:colOff>0</xdr:colOff><xdr:row>3</xdr:row><xdr:rowOff>0</xdr:rowOff></xdr:to>" &
                    "<xdr:graphicFrame><c:chart xmlns:c=""http://schemas.openxmlformats.org/drawingml/2006/chart""/></xdr:graphicFrame></xdr:twoCellAnchor>")
            End If
            sbSheets.Append($"<sheet name=""{sheet.Name}"" r:id=""rId{n}""/>")
            ' Every sheet refers to its drawing as rId1, because its own relationship part has
            ' exactly one target.
            dictParts($"xl/worksheets/sheet{n}.xml") = $"<worksheet {NS_SHEET}><drawing r:id=""rId1""/></worksheet>"
            dictParts($"xl/worksheets/_rels/sheet{n}.xml.rels") = Relations({$"../drawings/drawing{n}.xml"})
            dictParts($"xl/drawings/drawing{n}.xml") = "<xdr:wsDr xmlns:xdr=""http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"" " & NS & ">" & sbDrawing.ToString() & "</xdr:wsDr>"
            dictParts($"xl/drawings/_rels/drawing{n}.xml.rels") = Relations(Enumerable.Range(1, sheet.Pictures.Length).Select(Function(i) strMedia & i).ToArray())
        Next
        dictParts("xl/workbook.xml") = $"<workbook {NS_SHEET}><sheets>{sbSheets}</sheets></workbook>"
        dictParts("xl/_rels/workbook.xml.rels") = Relations(Enumerable.Range(1, arrSheets.Length).Select(Function(n) $"worksheets/sheet{n}.xml").ToArray())
        WriteZip(strFile, dictParts)
        Return strFile
    End Function

    ''' <summary>
    ''' Shows the main window, chooses the output type from the list as a user does, fills both
    ''' boxes and presses 執行. lstStatus collects every text the status bar showed.
    ''' </summary>
    Function Convert(ByVal strFile As String, ByVal strType As String, Optional ByVal bEmfFirst As Boolean = True,
                     Optional ByVal strPicDir As String = Nothing, Optional ByVal lstStatus As List(Of String) = Nothing) As frmWordPic
        ' The window is shown before any control is set, and the type is chosen before the
        ' checkbox. This is because the checkbox is only set when it is enabled after that choice;
        ' otherwise bEmfFirst is ignored.
        Dim frm As New frmWordPic()
        frm.Show()
        frm.cboFileType.SelectedItem = strType
        If frm.chkAutoExportEMF.Enabled Then frm.chkAutoExportEMF.Checked = bEmfFirst
        ' The handler is attached before the click so every status text shown during the
        ' conversion is recorded.
        If lstStatus IsNot Nothing Then AddHandler frm.stbHelpBar.TextChanged, Sub() lstStatus.Add(frm.stbHelpBar.Text)
        frm.txtWordFile.Text = strFile
        ' With no strPicDir, output goes to a new empty folder.
        frm.txtPicDir.Text = If(strPicDir, NewFolder())
        frm.btnConver.PerformClick()
        ' The form is returned still open, so the test can inspect its controls.
        Return frm
    End Function

    Function FileNames(ByVal strFolder As String) As String()
        ' Returns bare file names, sorted ordinally so the order does not depend on culture.
        Return Directory.GetFiles(strFolder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function
End Module
