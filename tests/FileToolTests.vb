''' <summary>
''' modFileTool's text and CSV readers and writers with their code pages.
''' </summary>
Public Class FileToolTests
    <Fact>
    Public Sub TextFilesKeepTheirTextInEveryCodePage()
        Dim strFile As String = Path.Combine(NewFolder(), "a.txt")
        ' SCP_Auto can recover text only from a byte order mark that DetectCodePageByHeader
        ' recognises. Each of these four code pages must therefore be written with its mark.
        For Each nCodePage In {enuStandardCodePages.SCP_CP_UTF8, enuStandardCodePages.SCP_CP_Default_Windows, enuStandardCodePages.SCP_CP_Big_Endian_Unicode, enuStandardCodePages.SCP_CP_UTF7}
            MySaveFullTextFile("圖片 1,2", strFile, nCodePage)
            Assert.Equal("圖片 1,2", MyGetFullTextFile(strFile, enuStandardCodePages.SCP_Auto))
        Next
        ' The default code page writes Big5 with no mark: 圖片 becomes B9 CF A4 F9. SCP_Auto finds
        ' no mark and falls back to SCP_big5.
        MySaveFullTextFile("圖片", strFile)
        Assert.Equal(New Byte() {&HB9, &HCF, &HA4, &HF9}, File.ReadAllBytes(strFile))
        Assert.Equal("圖片", MyGetFullTextFile(strFile, enuStandardCodePages.SCP_Auto))
        MyAppendTextToFile("!", strFile)
        Assert.Equal("圖片!", MyGetFullTextFile(strFile))

        ' An empty file must read as an empty string instead of throwing.
        File.WriteAllBytes(strFile, {})
        Assert.Equal("", MyGetFullTextFile(strFile, enuStandardCodePages.SCP_Auto))
    End Sub

    <Fact>
    Public Sub CsvAndDelimitedLinesSplitIntoFields()
        ' Strings are quoted even when numeric, such as "7", while numbers stay bare. Rows are
        ' joined with vbNewLine.
        Dim strCsv As String = MyWriteCSVString(New Object() {New Object() {"a,b", 5, "7"}, New Object() {"c"}})
        Assert.Equal("""a,b"",5,""7""" & vbNewLine & """c""", strCsv)
        ' With bChangeVariant the bare 5 becomes the Double 5.0, but the quoted "7" stays a string
        ' because FieldValue skips quoted fields.
        Dim arrRows = MyReadCSVString(strCsv & vbNewLine, True)
        Assert.Equal(New Object() {"a,b", 5.0, "7"}, arrRows(0))
        Assert.Equal(New Object() {"c"}, arrRows(1))

        ' Here the double space counts as one delimiter. In the default call below it splits off
        ' an empty field, as InstrString's bContinue switch decides.
        Assert.Equal(New Object() {1.0, 2.0, "x"}, MyReadGeneralArrayLines("1  2 x", " ", True, bChangeVariant:=True)(0))
        Assert.Equal(New Object() {"1", "", "2", "x"}, MyReadGeneralArrayLines("1  2 x")(0))
    End Sub

    <Fact>
    Public Sub DirOfAFolderListsItsSubfoldersToo()
        Dim strPath As String = NewFolder()
        Directory.CreateDirectory(Path.Combine(strPath, "sub"))
        File.WriteAllText(Path.Combine(strPath, "a"), "")
        File.WriteAllText(Path.Combine(strPath, "sub", "b"), "")
        ' Names are relative to the searched folder, joined with a backslash, and include the
        ' subfolder itself. They are sorted because the order MyDir returns them in is not
        ' asserted.
        Dim arrNames() As String = CType(MyDir(strPath, bSearchSub:=True), Object()).Cast(Of String).OrderBy(Function(f) f).ToArray()
        Assert.Equal({"a", "sub", "sub\b"}, arrNames)
    End Sub
End Class
