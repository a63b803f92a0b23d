Imports System.IO
Imports System.Runtime.InteropServices

Module modImageTool

    '==================================================================================='
    '***********************************************************************************'
    '******************** Windows Graphics Device Interface (GDI) *********************' 
    '***********************************************************************************'
    '==================================================================================='

    Public Declare Sub CopyMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" _
            (<[In]()> _
             ByVal hpvDest As IntPtr, _
             <[In](), Out()> _
             ByVal hpvSource() As Byte, _
             ByVal cbCopy As Integer)

    Private Declare Function GetBitmapBits Lib "gdi32.dll" _
            (ByVal hBmp As IntPtr, _
             ByVal cbBuffer As Integer, _
             <Out(), [In]()> _
             ByVal lpvBits As Integer()) As Integer

    Private Declare Function DeleteObject Lib "gdi32.dll" _
            (ByVal hObject As IntPtr) As Integer

    Private Declare Function CopyMetaFile Lib "gdi32.dll" _
            (ByVal hWmfSrc As IntPtr, _
             ByVal lpszFile As String) As IntPtr

    Private Declare Function CopyEnhMetaFile Lib "gdi32.dll" _
            (ByVal hEmfSrc As IntPtr, _
             ByVal lpszFile As String) As IntPtr

    Private Declare Function GetEnhMetaFileBits Lib "gdi32.dll" _
            (ByVal hEmf As IntPtr, ByVal cbBuffer As Integer, _
             ByVal lpbBuffer As Byte()) As Integer

    Private Declare Function GetEnhMetaFileHeader Lib "gdi32.dll" _
         (ByVal hEmf As IntPtr, _
         ByVal cbBuffer As Integer, _
         ByVal lpemh As Byte()) As Integer

    'If the function fails, the return value is zero.
    Private Declare Function DeleteEnhMetaFile Lib "gdi32.dll" _
         (ByVal hEmf As IntPtr) As Integer

    Private Declare Function GetMetaFileBitsEx Lib "gdi32.dll" _
        (ByVal hMF As IntPtr, ByVal nSize As Integer, _
         ByVal lpvData As Byte()) As Integer

    Private Structure METAFILEPICT
        Dim mm As Integer
        Dim xExt As Integer
        Dim yExt As Integer
        Dim hWMF As IntPtr
    End Structure

    ''' <summary>
    ''' Field order and Pack:=1 follow the ENHMETAHEADER record. Rectangle stands in for a RECTL of
    ''' four 32-bit values and Size for a SIZEL of two, so nRecords sits at byte offset 52. Don't
    ''' reorder or retype fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure tagENHMETAHEADER
        Dim iType As Integer ' // Record type EMR_HEADER
        Dim nSize As Integer ' // Record size in bytes
        Dim rclBounds As Rectangle ' // Inclusive-inclusive bounds in device units
        Dim rclFrame As Rectangle ' // Inclusive-inclusive Picture Frame .01mm units
        Dim dSignature As Integer ' // Signature.  Must be ENHMETA_SIGNATURE.
        Dim nVersion As Integer '' // Version number
        Dim nBytes As Integer '' // Size of the metafile in bytes
        Dim nRecords As Integer '' // Number of records in the metafile
        Dim nHandles As Short '// Number of handles in the handle table
        '// Index zero is reserved.
        Dim sReserved As Short '// Reserved.  Must be zero.
        Dim nDescription As Integer '// Number of chars in the unicode desc string
        '// This is 0 if there is no description string
        Dim offDescription As Integer '// Offset to the metafile description record.
        '// This is 0 if there is no description string
        Dim nPalEntries As Integer '// Number of entries in the metafile palette.
        Dim szlDevice As Size '// Size of the reference device in pels
        Dim szlMillimeters As Size '// Size of the reference device in millimeters
        Dim cbPixelFormat As Integer '// Size of PIXELFORMATDESCRIPTOR information
        '// This is 0 if no pixel format is set
        Dim offPixelFormat As Integer '// Offset to PIXELFORMATDESCRIPTOR.
        '// This is 0 if no pixel format is set
        Dim bOpenGL As Integer '// TRUE if OpenGL commands are present in
        '// the metafile, otherwise FALSE
        Dim szlMicrometers As Size '// Size of the reference device in micrometers
    End Structure

    Public Function GetBitmapIntegerArray(ByVal oBitmap As Object) As Integer()
        Dim nPixels As Integer = oBitmap.Width * oBitmap.Height
        Dim hBmp As IntPtr = oBitmap.GetHbitmap()
        Dim TempArr() As Integer
        ReDim TempArr(0 To nPixels - 1)
        ' The buffer has one 4-byte Integer per pixel: a 10x5 bitmap gives 50 entries, or 200 bytes.
        GetBitmapBits(hBmp, 4 * nPixels, TempArr)
        ' The HBITMAP from GetHbitmap is a GDI object that lives until DeleteObject frees it.
        DeleteObject(hBmp)
        Return TempArr
    End Function

    ''' <summary>
    ''' Two colours use 1bpp, 3 to 16 use 4bpp, and more than 16 use 8bpp.
    ''' </summary>
    Public Function GetPixelColorDepth(ByVal nColors As Integer) As Imaging.PixelFormat
        Dim clrDepth As Imaging.PixelFormat = Imaging.PixelFormat.Format1bppIndexed
        If nColors > 16 Then
            clrDepth = Imaging.PixelFormat.Format8bppIndexed
        ElseIf nColors > 2 Then
            clrDepth = Imaging.PixelFormat.Format4bppIndexed
        End If
        Return clrDepth
    End Function

    Public Function GetPixelColorBits(ByVal nColors As Integer) As Integer
        Dim nBits As Integer = 1
        If nColors > 16 Then
            nBits = 8
        ElseIf nColors > 2 Then
            nBits = 4
        End If
        Return nBits
    End Function

    Public Function GetColorPalette(ByVal nColors As Integer) As Imaging.ColorPalette
        Dim clrDepth As Imaging.PixelFormat = GetPixelColorDepth(nColors)
        Dim bmp As New Bitmap(1, 1, clrDepth)
        GetColorPalette = bmp.Palette
        bmp.Dispose()
        bmp = Nothing
    End Function

    Public Function DecreaseColorDepth(ByVal image As Image, ByVal nColors As Integer, _
                                       ByVal fTransparent As Boolean) As Image

        ' Clamping keeps nColors - 1 nonzero for the divisions below and keeps every index within
        ' the 256-entry limit of an 8bpp palette.
        If nColors > 256 Then
            nColors = 256
        ElseIf nColors < 2 Then
            nColors = 2
        End If

        Dim clrDepth As Imaging.PixelFormat = GetPixelColorDepth(nColors)
        Dim nBitsPerPixel As Integer = GetPixelColorBits(nColors)

        Dim iWidth, iHeight, ic As Integer
        iWidth = image.Width
        iHeight = image.Height

        ' The target is always 8bpp indexed, one byte per pixel, whatever nColors is.
        Dim bmp As New Bitmap(iWidth, iHeight, Imaging.PixelFormat.Format8bppIndexed)

        'create palette
        Dim pal As Imaging.ColorPalette = GetColorPalette(nColors)
        Dim gColor As Double
        For ic = 0 To nColors - 1
            Dim cAlpha As Integer = 255      'Set Alpha to opaque
            ' Spreads the grays evenly, so with nColors = 4 the entries are 0, 85, 170 and 255.
            gColor = ic * 255 / (nColors - 1)
            ' Only entry 0, which is black, becomes transparent, so with fTransparent the darkest
            ' pixels vanish.
            If ic = 0 And fTransparent Then
                cAlpha = 0                   'Set Alpha to 0 for transparency
            End If
            pal.Entries(ic) = Color.FromArgb(cAlpha, gColor, gColor, gColor)
        Next

        bmp.Palette = pal

        ' Drawing into a 32bpp ARGB bitmap first turns any source, including a metafile, into
        ' pixels at the target size.
        Dim tmpBmp As New Bitmap(iWidth, iHeight, Imaging.PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(tmpBmp)
        g.PageUnit = GraphicsUnit.Pixel
        g.DrawImage(image, 0, 0, iWidth, iHeight)
        g.Dispose()

        Dim rect As New Rectangle(0, 0, iWidth, iHeight)
        Dim bmpd As Imaging.BitmapData = bmp.LockBits(rect, _
            Imaging.ImageLockMode.WriteOnly, _
            System.Drawing.Imaging.PixelFormat.Format8bppIndexed)

        Dim np As IntPtr = bmpd.Scan0
        Dim Scan0 As IntPtr 'First scan line address
        ' A negative Stride means rows run bottom-up in memory, so the lowest address is bmpd.Scan0
        ' plus Stride times (height - 1). Taking that address lets one contiguous copy cover every
        ' row, and iStride holds the positive row pitch.
        If bmpd.Stride > 0 Then
            ' CopyMemory takes its destination as a pointer-sized address.
            Scan0 = np
        Else
            Scan0 = np + bmpd.Stride * (iHeight - 1)
        End If
        Dim iStride As Integer = Math.Abs(bmpd.Stride)

        ' A VB array bound is the upper index, so this holds iHeight*iStride + 1 bytes. Only
        ' iHeight*iStride bytes are copied.
        Dim arrData(iHeight * iStride) As Byte
        Dim arrBMPInteger As Integer()
        arrBMPInteger = GetBitmapIntegerArray(tmpBmp)

        Dim iPixel As Double 'Stores the Pixel Value
        Dim gPixel As Double 'Grayscale Representation of Pixel
        Dim gArgb As Color
        For ic = 0 To UBound(arrBMPInteger)
            gArgb = Color.FromArgb(arrBMPInteger(ic))
            ' The 0.299/0.587/0.114 weights add up to 1, so gPixel stays within 0..255. White
            ' gives 255 and pure blue gives about 29.
            gPixel = gArgb.R * 0.299 + gArgb.G * 0.587 + gArgb.B * 0.114
            ' Maps gray 0..255 onto palette indexes 0..nColors-1. With nColors = 4 and gray 200:
            ' 200*3/255 = 2.35, which rounds to index 2, whose palette gray is 170.
            iPixel = Math.Round(gPixel * (nColors - 1) / 255)
            ' Turns the linear pixel number into row ic \ iWidth and column ic Mod iWidth. Padding
            ' bytes at the end of each row stay zero. With iWidth = 3 and iStride = 4, ic = 4 goes
            ' to byte 5.
            arrData((ic \ iWidth) * iStride + (ic Mod iWidth)) = iPixel
        Next

        'Copy all pixel infomation
        CopyMemory(Scan0, arrData, iHeight * iStride)

        ' Unlocking commits the copied bytes to the bitmap.
        bmp.UnlockBits(bmpd)
        tmpBmp.Dispose()
        tmpBmp = Nothing

        DecreaseColorDepth = bmp

    End Function 'DecreaseColorDepth

    '==================================================================================='
    '***********************************************************************************'
    '******************* DrawingImage Vector Metafile *********************' 
    '***********************************************************************************'
    '==================================================================================='
    Public Function IsSupportImageFile(ByVal strFile As String) As Boolean
        'strFile may contained file path
        Dim fResult As Boolean = False
        If IsSupportRasterImageFile(strFile) OrElse IsSupportVectorImageFile(strFile) Then
            fResult = True
        End If
        Return fResult
    End Function

    Public Function IsSupportRasterImageFile(ByVal strFile As String) As Boolean
        Dim strExt As String
        'strFile may contained file path
        Dim fResult As Boolean = True
        strExt = LCase(Mid(strFile, InStrRev(strFile, ".") + 1))
        Select Case strExt
            Case "bmp", "gif", "exif", "icon", "ico", "jpeg", "jpg", "png", "tiff", "tif"
            Case Else
                fResult = False
        End Select
        Return fResult
    End Function

    Public Function IsSupportVectorImageFile(ByVal strFile As String) As Boolean
        Dim strExt As String
        'strFile may contained file path
        Dim fResult As Boolean = True
        strExt = LCase(Mid(strFile, InStrRev(strFile, ".") + 1))
        Select Case strExt
            Case "emf", "wmf", "emz", "wmz"
            Case Else
                fResult = False
        End Select
        Return fResult
    End Function

    Public Function GetEnhancedMetaFileRecordCount(ByVal hEmf As IntPtr) As Integer ' tagENHMETAHEADER
        ' The first call, with size 0 and no buffer, returns the header size in bytes. The second
        ' call fills a buffer of that size.
        Dim HeaderSize As Integer = GetEnhMetaFileHeader(hEmf, 0, Nothing)
        Dim arrHeaderBytes() As Byte
        ReDim arrHeaderBytes(0 To HeaderSize - 1)
        GetEnhMetaFileHeader(hEmf, HeaderSize, arrHeaderBytes)
        ' The array is pinned so that it cannot move while PtrToStructure reads it.
        Dim hPinned As GCHandle = GCHandle.Alloc(arrHeaderBytes, GCHandleType.Pinned)
        Dim ptr As IntPtr = hPinned.AddrOfPinnedObject()
        Dim header As tagENHMETAHEADER = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(ptr,
                                                         GetType(tagENHMETAHEADER)), tagENHMETAHEADER)
        hPinned.Free()
        Return header.nRecords
    End Function

    ''' <summary>
    ''' Reads the header straight from the start of the raw EMF bytes, where the header record comes
    ''' first. The array must be at least as long as the structure.
    ''' </summary>
    Public Function GetEnhancedMetaFileRecordCount(ByVal emfBytes() As Byte) As Integer ' tagENHMETAHEADER
        Dim header As New tagENHMETAHEADER()
        ' Make a pointer to emfBytes, pinned so that the array cannot move while it is read.
        Dim hPinned As GCHandle = GCHandle.Alloc(emfBytes, GCHandleType.Pinned)
        Dim ptr As IntPtr = hPinned.AddrOfPinnedObject()
        ' Extract info from emfBytes into the structure.
        header = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(ptr,
                                                         GetType(tagENHMETAHEADER)), tagENHMETAHEADER)
        hPinned.Free()
        Return header.nRecords
    End Function

    Public Function GetEnhancedMetaFileArray(ByVal hEMF As IntPtr) As Byte()
        ' The first call, without a buffer, returns the total byte count of the metafile. The
        ' second call copies the bits.
        Dim BufferSize As Integer = GetEnhMetaFileBits(hEMF, Nothing, Nothing)
        Dim arrEMFBits() As Byte
        ReDim arrEMFBits(0 To BufferSize - 1)
        GetEnhMetaFileBits(hEMF, BufferSize, arrEMFBits)
        Return arrEMFBits
    End Function

    Public Function GetWindowMetaFileArray(ByVal hWMF As IntPtr) As Byte()
        Dim BufferSize As Integer = GetMetaFileBitsEx(hWMF, Nothing, Nothing)
        Dim arrWMFBits() As Byte
        ReDim arrWMFBits(0 To BufferSize - 1)
        GetMetaFileBitsEx(hWMF, BufferSize, arrWMFBits)
        Return arrWMFBits
    End Function

    Public Function GetEnhMetafileArray(ByVal vImage As Image) As Byte()
        ' The cast requires vImage to be a Metafile. GetHenhmetafile leaves the Metafile it is
        ' called on unusable, so a clone is used and the caller's image stays intact.
        Dim emf As Imaging.Metafile = CType(vImage.Clone(), Imaging.Metafile)
        Dim emfHandle As IntPtr = emf.GetHenhmetafile()
        GetEnhMetafileArray = GetEnhancedMetaFileArray(emfHandle)
        ' The handle is detached from the clone, so it is deleted here.
        DeleteEnhMetaFile(emfHandle)
        emf.Dispose()
        emf = Nothing
    End Function

    Public Function CopyEnhMetaFile(ByVal vImage As Image, _
        Optional ByVal strFile As String = Nothing) As String
        'Save a copy of an enhanced metafile to disk.

        Dim emf As Imaging.Metafile = CType(vImage.Clone(), Imaging.Metafile)
        Dim emfHandle As IntPtr = emf.GetHenhmetafile()
        ' If strFile is Nothing, the copy is made in memory. A zero handle means failure, and the
        ' function then returns vbNullString.
        Dim fileHandle As IntPtr = CopyEnhMetaFile(emfHandle, strFile)
        If System.IntPtr.Zero.Equals(fileHandle) Then
            strFile = vbNullString
        End If
        DeleteEnhMetaFile(fileHandle)
        DeleteEnhMetaFile(emfHandle)
        emf.Dispose()
        emf = Nothing
        CopyEnhMetaFile = strFile

    End Function 'CopyEnhMetaFile

    Public Function SaveEnhMetafile(ByVal vImage As Image, ByVal strFile As String) As String
        'see: MySaveBinaryFile(byte(),...)** 
        SaveEnhMetafile = MySaveBinaryFile(GetEnhMetafileArray(vImage), strFile, 0, FileMode.Create)
    End Function

    Public Function SaveMetafile(ByVal vImage As Image, _
        Optional ByVal strFile As String = Nothing) As String
        'Save a copy of a metafile to disk.

        Dim emf As Imaging.Metafile = CType(vImage.Clone(), Imaging.Metafile)
        Dim emfHandle As IntPtr = emf.GetHenhmetafile()
        ' GetHenhmetafile gives an enhanced metafile handle, so the copy is made by the enhanced
        ' metafile call, and both handles are deleted as enhanced metafiles.
        Dim fileHandle As IntPtr = CopyEnhMetaFile(emfHandle, strFile)
        If System.IntPtr.Zero.Equals(fileHandle) Then
            strFile = vbNullString
        End If
        DeleteEnhMetaFile(fileHandle)
        DeleteEnhMetaFile(emfHandle)
        emf.Dispose()
        emf = Nothing
        SaveMetafile = strFile

    End Function 'SaveMetafile

    Public Function SaveImageFile(ByVal vImage As Image, ByVal strFile As String) As String
        Dim myImgFormat As Imaging.ImageFormat
        Dim strTypeName As String
        Dim strExtName As String
        ' The extension is taken in lower case without the dot. "emz" is treated as EMF so the
        ' metafile branch below can gzip the EMF bytes.
        strExtName = LCase(Replace(IO.Path.GetExtension(strFile), ".", ""))

        If strExtName = "emz" Then
            myImgFormat = System.Drawing.Imaging.ImageFormat.Emf
        Else
            myImgFormat = GetImageFormat(strExtName)
        End If

        strTypeName = TypeName(vImage)
        ' TypeName gives the runtime class name. Only Metafile instances saved as EMF take the
        ' byte path; everything else goes through Image.Save.
        Select Case strTypeName
            Case "Metafile"
                If System.Drawing.Imaging.ImageFormat.Emf.Equals(myImgFormat) Then
                    If strExtName = "emz" Then
                        MySaveBinaryFile(MyGZipCompressBytes(GetEnhMetafileArray(vImage)), strFile, 0, FileMode.Create)
                    Else
                        SaveEnhMetafile(vImage, strFile)
                    End If

                Else
                    vImage.Save(strFile, myImgFormat)
                End If
            Case Else
                vImage.Save(strFile, myImgFormat)
        End Select

        SaveImageFile = strFile

    End Function

    Public Function LoadImageFile(ByVal strFile As String) As Image

        Dim strExt As String
        ' The extension is the text after the last dot, in lower case. A name without a dot yields
        ' the whole name.
        strExt = LCase(Mid(strFile, InStrRev(strFile, ".") + 1))
        Dim arrByteImg As Byte() = MyGetBinaryFile(strFile, 0, 0)
        Dim oImage As Image
        Dim memStream As MemoryStream = New MemoryStream(arrByteImg)
        Select Case strExt
            Case "ico", "icon"
                Dim oIcon As New Icon(memStream)
                oImage = oIcon.ToBitmap()
                oIcon.Dispose()
            Case "wmf", "emf"
                oImage = New Imaging.Metafile(memStream)
            Case "emz", "wmz"
                'MSO Office: *.emz, *.wmz 'These are compressed files'
                'https://support.microsoft.com/zh-tw/help/940006/how-to-save-enhanced-metafile-graphics-in-microsoft-office-excel-2003-2
                'https://technet.microsoft.com/en-us/library/cc179098(v=office.15).aspx
                memStream = New MemoryStream(MyGZipDeCompressBytes(memStream.ToArray()))
                oImage = New Imaging.Metafile(memStream)
            Case Else
                ' A raster image reads from its stream for as long as it lives, so it gets a
                ' stream of its own that is not closed below.
                oImage = Image.FromStream(New MemoryStream(arrByteImg))
        End Select
        memStream.Close()
        memStream.Dispose()
        LoadImageFile = oImage
    End Function

    Public Function BytesToRasterImage(ByVal arrBytes() As Byte) As Image
        Dim ms As New MemoryStream()
        Dim fLen As Integer = UBound(arrBytes) + 1
        ms.Write(arrBytes, 0, fLen)
        ms.Position = 0
        ' An image from Image.FromStream reads from its stream for as long as it lives, so ms is
        ' not closed here.
        Dim returnImage As System.Drawing.Image = Image.FromStream(ms)
        Return returnImage
    End Function

    Public Function GetImageFileFormat(ByVal strFileName As String) As Imaging.ImageFormat
        ' This splits at the last dot, so "x.png" and "a.b\x.png" both give "png".
        Dim strExtName As String = strFileName.Substring(strFileName.LastIndexOf(".") + 1)
        Return GetImageFormat(strExtName)
    End Function

    Public Function GetImageFormatName(ByVal imgFormat As System.Drawing.Imaging.ImageFormat) _
         As String
        ' ImageFormat.ToString gives names such as "Jpeg", which are mapped to the usual file
        ' extensions.
        Dim strExtName As String = LCase(imgFormat.ToString())
        Select Case strExtName
            Case "jpeg"
                strExtName = "jpg"
            Case "icon"
                strExtName = "ico"
            Case "memorybmp"
                strExtName = "dib"
            Case "tiff"
                strExtName = "tif"
        End Select
        Return strExtName
    End Function

    Public Function GetImageFormat(ByVal strExtName As String) As System.Drawing.Imaging.ImageFormat
        Dim imgFormat As Imaging.ImageFormat

        ' An unmatched extension leaves imgFormat as Nothing, which is what callers receive.
        Select Case LCase(strExtName)
            Case "bmp"
                imgFormat = Imaging.ImageFormat.Bmp
            Case "gif"
                imgFormat = Imaging.ImageFormat.Gif
            Case "emf"
                imgFormat = Imaging.ImageFormat.Emf
            Case "exif"
                imgFormat = Imaging.ImageFormat.Exif
            Case "icon", "ico"
                imgFormat = Imaging.ImageFormat.Icon
            Case "jpeg", "jpg"
                imgFormat = Imaging.ImageFormat.Jpeg
            Case "png"
                imgFormat = Imaging.ImageFormat.Png
            Case "tiff", "tif"
                imgFormat = Imaging.ImageFormat.Tiff
            Case "wmf"
                imgFormat = Imaging.ImageFormat.Wmf
        End Select

        GetImageFormat = imgFormat
    End Function

End Module
