''' <summary>
''' modImageTool: image formats by file name.
''' </summary>
Public Class ImageToolTests
    <Fact>
    Public Sub FormatComesFromTheLastDot()
        Assert.Equal(Imaging.ImageFormat.Png, modImageTool.GetImageFileFormat("a.b\x.png"))
    End Sub
End Class
