' Stand-in for Microsoft Excel's automation object, which this host does not have: CreateObject
' ("Excel.Application") finds it by its ProgId. It holds only the members that frmWordPic calls and
' reads a .xlsx as the zip it is: the sheets of xl/workbook.xml in order, and on each every drawing
' object of its drawing part as a Shape, a picture (xdr:pic, Type 13, msoPicture) or a chart (a
' graphic frame holding c:chart, Type 3, msoChart) that is also one of the sheet's ChartObjects.
' Charts are not drawn: a chart copies as a blank picture of its frame's size.
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class ExcelApplication
    Public ReadOnly Property Workbooks As New ExcelWorkbooks

    Public Sub Quit()
    End Sub
End Class

Public Class ExcelWorkbooks
    Public Function Open(ByVal FileName As String) As ExcelWorkbook
        Return New ExcelWorkbook(FileName)
    End Function
End Class

Public Class ExcelWorkbook
    Public ReadOnly Property Sheets As New OfficeCollection(Of ExcelWorksheet)

    Friend Sub New(ByVal strFile As String)
        Dim ns As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"

        Using zip = OpenPackage(strFile, ".xls")
            Dim dictRelations = ReadRelations(zip, "xl/workbook.xml")
            For Each sheet As XElement In ReadXml(zip, "xl/workbook.xml").Descendants(ns + "sheet")
                Sheets.m_Items.Add(New ExcelWorksheet(sheet.@name, zip, dictRelations(sheet.Attribute(nsOfficeRelations + "id").Value)))
            Next
        End Using
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
    End Sub
End Class

Public Class ExcelWorksheet
    Private Shared ReadOnly xdr As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"
    Public ReadOnly Property Name As String
    Public ReadOnly Property Shapes As New OfficeCollection(Of ExcelShape)
    Public ReadOnly Property ChartObjects As New OfficeCollection(Of ExcelShape)

    Friend Sub New(ByVal strName As String, ByVal zip As IO.Compression.ZipArchive, ByVal strPart As String)
        Dim nsSheet As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Dim nsChart As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/chart"
        Dim dictSheetRelations = ReadRelations(zip, strPart)

        Name = strName
        For Each drawing As XElement In ReadXml(zip, strPart).Descendants(nsSheet + "drawing")
            Dim strDrawing As String = dictSheetRelations(drawing.Attribute(nsOfficeRelations + "id").Value)
            Dim dictRelations = ReadRelations(zip, strDrawing)
            For Each anchor As XElement In ReadXml(zip, strDrawing).Root.Elements()
                If anchor.Element(xdr + "pic") IsNot Nothing Then
                    Shapes.m_Items.Add(New ExcelShape(13, ReadBlip(zip, anchor.Element(xdr + "pic"), dictRelations)))
                ElseIf anchor.Descendants(nsChart + "chart").Any() Then
                    Dim szFrame As Size = AnchorSize(anchor)
                    Dim ms As New MemoryStream()
                    Using bmp As New Bitmap(Math.Max(szFrame.Width, 1), Math.Max(szFrame.Height, 1))
                        Using g As Graphics = Graphics.FromImage(bmp)
                            g.Clear(Color.White)
                        End Using
                        bmp.Save(ms, Imaging.ImageFormat.Png)
                    End Using
                    Dim chart As New ExcelShape(3, ms.ToArray())
                    Shapes.m_Items.Add(chart)
                    ChartObjects.m_Items.Add(chart)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The frame's size in pixels: its xdr:ext, or for a two-cell anchor the cells it spans, at
    ''' Excel's default column width (64 px) and row height (20 px), plus the offsets (EMU).
    ''' </summary>
    Private Shared Function AnchorSize(ByVal anchor As XElement) As Size
        Const EMU_PER_PIXEL As Long = 9525
        Dim ext As XElement = anchor.Element(xdr + "ext")
        If ext IsNot Nothing Then Return New Size(CInt(CLng(ext.@cx) \ EMU_PER_PIXEL), CInt(CLng(ext.@cy) \ EMU_PER_PIXEL))

        Dim cellFrom As XElement = anchor.Element(xdr + "from"), cellTo As XElement = anchor.Element(xdr + "to")
        Dim Span = Function(strName As String, nCellSize As Long) _
            (CLng(cellTo.Element(xdr + strName).Value) - CLng(cellFrom.Element(xdr + strName).Value)) * nCellSize _
            + (CLng(cellTo.Element(xdr + (strName & "Off")).Value) - CLng(cellFrom.Element(xdr + (strName & "Off")).Value)) \ EMU_PER_PIXEL
        Return New Size(CInt(Span("col", 64)), CInt(Span("row", 20)))
    End Function
End Class

Public Class ExcelShape
    Public ReadOnly Property Type As Integer
    Private ReadOnly m_Picture() As Byte

    Friend Sub New(ByVal nType As Integer, ByVal arrPicture() As Byte)
        Type = nType
        m_Picture = arrPicture
    End Sub

    Public Sub Copy()
        CopyPicture(m_Picture)
    End Sub
End Class
