' Compresses and decompresses bytes with the GZip and Deflate streams from System.IO.Compression,
' offering a byte-array form and an object form for each direction. The object forms first turn
' the value into bytes with ObjectToByte. The decompress object forms hand the inflated bytes to
' ByteToVariant to build a value of the requested VariantType. Compression writes into a
' MemoryStream and reads it back after the compressor is closed, while decompression drains the
' stream through ReadAllBytesFromStream.
Imports System.IO
Imports System.IO.Compression

Public Module modCompressTools
    '----------------------------------------------------------------------------------
    '進行 gzip 壓縮
    '透過氣體物件，取可用資料「型態」進行處理
    '----------------------------------------------------------------------------------
    Public Function MyGZipCompress(objValue As Object, Optional bBigEndian As Boolean = False) As Byte()
        ' bBigEndian only affects how the value is turned into bytes before compression.
        Return MyGZipCompressBytes(ObjectToByte(objValue, bBigEndian))
    End Function
    Public Function MyGZipCompressBytes(arrBytes() As Byte) As Byte()
        Dim ms As MemoryStream
        ms = New MemoryStream
        '----------------------------------------
        With New GZipStream(ms, CompressionMode.Compress, True)
            ' leaveOpen True keeps ms usable after Close. Close must come before ms.ToArray,
            ' because it writes out the remaining compressed data and the gzip trailer.
            .Write(arrBytes, 0, arrBytes.Length)
            .Close()
        End With
        '----------------------------------------
        Return ms.ToArray
    End Function
    '----------------------------------------------------------------------------------
    '進行 gzip 解壓縮
    '回傳一個未定型別的資料
    '----------------------------------------------------------------------------------
    Public Function MyGZipDeCompress(objValue As Object, Optional nVarType As VariantType = VariantType.Byte + vbArray, Optional bBigEndian As Boolean = False) As Object
        ' The compressed input is always converted with False. bBigEndian and nVarType apply only
        ' to the decompressed result, which is a Byte array by default.
        Return ByteToVariant(MyGZipDeCompressBytes(ObjectToByte(objValue, False)), nVarType, bBigEndian)
    End Function
    Public Function MyGZipDeCompressBytes(arrBytes() As Byte) As Byte()
        Dim ms As MemoryStream
        Dim gz As GZipStream
        ms = New MemoryStream(arrBytes)
        ' Without leaveOpen, closing gz below also closes ms.
        gz = New GZipStream(ms, CompressionMode.Decompress)
        Dim arrResult() As Byte = ReadAllBytesFromStream(gz)
        gz.Close()
        Return arrResult
    End Function
    '----------------------------------------------------------------------------------
    '進行 Deflate 壓縮
    '執行後，會接近多一個自訂陣列的大小(因只有採用一種壓縮除存頭，但是在這預設有使用另一種壓縮碼頭)
    '----------------------------------------------------------------------------------
    Public Function MyDeflateCompress(objValue As Object, Optional bBigEndian As Boolean = False) As Byte()
        Return MyDeflateCompressBytes(ObjectToByte(objValue, bBigEndian))
    End Function
    Public Function MyDeflateCompressBytes(arrBytes() As Byte) As Byte()
        Dim ms As MemoryStream
        ms = New MemoryStream
        '----------------------------------------
        With New DeflateStream(ms, CompressionMode.Compress, True)
            ' Same order as the gzip path: Close flushes the final block before ToArray. The
            ' output is raw deflate with no gzip header or trailer, so it is only readable by the
            ' Deflate decompress functions.
            .Write(arrBytes, 0, arrBytes.Length)
            .Close()
        End With
        '----------------------------------------
        Return ms.ToArray
    End Function
    '----------------------------------------------------------------------------------
    '進行 Deflate 解壓縮
    '回傳一個未定型別的資料
    '----------------------------------------------------------------------------------
    Public Function MyDeflateDeCompress(objValue As Object, Optional nVarType As VariantType = VariantType.Byte + vbArray, Optional bBigEndian As Boolean = False) As Object
        ' As with gzip, the input is converted with False, and the caller's options shape only the
        ' result.
        Return ByteToVariant(MyDeflateDeCompressBytes(ObjectToByte(objValue, False)), nVarType, bBigEndian)
    End Function
    Public Function MyDeflateDeCompressBytes(arrBytes() As Byte) As Byte()
        Dim ms As MemoryStream
        Dim gz As DeflateStream
        ms = New MemoryStream(arrBytes)
        gz = New DeflateStream(ms, CompressionMode.Decompress)
        Dim arrResult() As Byte = ReadAllBytesFromStream(gz)
        gz.Close()
        Return arrResult
    End Function
    '----------------------------------------------------------------------------------
    '讀取 檔案資料流內的所有資料
    '----------------------------------------------------------------------------------
    Private Function ReadAllBytesFromStream(srcStream As Stream, Optional nBuffer As Integer = 32768) As Byte()
        ' arrBuff holds up to nBuffer bytes per read, 32768 by default.
        Dim arrBuff(nBuffer - 1) As Byte
        Dim nRead As Integer
        ' An upper bound of -1 makes an empty array, so Length starts at 0 and an empty stream
        ' returns a zero-length array rather than Nothing.
        Dim arrBytes(-1) As Byte
        '執行迴圈
        Do
            ' A read that throws, as on corrupt data, reaches the caller, so a failed decompression
            ' is never taken for a whole result.
            nRead = srcStream.Read(arrBuff, 0, nBuffer)
            ' Read returns 0 only at the end of the stream, which ends the loop.
            If nRead <= 0 Then Exit Do
            '----------------------------------------------
            '原始陣列目前已有資料數
            '目前讀取得數目
            '新增空白資料數目
            '需要異動的陣列總數
            ReDim Preserve arrBytes(arrBytes.Length - 1 + If(nRead > 0, nRead, 0))
            ' The array was just grown by nRead, so the new bytes fill its last nRead slots. After
            ' reads of 32768 and 100 bytes, it is 32868 long and the second copy starts at offset
            ' 32768.
            Array.Copy(arrBuff, 0, arrBytes, arrBytes.Length - nRead, nRead)
        Loop
        Return arrBytes
    End Function
    '----------------------------------------------------------------------------------
End Module
