Imports System.Text

''' <summary>
''' Code page conversion and line splitting for the text readers and writers of modFileTool.
''' </summary>
Module modStringTool
    ''' <summary>
    ''' Windows code page numbers. SCP_Auto is no code page: it means "decide from the byte order
    ''' mark" (see DetectCodePageByHeader).
    ''' </summary>
    Public Enum enuStandardCodePages
        SCP_Auto = -1
        SCP_big5 = 950
        SCP_CP_UTF7 = 65000
        SCP_CP_UTF8 = 65001
        SCP_CP_Default_Windows = 1200 '      UTF-16 LE
        SCP_CP_Big_Endian_Unicode = 1201 '   UTF-16 BE
    End Enum

    Public Function StringToBytes(ByVal strText As String, ByVal nCodePage As enuStandardCodePages) As Byte()
        Return Encoding.GetEncoding(nCodePage).GetBytes(strText)
    End Function

    ''' <summary>
    ''' Nothing, as MyGetBinaryFile gives for an empty file, reads as an empty string.
    ''' </summary>
    Public Function BytesToString(ByVal arrBytes() As Byte, ByVal nCodePage As enuStandardCodePages) As String
        If IsNothing(arrBytes) Then Return ""
        Return Encoding.GetEncoding(nCodePage).GetString(arrBytes)
    End Function

    Public Function BytesChangeCodePages(ByVal arrBytes() As Byte, ByVal srcCodePage As enuStandardCodePages, ByVal dstCodePage As enuStandardCodePages) As Byte()
        If IsNothing(arrBytes) Then Return Nothing
        Return Encoding.Convert(Encoding.GetEncoding(srcCodePage), Encoding.GetEncoding(dstCodePage), arrBytes)
    End Function

    ''' <summary>
    ''' The byte order marks of UTF-8, UTF-16 LE, UTF-16 BE and UTF-7; without one, SCP_big5.
    ''' </summary>
    Public Function DetectCodePageByHeader(ByVal arrBytes() As Byte) As enuStandardCodePages
        If IsNothing(arrBytes) Then Return enuStandardCodePages.SCP_big5
        If arrBytes.Length >= 3 AndAlso arrBytes(0) = &HEF AndAlso arrBytes(1) = &HBB AndAlso arrBytes(2) = &HBF Then
            Return enuStandardCodePages.SCP_CP_UTF8
        ElseIf arrBytes.Length >= 2 AndAlso arrBytes(0) = &HFF AndAlso arrBytes(1) = &HFE Then
            Return enuStandardCodePages.SCP_CP_Default_Windows
        ElseIf arrBytes.Length >= 2 AndAlso arrBytes(0) = &HFE AndAlso arrBytes(1) = &HFF Then
            Return enuStandardCodePages.SCP_CP_Big_Endian_Unicode
        ElseIf arrBytes.Length >= 4 AndAlso arrBytes(0) = &H2B AndAlso arrBytes(1) = &H2F AndAlso arrBytes(2) = &H76 _
                AndAlso InStr("89+/", ChrW(arrBytes(3))) > 0 Then
            Return enuStandardCodePages.SCP_CP_UTF7
        End If
        Return enuStandardCodePages.SCP_big5
    End Function

    ''' <summary>
    ''' Splits one line into fields at strDelimiter. strQualifier, when given, encloses a field that
    ''' may hold the delimiter and is dropped (doubled inside it, it stands for itself); Nothing
    ''' splits plainly. bContinue makes a run of delimiters count as one; bChangeVariant turns
    ''' numeric fields into numbers.
    ''' </summary>
    Public Function InstrString(ByVal strLine As String, ByVal strDelimiter As String, _
                Optional ByVal strQualifier As String = Nothing, _
                Optional ByVal bContinue As Boolean = False, _
                Optional ByVal bChangeVariant As Boolean = False) As Object()
        Dim arrFields As New List(Of Object)
        Dim sbField As New StringBuilder
        Dim bQuoted As Boolean, bInQuote As Boolean, bDelimiterLast As Boolean
        Dim indexChar As Integer = 0

        If IsNothing(strLine) Then strLine = ""
        Do While indexChar < strLine.Length
            If Len(strQualifier) > 0 AndAlso String.CompareOrdinal(strLine, indexChar, strQualifier, 0, strQualifier.Length) = 0 Then
                If bInQuote AndAlso String.CompareOrdinal(strLine, indexChar + strQualifier.Length, strQualifier, 0, strQualifier.Length) = 0 Then
                    ' Inside a qualified field a doubled qualifier stands for one, as MyWriteCSVString
                    ' writes it.
                    sbField.Append(strQualifier)
                    indexChar += strQualifier.Length
                Else
                    bInQuote = Not bInQuote
                End If
                bQuoted = True
                bDelimiterLast = False
                indexChar += strQualifier.Length
            ElseIf Not bInQuote AndAlso String.CompareOrdinal(strLine, indexChar, strDelimiter, 0, strDelimiter.Length) = 0 Then
                If Not (bContinue And bDelimiterLast) Then
                    arrFields.Add(FieldValue(sbField.ToString(), bQuoted, bChangeVariant))
                End If
                sbField.Length = 0
                bQuoted = False
                bDelimiterLast = True
                indexChar += strDelimiter.Length
            Else
                sbField.Append(strLine(indexChar))
                bDelimiterLast = False
                indexChar += 1
            End If
        Loop
        arrFields.Add(FieldValue(sbField.ToString(), bQuoted, bChangeVariant))
        Return arrFields.ToArray()
    End Function

    ''' <summary>
    ''' One CSV line as MyWriteCSVString writes it: a field in double quotes may hold commas, loses
    ''' its quotes and stays a string.
    ''' </summary>
    Public Function SplitMixDelimiterString(ByVal strLine As String, ByVal strDelimiter As String, _
                Optional ByVal bChangeVariant As Boolean = False) As Object()
        Return InstrString(strLine, strDelimiter, """", False, bChangeVariant)
    End Function

    Private Function FieldValue(ByVal strField As String, ByVal bQuoted As Boolean, ByVal bChangeVariant As Boolean) As Object
        If bChangeVariant AndAlso Not bQuoted AndAlso IsNumeric(strField) Then Return CDbl(strField)
        Return strField
    End Function
End Module
