''' <summary>
''' Reads images and raw data from the Windows clipboard, either through the WinForms clipboard data
''' object or by opening the clipboard directly and copying what a handle points to into a byte
''' array. ContainsImage and GetImage check two ordered lists of format names and take the first
''' name that the data object reports. GetImage reads that format as an Image or decodes it from a
''' stream, falling back to GetStream, which wraps GetBytes. GetBytes opens the clipboard, picks a
''' conversion by the format's name and calls its helpers before closing the clipboard again. All
''' members are Shared, and the only shared state is the two name lists.
''' </summary>
Public Class ClipboardEx
#Region " Declarations "
	''' <summary>
	''' The values are bit flags: All equals Bitmap Or MetaFile, and callers test each bit with And.
	''' </summary>
	Public Enum ClipboardImageFormat As Integer
		Bitmap = &H1
		MetaFile = &H2
		All = &H3
	End Enum

	<System.Runtime.InteropServices.DllImport("user32.dll")> _
	Private Shared Function GetClipboardData(ByVal uFormat As Integer) As IntPtr
	End Function
	<System.Runtime.InteropServices.DllImport("user32.dll")> _
	Private Shared Function IsClipboardFormatAvailable(ByVal uFormat As Integer) As Boolean
	End Function
	<System.Runtime.InteropServices.DllImport("user32.dll")> _
	Private Shared Function OpenClipboard(ByVal hWnd As IntPtr) As Boolean
	End Function
	<System.Runtime.InteropServices.DllImport("user32.dll")> _
	Private Shared Function CloseClipboard() As Boolean
	End Function

	<System.Runtime.InteropServices.DllImport("kernel32.dll")> _
	Private Shared Function GlobalSize(ByVal hMemory As IntPtr) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("kernel32.dll")> _
	Private Shared Function GlobalLock(ByVal hMemory As IntPtr) As IntPtr
	End Function
	<System.Runtime.InteropServices.DllImport("kernel32.dll")> _
	Private Shared Function GlobalUnlock(ByVal hMemory As IntPtr) As Boolean
	End Function


	<System.Runtime.InteropServices.DllImport("gdi32.dll")> _
	Private Shared Function GetEnhMetaFileBits(ByVal hEMF As IntPtr, ByVal cbBuffer As Integer, ByVal lpbBuffer() As Byte) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("gdi32.dll")> _
	Private Shared Function GetMetaFileBitsEx(ByVal hMF As IntPtr, ByVal nSize As Integer, ByVal lpvData() As Byte) As Integer
	End Function
	<System.Runtime.InteropServices.DllImport("gdi32.dll")> _
	Private Shared Function GetBitmapBits(ByVal hBmp As IntPtr, ByVal cbBuffer As Integer, ByVal lpvBits() As Byte) As Integer
	End Function
	''' <summary>
	''' Field order must match the native METAFILEPICT layout, because GetBytes fills this structure
	''' straight from the locked memory block.
	''' </summary>
	Private Structure METAFILEPICT
		Public mm As Integer
		Public xExt As Integer
		Public yExt As Integer
		Public hWMF As IntPtr
	End Structure

	''' <summary>
	''' Earlier names win, so an enhanced metafile is preferred over MetaFilePict when both are
	''' present.
	''' </summary>
	Private Shared m_MetaFileFormat As String() = {"EnhancedMetafile", "MetaFilePict"}
	''' <summary>
	''' GetImage reads the names containing "bitmap" as Image objects and decodes every other name
	''' from a stream.
	''' </summary>
	Private Shared m_BitmapFormat As String() = {"Bitmap", "PNG", "GIF", "JPEG", "JPG", "JFIF", "System.Drawing.Bitmap"}
#End Region

#Region " Helper Functions byte[] "
	Private Shared Function GetBitmapArray(ByVal hBitmap As IntPtr) As Byte()
		Dim lpData As Byte()
		Dim nSizeBits As Integer

		' The first call passes no buffer and a size of 0 to obtain the byte count, and the second
		' call fills the array. A count of 0 gives ReDim an upper bound of -1, which yields an
		' empty array.
		nSizeBits = GetBitmapBits(hBitmap, nSizeBits, Nothing)

		ReDim lpData(nSizeBits - 1)

		GetBitmapBits(hBitmap, nSizeBits, lpData)

		Return lpData
	End Function
	Private Shared Function GetEnhancedMetaFileArray(ByVal hEMF As IntPtr) As Byte()
		Dim lpData As Byte()
		Dim nSizeBits As Integer

		nSizeBits = GetEnhMetaFileBits(hEMF, nSizeBits, Nothing)

		ReDim lpData(nSizeBits - 1)

		GetEnhMetaFileBits(hEMF, nSizeBits, lpData)

		Return lpData
	End Function
	Private Shared Function GetWindowMetaFileArray(ByVal hWMF As IntPtr) As Byte()
		Dim lpData As Byte()
		Dim nSizeBits As Integer

		nSizeBits = GetMetaFileBitsEx(hWMF, nSizeBits, Nothing)

		ReDim lpData(nSizeBits - 1)

		GetMetaFileBitsEx(hWMF, nSizeBits, lpData)

		Return lpData
	End Function
	Private Shared Function GetDataBlockArray(ByVal hMemory As IntPtr) As Byte()
		Dim lpDataBlock As Byte()
		Dim hDataBlock As IntPtr

		' The copy must happen between GlobalLock and GlobalUnlock, because the pointer is only
		' valid while the block is locked.
		Dim nSize As Integer = GlobalSize(hMemory)

		hDataBlock = GlobalLock(hMemory)

		ReDim lpDataBlock(nSize - 1)

		System.Runtime.InteropServices.Marshal.Copy(hDataBlock, lpDataBlock, 0, nSize)

		GlobalUnlock(hMemory)

		Return lpDataBlock
	End Function
#End Region

#Region " Public Shared Functions "
	''' <summary>
	''' Determines whether the clipboard contains data in the specified format.
	''' </summary>
	Public Shared Function ContainsImage(Optional ByVal ClipboardFormat As ClipboardImageFormat = ClipboardImageFormat.All) As Boolean
		Dim mResult As Boolean = False

		' Results from the two lists are combined with Or, so one matching list is enough to
		' return True.
		If (ClipboardFormat And ClipboardImageFormat.Bitmap)
			mResult = mResult Or IsFormatExist(m_BitmapFormat)
		End If

		If (ClipboardFormat And ClipboardImageFormat.MetaFile)
			mResult = mResult Or IsFormatExist(m_MetaFileFormat)
		End If

		Return mResult
	End Function
	Public Shared Function GetHandle(ByVal ClipboardFormat As String) As IntPtr
		Dim hClipMemory As IntPtr
		' GetFormat returns the numeric clipboard Id for the name and registers the name if it is
		' not yet known.
		Dim oClipFormat As System.Windows.Forms.DataFormats.Format = DataFormats.GetFormat(ClipboardFormat)

		OpenClipboard(IntPtr.Zero)

		hClipMemory = GetClipboardData(oClipFormat.Id)

		CloseClipboard()

		Return hClipMemory
	End Function
	Public Shared Function GetBytes(ByVal ClipboardFormat As String) As Byte()
		Dim hClipMemory As IntPtr
		Dim lpClipMemory As IntPtr
		Dim oClipFormat As System.Windows.Forms.DataFormats.Format = DataFormats.GetFormat(ClipboardFormat)
		Dim mMetaFilePict As METAFILEPICT
		Dim mBitmap As System.Drawing.Bitmap
		Dim mMemoryStream As System.IO.MemoryStream

		OpenClipboard(IntPtr.Zero)

		' If the format is absent or the handle is zero, the return variable is never assigned, so
		' GetBytes returns Nothing.
		If (IsClipboardFormatAvailable(oClipFormat.Id))
			hClipMemory = GetClipboardData(oClipFormat.Id)

			If Not (IntPtr.Zero.Equals(hClipMemory))
				Select Case oClipFormat.Name
					Case "EnhancedMetafile"
						GetBytes = GetEnhancedMetaFileArray(hClipMemory)
					Case "MetaFilePict"
						' For MetaFilePict the handle refers to a global block that holds the
						' structure. The structure is copied out while the block is locked, and
						' only its hWMF field is used after the unlock.
						lpClipMemory = GlobalLock(hClipMemory)

						mMetaFilePict = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(lpClipMemory, GetType(METAFILEPICT)), METAFILEPICT)

						GlobalUnlock(hClipMemory)

						GetBytes = GetWindowMetaFileArray(mMetaFilePict.hWMF)
					Case "Bitmap"
						' The HBITMAP is turned into a managed Bitmap and re-encoded as BMP file
						' bytes, not as the raw pixel bits.
						mBitmap = Bitmap.FromHbitmap(hClipMemory)

						mMemoryStream = New System.IO.MemoryStream()

						mBitmap.Save(mMemoryStream, System.Drawing.Imaging.ImageFormat.Bmp)

						GetBytes = mMemoryStream.ToArray()

						mMemoryStream.Close()

						mBitmap.Dispose()
					Case Else
						' Any other format is treated as a global memory block and copied in full,
						' GlobalSize bytes.
						GetBytes = GetDataBlockArray(hClipMemory)
				End Select
			End If
		End If

		CloseClipboard()
	End Function

	Public Shared Function GetStream(ByVal ClipboardFormat As String) As System.IO.MemoryStream
		GetStream = New System.IO.MemoryStream(GetBytes(ClipboardFormat))
	End Function
	Public Shared Function GetImage(Optional ByVal ClipboardFormat As ClipboardImageFormat = ClipboardImageFormat.All) As System.Drawing.Image
		Dim mData As System.Windows.Forms.IDataObject = System.Windows.Forms.Clipboard.GetDataObject()
		Dim mStream As System.IO.MemoryStream
		Dim mFormat As String = ""

		' The bitmap names are searched first, and the metafile names only when no bitmap name
		' matched.
		If (ClipboardFormat And ClipboardImageFormat.Bitmap)
			mFormat = GetExistFormatName(m_BitmapFormat)
		End If

		If (ClipboardFormat And ClipboardImageFormat.MetaFile) AndAlso String.IsNullOrEmpty(mFormat)
			mFormat = GetExistFormatName(m_MetaFileFormat)
		End If

		' With no listed format present there is no image. "Bitmap" and "System.Drawing.Bitmap" are
		' read as Image objects. Every other name is read as a stream and decoded; a metafile that
		' the data object does not hand on as a stream is read through GetStream.
		If String.IsNullOrEmpty(mFormat) Then
			Return Nothing
		ElseIf InStr(LCase(mFormat), "bitmap") Then
			' The second argument of GetData allows auto-conversion, so "Bitmap" can be served
			' from another stored image format.
			Return CType(mData.GetData(mFormat, True), System.Drawing.Image)
		Else
			mStream = TryCast(mData.GetData(mFormat, True), System.IO.MemoryStream)
			If mStream Is Nothing Then mStream = GetStream(mFormat)

			Return System.Drawing.Image.FromStream(mStream)
		End If
	End Function
	''' <summary>
	''' Retrieves a list of all formats that data stored in the Clipboard object is stored in.
	''' </summary>
	Public Shared Function GetFormats() As String()
		Return System.Windows.Forms.Clipboard.GetDataObject().GetFormats(True)
	End Function
#End Region

#Region " Private Shared Functions "

	Private Shared Function IsFormatExist(ByVal arrFormat As String()) As Boolean
		Dim mContained As Boolean = False
		' A result of -1 from GetExistFormatIndex means that none of the names are present.
		If GetExistFormatIndex(arrFormat) >= 0 Then
			mContained = True
		End If
		Return mContained
	End Function
	Private Shared Function GetExistFormatName(ByVal arrFormat As String()) As String
		Dim mIndex As Integer
		Dim mContainedFormat As String

		' When no name matches, mContainedFormat stays unassigned and Nothing is returned, which
		' String.IsNullOrEmpty in GetImage treats as empty.
		mIndex = GetExistFormatIndex(arrFormat)
		If mIndex >= 0 Then
			mContainedFormat = arrFormat(mIndex)
		End If

		Return mContainedFormat
	End Function
	Private Shared Function GetExistFormatIndex(ByVal arrFormat As String()) As Integer
		' The clipboard's format list includes convertible formats, and Array.IndexOf matches
		' names exactly, case-sensitively.
		Dim arrFormats As String() = GetFormats()
		Dim mFound As Integer
		Dim mIndex As Integer = -1

		' The result is an index into the given list, not into the clipboard's list. For example,
		' if the clipboard reports {"PNG", "Bitmap"}, searching m_BitmapFormat returns 0, because
		' "Bitmap" comes first in that list.
		For mFormat As Integer = 0 To UBound(arrFormat)
			mFound = Array.IndexOf(arrFormats, arrFormat(mFormat))
			If mFound >= 0 Then
				mIndex = mFormat

				Exit For
			End If
		Next mFormat

		Return mIndex
	End Function
#End Region

End Class
