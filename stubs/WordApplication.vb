' Stand-in for Microsoft Word's automation object, which this host does not have: CreateObject
' ("Word.Application") finds it by its ProgId. It holds only the members that frmWordPic calls and
' reads a .docx as the zip it is: each drawing of word/document.xml that shows a picture, in
' document order, is an inline shape (wp:inline, Type 3, a picture) or a floating shape (wp:anchor,
' Type 13, msoPicture).
Imports System.Runtime.InteropServices

<ProgId("Word.Application")>
Public Class WordApplication
    Public Property DisplayAlerts As Integer
    Public ReadOnly Property Selection As New WordSelection
    Public ReadOnly Property Documents As New WordDocuments(Me)

    Public Sub Quit(Optional ByVal SaveChanges As Object = Nothing)
    End Sub
End Class

Public Class WordDocuments
    Private ReadOnly m_App As WordApplication

    Friend Sub New(ByVal app As WordApplication)
        m_App = app
    End Sub

    Public Function Open(ByVal FileName As String) As WordDocument
        Return New WordDocument(FileName, m_App.Selection)
    End Function
End Class

Public Class WordDocument
    Public ReadOnly Property InlineShapes As New OfficeCollection(Of WordShape)
    Public ReadOnly Property Shapes As New OfficeCollection(Of WordShape)

    Friend Sub New(ByVal strFile As String, ByVal selection As WordSelection)
        Dim wp As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"

        Using zip = OpenPackage(strFile, ".doc")
            Dim dictRelations = ReadRelations(zip, "word/document.xml")
            For Each elem As XElement In ReadXml(zip, "word/document.xml").Descendants()
                If elem.Name = wp + "inline" OrElse elem.Name = wp + "anchor" Then
                    Dim arrPicture() As Byte = ReadBlip(zip, elem, dictRelations)
                    If arrPicture Is Nothing Then Continue For
                    If elem.Name = wp + "inline" Then
                        InlineShapes.m_Items.Add(New WordShape(3, arrPicture, selection))
                    Else
                        Shapes.m_Items.Add(New WordShape(13, arrPicture, selection))
                    End If
                End If
            Next
        End Using
    End Sub

    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
    End Sub
End Class

Public Class WordShape
    Public ReadOnly Property Type As Integer
    Private ReadOnly m_Picture() As Byte
    Private ReadOnly m_Selection As WordSelection

    Friend Sub New(ByVal nType As Integer, ByVal arrPicture() As Byte, ByVal selection As WordSelection)
        Type = nType
        m_Picture = arrPicture
        m_Selection = selection
    End Sub

    Public Sub [Select]()
        m_Selection.m_Picture = m_Picture
    End Sub
End Class

Public Class WordSelection
    Friend m_Picture() As Byte

    Public Sub Copy()
        CopyPicture(m_Picture)
    End Sub
End Class
