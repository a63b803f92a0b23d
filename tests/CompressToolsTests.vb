''' <summary>
''' modCompressTools: values through GZip and Deflate and back, and corrupt input.
''' </summary>
Public Class CompressToolsTests
    <Fact>
    Public Sub ValuesRoundTripThroughGZipAndDeflate()
        ' A GZip stream starts with the byte &H1F, so this checks that GZip framing is written and
        ' not bare Deflate. The string round-trips when read back as VariantType.String.
        Dim arrGZip() As Byte = MyGZipCompress("擷取圖片 OfficePic")
        Assert.Equal(&H1F, arrGZip(0))
        Assert.Equal("擷取圖片 OfficePic", MyGZipDeCompress(arrGZip, VariantType.String))

        ' Big-endian makes the raw bytes 01 02 03 04. Reading them as a big-endian Integer
        ' restores the value, while the little-endian default gives &H4030201.
        Dim arrDeflate() As Byte = MyDeflateCompress(&H1020304, True)
        Assert.Equal(New Byte() {1, 2, 3, 4}, MyDeflateDeCompress(arrDeflate))
        Assert.Equal(&H1020304, MyDeflateDeCompress(arrDeflate, VariantType.Integer, True))
        Assert.Equal(&H4030201, MyDeflateDeCompress(arrDeflate, VariantType.Integer))

        Assert.Equal(2.5, MyGZipDeCompress(MyGZipCompress(2.5, True), VariantType.Double, True))
        Assert.Equal(New Byte() {9, 8, 7}, MyGZipDeCompress(MyGZipCompress(New Byte() {9, 8, 7}, True)))
    End Sub

    <Fact>
    Public Sub CorruptInputThrowsInsteadOfGivingPartialData()
        Dim arrGZip() As Byte = MyGZipCompress("擷取圖片 OfficePic")
        ' Flips a byte past GZip's fixed ten-byte header. Decoding must then fail with an
        ' IOException (InvalidDataException is one) instead of returning whatever was inflated.
        arrGZip(12) = arrGZip(12) Xor &HFF
        Assert.ThrowsAny(Of IOException)(Sub() MyGZipDeCompressBytes(arrGZip))
        ' The first byte &HFF sets BFINAL and the block type 11, which Deflate reserves, so the
        ' stream is invalid from its first block.
        Assert.ThrowsAny(Of IOException)(Sub() MyDeflateDeCompressBytes(New Byte() {&HFF, &HFF, &HFF}))
    End Sub
End Class
