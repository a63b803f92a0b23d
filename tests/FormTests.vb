Imports System.Windows.Forms
Imports System.Text

''' <summary>
''' The main window's jobs, run as a user runs them, with the Word and Excel stand-ins.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub StartShowsDefaultsAndResizeStretchesTheBoxes()
        Using frm As New frmWordPic()
            ' Show creates the window and raises Load, so the defaults checked next must already
            ' be set by then.
            frm.Show()
            Assert.Equal("擷取 Word/Excel 檔內圖片工具", frm.Text)
            Assert.NotNull(frm.Icon)
            Assert.NotNull(frm.wdPicBox.Image)
            Assert.Equal("png", frm.cboFileType.Text)
            Assert.True(frm.chkAutoExportEMF.Checked)

            ' Setting ClientSize raises Resize. The boxes must then end 2 pixels short of the
            ' right edge, and the picture box 2 pixels above the status bar.
            frm.ClientSize = New Size(1000, 600)
            Assert.Equal(1000 - 2, frm.txtWordFile.Right)
            Assert.Equal(1000 - 2, frm.txtPicDir.Right)
            Assert.Equal(1000 - 2, frm.wdPicBox.Right)
            Assert.Equal(frm.stbHelpBar.Top - 2, frm.wdPicBox.Bottom)
        End Using
    End Sub

    <Fact>
    Public Sub VectorTypeTurnsTheEmfPreferenceOff()
        Using frm As New frmWordPic()
            frm.Show()
            For Each strType As String In {"emf", "emz", "wmf", "wmz"}
                ' Resetting to png and checking the box before each type means it is the vector
                ' choice that turns the preference off, not state left over from the previous
                ' pass.
                frm.cboFileType.SelectedItem = "png"
                frm.chkAutoExportEMF.Checked = True
                frm.cboFileType.SelectedItem = strType
                Assert.False(frm.chkAutoExportEMF.Checked, strType)
                Assert.False(frm.chkAutoExportEMF.Enabled, strType)
            Next
            ' A raster type only has to enable the box again; whether it is checked is not
            ' asserted.
            frm.cboFileType.SelectedItem = "jpg"
            Assert.True(frm.chkAutoExportEMF.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' Answers the next modal dialog from inside its message loop as a user does: types strText
    ''' into its upper plain combo box (a file dialog's name box), or else picks the first folder of
    ''' its tree, and presses its accept button, or with bCancel its cancel button.
    ''' </summary>
    Private Sub AnswerDialog(ByVal strText As String, Optional ByVal bCancel As Boolean = False)
        ' Must be armed before the click that opens the dialog, because ShowDialog blocks. The
        ' Windows Forms timer ticks on the UI thread inside the dialog's own message loop and
        ' polls every 300 ms until a modal form appears.
        Dim tmr As New Timer() With {.Interval = 300}
        AddHandler tmr.Tick, Sub()
                                 ' OpenForms lists forms in the order they opened. The last modal
                                 ' one is the dialog, since frmWordPic is shown modelessly.
                                 Dim dlg As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal)
                                 If dlg Is Nothing Then Return
                                 ' Stopped at once so that each call answers exactly one dialog.
                                 tmr.Stop()
                                 If bCancel Then
                                     CType(dlg.CancelButton, Button).PerformClick()
                                     Return
                                 End If
                                 If strText IsNot Nothing Then
                                     ' The exact-type test leaves out controls derived from
                                     ' ComboBox, and ordering by Top picks the upper plain one.
                                     ' First throws if the dialog has none.
                                     FindControls(Of ComboBox)(dlg).Where(Function(c) c.GetType() Is GetType(ComboBox)).OrderBy(Function(c) c.Top).First().Text = strText
                                 Else
                                     Dim tree As TreeView = FindControls(Of TreeView)(dlg).First()
                                     tree.SelectedNode = tree.Nodes(0)
                                 End If
                                 ' AcceptButton and CancelButton must be Buttons, or the cast
                                 ' fails.
                                 CType(dlg.AcceptButton, Button).PerformClick()
                             End Sub
        tmr.Start()
    End Sub

    Private Function FindControls(Of T As Control)(ByVal parent As Control) As IEnumerable(Of T)
        ' Depth-first in Controls order. A control that matches is returned, but its own children
        ' are not searched.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) If(TypeOf c Is T, {CType(c, T)}, FindControls(Of T)(c)))
    End Function

    <Fact>
    Public Sub DialogsFillTheFileAndFolderBoxes()
        ' The flag True marks an inline picture, as the saving order in the Word run below shows.
        Dim strFile As String = Docx((Png(5, 5), True))
        Using frm As New frmWordPic()
            frm.Show()
            ' Cancelling must leave both boxes empty.
            AnswerDialog(Nothing, bCancel:=True)
            frm.btnWordFile.PerformClick()
            Assert.Equal("", frm.txtWordFile.Text)
            Assert.Equal("", frm.txtPicDir.Text)

            AnswerDialog(strFile)
            frm.btnWordFile.PerformClick()
            Assert.Equal(strFile, frm.txtWordFile.Text)
            ' Choosing a file also fills the folder box with that file's folder.
            Assert.Equal(Path.GetDirectoryName(strFile), frm.txtPicDir.Text)

            AnswerDialog(Nothing)
            frm.btnPicDir.PerformClick()
            ' Picking the tree's first folder must replace the folder box with some rooted path
            ' other than the file's folder.
            Assert.NotEqual(Path.GetDirectoryName(strFile), frm.txtPicDir.Text)
            Assert.True(Path.IsPathRooted(frm.txtPicDir.Text), frm.txtPicDir.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WordRunSavesInlineThenFloatingPicturesInOrder()
        Dim lstStatus As New List(Of String)
        ' The floating 50 x 25 picture comes first in the document but is saved last: inline
        ' shapes are numbered before floating ones, as wdpic plus five digits.
        Dim strFile As String = Docx((Png(50, 25), False), (Png(30, 20), True), (Png(40, 10), True))
        Using frm As frmWordPic = Convert(strFile, "png", lstStatus:=lstStatus)
            Assert.Equal({"wdpic00001.png", "wdpic00002.png", "wdpic00003.png"}, FileNames(frm.txtPicDir.Text))
            Dim arrSizes = FileNames(frm.txtPicDir.Text).Select(Function(f) Image.FromFile(Path.Combine(frm.txtPicDir.Text, f)).Size)
            Assert.Equal({New Size(30, 20), New Size(40, 10), New Size(50, 25)}, arrSizes)
            ' Each save reports its position over the total of three pictures.
            Assert.Contains("[3/3] 儲存 " & Path.Combine(frm.txtPicDir.Text, "wdpic00003.png"), lstStatus)
            Assert.Equal("完成轉換輸出", lstStatus.Last())
        End Using
    End Sub

    <Fact>
    Public Sub EmfPreferenceSavesMetafilesOfMoreThan20RecordsAsEmf()
        ' Judging by the test's name, Emf(n) builds a metafile of n records. Only the 21-record
        ' one passes the more-than-20 rule and is kept as .emf, while the 20-record one and the
        ' PNG follow the chosen type.
        Dim strFile As String = Docx((Emf(21), True), (Emf(20), True), (Png(8, 8), True))
        Using frm As frmWordPic = Convert(strFile, "jpg")
            Assert.Equal({"wdpic00001.emf", "wdpic00002.jpg", "wdpic00003.jpg"}, FileNames(frm.txtPicDir.Text))
            ' The saved EMF equals the embedded bytes, because a picture that is already an EMF
            ' goes on the clipboard unchanged.
            Assert.Equal(Emf(21), File.ReadAllBytes(Path.Combine(frm.txtPicDir.Text, "wdpic00001.emf")))
        End Using
        Using frm As frmWordPic = Convert(strFile, "jpg", bEmfFirst:=False)
            Assert.Equal({"wdpic00001.jpg", "wdpic00002.jpg", "wdpic00003.jpg"}, FileNames(frm.txtPicDir.Text))
        End Using
    End Sub

    <Fact>
    Public Sub VectorTypesSaveTheClipboardMetafiles()
        ' Both pictures yield .emz files: the WMF is wrapped in an EMF built around its bitmap, so
        ' every copied picture offers an enhanced metafile.
        Dim strFile As String = Docx((Emf(25), True), (Wmf(), True))
        Using frm As frmWordPic = Convert(strFile, "emz")
            Dim arrEmz() As Byte = File.ReadAllBytes(Path.Combine(frm.txtPicDir.Text, "wdpic00001.emz"))
            Assert.Equal(Emf(25), MyGZipDeCompressBytes(arrEmz))
            Assert.Equal(2, FileNames(frm.txtPicDir.Text).Length)
        End Using
        ' Only the WMF picture offers a Windows metafile; the EMF one fails and its number stays spent.
        Dim lstStatus As New List(Of String)
        ' Only a WMF picture puts MetafilePict on the clipboard. The EMF picture is reported as
        ' unrecognised and its number 1 stays spent.
        Using frm As frmWordPic = Convert(strFile, "wmf", lstStatus:=lstStatus)
            Assert.Equal({"wdpic00002.wmf"}, FileNames(frm.txtPicDir.Text))
            ' Wmf() starts with the 22-byte placeable header, which CopyPicture drops before
            ' handing over the metafile.
            Assert.Equal(Wmf().Skip(22), File.ReadAllBytes(Path.Combine(frm.txtPicDir.Text, "wdpic00002.wmf")))
            Assert.Contains("在 InlineShapes.Item(1) 傳回物件無法辨識。", lstStatus)
            Assert.Equal("完成轉換輸出", lstStatus.Last())
        End Using
    End Sub

    <Fact>
    Public Sub HarmlessMistakesSaveNothingOrGoOn()
        Dim strFile As String = Docx((Encoding.ASCII.GetBytes("not a picture"), True), (Png(6, 6), True))
        ' With an empty folder box nothing runs, and the status bar keeps its initial text.
        Using frm As frmWordPic = Convert(strFile, "png", strPicDir:="")
            Assert.Equal("狀態", frm.stbHelpBar.Text)
        End Using
        Dim strOther As String = Path.ChangeExtension(strFile, "txt")
        File.Copy(strFile, strOther)
        ' A file with neither Word nor Excel extension saves nothing.
        Using frm As frmWordPic = Convert(strOther, "png")
            Assert.Empty(FileNames(frm.txtPicDir.Text))
            Assert.Equal("狀態", frm.stbHelpBar.Text)
        End Using
        Dim lstStatus As New List(Of String)
        ' The bad first picture fails when it is copied, and unlike the failed metafile in the wmf
        ' run it does not use up a number: the good picture is saved as 00001.
        Using frm As frmWordPic = Convert(strFile, "png", lstStatus:=lstStatus)
            Assert.Contains("在 InlineShapes.Item(1) 傳回物件無法辨識。", lstStatus)
            Assert.Equal({"wdpic00001.png"}, FileNames(frm.txtPicDir.Text))
        End Using
    End Sub

    <Fact>
    Public Sub ExcelRunNumbersPicturesThenChartsAcrossSheets()
        Dim lstStatus As New List(Of String)
        Dim strFile As String = Xlsx(("銷售", {Png(30, 20), Png(40, 10)}, True), ("Sheet2", {Png(50, 25)}, False))
        Using frm As frmWordPic = Convert(strFile, "png", lstStatus:=lstStatus)
            ' Names are the sheet name plus a number that keeps counting across sheets. The
            ' pictures come first and then the chart, so 銷售 uses 1 to 3 and Sheet2 gets 4.
            Dim arrFiles() As String = {"Sheet200004.png", "銷售00001.png", "銷售00002.png", "銷售00003.png"}
            Assert.Equal(arrFiles, FileNames(frm.txtPicDir.Text))
            Dim arrSizes = arrFiles.Select(Function(f) Image.FromFile(Path.Combine(frm.txtPicDir.Text, f)).Size)
            ' The last file is the chart, copied as a blank picture of its frame's size.
            Assert.Equal({New Size(50, 25), New Size(30, 20), New Size(40, 10), New Size(320, 40)}, arrSizes)
            Assert.Equal("完成轉換輸出", lstStatus.Last())
        End Using
    End Sub

    <Fact>
    Public Sub DamagedFileStillQuitsWordAndExcel()
        For Each strApp As String In {"Word", "Excel"}
            Dim lstStatus As New List(Of String)
            Dim strFile As String = Path.Combine(NewFolder(), If(strApp = "Word", "bad.docx", "bad.xlsx"))
            File.WriteAllText(strFile, "not a zip")
            ' Text that is not a zip makes opening the package throw InvalidDataException, which
            ' escapes Convert. The last status must still be the release of the application
            ' object, so that release runs on the failure path too.
            Assert.ThrowsAny(Of InvalidDataException)(Sub() Convert(strFile, "png", lstStatus:=lstStatus))
            Assert.Equal("正在釋放 " & strApp & ".Application 物件", lstStatus.Last())
        Next
        ' Convert threw before it could hand back its forms, so they are disposed here.
        Application.OpenForms.OfType(Of frmWordPic).ToList().ForEach(Sub(frm) frm.Dispose())
    End Sub

    ''' <summary>
    ''' Copies a picture as Word does, through the stand-in that CreateObject finds.
    ''' </summary>
    Private Sub CopyWithWord(ByVal arrPicture() As Byte)
        ' CreateObject finds the class by its ProgId. Selecting the picture and copying it puts
        ' the same clipboard formats there as a real conversion run.
        Dim wdApp As Object = CreateObject("Word.Application")
        Dim doc As Object = wdApp.Documents.Open(Docx((arrPicture, True)))
        doc.InlineShapes.Item(1).Select()
        wdApp.Selection.Copy()
    End Sub

    <Fact>
    Public Sub ClipboardTestButtonShowsOnlyLargeMetafiles()
        Using frm As New frmWordPic()
            frm.Show()
            ' PerformClick does nothing on a button that cannot be selected, and a hidden button
            ' cannot be.
            frm.btnClipboardTest.Visible = True
            Dim imgPlaceholder As Image = frm.wdPicBox.Image
            CopyWithWord(Emf(20))
            frm.btnClipboardTest.PerformClick()
            ' A 20-record EMF leaves the placeholder in place as the very same Image object.
            Assert.Same(imgPlaceholder, frm.wdPicBox.Image)
            CopyWithWord(Emf(21))
            frm.btnClipboardTest.PerformClick()
            Assert.IsType(Of Imaging.Metafile)(frm.wdPicBox.Image)
        End Using
    End Sub

    <Fact>
    Public Sub ClipboardExReadsBitmapAndMetafileFormats()
        ' A WMF copy offers a bitmap (PNG) as well as both metafile formats.
        CopyWithWord(Wmf())
        Assert.True(ClipboardEx.ContainsImage(ClipboardEx.ClipboardImageFormat.Bitmap))
        Assert.True(ClipboardEx.ContainsImage(ClipboardEx.ClipboardImageFormat.MetaFile))
        Assert.Contains("PNG", ClipboardEx.GetFormats())
        Assert.Equal(New Size(100, 100), ClipboardEx.GetImage(ClipboardEx.ClipboardImageFormat.Bitmap).Size)
        ' The native MetafilePict holds the WMF without its 22-byte placeable header.
        Assert.Equal(Wmf().Skip(22), ClipboardEx.GetBytes(DataFormats.MetafilePict))
        ' For a WMF picture the EMF is the one built around its bitmap, which has three records:
        ' header, StretchDIBits and EOF.
        Assert.Equal(3, modImageTool.GetEnhancedMetaFileRecordCount(ClipboardEx.GetStream(DataFormats.EnhancedMetafile).ToArray()))
        Assert.NotEqual(IntPtr.Zero, ClipboardEx.GetHandle(DataFormats.EnhancedMetafile))

        ' SetText replaces everything on the clipboard, so no image format is left and GetImage
        ' must return Nothing.
        Clipboard.SetText("not a picture")
        Assert.Null(ClipboardEx.GetImage())
    End Sub
End Class
