' Wraps the Windows Forms save, open and folder dialogs so callers pass plain strings and get a
' path back, with an empty string when a file dialog is cancelled. Both file dialogs fill in a
' default title and start in the application's startup folder when those arguments are empty. They
' then derive DefaultExt from the pattern half of the selected filter pair through
' GetFilterDefaultExtName. Only the save path sends the chosen name through CheckFileExtName, and
' only when the caller asks, to append the extension or trim a repeated one.
Option Strict On
Option Explicit On

Module modCommonDialog
    '處理傳來的檔案名稱(如未夾帶副檔名，且有提供附檔名，會將附檔名加上)
    'strFile 檔案名稱
    'strExtName 傳入的附檔名
    'bCheckExtName 是否檢查附檔名(只有在有傳入副檔名時，才會被檢查)
    '   如有檔案名稱，會再檢查是否有多次輸入相同的附檔名，並予以刪除。
    'Return 
    '       處理好的檔案名稱
    Private Function CheckFileExtName(ByVal strFile As String, ByVal strExtName As String,
            Optional ByVal bCheckExtName As Boolean = True) As String
        '--------------------------------------------------------------------------
        '檢查是否有夾附檔名，如果有，需進行比對檢查
        If (bCheckExtName) And (strExtName.Length > 0) Then
            '如果沒有以點為開頭，加上點
            If (Strings.Left(strExtName, 1) <> ".") Then strExtName = "." & strExtName
            '循序進行檢查
            Dim arrFiles() As String = Strings.Split(Strings.LCase(strFile), Strings.LCase(strExtName))
            '查看有幾個陣列
            '有1個→附檔名未加上
            '有3個以上→檔案名稱中，包含了附檔名的字元，進行處理
            Select Case UBound(arrFiles)
                ' No occurrence of the extension, compared case-insensitively, so it is appended
                ' with its leading dot: "Report" with "txt" becomes "Report.txt".
                Case 0 : strFile = strFile & strExtName
                ' One occurrence anywhere in the name counts as present, so "a.png.bak" with "png"
                ' stays unchanged, as does "Pic.PNG", which keeps the user's casing.
                Case 1 ' OK!!，完全相同，不需要任何動作
                ' Two matches keep only the text before the first one, in the case the user typed:
                ' "Pic.PNG.png" with "png" becomes "Pic.png".
                Case 2 : strFile = Strings.Left(strFile, arrFiles(0).Length) & strExtName
                ' Three or more occurrences fall through here, and the name is returned as typed.
                Case Else
            End Select
        End If
        ' With checking off or an empty extension, the name comes back exactly as passed.
        Return strFile
    End Function
    ''' <summary>
    ''' 依傳入的繁體中文描述篩選資料，取其「預設副檔名」
    ''' </summary>
    ''' <param name="strFilter">篩選資料(需為繁體中文描述)</param>
    ''' <param name="nFilterIndex">取幾「項」篩選資料(此長度是指涉「項目」，而不是字元數)</param>
    ''' <returns>「預設副檔名」，未夾帶符號「.」</returns>
    ''' <remarks>
    ''' 繁體中文描述中，夾帶的資料項：
    '''   副檔名在 | 之後的
    '''   夾帶多項時 ";" 來隔開
    ''' 
    ''' 繁體中文描述結構：
    '''   頻道名稱(*.xxx)|*.xxx
    '''   "頻道名稱(" 後，開始夾帶副檔名，以";"來隔開多個副檔名
    '''   ")|" 結束頻道名稱，將副檔名放置在夾帶副檔名之後 
    ''' </remarks>
    Private Function GetFilterDefaultExtName(ByVal strFilter As String,
                                             Optional ByVal nFilterIndex As Integer = 1) As String
        '========================================================================================
        '----------------------------------------------------------------------------------------
        '將篩選資料以 | 分割成陣列；
        '  每新增一項篩選資料，就會在陣列中增加2項，依序為 名稱與副檔名
        '因此，只要取副檔名的項目(第2的整數倍，第2位)，就是要取得的副檔名
        Dim arrFlts() As String = strFilter.Split("|"c)
        '由於每個篩選會製造出2個項目，所以力矩為 2的整數倍+1+1
        '     3 |*.xxx| = const 2
        '     5 |*.xxx|*.xxx| = 3
        '     7 |*.xxx|*.xxx|*.xxx| = 4
        '將第幾篩選項目，轉換成第幾個項目，需求力矩為依序為 幾 + 幾 - 1
        '長度檢查
        nFilterIndex = nFilterIndex * 2
        ' Each filter contributes a description and a pattern, so filter n's pattern sits at index
        ' 2n-1 and needs at least 2n elements. For example, "Text (*.txt)|*.txt|All (*.*)|*.*"
        ' with index 2 reads element 3. The index is 1-based, like FileDialog.FilterIndex.
        If arrFlts.Length >= nFilterIndex Then
            '檢查結束，此陣列中，夾帶的資料項為：
            '确認副檔名的格式，需要符合這個項目
            '取「副檔名」的資料；切成會有多個副檔名，因此需要以分隔符；取其中一筆值出來
            arrFlts(nFilterIndex - 1) = arrFlts(nFilterIndex - 1).Replace("*.", "")
            ' Every "*." is removed, not just the first: "*.txt" gives "txt", "*.*" gives "*", and
            ' "*.jpg;*.jpeg" gives "jpg;jpeg" with the separator kept.
            Return arrFlts(nFilterIndex - 1)
        End If
        ' An index past the last filter yields an empty extension.
        Return ""
    End Function
    '----------------------------------------------------------------------------
    '自己增加的函式參數，可以透過此函式來呼叫
    Public Function MyGetSaveFileName(Optional ByVal strTitle As String = "",
                                 Optional ByVal strFilter As String = "所有檔案 (*.*)|*.*",
                                 Optional ByVal nFilterIndex As Integer = 1,
                                 Optional ByVal strDefaultDir As String = "",
                                 Optional ByVal strDefaultFileName As String = "",
                                 Optional ByVal bCheckExtName As Boolean = False) As String
        '----------------------------------------------------------------------------
        '宣告一個「檔案開啟對話盒」
        Dim dlg As SaveFileDialog = New SaveFileDialog()
        '----------------------------------------------------------------------------
        '指派到檔案開啟對話盒後，就設定標題
        If strTitle.Length = 0 Then strTitle = Application.ProductName & " - 另存舊檔"
        '指派到檔案開啟對話盒後，就設定預設路徑
        '在工程編譯後，可透過 Application.StartupPath 來取得檔案的 startup path
        '未設定時，預設為本支程式啟始碼所在的目錄
        If strDefaultDir.Length = 0 Then strDefaultDir = Application.StartupPath
        ' Filter and FilterIndex must be assigned before DefaultExt, because the default extension
        ' is read back from those two properties. On OK, the name goes to CheckFileExtName with
        ' the dialog's DefaultExt. Since bCheckExtName defaults to False, by default the name is
        ' returned as the dialog gave it.
        With dlg
            '設定出現在抬頭的應用程式名稱
            .Title = strTitle
            '設定顯示的篩選器清單
            .Filter = strFilter
            '設定篩選器am初始索引值，其值定義為第幾個資料
            .FilterIndex = nFilterIndex
            '取得預設副檔名
            .DefaultExt = GetFilterDefaultExtName(.Filter, .FilterIndex)
            '設定初始開啟的檔案目錄
            .InitialDirectory = strDefaultDir
            '設定初始開啟的檔案清單/只有一個檔案時，表示要開啟的檔案
            .FileName = strDefaultFileName
            '起始顯示檔案對話盒
            If .ShowDialog() = DialogResult.OK Then
                '記錄下來，並回傳要使用的檔案名檔案名稱+附檔名
                Return CheckFileExtName(.FileName, .DefaultExt, bCheckExtName)
            End If
        End With
        '沒有處理到檔案，全部空白
        Return ""
    End Function
    ''' <summary>
    ''' Mirrors MyGetSaveFileName with an OpenFileDialog, but returns the selected name with no
    ''' extension processing, and an empty string on cancel.
    ''' </summary>
    Public Function MyGetOpenFileName(Optional ByVal strTitle As String = "",
                                 Optional ByVal strFilter As String = "所有檔案 (*.*)|*.*",
                                 Optional ByVal nFilterIndex As Integer = 1,
                                 Optional ByVal strDefaultDir As String = "",
                                 Optional ByVal strDefaultFileName As String = "") As String
        '----------------------------------------------------------------------------
        '宣告一個「檔案開啟對話盒」
        Dim dlg As OpenFileDialog = New OpenFileDialog()
        '----------------------------------------------------------------------------
        '指派到檔案開啟對話盒後，就設定標題
        If strTitle.Length = 0 Then strTitle = Application.ProductName & " - 開啟舊檔"
        '指派到檔案開啟對話盒後，就設定預設路徑
        '在工程編譯後，可透過 Application.StartupPath 來取得檔案的 startup path
        '未設定時，預設為本支程式所在的目錄
        If strDefaultDir.Length = 0 Then strDefaultDir = Application.StartupPath
        ' As in the save dialog, DefaultExt is computed after Filter and FilterIndex are set,
        ' because it is read from them.
        With dlg
            '設定出現在抬頭的應用程式名稱
            .Title = strTitle
            '設定顯示的篩選器清單
            .Filter = strFilter
            '設定篩選器am初始索引值，其值定義為第幾個資料
            .FilterIndex = nFilterIndex
            '取得預設副檔名
            .DefaultExt = GetFilterDefaultExtName(.Filter, .FilterIndex)
            '設定初始開啟的檔案目錄
            .InitialDirectory = strDefaultDir
            '設定初始開啟的檔案清單/只有一個檔案時，表示要開啟的檔案
            .FileName = strDefaultFileName
            '起始顯示檔案對話盒
            If .ShowDialog() = DialogResult.OK Then
                '記錄下來，並回傳要使用的檔案名檔案名稱+附檔名
                Return .FileName
            End If
        End With
        '沒有處理到檔案，全部空白
        Return ""
    End Function
    '----------------------------------------------------------------------------
    Public Function MyFolderBrowser(Optional ByVal strDescription As String = "請選擇資料夾",
                                    Optional ByVal strRootFolder As String = "",
                                    Optional ByVal bAddNewFolder As Boolean = True,
                                    Optional ByVal hWnd As Long = 0) As String
        Dim fBD As System.Windows.Forms.FolderBrowserDialog
        Dim strSelectedPath As String
        '
        fBD = New System.Windows.Forms.FolderBrowserDialog
        '
        If Len(strDescription) > 0 Then
            ' Description is only replaced for a non-empty string, so passing "" keeps the
            ' dialog's default text.
            fBD.Description = strDescription
        End If
        '
        With fBD
            ' bAddNewFolder decides whether the user can create a folder from inside the dialog.
            .ShowNewFolderButton = bAddNewFolder
            ' A given folder is where the dialog starts.
            If Len(strRootFolder) > 0 Then .SelectedPath = strRootFolder
            .ShowDialog()
            ' SelectedPath is read whichever button closed the dialog, so after a cancel it still
            ' holds the starting folder from strRootFolder, or the dialog's default when none was
            ' given.
            strSelectedPath = .SelectedPath
        End With
        '
        Return strSelectedPath
        '
    End Function
End Module
