' Extracts pictures from a Word or Excel file by driving the application through late-bound
' automation, copying each matching shape to the clipboard and writing what the clipboard holds to
' a numbered file in the chosen folder. The convert button picks the Word or Excel routine from
' the file extension. Both routines pass every copied item to ClipboardImageSave, which chooses a
' metafile or a raster save, writes the file and shows the picture in the picture box. Each copy
' has to be saved before the next copy, because the clipboard keeps only the latest item. Every
' progress step goes to the status bar through the Status property.
Imports System.IO

Public Class frmWordPic
    Private m_Status As String


    ''' <summary>
    ''' Saves the clipboard picture as strPictureName plus an extension and returns the full file
    ''' name, or "" when the clipboard holds nothing usable. When bEmfFirst is set and the enhanced
    ''' metafile is used, the requested type is overridden to emf.
    ''' </summary>
    Private Function ClipboardImageSave(ByVal strPictureName As String, ByVal strFileType As String, ByVal bEmfFirst As Boolean) As String
        Dim ibMode As Integer = 0
        Dim btImage As Byte()
        Dim bmpImage As Image
        Dim imgFmt As System.Drawing.Imaging.ImageFormat
        Dim cbform As DataFormats.Format

        ' ibMode records what the clipboard holds: 0 means nothing usable, Bitmap the bitmap path,
        ' MetaFile a forced EMF save. It is later read as a ClipboardEx.ClipboardImageFormat.
        If bEmfFirst AndAlso ClipboardEx.ContainsImage(ClipboardEx.ClipboardImageFormat.MetaFile) Then
            btImage = ClipboardEx.GetBytes(DataFormats.EnhancedMetafile)
            ' The metafile is kept only when it has more than 20 records. Otherwise the bitmap
            ' branch is taken with the caller's file type.
            If modImageTool.GetEnhancedMetaFileRecordCount(btImage) > 20 Then
                ibMode = ClipboardEx.ClipboardImageFormat.MetaFile
                strFileType = "emf"
            Else
                ibMode = ClipboardEx.ClipboardImageFormat.Bitmap
            End If
        ElseIf ClipboardEx.ContainsImage(ClipboardEx.ClipboardImageFormat.Bitmap) Then
            ibMode = ClipboardEx.ClipboardImageFormat.Bitmap
        End If

        If ibMode > 0 Then
            ' When ibMode is MetaFile, strFileType is already "emf", so Case Else only ever runs
            ' with Bitmap.
            Select Case strFileType
                Case "emf", "emz", "wmf", "wmz"
                    If "emf" = strFileType OrElse "emz" = strFileType Then
                        cbform = DataFormats.GetFormat("EnhancedMetafile")
                    ElseIf "wmf" = strFileType OrElse "wmz" = strFileType Then
                        cbform = DataFormats.GetFormat("MetaFilePict")
                    End If
                    ' Metafile types keep the clipboard's own bytes, so the vector data is written
                    ' unchanged. The decoded Image is used only for the preview.
                    btImage = ClipboardEx.GetBytes(cbform.Name)
                    bmpImage = Image.FromStream(New MemoryStream(btImage))
                    If "emz" = strFileType OrElse "wmz" = strFileType Then
                        ' For emz or wmz the same metafile bytes are gzip-compressed before
                        ' writing. For example, "emz" reads EnhancedMetafile bytes, compresses
                        ' them and saves name.emz.
                        btImage = MyGZipCompressBytes(btImage)
                    End If
                    strPictureName += "." + strFileType
                    MySaveBinaryFile(btImage, strPictureName, 0L, FileMode.Create)
                Case Else
                    ' Raster types are re-encoded by Image.Save in the format mapped from the
                    ' extension. For example, "png" gives name.png.
                    imgFmt = modImageTool.GetImageFormat(strFileType)
                    strPictureName += "." + strFileType
                    bmpImage = ClipboardEx.GetImage(CType(ibMode, ClipboardEx.ClipboardImageFormat))
                    bmpImage.Save(strPictureName, imgFmt)
            End Select
            ' The picture shown before is let go once the new one is in the box.
            Dim imgShown As Image = wdPicBox.Image
            wdPicBox.Image = bmpImage
            If imgShown IsNot Nothing Then imgShown.Dispose()
            wdPicBox.Refresh()
            Threading.Thread.Sleep(1)
            Return strPictureName
        End If
        ' An empty result tells the callers to roll back their picture counter.
        Return ""
    End Function
    ''' <summary>
    ''' Setting Status also writes the text to the status bar, so each assignment in the export
    ''' loops is shown at once.
    ''' </summary>
    Public Property Status() As String
        Get
            Return m_Status
        End Get
        Set(ByVal value As String)
            m_Status = value
            stbHelpBar.Text = m_Status
        End Set
    End Property
    Private Sub btnPicDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPicDir.Click

        ' The form's handle is passed so the folder dialog is owned by this window.
        txtPicDir.Text = MyFolderBrowser("請選擇存放圖片之資料夾", "", True, CType(Me.Handle, Long))
    End Sub

    Private Sub btnWordFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWordFile.Click
        Const strFilters As String = "Microsoft Word 文件 (*.doc;*.docx)|*.doc;*.docx|Microsoft Excel 文件 (*.xls;*.xlsx)|*.xls;*.xlsx|所有檔案 (*.*)|*.*"

        ' Filter index 1 preselects the Word document filter.
        txtWordFile.Text = MyGetOpenFileName("", strFilters, 1, "", "")
        If txtPicDir.Text.Length = 0 AndAlso txtWordFile.Text.Length > 0 Then
            ' When no picture folder has been chosen yet, it defaults to the document's folder. A
            ' cancelled dialog leaves the file box empty, and then there is no folder to take.
            txtPicDir.Text = Path.GetDirectoryName(txtWordFile.Text)
        End If
    End Sub

    Private Sub btnConver_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConver.Click
        Dim strExt As String
        Dim intF As Integer

        If Len(txtWordFile.Text) > 0 And Len(txtPicDir.Text) > 0 Then
            ' The extension is the lowercased text after the last dot. For example,
            ' "a\report.DOCX" gives "docx". With no dot, InStrRev returns 0 and the whole path
            ' falls into Case Else, so nothing runs.
            intF = InStrRev(txtWordFile.Text, ".")
            strExt = LCase(Mid(txtWordFile.Text, intF + 1))

            Select Case strExt
                Case "doc", "docx"
                    SaveWordPicture(txtPicDir.Text, txtWordFile.Text)
                Case "xls", "xlsx"
                    SaveExcelPicture(txtPicDir.Text, txtWordFile.Text)
                Case Else

            End Select
        End If
    End Sub

    Private Sub frmWordPic_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim sglWidth, sglMargin As Integer

        ' Controls stretch to the client's right edge less a 2-pixel margin. For example, a width
        ' of 800 and a Left of 100 give 698. The picture box ends 2 pixels above the status bar.
        sglWidth = Me.ClientSize.Width
        sglMargin = 2
        txtWordFile.Width = sglWidth - sglMargin - txtWordFile.Left
        txtPicDir.Width = sglWidth - sglMargin - txtPicDir.Left
        With wdPicBox
            .Width = sglWidth - sglMargin - .Left
            .Height = stbHelpBar.Top - sglMargin - .Top
        End With
    End Sub

    ''' <summary>
    ''' Exports every picture shape and every chart object on every sheet. Files are written to
    ''' txtPicDir.Text and named after the sheet.
    ''' </summary>
    Private Sub SaveExcelPicture(ByVal outPath As String, ByVal xlFileName As String)
        Dim xlApp, xlFile, sheet As Object
        Dim iSheetI, iShapeI, iCount, iShapeCount As Integer
        Dim strPicFile As String
        Dim strFileType As String
        Dim bClipAsMetafile As Boolean

        Status = "正在建立 Excel.Application 物件"
        xlApp = CreateObject("Excel.Application")
        ' Excel is quit in Finally, so a workbook that fails to open, or any later fault, leaves no
        ' hidden Excel running.
        Try
            Status = "正在開啟 " + xlFileName
            xlFile = xlApp.WorkBooks.Open(xlFileName)

            'copy cell image as bitmap
            strFileType = cboFileType.Text
            bClipAsMetafile = chkAutoExportEMF.Checked

            ' iCount is not reset per sheet, so numbering continues across the whole workbook.
            iCount = 0
            With xlFile
                For iSheetI = 1 To .Sheets.Count
                    sheet = .Sheets(iSheetI)
                    With sheet
                        ' The "[n/m]" total is this sheet's Shapes count, while n counts over the
                        ' workbook and includes charts.
                        iShapeCount = .Shapes.Count
                        With .Shapes
                            For iShapeI = 1 To .Count
                                Try
                                    Select Case .Item(iShapeI).Type
                                        Case 13     'msoPicture = 13
                                            .Item(iShapeI).Copy()
                                            iCount += 1
                                            ' For example, sheet "Sheet1" with iCount 3 and type
                                            ' png gives Sheet100003.png in the picture folder.
                                            strPicFile = ClipboardImageSave(Path.Combine(txtPicDir.Text, sheet.Name & iCount.ToString("00000")), strFileType, bClipAsMetafile)
                                            If strPicFile.Length > 0 Then
                                                Status = "[" & iCount & "/" & iShapeCount & "] 儲存 " + strPicFile
                                            Else
                                                ' A failed save gives its number back, so saved
                                                ' files are numbered without gaps.
                                                iCount -= 1
                                            End If
                                    End Select
                                Catch
                                    ' One shape that cannot be read only sets a message, and the
                                    ' loop goes on to the next item.
                                    Status = "在 Shapes.Item(" & iShapeI & ") 傳回物件無法辨識。"
                                End Try
                            Next
                        End With

                        ' Chart objects are copied without a type check, so every chart on the
                        ' sheet is attempted.
                        With .ChartObjects
                            For iShapeI = 1 To .Count
                                Try
                                    .Item(iShapeI).Copy()
                                    iCount += 1
                                    strPicFile = ClipboardImageSave(Path.Combine(txtPicDir.Text, sheet.Name & iCount.ToString("00000")), strFileType, bClipAsMetafile)
                                    If strPicFile.Length > 0 Then
                                        Status = "[" & iCount & "/" & iShapeCount & "] 儲存 " + strPicFile
                                    Else
                                        iCount -= 1
                                    End If
                                Catch
                                    Status = "在 ChartObjects.Item(" & iShapeI & ") 傳回物件無法辨識。"
                                End Try
                            Next
                        End With
                    End With
                Next
                sheet = Nothing
                Status = "正在清除剪貼簿"
                ' The clipboard is cleared so the last copied picture is not left there after the
                ' workbook closes.
                My.Computer.Clipboard.Clear()
                Status = "正在關閉 " + xlFileName
                .Close()
            End With
            xlFile = Nothing
        Finally
            Status = "正在釋放 Excel.Application 物件"
            xlApp.quit()
            xlApp = Nothing
        End Try
        Status = "正在回收記憶體"
        ' Collecting after the automation references are set to Nothing lets the runtime release
        ' its COM wrappers.
        GC.Collect()
        Status = "完成轉換輸出"
    End Sub

    ''' <summary>
    ''' Exports inline shapes first and then floating shapes. Both kinds share one counter, so files
    ''' are named wdpic00001, wdpic00002 and so on across the two kinds.
    ''' </summary>
    Private Sub SaveWordPicture(ByVal outPath As String, ByVal wdFileName As String)
        Dim wdApp, wdFile As Object
        Dim iShapeI, iCount, iShapeCount As Integer
        Dim strPicFile As String
        Dim strFileType As String
        Dim bClipAsMetafile As Boolean

        Status = "正在建立 Word.Application 物件"
        wdApp = CreateObject("Word.Application")
        ' Word is quit in Finally, so a document that fails to open, or any later fault, leaves no
        ' hidden Word running.
        Try
            Status = "正在開啟 " + wdFileName
            wdFile = wdApp.Documents.Open(wdFileName)

            'copy inline shape image as bitmap
            strFileType = cboFileType.Text
            bClipAsMetafile = chkAutoExportEMF.Checked

            ' Alert prompts are turned off so dialogs do not stall the unattended copy loop.
            wdApp.DisplayAlerts = 0

            iCount = 0
            With wdFile
                ' The progress total covers both shape collections, which matches the single
                ' shared counter.
                iShapeCount = .InlineShapes.Count + .Shapes.Count
                With .InlineShapes
                    For iShapeI = 1 To .Count
                        Try
                            ' Only the listed inline shape type codes are copied. Any other type
                            ' is skipped without using a number.
                            Select Case .Item(iShapeI).Type
                                Case 1, 2, 3, 4, 5, 12, 13, 14
                                    ' Inline shapes are copied by selecting them and copying the
                                    ' application's selection.
                                    .Item(iShapeI).Select()
                                    wdApp.Selection.Copy()
                                    iCount += 1
                                    ' For example, iCount 7 with type "jpg" gives wdpic00007.jpg
                                    ' under outPath.
                                    strPicFile = ClipboardImageSave(Path.Combine(outPath, "wdpic" + iCount.ToString("00000")), strFileType, bClipAsMetafile)
                                    If strPicFile.Length > 0 Then
                                        Status = "[" & iCount & "/" & iShapeCount & "] 儲存 " + strPicFile
                                    Else
                                        iCount -= 1
                                    End If
                            End Select
                        Catch
                            Status = "在 InlineShapes.Item(" & iShapeI & ") 傳回物件無法辨識。"
                        End Try
                    Next
                End With
                With .Shapes
                    For iShapeI = 1 To .Count
                        Try
                            ' The floating shapes use their own list of accepted type codes.
                            Select Case .Item(iShapeI).Type
                                Case -2, 1, 2, 3, 5, 6, 7, 8, 9, 10, 11, 12, 13, 15, 20, 21, 22, 24
                                    .Item(iShapeI).Select()
                                    wdApp.Selection.Copy()
                                    iCount += 1
                                    strPicFile = ClipboardImageSave(Path.Combine(outPath, "wdpic" + iCount.ToString("00000")), strFileType, bClipAsMetafile)
                                    If strPicFile.Length > 0 Then
                                        Status = "[" & iCount & "/" & iShapeCount & "] 儲存 " + strPicFile
                                    Else
                                        iCount -= 1
                                    End If
                            End Select
                        Catch
                            Status = "在 Shapes.Item(" & iShapeI & ") 傳回物件無法辨識。"
                        End Try
                    Next
                End With
                Status = "正在清除剪貼簿"
                ' The clipboard is cleared before closing, so the copied picture does not outlive
                ' the session.
                My.Computer.Clipboard.Clear()
                Status = "正在關閉 " + wdFileName
                .Close()
            End With
            wdFile = Nothing
        Finally
            Status = "正在釋放 Word.Application 物件"
            ' Quits without saving changes, so the source document is left as it was.
            wdApp.Quit(0)
            wdApp = Nothing
        End Try
        Status = "正在回收記憶體"
        GC.Collect()
        Status = "完成轉換輸出"
    End Sub

    ''' <summary>
    ''' Metafile output types already read the metafile directly, so the EMF-first option applies
    ''' only to raster types. For metafile types it is unchecked and disabled.
    ''' </summary>
    Private Sub cboFileType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboFileType.SelectedIndexChanged

        Select Case sender.Text
            Case "emf", "emz", "wmf", "wmz"
                chkAutoExportEMF.Enabled = False
                chkAutoExportEMF.Checked = False
            Case Else
                chkAutoExportEMF.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Previews the clipboard's enhanced metafile in the picture box without saving it. It uses the
    ''' same record threshold as ClipboardImageSave.
    ''' </summary>
    Private Sub btnClipboardTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClipboardTest.Click
        Dim btImage As Byte()
        Dim mfImg As System.Drawing.Imaging.Metafile

        btImage = ClipboardEx.GetBytes(DataFormats.EnhancedMetafile)
        If modImageTool.GetEnhancedMetaFileRecordCount(btImage) > 20 Then
            mfImg = Image.FromStream(ClipboardEx.GetStream(DataFormats.EnhancedMetafile))
            wdPicBox.Image = mfImg
        End If
    End Sub
End Class
