' Converts between integer values and fixed-width uppercase hexadecimal text, and between empty
' and null strings. The scalar formatters pad to two hex digits per byte, so a Byte gives 2
' characters, an Int16 gives 4 and an Int32 gives 8. The array formatters join those same widths
' with no separators. HexStrToByteArray reverses ByteArrayToHexStr. Failures come back as an empty
' result rather than an exception, unless strict checking is requested.
Imports System.Text

<System.Runtime.InteropServices.ComVisible(False)>
Public Class CRTConvStr

  Public Shared Function GetByteHexStr(aByte As Byte) As String
    Return String.Format("{0:X2}", aByte)
  End Function

  Public Shared Function GetShortHexStr(aShort As Int16) As String
    ' Negative values print as their 16-bit two's complement, so -1 gives "FFFF" and never a minus
    ' sign.
    Return String.Format("{0:X4}", aShort)
  End Function

  Public Shared Function GetIntegerHexStr(anInt As Int32) As String
    Return String.Format("{0:X8}", anInt)
  End Function

  Public Shared Function GetObjectHexStr(aVar As Object) As String
    ' Only the exact boxed types Byte, Int16 and Int32 match; any other type, and Nothing, returns
    ' Nothing.
    If TypeOf (aVar) Is Byte Then
      Return GetByteHexStr(CByte(aVar))
    ElseIf TypeOf (aVar) Is Int16 Then
      Return GetShortHexStr(CShort(aVar))
    ElseIf TypeOf (aVar) Is Int32 Then
      Return GetIntegerHexStr(CInt(aVar))
    Else
      Return Nothing
    End If
  End Function

  Public Shared Function HexStrToByteArray(aValue As String, Optional bStrictCheck As Boolean = False) As Byte()
    Try
      Dim aByteArray() As Byte = {}
      If aValue.Length > 1 Then
        ' Each byte takes two characters, and a trailing odd character is dropped. For example,
        ' "0A1" has length 3, so aMaxIndex is 0 and the result is the single byte 0x0A. Strings
        ' shorter than two characters give an empty array.
        Dim aMaxIndex As Integer = aValue.Length \ 2 - 1
        ReDim aByteArray(aMaxIndex)
        For i As Integer = 0 To aMaxIndex Step 1
          aByteArray(i) = Byte.Parse(aValue.Substring(2 * i, 2), System.Globalization.NumberStyles.HexNumber)
        Next
      End If
      Return aByteArray
    Catch aError As SystemException
      If bStrictCheck Then
        Throw aError
      End If
      Return New Byte() {}
    End Try
  End Function

  Public Shared Function ByteArrayToHexStr(anArray As Object) As String
    Try
      ' A Nothing argument or anything other than a Byte() throws and yields String.Empty; {&H0A,
      ' &HFF} gives "0AFF" and an empty array gives "".
      Dim aByteArray As Byte() = DirectCast(anArray, Byte())
      Dim aMinIndex As Integer = aByteArray.GetLowerBound(0)
      Dim aMaxIndex As Integer = aByteArray.GetUpperBound(0)
      Dim aStrBuilder As New StringBuilder((aMaxIndex - aMinIndex + 1) * 2)
      For i As Integer = aMinIndex To aMaxIndex Step 1
        aStrBuilder.AppendFormat("{0:X2}", aByteArray(i))
      Next
      Return aStrBuilder.ToString
    Catch aError As SystemException
      Return String.Empty
    End Try
  End Function

  Public Shared Function ShortArrayToHexStr(anArray As Object) As String
    Try
      Dim aShortArray As Int16() = DirectCast(anArray, Int16())
      Dim aMinIndex As Integer = aShortArray.GetLowerBound(0)
      Dim aMaxIndex As Integer = aShortArray.GetUpperBound(0)
      Dim aStrBuilder As New StringBuilder((aMaxIndex - aMinIndex + 1) * 4)
      For i As Integer = aMinIndex To aMaxIndex Step 1
        aStrBuilder.AppendFormat("{0:X4}", aShortArray(i))
      Next
      Return aStrBuilder.ToString
    Catch aError As SystemException
      Return String.Empty
    End Try
  End Function

  Public Shared Function IntegerArrayToHexStr(anArray As Object) As String
    Try
      Dim anIntArray As Int32() = DirectCast(anArray, Int32())
      Dim aMinIndex As Integer = anIntArray.GetLowerBound(0)
      Dim aMaxIndex As Integer = anIntArray.GetUpperBound(0)
      Dim aStrBuilder As New StringBuilder((aMaxIndex - aMinIndex + 1) * 8)
      For i As Integer = aMinIndex To aMaxIndex Step 1
        aStrBuilder.AppendFormat("{0:X8}", anIntArray(i))
      Next
      Return aStrBuilder.ToString
    Catch aError As SystemException
      Return String.Empty
    End Try
  End Function

  Public Shared Function EmptyStringToNothing(aStr As String) As String
    If Not aStr Is Nothing Then
      If aStr.Length = 0 Then
        aStr = Nothing
      End If
    End If
    Return aStr
  End Function

  Public Shared Function NothingToEmptyString(aStr As String) As String
    If aStr Is Nothing Then
      aStr = String.Empty
    End If
    Return aStr
  End Function

End Class
