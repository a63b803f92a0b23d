' Gets shell icons, system image lists and file icons as images, and attaches image lists and
' header images to native list view, tree view and header controls through Win32 messages. Most
' callers go through SHGetFileIconHandle, which calls SHGetFileInfo once with combined flags and
' then returns the icon handle, the system icon index or the image list handle. Icon handles from
' SHGFI_ICON belong to the caller. GetIconImageFromFile copies such a handle into a bitmap before
' destroying it. Header images follow a read, change, write order: the column format is read, the
' image bits are added, and the column is written back.
Option Explicit

Imports System.Runtime.InteropServices

''' <summary>
''' 不要で欠けていたコードも修正（Unicode対応）
''' 参考サイト　→　APIコマンドリファレンス.xls
''' </summary>
''' <remarks></remarks>

Module modIconTool

    ''' <summary>
    ''' Window message IDs built as offsets from each control family's base. For example,
    ''' LVM_GETCOLUMNW is &amp;H1000 + 95 = &amp;H105F. The unsuffixed LVM_GETCOLUMN and
    ''' LVM_SETCOLUMN point to the W messages, which matches SendMessageLVColumn calling
    ''' SendMessageW.
    ''' </summary>
    Private Enum ControlMessage
        LVM_FIRST = &H1000
        LVM_SETIMAGELIST = (LVM_FIRST + 3)
        LVM_GETHEADER = (LVM_FIRST + 31)

        LVM_GETCOLUMNA = (LVM_FIRST + 25)
        LVM_GETCOLUMNW = (LVM_FIRST + 95)
        LVM_GETCOLUMN = LVM_GETCOLUMNW
        LVM_SETCOLUMNA = (LVM_FIRST + 26)
        LVM_SETCOLUMNW = (LVM_FIRST + 96)
        LVM_SETCOLUMN = LVM_SETCOLUMNW

        TV_FIRST = &H1100           'TreeView
        TVM_SETIMAGELIST = (TV_FIRST + 9)

        HDM_FIRST = &H1200
        HDM_SETIMAGELIST = (HDM_FIRST + 8)

    End Enum

    ''' <summary>
    ''' Field order must match the native column structure, because the control reads and writes it
    ''' in place through the ByRef parameter. pszText stays zero, because no mask used here includes
    ''' LVCF_TEXT.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure LVCOLUMN
        Dim mask As Integer
        Dim fmt As Integer
        Dim cx As Integer
        Dim pszText As IntPtr 'LPTSTR(IntPtr) or LPTSTR
        Dim cchTextMax As Integer
        Dim iSubItem As Integer
        Dim iImage As Integer
        Dim iOrder As Integer
        Dim cxMin As Integer
        Dim cxDefault As Integer
        Dim cxIdeal As Integer
    End Structure

    'ListView ヘッダーにはハンドルオブジェクトでないとね
    <DllImport("user32.DLL", EntryPoint:="SendMessage", CharSet:=CharSet.Unicode)>
    Private Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As IntPtr
    End Function

    'Unicode
    <DllImport("user32.DLL", EntryPoint:="SendMessageW", CharSet:=CharSet.Unicode)>
    Private Function SendMessageLVColumn(ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As Integer, ByRef lparam As LVCOLUMN) As Integer
    End Function


    ''' <summary>
    ''' Chooses which result SHGetFileIconHandle returns from a single SHGetFileInfo call.
    ''' </summary>
    Private Enum enuHandleIcon
        [hIcon] = 0
        [iIcon] = 1
        [hImageList] = 2
    End Enum

    ''' <summary>
    ''' Holds SHGetFileInfo flags, list view and tree view image list slots, and column mask and
    ''' format bits in one enum, so values overlap. For example, 1 is SHGFI_SMALLICON, LVSIL_SMALL
    ''' and LVCFMT_RIGHT, and what it means depends on the call it is passed to.
    ''' </summary>
    Public Enum enuIconSizeIndex

        SHGFI_ICON = &H100&                  ' get icon 
        SHGFI_SMALLICON = &H1&               ' get small icon ( ２de nyu ryoku )
        SHGFI_LARGEICON = &H0&              ' get large icon 
        '
        SHGFI_SYSICONINDEX = &H4000&         ' get system icon index 
        SHGFI_ATTRIBUTES = &H800&            ' get file attributes 
        SHGFI_DISPLAYNAME = &H200&           ' get display name  
        SHGFI_EXETYPE = &H2000&              ' GetWindowsJyou n run  
        SHGFI_ICONLOCATION = &H1000&
        SHGFI_LINKOVERLAY = &H8000&
        SHGFI_OPENICON = &H2&                ' get open icon  
        SHGFI_PIDL = &H8&                    ' input pszPath is pidl,  
        SHGFI_SELECTED = &H10000&
        SHGFI_SHELLICONSIZE = &H4&
        SHGFI_TYPENAME = &H400&              ' get type name  
        SHGFI_USEFILEATTRIBUTES = &H10&      ' no need to access the file or 

        LVSIL_NORMAL = 0
        LVSIL_SMALL = 1
        LVSIL_STATE = 2

        LVCF_FMT = &H1
        LVCF_WIDTH = &H2
        LVCF_TEXT = &H4
        LVCF_SUBITEM = &H8
        LVCF_IMAGE = &H10
        LVCF_ORDER = &H20

        LVCFMT_LEFT = &H0
        LVCFMT_RIGHT = &H1
        LVCFMT_CENTER = &H2
        LVCFMT_JUSTIFYMASK = &H3

        LVCFMT_IMAGE = &H800
        LVCFMT_BITMAP_ON_RIGHT = &H1000
        LVCFMT_COL_HAS_IMAGES = &H8000

        TVSIL_NORMAL = 0
        TVSIL_STATE = 2

    End Enum

    <DllImport("shell32.DLL", EntryPoint:="SHGetFileInfo", CharSet:=CharSet.Unicode)>
    Private Function SHGetFileInfo(ByVal pszPath As String, ByVal dwFileAttributes As Int32, ByRef psfi As SHFILEINFO, ByVal cbFileInfo As Int32, ByVal uFlags As Int32) As IntPtr
    End Function

    <DllImport("comctl32.DLL", EntryPoint:="ImageList_SetIconSize", CharSet:=CharSet.Auto)>
    Private Function ImageList_SetIconSize(ByVal hImageList As IntPtr, ByVal cx As Int32, ByVal cy As Int32) As Int32
    End Function

    <DllImport("comctl32.DLL", EntryPoint:="ImageList_Add", CharSet:=CharSet.Auto)>
    Private Function ImageList_Add(ByVal hImageList As IntPtr, ByVal hbmImage As IntPtr, ByVal hbmMask As IntPtr) As Int32
    End Function

    Private Declare Auto Function ExtractAssociatedIcon Lib "shell32.dll" (ByVal hInst As IntPtr, ByVal lpIconPath As String, ByRef lpiIcon As Integer) As IntPtr

    Private Declare Auto Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Integer

    ''' <summary>
    ''' CharSet is Unicode, so the two fixed buffers take 2 bytes per character, and Marshal.SizeOf
    ''' includes them when the size goes to SHGetFileInfo as cbFileInfo.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Int32
        Public dwAttributes As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
        <VBFixedString(260)>
        Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        <VBFixedString(80)>
        Public szTypeName As String

    End Structure

    Public Function ListView_GetHeader(ByVal hWndLV As IntPtr) As System.IntPtr
        Dim hWndHD As IntPtr
        ' LVM_GETHEADER returns the window handle of the list view's header control, which is the
        ' handle Header_SetImageList needs.
        hWndHD = SendMessage(hWndLV, ControlMessage.LVM_GETHEADER, 0, IntPtr.Zero)
        Return hWndHD
    End Function

    Public Function Header_SetImageList(ByVal hWndHD As IntPtr, ByVal hImageList As IntPtr) As IntPtr
        ' HDM_SETIMAGELIST returns the image list that was set before, and the function passes
        ' that value back instead of the list that was sent in.
        hImageList = SendMessage(hWndHD, ControlMessage.HDM_SETIMAGELIST, 0, hImageList)
        Return hImageList
    End Function

    ' pCol.mask にFMTをセットしないと、GETCOLUMNを呼んだときにエラーになるみたい

    Private Function ListView_GetColumn(ByVal hWnd As IntPtr, ByVal ColumnIndex As Int32) As LVCOLUMN
        Dim pCol As LVCOLUMN
        Dim ret As Integer

        ' Only LVCF_FMT is requested, so of all the fields only fmt comes back filled in.
        ' ListViewHeaderSetImage needs it to keep the column's existing alignment.
        pCol.mask = enuIconSizeIndex.LVCF_FMT
        ret = SendMessageLVColumn(hWnd, ControlMessage.LVM_GETCOLUMN, ColumnIndex, pCol)

        Dim DefaultRet As New LVCOLUMN
        ' A zero result means the message failed, and a zeroed LVCOLUMN comes back, so the caller
        ' then starts from fmt 0 (left aligned).
        If ret = 0 Then Return DefaultRet

        Return pCol
    End Function
    Private Function ListView_SetColumn(ByVal hWnd As IntPtr, ByVal ColumnIndex As Int32, ByVal pCol As LVCOLUMN) As Int32
        Dim ret As Integer
        ret = SendMessageLVColumn(hWnd, ControlMessage.LVM_SETCOLUMN, ColumnIndex, pCol)
        Return ret
    End Function

    Public Function ListViewHeaderSetImage(ByVal hWnd As IntPtr, ByVal ColumnIndex As Int32, ByVal ImageIndex As Int32) As Integer

        Dim pCol As LVCOLUMN
        pCol = ListView_GetColumn(hWnd, ColumnIndex)
        ' The mask limits the write to the image and format fields, so width and text stay
        ' unchanged.
        pCol.mask = enuIconSizeIndex.LVCF_IMAGE Or enuIconSizeIndex.LVCF_FMT
        ' OR keeps the current alignment bits. For example, a right-aligned column with fmt &H1
        ' becomes &H1 Or &H800 Or &H1000 = &H1801, which puts the image to the right of the text.
        pCol.fmt = pCol.fmt Or enuIconSizeIndex.LVCFMT_IMAGE Or enuIconSizeIndex.LVCFMT_BITMAP_ON_RIGHT
        pCol.iImage = ImageIndex
        Return ListView_SetColumn(hWnd, ColumnIndex, pCol)
    End Function

    Public Function TreeViewSetImageList(ByVal hWnd As IntPtr, Optional ByVal iImageList As enuIconSizeIndex = enuIconSizeIndex.SHGFI_LARGEICON) As IntPtr
        Dim iResult As IntPtr

        ' With the default iImageList of 0, the flags come to &H1 Or &H4000 = &H4001, so
        ' SHGetFileInfo returns the small system image list handle and not an icon.
        iResult = SHGetFileIconHandle(Nothing, 0,
                                       enuIconSizeIndex.SHGFI_SMALLICON Or
                                       enuIconSizeIndex.SHGFI_SYSICONINDEX Or
                                       iImageList,
                                       enuHandleIcon.[hImageList])

        ' wParam is iImageList itself, and the default 0 is also TVSIL_NORMAL, so the list goes
        ' into the tree's normal image slot.
        SendMessage(hWnd, ControlMessage.TVM_SETIMAGELIST, iImageList, iResult)


        Return iResult

    End Function

    Public Function ListViewSetImageList(ByVal hWnd As IntPtr, Optional ByVal iImageList As enuIconSizeIndex = enuIconSizeIndex.SHGFI_LARGEICON) As IntPtr
        Dim iResult As IntPtr

        ' With the default 0 the flags are &H4000 and the large system list is used, with wParam 0
        ' = LVSIL_NORMAL. Passing SHGFI_SMALLICON (1) gives &H4001, the small list, with wParam 1
        ' = LVSIL_SMALL, so one value picks both the list size and the slot.
        iResult = SHGetFileIconHandle(Nothing, 0,
                                       enuIconSizeIndex.SHGFI_SYSICONINDEX Or
                                       iImageList,
                                       enuHandleIcon.[hImageList])


        SendMessage(hWnd, ControlMessage.LVM_SETIMAGELIST, iImageList, iResult)
        Return iResult

    End Function

    '====================================================================================================
    '機能：ファイル又はフォルダーに関連付けられたアイコンを「System.Drawing.Icon」オブジェクトとして返す
    '  引数：ARG1 - (E)  アイコンの取得元となるファイル又はフォルダー名（フルパス）（※１）
    '        ARG2 - (E)  取得するアイコンのインデックス
    '        ARG3 - (E)  アイコンのサイズ（エラーの場合は上位から取得するサイズ：OVERLAY, SELECTED, LINKOVERLAY）（※２）
    '  戯値：      - (-)  アイコンオブジェクト
    '
    'メモ：(※１)存在するファイル名を指定しなければならない。
    '      　　　　＜指定例＞
    '      　　　　・C:\WINNT                                     （存在するフォルダーを絶対パスで指定）
    '      　　　　・C:\AUTOEXEC.BAT                              （存在するファイルを絶対パスで指定）
    '      　　　　・.                                            （存在するフォルダーをカレントパスで指定）
    '      　　　　・AUTOEXEC.BAT                                 （存在するファイルをカレントパスで指定）
    '      　　　　・D:\Folder1\..\AUTOEXEC.BAT                   （存在しないパスが含まれている）
    '      　　　　・D:\Folder1\Folder2\AUTOEXEC.BAT              （存在しないパスが含まれている）
    '      　　　　・D:\Folder1\Folder2\..\Folder3                （存在するが余分なパス表記が含まれている）
    '      　　　　・D:/Folder1/Folder2/../Folder3                （存在するが余分なパス表記が含まれている）
    '
    '      　　　　また、以下のように指定してもエラーになる。
    '      　　　　・PC:\FOLDER                                   （存在するフォルダー名を指定したつもりであるが、ファイル名の一部（PC）が欠落）
    '      　　　　・\\PC\C\WIMNT                                 （存在するフォルダー名を指定したつもりであるが、ネットワークパスの抹消部分（\\）が欠落）
    '
    '      　　　　以下のように指定しなければならない。
    '      　　　　・\\PC\C\WIMNT                                 （クライアントPC名（"\\PC"）とドライブ名(".\"）を順番に記入する）
    '      　　　　・.\WINNT                                      （ドライブ名（ ".\"）を記入する）
    '      　　　　・Z:\WINNT                                     （Zドライブが存在しない場合はエラー。この場合は「\\PC\Z\WINNT」と記入しなければならない）
    '      　　　　・Z:\WINNT                                     （存在しないフォルダー名（Z:\WINNT「WINNT」）を指定した場合はエラーが返るが、フォルダーの指定位置までは有効（Z:\まで有効)
    '
    '      　　　　なお、指定したフォルダー名やファイル名加のうち現物と大文字又は小文字が異なっていてもエラーとはならない。
    '      　　　　＜指定例＞
    '      　　　　（誤記）C:\WINNT                              （アイコンは取得可能）
    '      　　　　（正解）C:\Winnt                              （現物は：C:\Winnt）
    '
    '      (※２)このメソッドを呼ぶ時点で存在するアイコンを取得する。
    '            存在しないアイコンのサイズが指定された場合は、同一アイコンの上位から取得する。
    '
    '            アイコンのサイズは以下の通り。
    '            SMALL → LARGE → OVRELAY → SELECTED → LINKOVERLAY → OPEN → ・・・のサイズへと上位から検索する。
    '
    '      参考サイト：Microsoft → Msdn Library Visual Studio 6.0
    '                → Visual Basic and Vb ScriptエディションVB関数 6.0
    '                → Microsoft Platform SDK → Shell Basics → Shell Reference
    '                → Structures → SHFILEINFO
    Public Function GetIconImageFromFile(ByVal strFile As String,
                                      Optional ByVal lpiIcon As Integer = 0,
                                      Optional ByVal nFlags As enuIconSizeIndex = enuIconSizeIndex.SHGFI_LARGEICON) As Image
        Dim hImg As Image
        ' The shell's icon is copied into the image, then destroyed.
        Dim hIcon As IntPtr = SHGetFileHIcon(strFile, lpiIcon, nFlags)
        ' If SHGetFileHIcon produced no icon, GetIconImageFromHandle returns Nothing, and that is
        ' what the function returns.
        hImg = GetIconImageFromHandle(hIcon)
        DestroyIcon(hIcon)
        Return hImg
    End Function

    Public Function LoadIconImageFile(ByVal strFile As String) As Image
        ' The Icon constructor reads the .ico file, and any error it raises, such as a missing
        ' file, is not caught here.
        Dim hIcon As New Icon(strFile)
        ' ToBitmap makes its own copy, so the Icon can be disposed right away while the returned
        ' image stays valid.
        Dim hImg As Image = hIcon.ToBitmap
        hIcon.Dispose()
        Return hImg

    End Function

    '====================================================================================================
    '機能：ファイル又はフォルダーに関連付けられたアイコンを返す
    '  引数：ARG1 - (E)  アイコンの取得元となるファイル又はフォルダー名（フルパス）（※１）
    '        ARG2 - (E)  取得するアイコンのインデックス
    '        ARG3 - (E)  アイコンのサイズ（エラーの場合は上位から取得するサイズ：OVERLAY, SELECTED, LINKOVERLAY）（※２）
    '        ARG4 - (E)  取得するアイコンの種類（デフォルトは：iIcon）（HICON, HIMAGELIST, iIcon)
    '  戯値：      - (-)  アイコンへの識別子
    'メモ：hIcon (Returns)　typedef struct _SHFILEINFO { HICON hIcon; int iIcon; DWORD dwAttributes;
    '                                                   TCHAR szDisplayName[MAX_PATH]; TCHAR szTypeName[80];
    '      } SHFILEINFO;
    Private Function SHGetFileIconHandle(ByVal strFile As String,
                           Optional ByVal lpiIcon As Integer = 0,
                           Optional ByVal nFlags As enuIconSizeIndex = enuIconSizeIndex.SHGFI_LARGEICON,
                           Optional ByVal HandleIcon As enuHandleIcon = enuHandleIcon.[hIcon]
                           ) As IntPtr
        Dim hSysImLst As IntPtr
        Dim SHFI As SHFILEINFO
        Dim hIconHandle As IntPtr

        SHFI = New SHFILEINFO

        SHFI.iIcon = lpiIcon
        ' The name and type buffers are pre-filled with nulls to their full fixed lengths of 260
        ' and 80 characters, the sizes declared in SHFILEINFO.
        SHFI.szDisplayName = New String(ChrW(0), 260)
        SHFI.szTypeName = New String(ChrW(0), 80)

        ' The return value is kept because, when SHGFI_SYSICONINDEX is set, SHGetFileInfo returns
        ' the system image list handle here rather than in the structure.
        hSysImLst = SHGetFileInfo(strFile, 0, SHFI, Runtime.InteropServices.Marshal.SizeOf(SHFI), nFlags)

        Select Case HandleIcon
            Case enuHandleIcon.hIcon
                ' hIcon is filled in only when nFlags includes SHGFI_ICON, which SHGetFileHIcon
                ' adds, and the caller must then release it with DestroyIcon.
                Return SHFI.hIcon

            Case enuHandleIcon.iIcon
                ' The index is wrapped in an IntPtr so every branch shares one return type, and
                ' SHGetFileIconIndex turns it back with ToInt32.
                Return New IntPtr(SHFI.iIcon)

            Case enuHandleIcon.hImageList
                Return hSysImLst

            Case Else
                ' hIconHandle is never assigned, so this branch returns IntPtr.Zero.
                Return hIconHandle

        End Select

    End Function

    Public Function SHGetFileIconIndex(ByVal strFile As String,
                           Optional ByVal lpiIcon As Integer = 0,
                           Optional ByVal nFlags As enuIconSizeIndex = enuIconSizeIndex.SHGFI_LARGEICON
                           ) As Integer
        ' SHGFI_SYSICONINDEX is always added, so SHGetFileInfo fills iIcon without making an icon.
        nFlags = nFlags Or enuIconSizeIndex.SHGFI_SYSICONINDEX
        Return SHGetFileIconHandle(strFile, lpiIcon, nFlags, enuHandleIcon.iIcon).ToInt32
    End Function

    Public Function SHGetFileHIcon(ByVal strFile As String,
                           Optional ByVal lpiIcon As Integer = 0,
                           Optional ByVal nFlags As enuIconSizeIndex = enuIconSizeIndex.SHGFI_LARGEICON
                           ) As System.IntPtr
        ' SHGFI_ICON is OR'd into the caller's size flags. The default 0 gives &H100 for the large
        ' icon, and SHGFI_SMALLICON gives &H101 for the small one.
        nFlags = nFlags Or enuIconSizeIndex.SHGFI_ICON
        Return SHGetFileIconHandle(strFile, lpiIcon, nFlags, enuHandleIcon.hIcon)

    End Function

    ''' <summary>
    ''' Turns an icon handle into an independent bitmap and never destroys the handle, so releasing
    ''' it stays the caller's job.
    ''' </summary>
    Public Function GetIconImageFromHandle(ByVal hIcon As System.IntPtr) As Image
        Dim Img As Image

        Try
            ' Icon.FromHandle does not take ownership of the handle, and ToBitmap copies the
            ' pixels, so the handle may be destroyed once this line returns.
            Img = Icon.FromHandle(hIcon).ToBitmap

        Catch
            ' Any exception while wrapping or converting the handle becomes Nothing, so callers
            ' have to check for Nothing rather than catch errors.
            Img = Nothing

        End Try
        Return Img

    End Function

    '====================================================================================================
    '機能：ファイル又はフォルダーに関連付けられたアイコンを返す
    '  引数：ARG1 - (E)  アイコンの取得元となるファイル又はフォルダー名（フルパス）（※１）
    '        ARG2 - (E)  取得するアイコンのインデックス
    '  戯値：      - (-)  アイコンへの識別子
    '
    'メモ：System.Drawing.Icon.ExtractAssociatedIcon = ExtractAssociatedIcon APIを呼びだす
    Public Function myExtractAssociatedIcon(ByVal strFile As String, Optional ByVal lpiIcon As Integer = 0) As IntPtr

        ' The native lpiIcon is passed ByRef, but this function receives it ByVal, so any index
        ' the API writes back is thrown away. The icon handle returned belongs to the caller, who
        ' releases it with DestroyIcon.
        Return ExtractAssociatedIcon(MyGetHInstance(), strFile, lpiIcon)

    End Function

    '====================================================================================================
    '機能：自身が実行されているプロセスのモジュールハンドルを返します
    '  引数：-
    '  戯値：      - (-)  プロセスのモジュールハンドル
    Private Function MyGetHInstance() As IntPtr

        ' Uses the first module of the executing assembly as the instance handle that
        ' ExtractAssociatedIcon needs.
        Dim asmExecuting As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim arrModules As System.Reflection.Module() = asmExecuting.GetModules
        Return Runtime.InteropServices.Marshal.GetHINSTANCE(arrModules(0))

    End Function

End Module
