' Gathers file and path helpers: path splitting and substitution, folder listing, renaming,
' copying and deleting, registry file associations, the volume serial number, and whole-file text
' and byte I/O. Readers go from MyGetBinaryFile to MyGetFullTextFile, which turns the bytes into
' text through the code-page helpers, and then split that text into lines and fields. Writers turn
' text into bytes with StringToBytes and hand them to MySaveBinaryFile. Most path work goes
' through MyGetPathName and MyGetFileName, so their backslash rules hold everywhere. The save
' methods put U+FEFF before the text for four code-page values, and the automatic read drops one
' leading character for the same four.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Module modFileTool
    ''' <summary>
    ''' These values are tested as bits by RemoveUnSelectLine: bit 1 turns on comment stripping and
    ''' bit 2 turns on blank-line removal, so No_NotData (3) turns on both and No_Default (0) keeps
    ''' every line unchanged.
    ''' </summary>
    Public Enum enuNoGetData
        No_Default = 0 '      - 不忽略資料(不查看內容再處理)
        No_Common = 1 '       - 不忽略資料(指註解)
        No_Null_Line = 2 '    - 不忽略資料(單引號)
        No_NotData = 3 '      - 不忽略全空白資料
    End Enum

    ''' <summary>
    ''' Both text buffers handed to GetVolumeInformation are sized MAX_PATH + 1 characters, and that
    ''' same size is passed as their length.
    ''' </summary>
    Private Const MAX_PATH As Int32 = 260

    ''' <summary>
    ''' Volume name and file-system name are passed ByVal as preallocated strings that serve as
    ''' output buffers, while the serial number, maximum component length and flags come back
    ''' through the ByRef integers.
    ''' </summary>
    <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetVolumeInformation")> Public Function GetVolumeInformation(ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    End Function

    ''' <summary>
    ''' Writes three registry values: the extension's file type under HKLM classes, the per-user
    ''' Explorer association, and the open command for the application's exe name. A failure at any
    ''' step, such as missing write rights for HKLM, skips the later steps and returns False.
    ''' </summary>
    Public Function RegistryFileAssociations(ByVal strExtension As String, ByVal appFullPath As String, Optional ByVal strFileType As String = "") As Boolean
        Dim strAppName As String, strPath As String, strKeyPath As String

        strAppName = modFileTool.MyGetFileName(appFullPath)
        strPath = modFileTool.MyGetPathName(appFullPath) & "\"
        ' The extension is given without its dot, since a "." is put in front of it below, so
        ' "abc" with no file type becomes type "abcfile" under key ".abc".
        If strFileType.Length = 0 Then strFileType = strExtension & "file"

        Try
            'Extension for the application
            strKeyPath = String.Format("{0}\{1}{2}", "HKEY_LOCAL_MACHINE", "SOFTWARE\Classes\.", strExtension)
            Microsoft.Win32.Registry.SetValue(strKeyPath, Nothing, strFileType, Microsoft.Win32.RegistryValueKind.String)

            'set by curretn user
            strKeyPath = String.Format("{0}\{1}{2}", "HKEY_CURRENT_USER", "Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\.", strExtension)
            Microsoft.Win32.Registry.SetValue(strKeyPath, "Application", strAppName, Microsoft.Win32.RegistryValueKind.String)

            'default application
            strKeyPath = String.Format("{0}\{1}\{2}\{3}", "HKEY_CLASSES_ROOT", "Applications", strAppName, "shell\open\command")
            ' The stored command quotes both the program and the file argument, e.g.
            ' "C:\Tools\view.exe" "%1", so paths with spaces stay one argument each.
            Microsoft.Win32.Registry.SetValue(strKeyPath, Nothing, String.Format("""{0}"" ""%1""", appFullPath), Microsoft.Win32.RegistryValueKind.String)
            RegistryFileAssociations = True
        Catch
            RegistryFileAssociations = False
        End Try

    End Function

    ''' <summary>
    ''' Asks Windows for the volume serial number of a drive root and formats it as eight hex digits
    ''' split by a dash.
    ''' </summary>
    Public Function MyGetSerialNumber(Optional ByVal strDriver As String = "C:\") As String
        Dim IngRet As Integer, IngFlags As Integer, strFileSystemName As String
        Dim IngVolID As Integer, strSerialNum As String, strVolumeName As String
        Dim IngMaxLen As Integer, IngFileSystemLen As Integer, IngVolumeLen As Integer

        ' A bare drive letter is widened to a root, so "D" becomes "D:\".
        If Len(strDriver) = 1 Then strDriver = strDriver & ":\"
        IngVolumeLen = MAX_PATH + 1
        IngFileSystemLen = MAX_PATH + 1
        strVolumeName = New String(" "c, IngVolumeLen)
        strFileSystemName = New String(" "c, IngFileSystemLen)

        IngRet = GetVolumeInformation(strDriver, strVolumeName, IngVolumeLen, _
          IngVolID, IngMaxLen, IngFlags, _
          strFileSystemName, IngFileSystemLen)

        ' Hex of a negative Int32 gives its full eight-digit two's-complement form, so only
        ' shorter values need padding: 0x1A2B gives "1A2B", padded to "00001A2B" and returned as
        ' "0000-1A2B".
        strSerialNum = Hex(IngVolID)
        strSerialNum = New String("0"c, 8 - strSerialNum.Length) & strSerialNum
        MyGetSerialNumber = Left(strSerialNum, 4) & "-" & Right(strSerialNum, 4)
    End Function

    '取得檔案大小
    Public Function MyGetFileSize(ByVal strFile As String) As Long
        Dim fi As IO.FileInfo

        ' FileInfo.Length throws when the file does not exist, so callers must check for the file
        ' first.
        fi = New IO.FileInfo(strFile)
        MyGetFileSize = fi.Length
    End Function

    '取得檔案修改日期
    Public Function MyGetFileTime(ByVal strFile As String) As Date
        MyGetFileTime = File.GetLastWriteTime(strFile)
    End Function

    '設定檔案修改日期
    Public Function MySetFileTime(ByVal strFile As String, Optional ByVal lastWriteTime As Date = #12:00:00 AM#) As Date
        ' The midnight default works as a "not given" marker, so passing exactly that value also
        ' stamps the file with the current time.
        If lastWriteTime = #12:00:00 AM# Then lastWriteTime = Now
        File.SetLastWriteTime(strFile, lastWriteTime)
    End Function

    '讀取csv檔
    Public Function MyReadGeneralArrayFile(ByVal strFile As String, _
                Optional ByVal strDelimiter As String = " ", _
                Optional ByVal bContinue As Boolean = False, _
                Optional ByVal srcCodePage As enuStandardCodePages = enuStandardCodePages.SCP_big5, _
                Optional ByVal bChangeVariant As Boolean = False, _
                Optional ByVal strNewLine As String = vbNewLine) As Object
        Dim strLine As String

        ' The whole file is decoded first and then split into rows by MyReadGeneralArrayLines, so
        ' the delimiter rules are the same for files and strings.
        strLine = MyGetFullTextFile(strFile, srcCodePage)
        MyReadGeneralArrayFile = MyReadGeneralArrayLines(strLine, strDelimiter, bContinue, srcCodePage, bChangeVariant, strNewLine)
    End Function

    ''' <summary>
    ''' Returns a jagged array with one element per line, each built from that line by InstrString
    ''' with the given delimiter.
    ''' </summary>
    Public Function MyReadGeneralArrayLines(ByVal strLine As String, _
                Optional ByVal strDelimiter As String = " ", _
                Optional ByVal bContinue As Boolean = False, _
                Optional ByVal srcCodePage As enuStandardCodePages = enuStandardCodePages.SCP_big5, _
                Optional ByVal bChangeVariant As Boolean = False, _
                Optional ByVal strNewLine As String = vbNewLine) As Object
        Dim arrPart() As String, arrData() As Object
        Dim indexOutLayer As Integer

        ' One trailing line break is removed first, so "a b" & vbNewLine & "c d" & vbNewLine gives
        ' two rows and not a third empty row; only one break is removed, so a second trailing
        ' break still makes an empty last row.
        If Right(strLine, Len(strNewLine)) = strNewLine Then strLine = Left(strLine, Len(strLine) - Len(strNewLine))
        arrPart = Split(strLine, strNewLine)

        ReDim arrData(UBound(arrPart))
        For indexOutLayer = 0 To UBound(arrPart)
            arrData(indexOutLayer) = InstrString(arrPart(indexOutLayer), strDelimiter, Nothing, bContinue, bChangeVariant)
        Next

        MyReadGeneralArrayLines = arrData
    End Function

    '讀取csv檔
    Public Function MyReadCSVFile(ByVal strFile As String, _
                        Optional ByVal srcCodePage As enuStandardCodePages = enuStandardCodePages.SCP_big5, _
                        Optional ByVal bChangeVariant As Boolean = False, _
                        Optional ByVal strNewLine As String = vbNewLine) As Object
        Dim strLine As String

        strLine = MyGetFullTextFile(strFile, srcCodePage)
        MyReadCSVFile = MyReadCSVString(strLine, bChangeVariant, strNewLine)
    End Function

    '寫入csv檔
    Public Function MyWriteCSVString(ByVal arrData As Object, _
                            Optional ByVal strNewLine As String = vbNewLine) As String
        Dim arrLine() As String, arrPart() As String
        Dim indexInLayer As Integer, indexOutLayer As Integer
        Dim UBoundOutLayer As Integer, UBoundinLayer As Integer

        ' arrData must be an array of rows, each row itself an array; rows may differ in length,
        ' and each one becomes one comma-joined line.
        UBoundOutLayer = UBound(arrData)
        ReDim arrLine(UBoundOutLayer)
        For indexOutLayer = 0 To UBoundOutLayer
            UBoundinLayer = UBound(arrData(indexOutLayer))
            ReDim arrPart(UBoundinLayer)
            For indexInLayer = 0 To UBoundinLayer
                ' The runtime type of each cell chooses its text: values with no text form become
                ' empty fields, text is quoted, dates get a fixed format, and everything else goes
                ' through the implicit string conversion that Option Strict Off allows.
                Select Case VarType(arrData(indexOutLayer)(indexInLayer))
                    Case VariantType.Array, VariantType.DataObject, VariantType.Empty, VariantType.Error, VariantType.Null, VariantType.Object, VariantType.UserDefinedType
                        arrPart(indexInLayer) = ""
                    Case VariantType.Char, VariantType.String
                        ' Quotes inside text are doubled, so He said "hi" is written as "He said
                        ' ""hi""" and a comma inside text stays within one field.
                        arrPart(indexInLayer) = """" & Replace(arrData(indexOutLayer)(indexInLayer), """", """""") & """"
                    Case VariantType.Date
                        ' Dates always use a 24-hour, slash-separated format that does not depend
                        ' on the machine's culture, e.g. 2:05 PM becomes 14:05:00.
                        arrPart(indexInLayer) = CDate(arrData(indexOutLayer)(indexInLayer)).ToString("yyyy/MM/dd HH:mm:ss")
                    Case Else
                        arrPart(indexInLayer) = arrData(indexOutLayer)(indexInLayer)
                End Select
            Next
            arrLine(indexOutLayer) = Join(arrPart, ",")
        Next

        ' No line break is added after the last row; MyReadCSVString removes one trailing break,
        ' so output from either form reads back as the same rows.
        MyWriteCSVString = Join(arrLine, strNewLine)
    End Function

    ''' <summary>
    ''' Counterpart of MyWriteCSVString: each line, after one trailing break is removed, becomes one
    ''' row split on commas by SplitMixDelimiterString.
    ''' </summary>
    Public Function MyReadCSVString(ByVal strLine As String, _
                                    Optional ByVal bChangeVariant As Boolean = False, _
                                    Optional ByVal strNewLine As String = vbNewLine) As Object
        Dim arrPart() As String, arrData() As Object
        Dim indexOutLayer As Integer

        If Right(strLine, Len(strNewLine)) = strNewLine Then strLine = Left(strLine, Len(strLine) - Len(strNewLine))
        arrPart = Split(strLine, strNewLine)

        ReDim arrData(UBound(arrPart))
        For indexOutLayer = 0 To UBound(arrPart)
            arrData(indexOutLayer) = SplitMixDelimiterString(arrPart(indexOutLayer), ",", bChangeVariant)
        Next

        MyReadCSVString = arrData
    End Function

    '取得應用程式所在路徑
    Public Function MyGetAppPath() As String
        Dim strPath As String, indexPart As Integer
        Dim arrPart() As String

        ' When the program runs from a build output folder, the project folder is returned
        ' instead, so data files beside the project are found while debugging too.
        strPath = System.Windows.Forms.Application.StartupPath
        ' The suffixes are compared against the lower-cased path, so "C:\Proj\bin\Debug" becomes
        ' "C:\Proj"; only the first matching suffix is removed.
        arrPart = {"\bin", "\bin\release", "\bin\debug"}
        For indexPart = 0 To arrPart.Length - 1
            If Right(LCase(strPath), arrPart(indexPart).Length) = arrPart(indexPart) Then
                strPath = Left(strPath, strPath.Length - arrPart(indexPart).Length)
                Exit For
            End If
        Next
        MyGetAppPath = strPath
    End Function

    '讀取真實檔案位置
    Public Function MyGetTruePath(ByVal strFilename As String, Optional ByVal strSource As String = "", Optional ByVal strTarget As String = "") As String
        Dim splSource() As String, splTarget() As String
        Dim indexLayer As Integer, indexInstr As Integer
        Dim strFilenameLCase As String

        ' Both lists are split on "|" and paired by position, and the token "$(AppPath)" is always
        ' added as the last pair mapped to MyGetAppPath. The source and target lists must
        ' therefore have the same number of pieces, or the tokens line up with the wrong targets.
        splSource = Split(strSource & "|$(AppPath)", "|")
        splTarget = Split(strTarget & "|" & modFileTool.MyGetAppPath, "|")

        strFilenameLCase = LCase(strFilename)
        ' Empty source pieces, such as the one an empty strSource leaves, are skipped so that they
        ' never match.
        For indexLayer = 0 To UBound(splSource)
            If splSource(indexLayer).Length > 0 Then
                ' Matching ignores case but keeps the case of the text around each match, and the
                ' loop runs until no match is left: with source "%DATA%" and target "D:\data",
                ' "%data%\x.txt" becomes "D:\data\x.txt".
                Do
                    strSource = LCase(splSource(indexLayer))
                    indexInstr = InStr(strFilenameLCase, strSource)
                    If indexInstr > 0 Then
                        strFilename = Left(strFilename, indexInstr - 1) & splTarget(indexLayer) & Mid(strFilename, (indexInstr + splSource(indexLayer).Length))
                        strFilenameLCase = LCase(strFilename)
                    End If
                Loop While indexInstr > 0
            End If
        Next

        MyGetTruePath = strFilename
    End Function

    Public Function MyGetFullPath(ByVal strPath As String) As String
        MyGetFullPath = System.IO.Path.GetFullPath(strPath)
    End Function

    Public Function MyGetPathName(ByVal strFilename As String) As String
        Dim indexPath As Integer

        ' Forward slashes are turned into backslashes first, so the returned folder always uses
        ' backslashes. The separator itself is dropped: "C:\a\b.txt" gives "C:\a", "C:\" gives
        ' "C:", and a bare name gives "".
        strFilename = Replace(strFilename, "/", "\")
        indexPath = InStrRev(strFilename, "\")
        If indexPath > 0 Then
            MyGetPathName = Left(strFilename, indexPath - 1)
        Else
            MyGetPathName = ""
        End If
    End Function
    '取得檔案名稱，含副檔名
    Public Function MyGetFileName(ByVal strFilename As String) As String
        Dim indexPath As Integer

        ' Only backslashes split the name here, unlike MyGetPathName; "C:\a\b.txt" gives "b.txt"
        ' and a path ending in "\" gives "".
        indexPath = InStrRev(strFilename, "\")
        If indexPath > 0 Then
            MyGetFileName = Mid(strFilename, indexPath + 1)
        Else
            MyGetFileName = strFilename
        End If
    End Function
    '取得檔案名稱，不含副檔名
    Public Function MyGetFileFirstName(ByVal strFilename As String) As String
        Dim indexExtendName As Integer

        ' The folder part is removed first, so dots in folder names do not count; the last dot
        ' splits the name, so "a.tar.gz" gives "a.tar".
        strFilename = modFileTool.MyGetFileName(strFilename)
        indexExtendName = InStrRev(strFilename, ".")
        If indexExtendName > 0 Then
            MyGetFileFirstName = Left(strFilename, indexExtendName - 1)
        Else
            MyGetFileFirstName = strFilename
        End If
    End Function
    '取得副檔名
    Public Function MyGetFileExtendName(ByVal strFilename As String) As String
        Dim indexExtendName As Integer

        ' The last dot anywhere in the string is used, so "x.tar.gz" gives "gz" and a name with no
        ' dot gives "".
        indexExtendName = InStrRev(strFilename, ".")
        If indexExtendName > 0 Then
            MyGetFileExtendName = Mid(strFilename, indexExtendName + 1)
        Else
            MyGetFileExtendName = ""
        End If
    End Function

    '創立目錄
    Public Function MyCreateDirectory(ByVal strPath As String) As Boolean
        Try
            ' All missing parent folders are created as well, and a folder that already exists
            ' still returns True; any exception returns False.
            System.IO.Directory.CreateDirectory(strPath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    '複製檔案
    Public Function MyFileCopy(ByVal sourceFileName As String, ByVal destFileName As String, Optional ByVal bOverWrite As Boolean = True) As Boolean
        Try
            ' The destination folder is created first so that copying into a new folder works; the
            ' result of that step is not checked, and a failure shows up as an exception from the
            ' copy.
            modFileTool.MyCreateDirectory(modFileTool.MyGetPathName(destFileName))
            System.IO.File.Copy(sourceFileName, destFileName, bOverWrite)
        Catch
            Return False
        End Try
        Return True
    End Function

    '傳回資料庡內資料夾
    Public Function MyDirDirectory(ByVal strPath As String) As String()
        Dim bExist As Boolean
        Dim bFileExist As Boolean, strFile As String
        Dim strResult() As String

        ' An existing folder lists all of its direct subfolders; any other path is split, and its
        ' last part is used as a pattern in its parent, so "C:\data\log*" lists the subfolders of
        ' C:\data whose names start with "log".
        bExist = System.IO.Directory.Exists(strPath)
        If bExist Then
            bFileExist = True
            strFile = "*"
        Else
            bFileExist = False
            strFile = modFileTool.MyGetFileName(strPath)
            strPath = modFileTool.MyGetPathName(strPath)
        End If

        ' GetDirectories returns each match joined to strPath, so the results are full paths,
        ' unlike the bare names that MyDir returns.
        strResult = System.IO.Directory.GetDirectories(strPath, strFile)
        MyDirDirectory = strResult
    End Function

    ''' <summary>
    ''' Returns entry names relative to the searched folder, or Nothing when nothing matches. With
    ''' bSearchSub, each listed entry that is a folder is searched again with the same name pattern,
    ''' and its results come back prefixed with that folder's name.
    ''' </summary>
    Public Function MyDir(ByVal strFilename As String, _
                        Optional ByVal Attributes As FileAttribute = FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Directory Or FileAttribute.Archive, _
                        Optional ByVal bSearchSub As Boolean = False) As Object
        Dim arrResults() As String, indexFile As Integer, strPath As String, strDir As String
        Dim indexFileUBound As Integer = -1, arrSubResults() As Object
        Dim strFileName2 As String
        Dim indexSubPath As Integer

        ReDim arrResults(0)
        strPath = modFileTool.MyGetPathName(strFilename)
        strDir = modFileTool.MyGetFileName(strFilename)
        ' A trailing "\" lists everything, and a name with ".", "*" or "?" is used as a pattern as
        ' it stands. Any other name must exist, since GetAttr throws if it does not, and a folder
        ' is listed by its contents, as if it had a trailing "\": it is then strPath itself.
        If Right(strFilename, 1) = "\" Then
            strFilename = strFilename & "*.*"
        ElseIf InStrRev(strFilename, ".") > 0 Or InStrRev(strFilename, "*") > 0 Or InStrRev(strFilename, "?") > 0 Then
        ElseIf FileSystem.GetAttr(strFilename) And FileAttribute.Directory Then
            strPath = strFilename
            strDir = ""
            strFilename = strFilename & "\*.*"
        End If
        ' FileSystem.Dir keeps one shared search state, and Dir() with no argument goes on with
        ' the last pattern, so this loop must finish before any recursive MyDir call starts a new
        ' search.
        strFileName2 = FileSystem.Dir(strFilename, Attributes)
        If strFileName2 = "" Then Return Nothing
        Do While strFileName2 <> ""
            indexFileUBound = indexFileUBound + 1
            ReDim Preserve arrResults(indexFileUBound)
            arrResults(indexFileUBound) = strFileName2
            strFileName2 = FileSystem.Dir()
        Loop

        ' Only entries that are already in the listing are descended into, so the pattern and
        ' Attributes must both let folders through. For "C:\d\" holding a.txt and sub\b.txt, the
        ' result is a.txt, sub, then sub\b.txt.
        If bSearchSub Then
            ReDim arrSubResults(indexFileUBound)
            For indexFile = 0 To indexFileUBound
                If (FileSystem.GetAttr(strPath & "\" & arrResults(indexFile)) And FileAttribute.Directory) Then
                    ' When the input named a folder or ended in "\", strDir is empty, so the path
                    ' passed down ends in "\" and lists the whole subfolder.
                    arrSubResults(indexFile) = MyDir(strPath & "\" & arrResults(indexFile) & "\" & strDir, Attributes, bSearchSub)
                    If Not IsNothing(arrSubResults(indexFile)) Then
                        For indexSubPath = 0 To UBound(arrSubResults(indexFile))
                            arrSubResults(indexFile)(indexSubPath) = arrResults(indexFile) & "\" & arrSubResults(indexFile)(indexSubPath)
                        Next
                    End If
                End If
            Next

            ' The results of each subfolder are added after all top-level names, in the order of
            ' the top-level listing.
            For indexFile = 0 To UBound(arrSubResults)
                If Not IsNothing(arrSubResults(indexFile)) Then
                    For indexSubPath = 0 To UBound(arrSubResults(indexFile))
                        indexFileUBound = indexFileUBound + 1
                        ReDim Preserve arrResults(indexFileUBound)
                        arrResults(indexFileUBound) = arrSubResults(indexFile)(indexSubPath)
                    Next
                End If
            Next
        End If
        Return arrResults
    End Function

    ''' <summary>
    ''' strNewName is a bare name that is kept in the same folder as the source. False is returned
    ''' when the source is missing, when the new name already exists, or when the move throws.
    ''' </summary>
    Public Function MyRenameFile(ByVal strFullPath As String, ByVal strNewName As String) As Boolean
        Dim bResult As Boolean, strPath As String

        bResult = False
        If System.IO.File.Exists(strFullPath) Then
            strPath = modFileTool.MyGetPathName(strFullPath) & "\" & strNewName
            If System.IO.File.Exists(strPath) Then Return bResult

            Try
                System.IO.File.Move(strFullPath, strPath)
                bResult = True
            Catch
            End Try
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Works the same as MyRenameFile but for folders: the new name stays in the same parent
    ''' folder, and an existing target gives False.
    ''' </summary>
    Public Function MyRenameDirectory(ByVal strFullPath As String, ByVal strNewName As String) As Boolean
        Dim bResult As Boolean, strPath As String

        bResult = False
        If System.IO.Directory.Exists(strFullPath) Then
            strPath = modFileTool.MyGetPathName(strFullPath) & "\" & strNewName
            If System.IO.Directory.Exists(strPath) Then Return bResult

            Try
                System.IO.Directory.Move(strFullPath, strPath)
                bResult = True
            Catch
            End Try
        End If
        Return bResult
    End Function

    Public Function MyDeleteDirectory(ByVal strFullPath As String) As Boolean
        Dim bResult As Boolean

        bResult = False
        If System.IO.Directory.Exists(strFullPath) Then
            ' The delete is recursive and is not wrapped in Try, so errors such as a locked file
            ' reach the caller; False means only that the folder did not exist.
            System.IO.Directory.Delete(strFullPath, True)
            bResult = True
        End If
        Return bResult
    End Function

    Public Function MyDeleteFile(ByVal strFilename As String) As Boolean
        Dim bResult As Boolean

        bResult = False
        ' False covers both a missing file and a delete that throws.
        If System.IO.File.Exists(strFilename) Then
            Try
                System.IO.File.Delete(strFilename)
                bResult = True
            Catch
            End Try
        End If
        Return bResult
    End Function

    '檢查檔名是否存在
    Public Function IsFileExist(ByVal lpFilename As String) As Boolean
        IsFileExist = System.IO.File.Exists(lpFilename)
    End Function

    '檢查目錄否存在
    Public Function IsDirectoryExist(ByVal lpPathname As String) As Boolean
        IsDirectoryExist = System.IO.Directory.Exists(lpPathname)
    End Function

    Public Function MyAppendTextToFile(ByVal strText As String, ByVal lpFilename As String, _
            Optional ByVal srcCodePage As enuStandardCodePages = enuStandardCodePages.SCP_big5, _
            Optional ByVal bAddHeader As Boolean = True) As Object
        Dim arrBytes() As Byte, bExistFile As Boolean
        Dim lFileSeek As Long

        bExistFile = IsFileExist(lpFilename)

        '檔案不存在，加入附加字串在開頭
        lFileSeek = 0
        If IsNothing(strText) Then strText = ""
        ' The U+FEFF marker is added only when this call creates the file and only for the four
        ' listed code pages, so appending to an existing file never puts a marker in the middle of
        ' it.
        If (Not bExistFile) And bAddHeader Then
            Select Case srcCodePage
                Case enuStandardCodePages.SCP_CP_Big_Endian_Unicode, enuStandardCodePages.SCP_CP_Default_Windows, enuStandardCodePages.SCP_CP_UTF7, enuStandardCodePages.SCP_CP_UTF8
                    strText = ChrW(&HFEFF) & strText
            End Select
        End If

        ' -1 tells MySaveBinaryFile to move to the current end of the file; together with
        ' OpenOrCreate, which does not truncate, this makes the write an append.
        If bExistFile Then
            '開啟檔案尾寫檔，解決第一行前貼上的問題
            lFileSeek = -1
        End If

        arrBytes = StringToBytes(strText, srcCodePage)
        MyAppendTextToFile = MySaveBinaryFile(arrBytes, lpFilename, lFileSeek, System.IO.FileMode.OpenOrCreate)
    End Function

    ''' <summary>
    ''' Replaces the whole file, since MySaveBinaryFile defaults to FileMode.Create. For the four
    ''' listed code pages the marker is added whenever bAddHeader is set.
    ''' </summary>
    Public Function MySaveFullTextFile(ByVal strText As String, ByVal lpFilename As String, _
            Optional ByVal srcCodePage As enuStandardCodePages = enuStandardCodePages.SCP_big5, _
            Optional ByVal bAddHeader As Boolean = True) As Object
        Dim arrBytes() As Byte

        If IsNothing(strText) Then strText = ""
        If bAddHeader Then
            Select Case srcCodePage
                Case enuStandardCodePages.SCP_CP_Big_Endian_Unicode, enuStandardCodePages.SCP_CP_Default_Windows, enuStandardCodePages.SCP_CP_UTF7, enuStandardCodePages.SCP_CP_UTF8
                    strText = ChrW(&HFEFF) & strText
            End Select
        End If
        arrBytes = StringToBytes(strText, srcCodePage)
        MySaveFullTextFile = MySaveBinaryFile(arrBytes, lpFilename)
    End Function

    ''' <summary>
    ''' Creates the target folder when it is missing, opens the file in nFileMode, moves to
    ''' hFileSeek when it is positive, and writes the whole array; a Nothing array leaves the opened
    ''' or created file unwritten.
    ''' </summary>
    Public Function MySaveBinaryFile(ByVal arrBytes() As Byte, ByVal lpFilename As String, _
            Optional ByVal hFileSeek As Long = 0, Optional ByVal nFileMode As System.IO.FileMode = IO.FileMode.Create) As Object
        Dim fsOutput As FileStream

        If Not IsDirectoryExist(MyGetPathName(lpFilename)) Then MyCreateDirectory(MyGetPathName(lpFilename))
        '開啟檔案尾寫檔，解決第一行前貼上的問題，所以必須要參考原檔大小
        If hFileSeek = -1 Then hFileSeek = FileLen(lpFilename)
        ' FileLen on the line above throws for a missing file, so -1 is only valid for a file that
        ' already exists, which MyAppendTextToFile checks before it passes -1.
        fsOutput = New FileStream(lpFilename, nFileMode)
        If hFileSeek > 0 Then
            fsOutput.Position = hFileSeek
        End If
        If Not IsNothing(arrBytes) Then
            fsOutput.Write(arrBytes, 0, UBound(arrBytes) + 1)
        End If
        fsOutput.Close()
        fsOutput.Dispose()

    End Function

    Public Function MyGetBinaryFile(ByVal lpFilename As String, _
                           Optional ByVal hFileSeek As Long = 0, _
                           Optional ByVal GetLen As Long = 0) As Byte()
        Dim bytesFile As Byte()
        Dim nLen As Long

        Dim fileInfo As IO.FileInfo = New System.IO.FileInfo(lpFilename)

        ' A missing file, an empty file, and any exception while reading all give Nothing and not
        ' an empty array.
        If Not fileInfo.Exists Then Return Nothing
        Dim fsInput As FileStream = Nothing
        Try
            nLen = fileInfo.Length
            If nLen = 0 Then Return Nothing
            ' The count is what remains after hFileSeek, and GetLen > 0 caps it. A 100-byte file
            ' read from 90 with GetLen 20 gives 10 bytes.
            nLen = nLen - hFileSeek
            If GetLen > 0 Then
                If nLen > GetLen Then nLen = GetLen
            End If
            ' FileShare.ReadWrite allows the file to be read while another process has it open for
            ' writing.
            fsInput = fileInfo.Open(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            ReDim bytesFile(nLen - 1)
            fsInput.Position = hFileSeek
            fsInput.Read(bytesFile, 0, nLen)
            fsInput.Close()
            fsInput.Dispose()
            Return bytesFile
        Catch ex As System.Exception
            ' The stream is closed even when the read fails.
            If Not IsNothing(fsInput) Then fsInput.Close()
        End Try

    End Function

    Public Function MyGetFullTextFile(ByVal lpFilename As String, _
            Optional ByVal srcCodePage As enuStandardCodePages = enuStandardCodePages.SCP_big5) As String
        Dim arrBytes() As Byte

        arrBytes = MyGetBinaryFile(lpFilename)
        ' SCP_Auto picks the code page from the leading bytes; every other value is used as given.
        If srcCodePage = enuStandardCodePages.SCP_Auto Then
            srcCodePage = DetectCodePageByHeader(arrBytes)
            Select Case srcCodePage
                Case enuStandardCodePages.SCP_CP_UTF7, enuStandardCodePages.SCP_CP_UTF8, enuStandardCodePages.SCP_CP_Default_Windows, enuStandardCodePages.SCP_CP_Big_Endian_Unicode
                    ' For these four code pages the first character of the decoded text is
                    ' dropped, matching the U+FEFF that the save methods put first for the same
                    ' four. In the non-automatic branch below no character is removed.
                    MyGetFullTextFile = Mid(BytesToString(BytesChangeCodePages(arrBytes, srcCodePage, enuStandardCodePages.SCP_CP_Default_Windows), enuStandardCodePages.SCP_CP_Default_Windows), 2)
                Case Else
                    MyGetFullTextFile = BytesToString(BytesChangeCodePages(arrBytes, srcCodePage, enuStandardCodePages.SCP_CP_Default_Windows), enuStandardCodePages.SCP_CP_Default_Windows)
            End Select
        Else
            MyGetFullTextFile = BytesToString(BytesChangeCodePages(arrBytes, srcCodePage, enuStandardCodePages.SCP_CP_Default_Windows), enuStandardCodePages.SCP_CP_Default_Windows)
        End If
    End Function

    '一般檔案傳回數個strings
    Public Function MyGetMultiLineFile(ByVal lpFilename As String, _
            Optional ByVal wFlags As enuNoGetData = enuNoGetData.No_Default, _
            Optional ByVal srcCodePage As enuStandardCodePages = enuStandardCodePages.SCP_big5, _
            Optional ByVal strNewLine As String = vbNewLine) As String()
        Dim arrMultiLine() As String

        ' The text is split on strNewLine without trimming a trailing break first, unlike the CSV
        ' readers, so a file that ends in a break gives a final empty line unless No_Null_Line
        ' removes it.
        arrMultiLine = RemoveUnSelectLine(Split(MyGetFullTextFile(lpFilename, srcCodePage), strNewLine), wFlags)

        Return arrMultiLine
    End Function

    ''' <summary>
    ''' The caller's array elements are changed in place when comments are stripped, since the array
    ''' is shared even though it is passed ByVal. The result holds only the kept lines in their
    ''' order, and it is empty when no line is kept.
    ''' </summary>
    Public Function RemoveUnSelectLine(ByVal arrMultiLine() As String, _
            Optional ByVal wFlags As enuNoGetData = enuNoGetData.No_Default) As String()
        Dim arrResult() As String
        Dim bGet As Boolean, bComment As Boolean, indexLine As Integer, indexResult As Integer, indexComment As Integer

        ReDim arrResult(UBound(arrMultiLine))
        indexResult = -1
        For indexLine = 0 To UBound(arrMultiLine)
            bGet = True
            If wFlags And enuNoGetData.No_Common Then
                bComment = False
                ' The text is cut at the first single quote, so "x = 1 ' set" keeps "x = 1 " and
                ' "' note" becomes empty.
                indexComment = InStr(arrMultiLine(indexLine), "'")
                If indexComment > 0 Then
                    bComment = True
                    arrMultiLine(indexLine) = Left(arrMultiLine(indexLine), indexComment - 1)
                End If
                ' "rem " is matched ignoring case and anywhere in the line, not only at its start,
                ' and the line is cut before it.
                indexComment = InStr(LCase(arrMultiLine(indexLine)), "rem ")
                If indexComment > 0 Then
                    bComment = True
                    arrMultiLine(indexLine) = Left(arrMultiLine(indexLine), indexComment - 1)
                End If
                ' A line is dropped only when a comment was found and nothing but spaces is left,
                ' so a line that was blank from the start is kept by this flag alone.
                If bComment And Len(Trim(arrMultiLine(indexLine))) = 0 Then bGet = False
            End If

            If wFlags And enuNoGetData.No_Null_Line Then
                ' NUL characters are removed before the emptiness test, so a line of only padding
                ' NULs and spaces counts as blank.
                If Len(Trim(Replace(arrMultiLine(indexLine), ChrW(&H0), ""))) = 0 Then bGet = False
            End If

            If bGet Then
                indexResult = indexResult + 1
                arrResult(indexResult) = arrMultiLine(indexLine)
            End If
        Next
        ReDim Preserve arrResult(indexResult)

        Return arrResult
    End Function

End Module
