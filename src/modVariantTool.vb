Imports System.Text

''' <summary>
''' Values to bytes and back for the Object overloads of modCompressTools. Strings are UTF-16 and
''' numbers are their in-memory bytes, little-endian unless bBigEndian is set; a byte array stays
''' as it is.
''' </summary>
Public Module modVariantTool
    ''' <summary>
    ''' Dispatches on VarType, so only the types listed here are accepted. A Byte() comes back as
    ''' the same array object, not a copy. A string gives UTF-16 code units with no byte order mark.
    ''' Each number gives exactly its size in bytes: 1, 2, 4, 8, 4 or 8.
    ''' </summary>
    Public Function ObjectToByte(ByVal objValue As Object, Optional ByVal bBigEndian As Boolean = False) As Byte()
        Dim arrBytes() As Byte

        ' A byte array's VarType is Byte plus vbArray. Arrays of any other element type, Boolean,
        ' Date, Decimal and every other type fall to Case Else and throw.
        Select Case VarType(objValue)
            Case VariantType.Byte + vbArray
                Return objValue
            Case VariantType.String
                ' Strings return before the reversal at the end. BigEndianUnicode already orders
                ' the bytes inside each character, and reversing the whole array would also
                ' reverse the characters.
                Return If(bBigEndian, Encoding.BigEndianUnicode, Encoding.Unicode).GetBytes(CStr(objValue))
            Case VariantType.Byte
                arrBytes = {CByte(objValue)}
            Case VariantType.Short
                arrBytes = BitConverter.GetBytes(CShort(objValue))
            Case VariantType.Integer
                arrBytes = BitConverter.GetBytes(CInt(objValue))
            Case VariantType.Long
                arrBytes = BitConverter.GetBytes(CLng(objValue))
            Case VariantType.Single
                arrBytes = BitConverter.GetBytes(CSng(objValue))
            Case VariantType.Double
                arrBytes = BitConverter.GetBytes(CDbl(objValue))
            Case Else
                Throw New ArgumentException("不支援的資料型態: " & TypeName(objValue))
        End Select
        ' Reversing the whole array turns the low-byte-first output into high-byte-first. For
        ' example, Integer &H1020304 goes from 04 03 02 01 to 01 02 03 04.
        If bBigEndian Then Array.Reverse(arrBytes)
        Return arrBytes
    End Function

    ''' <summary>
    ''' The inverse of ObjectToByte when given the same type and bBigEndian. With the default type
    ''' the caller's array comes back as it is.
    ''' </summary>
    Public Function ByteToVariant(ByVal arrBytes() As Byte, Optional ByVal nVarType As VariantType = VariantType.Byte + vbArray, Optional ByVal bBigEndian As Boolean = False) As Object
        Select Case nVarType
            Case VariantType.Byte + vbArray
                Return arrBytes
            Case VariantType.String
                Return If(bBigEndian, Encoding.BigEndianUnicode, Encoding.Unicode).GetString(arrBytes)
        End Select

        ' The array is cloned so that the reversal below never changes the caller's array.
        Dim arrValue() As Byte = arrBytes.Clone()
        If bBigEndian Then Array.Reverse(arrValue)
        Select Case nVarType
            Case VariantType.Byte
                ' Reads only index 0 of the possibly reversed copy. With bBigEndian, {1, 2} gives
                ' 2.
                Return arrValue(0)
            Case VariantType.Short
                ' Each BitConverter read starts at index 0. An array shorter than the type's size
                ' throws an ArgumentException.
                Return BitConverter.ToInt16(arrValue, 0)
            Case VariantType.Integer
                Return BitConverter.ToInt32(arrValue, 0)
            Case VariantType.Long
                Return BitConverter.ToInt64(arrValue, 0)
            Case VariantType.Single
                Return BitConverter.ToSingle(arrValue, 0)
            Case VariantType.Double
                Return BitConverter.ToDouble(arrValue, 0)
            Case Else
                Throw New ArgumentException("不支援的資料型態: " & nVarType.ToString())
        End Select
    End Function
End Module
