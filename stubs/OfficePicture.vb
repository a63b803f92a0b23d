' Stand-in code shared by the Word and Excel stand-ins: reading the parts of an Office Open XML
' package (.docx, .xlsx) and putting a picture on the clipboard as Office does, as far as this
' host carries it.
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend Module OfficePicture
    Private ReadOnly nsRelations As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
    Friend ReadOnly nsDrawing As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
    Friend ReadOnly nsOfficeRelations As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

    Private Const MM_ANISOTROPIC As Integer = 8
    Private Const GMEM_MOVEABLE As Integer = 2

    <DllImport("libwinapi.so")> Private Function OpenClipboard(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("libwinapi.so")> Private Function EmptyClipboard() As Boolean
    End Function
    <DllImport("libwinapi.so")> Private Function SetClipboardData(ByVal uFormat As Integer, ByVal hMem As IntPtr) As IntPtr
    End Function
    <DllImport("libwinapi.so")> Private Function CloseClipboard() As Boolean
    End Function
    <DllImport("libwinapi.so")> Private Function GlobalAlloc(ByVal uFlags As Integer, ByVal dwBytes As IntPtr) As IntPtr
    End Function
    <DllImport("libwinapi.so")> Private Function GlobalLock(ByVal hMem As IntPtr) As IntPtr
    End Function
    <DllImport("libwinapi.so")> Private Function GlobalUnlock(ByVal hMem As IntPtr) As Boolean
    End Function
    <DllImport("libwinapi.so")> Private Function SetEnhMetaFileBits(ByVal nSize As Integer, ByVal lpData() As Byte) As IntPtr
    End Function
    <DllImport("libwinapi.so")> Private Function SetMetaFileBitsEx(ByVal nSize As Integer, ByVal lpData() As Byte) As IntPtr
    End Function

    ''' <summary>
    ''' Opens a .docx or .xlsx; a legacy binary file (.doc, .xls) is not read.
    ''' </summary>
    Friend Function OpenPackage(ByVal strFile As String, ByVal strLegacyExt As String) As ZipArchive
        If String.Equals(Path.GetExtension(strFile), strLegacyExt, StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("此替代程式不讀取舊式 " & strLegacyExt & " 檔，請另存為 " & strLegacyExt & "x: " & strFile)
        End If
        Return ZipFile.OpenRead(strFile)
    End Function

    Friend Function ReadXml(ByVal zip As ZipArchive, ByVal strPart As String) As XDocument
        Using s As Stream = zip.GetEntry(strPart).Open()
            Return XDocument.Load(s)
        End Using
    End Function

    Friend Function ReadBytes(ByVal zip As ZipArchive, ByVal strPart As String) As Byte()
        Using s As Stream = zip.GetEntry(strPart).Open(), ms As New MemoryStream()
            s.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The relationships of a part, id to the full name of the part it targets.
    ''' </summary>
    Friend Function ReadRelations(ByVal zip As ZipArchive, ByVal strPart As String) As Dictionary(Of String, String)
        Dim dictTargets As New Dictionary(Of String, String)
        Dim strFolder As String = strPart.Substring(0, strPart.LastIndexOf("/"c) + 1)
        Dim strRels As String = strFolder & "_rels/" & strPart.Substring(strFolder.Length) & ".rels"

        If zip.GetEntry(strRels) Is Nothing Then Return dictTargets
        For Each rel As XElement In ReadXml(zip, strRels).Root.Elements(nsRelations + "Relationship")
            Dim strTarget As String = rel.@Target
            If strTarget.StartsWith("/") Then
                strTarget = strTarget.Substring(1)
            Else
                strTarget = strFolder & strTarget
            End If
            ' Folds "a/b/../c" into "a/c".
            Dim lstPath As New List(Of String)
            For Each strStep As String In strTarget.Split("/"c)
                If strStep = ".." Then
                    lstPath.RemoveAt(lstPath.Count - 1)
                ElseIf strStep <> "." Then
                    lstPath.Add(strStep)
                End If
            Next
            dictTargets(rel.@Id) = String.Join("/", lstPath)
        Next
        Return dictTargets
    End Function

    ''' <summary>
    ''' The picture part that the first a:blip under an element names, or Nothing.
    ''' </summary>
    Friend Function ReadBlip(ByVal zip As ZipArchive, ByVal elem As XElement, ByVal dictRelations As Dictionary(Of String, String)) As Byte()
        Dim blip As XElement = elem.Descendants(nsDrawing + "blip").FirstOrDefault()
        If blip Is Nothing Then Return Nothing
        Return ReadBytes(zip, dictRelations(blip.Attribute(nsOfficeRelations + "embed").Value))
    End Function

    ''' <summary>
    ''' Puts a picture on the clipboard as Office does: "PNG" (the picture drawn on a bitmap),
    ''' "EnhancedMetafile" (the picture itself when it is an EMF, else a minimal EMF holding its
    ''' bitmap) and, for a WMF picture only, "MetaFilePict". The metafiles also go on the Windows
    ''' clipboard stand-in, where ClipboardEx.GetBytes reads them.
    ''' </summary>
    Friend Sub CopyPicture(ByVal arrPicture() As Byte)
        Dim bIsEmf As Boolean = arrPicture.Length >= 44 AndAlso BitConverter.ToInt32(arrPicture, 0) = 1 AndAlso BitConverter.ToInt32(arrPicture, 40) = &H464D4520
        Dim bIsPlaceableWmf As Boolean = arrPicture.Length >= 22 AndAlso BitConverter.ToUInt32(arrPicture, 0) = &H9AC6CDD7UI
        Dim bIsWmf As Boolean = bIsPlaceableWmf OrElse (arrPicture.Length >= 18 AndAlso BitConverter.ToInt16(arrPicture, 2) = 9 AndAlso (arrPicture(0) = 1 OrElse arrPicture(0) = 2))
        Dim bmp As Bitmap
        Dim arrEmf(), arrWmf() As Byte

        Using img As Image = Image.FromStream(New MemoryStream(arrPicture))
            bmp = New Bitmap(Math.Max(img.Width, 1), Math.Max(img.Height, 1))
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.DrawImage(img, 0, 0, bmp.Width, bmp.Height)
            End Using
        End Using
        arrEmf = If(bIsEmf, arrPicture, BitmapToEnhMetaFile(bmp))
        arrWmf = If(bIsPlaceableWmf, arrPicture.Skip(22).ToArray(), If(bIsWmf, arrPicture, Nothing))

        Dim pngStream As New MemoryStream()
        bmp.Save(pngStream, Imaging.ImageFormat.Png)
        pngStream.Position = 0
        Dim data As New DataObject()
        data.SetData("PNG", pngStream)
        data.SetData(DataFormats.EnhancedMetafile, New MemoryStream(arrEmf))
        If arrWmf IsNot Nothing Then data.SetData(DataFormats.MetafilePict, New MemoryStream(arrWmf))
        Clipboard.SetDataObject(data)

        OpenClipboard(IntPtr.Zero)
        EmptyClipboard()
        SetClipboardData(DataFormats.GetFormat(DataFormats.EnhancedMetafile).Id, SetEnhMetaFileBits(arrEmf.Length, arrEmf))
        If arrWmf IsNot Nothing Then
            Dim hPict As IntPtr = GlobalAlloc(GMEM_MOVEABLE, New IntPtr(24))
            Dim lpPict As IntPtr = GlobalLock(hPict)
            ' METAFILEPICT in its native 64-bit layout: mapping mode, extents in 0.01 mm, 4 bytes of
            ' padding, the pointer-sized metafile handle.
            Marshal.WriteInt32(lpPict, 0, MM_ANISOTROPIC)
            Marshal.WriteInt32(lpPict, 4, bmp.Width * 2540 \ 96)
            Marshal.WriteInt32(lpPict, 8, bmp.Height * 2540 \ 96)
            Marshal.WriteIntPtr(lpPict, 16, SetMetaFileBitsEx(arrWmf.Length, arrWmf))
            GlobalUnlock(hPict)
            SetClipboardData(DataFormats.GetFormat(DataFormats.MetafilePict).Id, hPict)
        End If
        CloseClipboard()
        bmp.Dispose()
    End Sub

    ''' <summary>
    ''' A minimal EMF around a bitmap, as Windows writes one: EMR_HEADER, EMR_STRETCHDIBITS with a
    ''' 32-bit bottom-up DIB, EMR_EOF.
    ''' </summary>
    Private Function BitmapToEnhMetaFile(ByVal bmp As Bitmap) As Byte()
        Dim w As Integer = bmp.Width, h As Integer = bmp.Height
        Dim cbBits As Integer = w * h * 4
        Dim nBytes As Integer = 108 + 80 + 40 + cbBits + 20
        Dim ms As New MemoryStream(nBytes)
        Dim bw As New BinaryWriter(ms)

        ' EMR_HEADER: bounds in pixels, frame in 0.01 mm at 96 dpi, reference device 1920x1080.
        For Each n As Integer In {1, 108, 0, 0, w - 1, h - 1, 0, 0, w * 2540 \ 96 - 1, h * 2540 \ 96 - 1, &H464D4520, &H10000, nBytes, 3}
            bw.Write(n)
        Next
        bw.Write(CShort(1))
        bw.Write(CShort(0))
        For Each n As Integer In {0, 0, 0, 1920, 1080, 508, 286, 0, 0, 0, 508000, 285750}
            bw.Write(n)
        Next
        ' EMR_STRETCHDIBITS, then BITMAPINFOHEADER and the rows, bottom-up.
        For Each n As Integer In {81, 80 + 40 + cbBits, 0, 0, w - 1, h - 1, 0, 0, 0, 0, w, h, 80, 40, 120, cbBits, 0, &HCC0020, w, h}
            bw.Write(n)
        Next
        For Each n As Integer In {40, w, h}
            bw.Write(n)
        Next
        bw.Write(CShort(1))
        bw.Write(CShort(32))
        For Each n As Integer In {0, cbBits, 3780, 3780, 0, 0}
            bw.Write(n)
        Next
        Dim bits As Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
        Dim arrRow(w * 4 - 1) As Byte
        For y As Integer = h - 1 To 0 Step -1
            Marshal.Copy(bits.Scan0 + y * bits.Stride, arrRow, 0, arrRow.Length)
            bw.Write(arrRow)
        Next
        bmp.UnlockBits(bits)
        ' EMR_EOF
        For Each n As Integer In {14, 20, 0, 16, 20}
            bw.Write(n)
        Next
        bw.Flush()
        Return ms.ToArray()
    End Function
End Module

''' <summary>
''' A 1-based collection as Office's object model has them: Count and Item(i).
''' </summary>
Public Class OfficeCollection(Of T)
    Friend ReadOnly m_Items As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return m_Items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As T
        Get
            Return m_Items(Index - 1)
        End Get
    End Property
End Class
