Option Explicit On
Option Strict On

Imports System
Imports System.IO
Imports System.Text

Namespace Comm


''' <summary>
''' Runtime utility class.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTByteStream

    ''' <summary>
    ''' String coding standards.
    ''' </summary>
    Public Enum RTByteStreamStringCoding
        ''' <summary>
        ''' Packed ASCII stores four 6-bit characters in three bytes and covers only character codes
        ''' 32..95.
        ''' </summary>
        bsscPackedASCII = 0
        bsscASCII = 1
        bsscUTF8 = 2
        bsscUTF16 = 3
    End Enum

    ''' <summary>
    ''' Date coding standards.
    ''' </summary>
    Public Enum RTByteStreamDateCoding
        ''' <summary>
        ''' HART dates take three bytes; DPV1 and FF dates share one seven-byte layout.
        ''' </summary>
        bsdcHARTDate = 0
        bsdcDPV1Date = 1
        bsdcFFDate = 2
    End Enum

    ''' <summary>
    ''' Converts the three LSB of telegram byte to MSB0 HART physical definition in place.
    ''' </summary>
    ''' <param name="aByte">Telegram byte to convert.</param>
    Public Shared Sub LSBToMSB(ByRef aByte As Byte)

        ' Reverses all eight bits, bit 7 to bit 0 through bit 0 to bit 7, so &H01 becomes &H80 and
        ' &H0F becomes &HF0. Applying it twice restores the byte, which the float readers rely on.
        Dim nValue As Integer = CInt(aByte)
        Dim nResult As Integer = (nValue >> 7) And &H1
        nResult = nResult Or ((nValue >> 5) And &H2)
        nResult = nResult Or ((nValue >> 3) And &H4)
        nResult = nResult Or ((nValue >> 1) And &H8)
        nResult = nResult Or ((nValue << 1) And &H10)
        nResult = nResult Or ((nValue << 3) And &H20)
        nResult = nResult Or ((nValue << 5) And &H40)
        nResult = nResult Or ((nValue << 7) And &H80)
        aByte = CByte(nResult)

    End Sub

    ''' <summary>
    ''' Converts the three LSB of telegram byte to MSB0 HART physical definition in place.
    ''' </summary>
    ''' <param name="aSByte">Telegram byte to convert.</param>
    Public Shared Sub LSBToMSB(ByRef aSByte As SByte)

        ' Convert.ToInt32 sign-extends, but each step keeps a single bit, so only the eight low
        ' bits take part; 1 becomes &H80.
        Dim nValue As Integer = Convert.ToInt32(aSByte)
        Dim nResult As Integer = (nValue >> 7) And &H1
        nResult = nResult Or ((nValue >> 5) And &H2)
        nResult = nResult Or ((nValue >> 3) And &H4)
        nResult = nResult Or ((nValue >> 1) And &H8)
        nResult = nResult Or ((nValue << 1) And &H10)
        nResult = nResult Or ((nValue << 3) And &H20)
        nResult = nResult Or ((nValue << 5) And &H40)
        nResult = nResult Or ((nValue << 7) And &H80)
        ' The reversed pattern lies in 0..255; with bit 7 set it is sign-extended to -128..-1 so
        ' Convert.ToSByte does not throw OverflowException.
        If (nResult And &H80) <> 0 Then
            nResult = nResult Or &HFFFFFF00
        End If
        aSByte = Convert.ToSByte(nResult)

    End Sub

    ''' <summary>
    ''' Converts the three LSB of telegram bytes to MSB0 HART physical definition in place.
    ''' </summary>
    ''' <param name="aBytes">Array of bytes to convert.</param>
    Public Shared Sub LSBToMSB(ByVal aBytes() As Byte)

        ' Each byte is reversed on its own; the byte order in the array is left alone.
        For nIndex As Integer = 0 To aBytes.Length - 1
            LSBToMSB(aBytes(nIndex))
        Next

    End Sub

    ''' <summary>
    ''' Converts the three LSB of telegram bytes to MSB0 HART physical definition in place.
    ''' </summary>
    ''' <param name="aBytes">Array of bytes to convert.</param>
    ''' <param name="aIndex">Index of the first byte to convert in aBytes.</param>
    ''' <param name="aCount">Count of bytes to convert.</param>
    Public Shared Sub LSBToMSB(ByVal aBytes() As Byte, ByVal aIndex As Integer, ByVal aCount As Integer)

        ' A zero count is accepted and changes nothing; the range must end at or before the last
        ' element.
        If aIndex < 0 OrElse aCount < 0 OrElse aIndex + aCount - 1 > aBytes.Length - 1 Then
            Throw New ArgumentException("Index and count don't define a valid range.")
        End If
        For nIndex As Integer = aIndex To aIndex + aCount - 1
            LSBToMSB(aBytes(nIndex))
        Next

    End Sub

    ''' <summary>
    ''' Reader and writer are created on demand over this one stream and share its position, so
    ''' after writing, Position must be reset before reading back.
    ''' </summary>
    Private m_Stream As New MemoryStream
    Private m_Reader As BinaryReader = Nothing
    Private m_Writer As BinaryWriter = Nothing

    ''' <summary>
    ''' Convenient binary reader.
    ''' </summary>
    Protected ReadOnly Property Reader() As BinaryReader
        Get
            If m_Reader Is Nothing Then
                m_Reader = New BinaryReader(m_Stream)
            End If
            Return m_Reader
        End Get
    End Property

    ''' <summary>
    ''' Convenient binary writer.
    ''' </summary>
    Protected ReadOnly Property Writer() As BinaryWriter
        Get
            If m_Writer Is Nothing Then
                m_Writer = New BinaryWriter(m_Stream)
            End If
            Return m_Writer
        End Get
    End Property

    ''' <summary>
    ''' Initializes the byte stream's internal byte array.
    ''' </summary>
    ''' <param name="aLength">Length of the byte stream initialized</param>
    ''' <param name="aFillByte">fill byte value to initialize</param>
    ''' <remarks>Position of stream is reset to its origin</remarks>
    Public Sub Init(ByVal aLength As Integer, ByVal aFillByte As Byte)

        ' Only the first aLength bytes are filled, though the buffer may be larger; a negative
        ' length throws.
        m_Stream.SetLength(aLength)
        m_Stream.Position = 0
        ' GetBuffer gives the stream's own array, so filling it needs no copy.
        Dim arrBuffer As Byte() = m_Stream.GetBuffer()
        For nIndex As Integer = 0 To aLength - 1
            arrBuffer(nIndex) = aFillByte
        Next

    End Sub

    ''' <summary>
    ''' Clears the byte stream's internal byte array.
    ''' </summary>
    Public Sub Clear()

        ' Leaves an empty stream at position 0.
        Init(0, 0)

    End Sub

    ''' <summary>
    ''' Reads an unsigned byte from the byte stream.
    ''' </summary>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The unsigned byte value read from the byte stream.</returns>
    Public Function ReadUI1(Optional ByVal aMSB0 As Boolean = False) As Byte

        Dim btResult As Byte = Reader.ReadByte()
        If aMSB0 Then
            LSBToMSB(btResult)
        End If
        Return btResult

    End Function

    ''' <summary>
    ''' Writes an unsigned byte to the byte stream.
    ''' </summary>
    ''' <param name="aValue">The unsigned byte value to write in the byte stream.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteUI1(ByVal aValue As Byte, Optional ByVal aMSB0 As Boolean = False)

        ' aValue is passed ByVal, so the reversal touches only the local copy.
        If aMSB0 Then
            LSBToMSB(aValue)
        End If
        With Writer
            .Write(aValue)
            ' Each write flushes at once so the bytes are in the buffer before it is read, copied
            ' or patched.
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads a signed byte from the byte stream.
    ''' </summary>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The signed byte value read from the byte stream.</returns>
    Public Function ReadI1(Optional ByVal aMSB0 As Boolean = False) As Short

        Dim sbValue As SByte = Reader.ReadSByte()
        If aMSB0 Then
            LSBToMSB(sbValue)
        End If
        ' The result stays in -128..127.
        Dim nResult As Short = Convert.ToInt16(sbValue)
        Return nResult

    End Function

    ''' <summary>
    ''' Writes a signed byte to the byte stream.
    ''' </summary>
    ''' <param name="aValue">The signed byte value to write in the byte stream.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteI1(ByVal aValue As Short, Optional ByVal aMSB0 As Boolean = False)

        ' Values outside -128..127 make Convert.ToSByte throw OverflowException.
        Dim sbValue As SByte = Convert.ToSByte(aValue)
        If aMSB0 Then
            LSBToMSB(sbValue)
        End If
        With Writer
            .Write(sbValue)
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads an unsigned word from the byte stream.
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The unsigned word value read from the byte stream.</returns>
    Public Function ReadUI2(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Integer

        Dim arrBytes As Byte() = ReadBytes(2)
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        If aLittleEndian Then
            ' Big-endian is the default; bytes 12 34 give &H1234, or &H3412 when little-endian.
            ' Bit reversal above acts on each byte before the word is assembled.
            Return (CInt(arrBytes(0)) Or (CInt(arrBytes(1)) << 8))
        Else
            Return (CInt(arrBytes(1)) Or (CInt(arrBytes(0)) << 8))
        End If

    End Function

    ''' <summary>
    ''' Writes an unsigned word to the byte stream.
    ''' </summary>
    ''' <param name="aValue">The unsigned word value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteUI2(ByVal aValue As Integer, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        Dim arrBytes(1) As Byte
        If aLittleEndian Then
            ' Only the low 16 bits are written; larger or negative values are truncated without an
            ' error.
            arrBytes(1) = CByte((aValue >> 8) And &HFF)
            arrBytes(0) = CByte(aValue And &HFF)
        Else
            arrBytes(0) = CByte((aValue >> 8) And &HFF)
            arrBytes(1) = CByte(aValue And &HFF)
        End If
        ' Bit reversal follows byte ordering and acts on each byte alone, mirroring ReadUI2.
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        With Writer
            .Write(arrBytes, 0, arrBytes.Length)
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads a signed word from the byte stream.
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The signed word value read from the byte stream.</returns>
    Public Function ReadI2(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Short

        Dim arrBytes As Byte() = ReadBytes(2)
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        If aLittleEndian Then
            ' CShort(...) << 8 wraps into the sign bit, so the result is signed; big-endian FF FE
            ' gives -2.
            Return CShort(arrBytes(0) Or (CShort(arrBytes(1)) << 8))
        Else
            Return CShort(arrBytes(1) Or (CShort(arrBytes(0)) << 8))
        End If

    End Function

    ''' <summary>
    ''' Writes a signed word to the byte stream.
    ''' </summary>
    ''' <param name="aValue">The signed word value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteI2(ByVal aValue As Short, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        Dim arrBytes(1) As Byte
        If aLittleEndian Then
            ' Shifting the Short keeps its sign and the mask keeps the low byte; -2 is written
            ' big-endian as FF FE.
            arrBytes(1) = CByte((aValue >> 8) And &HFF)
            arrBytes(0) = CByte(aValue And &HFF)
        Else
            arrBytes(0) = CByte((aValue >> 8) And &HFF)
            arrBytes(1) = CByte(aValue And &HFF)
        End If
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        With Writer
            .Write(arrBytes, 0, arrBytes.Length)
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads a signed three bytes value from te byte stream
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The signed value read from the byte stream.</returns>
    Public Function ReadI3(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Integer

        Dim nResult As Integer = ReadUI3(aLittleEndian, aMSB0)
        ' Convert from 24 bits to 32 bits
        If (nResult And &H800000) <> 0 Then
            ' Bit 23 is the sign; FF FF FE gives &HFFFFFE and then -2.
            nResult = nResult Or &HFF000000
        End If
        Return nResult

    End Function

    ''' <summary>
    ''' Writes a signed three bytes value in the byte stream
    ''' </summary>
    ''' <param name="aValue">The signed value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteI3(ByVal aValue As Integer, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        ' There is an implicit 24bits to 32 bits conversion for call to WriteUI3 method.
        WriteUI3(aValue, aLittleEndian, aMSB0)

    End Sub

    ''' <summary>
    ''' Reads an unsigned three bytes word from the byte stream.
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The unsigned three bytes word value read from the byte stream.</returns>
    Public Function ReadUI3(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Integer

        Dim arrBytes As Byte() = ReadBytes(3)
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        If aLittleEndian Then
            Return arrBytes(0) Or (CInt(arrBytes(1)) << 8) Or (CInt(arrBytes(2)) << 16)
        Else
            Return arrBytes(2) Or (CInt(arrBytes(1)) << 8) Or (CInt(arrBytes(0)) << 16)
        End If

    End Function

    ''' <summary>
    ''' Writes an unsigned three bytes word in the byte stream.
    ''' </summary>
    ''' <param name="aValue">The unsigned three bytes word value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteUI3(ByVal aValue As Integer, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        Dim arrBytes(2) As Byte
        If aLittleEndian Then
            ' Only the low 24 bits are written; larger values and the sign of negative ones are
            ' dropped without an error, so -2 goes out as FF FF FE.
            arrBytes(2) = CByte((aValue >> 16) And &HFF)
            arrBytes(1) = CByte((aValue >> 8) And &HFF)
            arrBytes(0) = CByte(aValue And &HFF)
        Else
            arrBytes(0) = CByte((aValue >> 16) And &HFF)
            arrBytes(1) = CByte((aValue >> 8) And &HFF)
            arrBytes(2) = CByte(aValue And &HFF)
        End If
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        With Writer
            .Write(arrBytes, 0, arrBytes.Length)
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads a signed four bytes value from te byte stream
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The signed value read from the byte stream.</returns>
    Public Function ReadI4(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Integer

        Dim arrBytes As Byte() = ReadBytes(4)
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        If aLittleEndian Then
            ' Shifting the top byte into bit 31 gives the sign; big-endian 80 00 00 00 reads as
            ' -2147483648.
            Return arrBytes(0) Or (CInt(arrBytes(1)) << 8) Or (CInt(arrBytes(2)) << 16) Or (CInt(arrBytes(3)) << 24)
        Else
            Return arrBytes(3) Or (CInt(arrBytes(2)) << 8) Or (CInt(arrBytes(1)) << 16) Or (CInt(arrBytes(0)) << 24)
        End If

    End Function

    ''' <summary>
    ''' Writes a signed four bytes value in the byte stream
    ''' </summary>
    ''' <param name="aValue">The signed value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteI4(ByVal aValue As Integer, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        Dim arrBytes(3) As Byte
        If aLittleEndian Then
            arrBytes(3) = CByte((aValue >> 24) And &HFF)
            arrBytes(2) = CByte((aValue >> 16) And &HFF)
            arrBytes(1) = CByte((aValue >> 8) And &HFF)
            arrBytes(0) = CByte(aValue And &HFF)
        Else
            arrBytes(0) = CByte((aValue >> 24) And &HFF)
            arrBytes(1) = CByte((aValue >> 16) And &HFF)
            arrBytes(2) = CByte((aValue >> 8) And &HFF)
            arrBytes(3) = CByte(aValue And &HFF)
        End If
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        With Writer
            .Write(arrBytes, 0, arrBytes.Length)
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads an unsigned four bytes word from the byte stream.
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The unsigned value read from the byte stream.</returns>
    Public Function ReadUI4(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Long

        Dim arrBytes As Byte() = ReadBytes(4)
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        If aLittleEndian Then
            ' The top byte is shifted as a Long so values from &H80000000 up stay positive; the
            ' result lies in 0..4294967295.
            Return arrBytes(0) Or (CInt(arrBytes(1)) << 8) Or (CInt(arrBytes(2)) << 16) Or (CLng(CInt(arrBytes(3))) << 24)
        Else
            Return arrBytes(3) Or (CInt(arrBytes(2)) << 8) Or (CInt(arrBytes(1)) << 16) Or (CLng(CInt(arrBytes(0))) << 24)
        End If

    End Function

    ''' <summary>
    ''' Writes an unsigned four bytes word in the byte stream.
    ''' </summary>
    ''' <param name="aValue">The unsigned value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteUI4(ByVal aValue As Long, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        Dim arrBytes(3) As Byte
        If aLittleEndian Then
            ' Only the low 32 bits of the Long are written.
            arrBytes(3) = CByte((aValue >> 24) And &HFFL)
            arrBytes(2) = CByte((aValue >> 16) And &HFFL)
            arrBytes(1) = CByte((aValue >> 8) And &HFFL)
            arrBytes(0) = CByte(aValue And &HFFL)
        Else
            arrBytes(0) = CByte((aValue >> 24) And &HFFL)
            arrBytes(1) = CByte((aValue >> 16) And &HFFL)
            arrBytes(2) = CByte((aValue >> 8) And &HFFL)
            arrBytes(3) = CByte(aValue And &HFFL)
        End If
        If aMSB0 Then
            LSBToMSB(arrBytes)
        End If
        With Writer
            .Write(arrBytes, 0, arrBytes.Length)
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads a single precision float value.
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The single precision float value read from byte stream.</returns>
    Public Function ReadSingle(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Single

        ' BinaryReader always decodes little-endian, so for big-endian data the four bytes are
        ' first reversed in place inside the stream buffer, and only then read.
        Dim nPos As Integer = CInt(m_Stream.Position)
        If Not aLittleEndian Then
            Array.Reverse(m_Stream.GetBuffer, nPos, 4)
        End If
        If aMSB0 Then
            LSBToMSB(m_Stream.GetBuffer, nPos, 4)
        End If
        Dim fResult As Single = Reader.ReadSingle()
        ' Both in-place changes are undone after the read, in reverse order, so the buffer keeps
        ' the telegram bytes as received.
        If aMSB0 Then
            LSBToMSB(m_Stream.GetBuffer, nPos, 4)
        End If
        If Not aLittleEndian Then
            Array.Reverse(m_Stream.GetBuffer, nPos, 4)
        End If
        Return fResult

    End Function

    ''' <summary>
    ''' Writes a single precision float value.
    ''' </summary>
    ''' <param name="aValue">The single precision float value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteSingle(ByVal aValue As Single, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        ' The value is written little-endian first and its four bytes are then patched in the
        ' buffer; 1.0 is stored as 00 00 80 3F, and big-endian turns it into 3F 80 00 00.
        Dim nPos As Integer = CInt(m_Stream.Position)
        With Writer
            .Write(aValue)
            .Flush()
        End With
        ' The Flush above must come first so the bytes are in the buffer before they are patched.
        If Not aLittleEndian Then
            Array.Reverse(m_Stream.GetBuffer, nPos, 4)
        End If
        If aMSB0 Then
            LSBToMSB(m_Stream.GetBuffer, nPos, 4)
        End If

    End Sub

    ''' <summary>
    ''' Reads a double precision float value.
    ''' </summary>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    ''' <returns>The double precision float value read from byte stream.</returns>
    Public Function ReadDouble(Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False) As Double

        ' Same scheme as ReadSingle with eight bytes; the buffer is restored after the read.
        Dim nPos As Integer = CInt(m_Stream.Position)
        If Not aLittleEndian Then
            Array.Reverse(m_Stream.GetBuffer, nPos, 8)
        End If
        If aMSB0 Then
            LSBToMSB(m_Stream.GetBuffer, nPos, 8)
        End If
        Dim fResult As Double = Reader.ReadDouble()
        If aMSB0 Then
            LSBToMSB(m_Stream.GetBuffer, nPos, 8)
        End If
        If Not aLittleEndian Then
            Array.Reverse(m_Stream.GetBuffer, nPos, 8)
        End If
        Return fResult

    End Function

    ''' <summary>
    ''' Writes a double precision float value.
    ''' </summary>
    ''' <param name="aValue">The double precision float value to write in the byte stream.</param>
    ''' <param name="aLittleEndian">Indicates the telegram endianness.</param>
    ''' <param name="aMSB0">Indicates the telegram pyhsical layer order definition.</param>
    Public Sub WriteDouble(ByVal aValue As Double, Optional ByVal aLittleEndian As Boolean = False, Optional ByVal aMSB0 As Boolean = False)

        ' Same scheme as WriteSingle with eight bytes; the patch must follow the Flush.
        Dim nPos As Integer = CInt(m_Stream.Position)
        With Writer
            .Write(aValue)
            .Flush()
        End With
        If Not aLittleEndian Then
            Array.Reverse(m_Stream.GetBuffer, nPos, 8)
        End If
        If aMSB0 Then
            LSBToMSB(m_Stream.GetBuffer, nPos, 8)
        End If

    End Sub

    ''' <summary>
    ''' Reads a string from the byte stream.
    ''' </summary>
    ''' <param name="nByteLength">Length in bytes of the string to read.</param>
    ''' <param name="aEncoding">Coding style of the string to read.</param>
    ''' <returns>The string read from the byte stream.</returns>
    Public Function ReadString(ByVal nByteLength As Int32, ByVal aEncoding As RTByteStreamStringCoding) As String

        With Reader
            If aEncoding = RTByteStreamStringCoding.bsscPackedASCII Then
                ' The whole field is consumed; bytes past the last full group of three are read
                ' but not decoded.
                Return EnpackString(.ReadBytes(nByteLength))
            ElseIf aEncoding = RTByteStreamStringCoding.bsscASCII Then
                Dim sbResult As New StringBuilder
                sbResult.Length = nByteLength
                For nIndex As Integer = 0 To nByteLength - 1
                    Dim btValue As Byte = .ReadByte()
                    ' A zero byte ends the text; the rest of the field is skipped so the stream
                    ' always advances by nByteLength.
                    If btValue = 0 Then
                        sbResult.Length = nIndex
                        If nIndex < nByteLength - 1 Then
                            ReadBytes(nByteLength - 1 - (nIndex))
                        End If
                        Exit For
                    End If
                    ' Convert.ToChar maps each byte to U+0000..U+00FF, so bytes above 127 are kept
                    ' rather than replaced.
                    sbResult.Chars(nIndex) = Convert.ToChar(btValue)
                Next
                Return sbResult.ToString()
            Else
                ' This overload supports only packed ASCII and ASCII.
                Throw New ArgumentException("Invalid encoding parameter")
            End If
        End With

    End Function

    Public Function ReadString(ByVal aEncoding As RTByteStreamStringCoding, Optional ByVal nMaxByteLength As Integer = -1, Optional ByVal bTrimChars As Boolean = False, _
         Optional ByVal ccChar As Char = Nothing, Optional ByVal bTrimOnNullChar As Boolean = False, Optional ByVal bStrictCheck As Boolean = False) _
         As String

        Dim arrBytes As Byte()
        ' Reads nMaxByteLength bytes when fewer than that remain unread is false, otherwise the
        ' rest of the stream. With bStrictCheck the exact count is read, so a shortfall throws
        ' EndOfStreamException, and -1 still means all remaining bytes.
        If (((nMaxByteLength >= 0) And ((Size - Position) > nMaxByteLength)) Or bStrictCheck) Then
            arrBytes = ReadBytes(nMaxByteLength)
        Else
            arrBytes = ReadBytes(Size - Position)
        End If
        Dim sResult As String
        Select Case aEncoding
            Case RTByteStreamStringCoding.bsscASCII
                ' Encoding.ASCII decodes bytes above 127 as '?'.
                sResult = Encoding.ASCII.GetString(arrBytes)
            Case RTByteStreamStringCoding.bsscPackedASCII
                sResult = EnpackString(arrBytes)
            Case RTByteStreamStringCoding.bsscUTF8
                sResult = Encoding.UTF8.GetString(arrBytes)
            Case RTByteStreamStringCoding.bsscUTF16
                sResult = Encoding.Unicode.GetString(arrBytes)
            Case Else
                Throw New ArgumentException("Invalid encoding parameter")
        End Select
        If bTrimChars Then
            ' The default ccChar is the null character, so by default this trims trailing nulls.
            sResult = sResult.TrimEnd(ccChar)
        End If
        ' Runs after the trim and cuts at the first null that remains.
        If bTrimOnNullChar AndAlso sResult.IndexOf(ControlChars.NullChar) >= 0 Then
            sResult = sResult.Substring(0, sResult.IndexOf(ControlChars.NullChar))
        End If
        Return sResult

    End Function

    ''' <summary>
    ''' Returns the updated string for an input specified packed string as byte array.
    ''' </summary>
    ''' <param name="arrBytes">Array of bytes (packed string with a length multiple of 3 - 24bits) to convert.</param>
    ''' <returns>The updated string (unpacked string with a length multiple of 4 - 32bits).</returns>
    Private Function EnpackString(ByVal arrBytes() As Byte) As String

        Dim sbResult As New StringBuilder
        Dim nLen As Integer = arrBytes.Length \ 3
        sbResult.Length = nLen * 4
        Dim nBytes As Integer = 0
        ' Each group of three bytes gives four 6-bit codes; bytes past the last full group are
        ' ignored, and an empty array gives an empty string.
        For nGroup As Integer = 1 To nLen
            Dim t1 As Integer = arrBytes(nGroup * 3 - 3)
            Dim t2 As Integer = arrBytes(nGroup * 3 - 2)
            Dim t3 As Integer = arrBytes(nGroup * 3 - 1)

            Dim h As Integer = t1 >> 2
            ' Codes 0..31 map to '@'..'_' (64..95) and codes 32..63 stay as ' '..'?'; the bytes 04
            ' 20 C4 decode to "ABCD".
            If h < 32 Then h += 64
            sbResult.Chars(nBytes) = Convert.ToChar(h)

            h = ((t1 And &H3) << 4) Or (t2 >> 4)
            If h < 32 Then h += 64
            sbResult.Chars(nBytes + 1) = Convert.ToChar(h)

            h = ((t2 And &HF) << 2) Or (t3 >> 6)
            If h < 32 Then h += 64
            sbResult.Chars(nBytes + 2) = Convert.ToChar(h)

            h = t3 And &H3F
            If h < 32 Then h += 64
            sbResult.Chars(nBytes + 3) = Convert.ToChar(h)

            nBytes += 4
        Next

        Return sbResult.ToString()

    End Function

    ''' <summary>
    ''' Writes a string on the byte stream.
    ''' </summary>
    ''' <param name="aValue">The string to write in the byte stream.</param>
    ''' <param name="nByteLength">The length in bytes of the string in the byte stream.</param>
    ''' <param name="aEncoding">Coding style of the string to write.</param>
    Public Sub WriteString(ByVal aValue As String, ByVal nByteLength As Int32, ByVal aEncoding As RTByteStreamStringCoding)

        With Writer
            If aEncoding = RTByteStreamStringCoding.bsscPackedASCII Then
                Dim nLen As Integer = nByteLength * 4 \ 3
                If aValue.Length < nLen Then
                    aValue &= New String(" "c, nLen - aValue.Length)
                End If
                .Write(PackString(aValue))
            ElseIf aEncoding = RTByteStreamStringCoding.bsscASCII Then
                ' Exactly nByteLength bytes are written: shorter text is padded with zero bytes,
                ' longer text is cut. Convert.ToByte throws OverflowException for characters above
                ' U+00FF.
                For nIndex As Integer = 0 To nByteLength - 1
                    Dim btValue As Byte = 0
                    If nIndex < aValue.Length Then
                        btValue = Convert.ToByte(aValue.Chars(nIndex))
                    End If
                    .Write(btValue)
                Next
            Else
                Throw New ArgumentException("Invalid encoding parameter")
            End If
            .Flush()
        End With

    End Sub

    Public Function WriteString(ByVal aValue As String, ByVal aEncoding As RTByteStreamStringCoding, Optional ByVal nMaxByteLength As Integer = -1, Optional ByVal bAppendChar As Boolean = False, Optional ByVal bFixedByteSize As Boolean = False, Optional ByVal ccChar As Char = Nothing, _
      Optional ByVal bStrictCheck As Boolean = False) As Boolean

        Dim arrBytes As Byte() = Nothing
        Dim nCharCount As Int32

        Select Case aEncoding
            Case RTByteStreamStringCoding.bsscPackedASCII, RTByteStreamStringCoding.bsscASCII, RTByteStreamStringCoding.bsscUTF16
                If (nMaxByteLength >= 0) Then
                    Select Case aEncoding
                        Case RTByteStreamStringCoding.bsscASCII
                            nCharCount = nMaxByteLength
                        Case RTByteStreamStringCoding.bsscPackedASCII
                            ' Packed ASCII holds four characters in three bytes, so 12 bytes allow
                            ' 16 characters; UTF-16 takes two bytes per character.
                            nCharCount = (nMaxByteLength * 4) \ 3
                        Case RTByteStreamStringCoding.bsscUTF16
                            nCharCount = nMaxByteLength \ 2
                    End Select
                Else
                    ' A negative limit leaves nCharCount negative, which disables truncation and
                    ' padding below.
                    nCharCount = nMaxByteLength
                End If
                ' Too long with bStrictCheck returns False before anything is written; otherwise
                ' the text is cut. The fill character is appended only below the limit or when
                ' there is no limit.
                If ((nCharCount >= 0) AndAlso (aValue.Length >= nCharCount)) Then
                    If (bStrictCheck AndAlso aValue.Length > nCharCount) Then
                        Return False
                    Else
                        aValue = aValue.Substring(0, nCharCount)
                    End If
                ElseIf bAppendChar Then
                    aValue += ccChar
                End If
                ' Padding uses the same fill character.
                If (bFixedByteSize AndAlso aValue.Length < nCharCount) Then
                    aValue = aValue.PadRight(nCharCount, ccChar)
                End If
                Select Case aEncoding
                    Case RTByteStreamStringCoding.bsscASCII
                        ' Encoding.ASCII replaces characters above 127 with '?'.
                        arrBytes = System.Text.Encoding.ASCII.GetBytes(aValue)
                    Case RTByteStreamStringCoding.bsscUTF16
                        arrBytes = System.Text.Encoding.Unicode.GetBytes(aValue)
                    Case RTByteStreamStringCoding.bsscPackedASCII
                        arrBytes = PackString(aValue, bStrictCheck)
                        ' Nothing comes from a rejected character in strict mode or from a string
                        ' under four characters; the stream is then left unchanged.
                        If (arrBytes Is Nothing) Then
                            Return False
                        End If
                End Select
            Case RTByteStreamStringCoding.bsscUTF8
                If (nMaxByteLength >= 0) Then
                    If (bStrictCheck) Then
                        If (Encoding.UTF8.GetByteCount(aValue) > nMaxByteLength) Then
                            Return False
                        End If
                    Else
                        Dim s As String = ""
                        ' Keeps the longest prefix whose UTF-8 encoding fits; i runs to
                        ' aValue.Length inclusive so the whole string is tried. "héllo" with a
                        ' limit of 3 bytes gives "hé".
                        For i As Integer = 0 To aValue.Length
                            Dim t As String = aValue.Substring(0, i)
                            If (Encoding.UTF8.GetByteCount(t) > nMaxByteLength) Then
                                Exit For
                            End If
                            s = t
                        Next
                        aValue = s
                    End If
                    If (bFixedByteSize Or bAppendChar) Then
                        ' Fill characters are added while the encoded result still fits; with
                        ' bAppendChar only one is added.
                        Do While (Encoding.UTF8.GetByteCount(aValue + ccChar) <= nMaxByteLength)
                            aValue += ccChar
                            If (bAppendChar) Then
                                Exit Do
                            End If
                        Loop
                    End If
                Else
                    If (bAppendChar) Then
                        aValue += ccChar
                    End If
                End If
                arrBytes = System.Text.Encoding.UTF8.GetBytes(aValue)
            Case Else
                Throw New ArgumentException("Invalid encoding parameter")
        End Select

        WriteBytes(arrBytes, arrBytes.Length)
        Return True

    End Function

    Private Function PackString(ByVal aValue As String, Optional ByVal bStrictCheck As Boolean = False) As Byte()

        Dim arrResult() As Byte = Nothing
        ' Only whole groups of four characters are packed and leftover characters are dropped; a
        ' string shorter than four characters yields Nothing.
        Dim nLen As Integer = aValue.Length \ 4
        ' Upper-casing moves lower-case letters into the packable range 32..95.
        aValue = aValue.ToUpperInvariant()
        Dim nCharIndex As Integer = 0
        For nGroupIndex As Integer = 1 To nLen
            Dim v1 As Integer = Convert.ToInt32(aValue.Chars(nCharIndex))
            ' Characters outside 32..95 become a space, or make the whole result Nothing when
            ' bStrictCheck is set.
            If v1 < 32 Or v1 > 95 Then
                If bStrictCheck Then
                    Return Nothing
                End If
                v1 = 32
            End If
            ' '@'..'_' become codes 0..31 and ' '..'?' keep 32..63, the inverse of EnpackString;
            ' "ABCD" packs to 04 20 C4.
            If v1 >= 64 Then
                v1 -= 64
            End If
            Dim c1 As Integer = v1 << 2

            Dim v2 As Integer = Convert.ToInt32(aValue.Chars(nCharIndex + 1))
            If v2 < 32 Or v2 > 95 Then
                If bStrictCheck Then
                    Return Nothing
                End If
                v2 = 32
            End If
            If v2 >= 64 Then
                v2 -= 64
            End If
            c1 = c1 Or (v2 >> 4)
            Dim c2 As Integer = (v2 And &HF) << 4

            Dim v3 As Integer = Convert.ToInt32(aValue.Chars(nCharIndex + 2))
            If v3 < 32 Or v3 > 95 Then
                If bStrictCheck Then
                    Return Nothing
                End If
                v3 = 32
            End If
            If v3 >= 64 Then
                v3 -= 64
            End If
            c2 = c2 Or (v3 >> 2)
            Dim c3 As Integer = (v3 And &H3) << 6

            Dim v4 As Integer = Convert.ToInt32(aValue.Chars(nCharIndex + 3))
            If v4 < 32 Or v4 > 95 Then
                If bStrictCheck Then
                    Return Nothing
                End If
                v4 = 32
            End If
            If v4 >= 64 Then
                v4 -= 64
            End If
            c3 = c3 Or (v4 And &H3F)

            ' The result grows by three bytes per group of four characters.
            ReDim Preserve arrResult(nGroupIndex * 3 - 1)
            arrResult(nGroupIndex * 3 - 3) = CByte(c1)
            arrResult(nGroupIndex * 3 - 2) = CByte(c2)
            arrResult(nGroupIndex * 3 - 1) = CByte(c3)
            nCharIndex += 4
        Next
        Return arrResult
    End Function

    ''' <summary>
    ''' Reads a date from the byte stream.
    ''' </summary>
    ''' <param name="aEncoding">Coding style of the date to read.</param>
    ''' <returns>The date value read from the byte stream.</returns>
    Public Function ReadDate(ByVal aEncoding As RTByteStreamDateCoding) As DateTime

        With Reader
            If aEncoding = RTByteStreamDateCoding.bsdcHARTDate Then
                ' HART order is day, month, year, with the year counted from 1900, so 0..255
                ' covers 1900..2155.
                Dim bDay As Integer = .ReadByte
                Dim bMonth As Integer = .ReadByte
                Dim bYear As Integer = .ReadByte
                ' FA FA FA marks an empty date and returns DateTime.MinValue. An invalid day or
                ' month makes the DateTime constructor throw ArgumentOutOfRangeException.
                If (bYear = &HFA) And (bMonth = &HFA) And (bDay = &HFA) Then
                    Return Nothing
                Else
                    Return New DateTime(bYear + 1900, bMonth, bDay)
                End If
            ElseIf (aEncoding = RTByteStreamDateCoding.bsdcDPV1Date) OrElse (aEncoding = RTByteStreamDateCoding.bsdcFFDate) Then
                ' The first two bytes are big-endian milliseconds within the minute; &H3A98 =
                ' 15000 gives 15 s and 0 ms.
                Dim nMilliseconds As Integer = 256 * .ReadByte
                nMilliseconds += .ReadByte
                Dim nSeconds As Integer = nMilliseconds \ 1000
                nMilliseconds = nMilliseconds Mod 1000
                ' The masks drop other bits sharing these bytes; the top three bits of the day
                ' byte carry the weekday written by WriteDate.
                Dim bMinutes As Integer = .ReadByte() And &H3F
                Dim bHours As Integer = .ReadByte() And &H1F
                Dim bDays As Integer = .ReadByte() And &H1F
                Dim bMonth As Integer = .ReadByte() And &H3F
                Dim bYear As Integer = .ReadByte() And &H7F
                ' An all-zero time stamp means an empty date and returns Nothing, that is
                ' DateTime.MinValue.
                If bYear = 0 AndAlso bMonth = 0 AndAlso bDays = 0 AndAlso bHours = 0 AndAlso bMinutes = 0 AndAlso nSeconds = 0 AndAlso nMilliseconds = 0 Then
                    Return Nothing
                Else
                    ' The two-digit year is expanded by the invariant Gregorian calendar, whose
                    ' TwoDigitYearMax is 2029: 29 gives 2029 and 30 gives 1930.
                    bYear = Globalization.CultureInfo.InvariantCulture.Calendar.ToFourDigitYear(bYear)
                    Return New DateTime(bYear, bMonth, bDays, bHours, bMinutes, nSeconds, nMilliseconds)
                End If
            Else
                Throw New ArgumentException("Invalid encoding parameter")
            End If
        End With

    End Function

    ''' <summary>
    ''' Writes a date on the byte stream.
    ''' </summary>
    ''' <param name="aValue">The date to write.</param>
    ''' <param name="aEncoding">Coding style of the string to write.</param>
    Public Sub WriteDate(ByVal aValue As DateTime, ByVal aEncoding As RTByteStreamDateCoding)

        With Writer
            If aEncoding = RTByteStreamDateCoding.bsdcHARTDate Then
                Dim nYear As Integer = aValue.Year - 1900
                ' DateTime.MinValue and years outside 1900..2155 are written as the empty marker
                ' FA FA FA, which ReadDate turns back into MinValue.
                If (aValue = Nothing Or nYear < 0 Or nYear > 255) Then
                    ' Empty date
                    .Write(CByte(250))
                    .Write(CByte(250))
                    .Write(CByte(250))
                Else
                    ' DAY/MONTH/YEAR
                    .Write(CByte(aValue.Day))
                    .Write(CByte(aValue.Month))
                    .Write(CByte(nYear))
                End If
            ElseIf (aEncoding = RTByteStreamDateCoding.bsdcDPV1Date) OrElse (aEncoding = RTByteStreamDateCoding.bsdcFFDate) Then
                If aValue = Nothing Then
                    ' Empty date: the all-zero time stamp, which ReadDate turns back into MinValue.
                    .Write(New Byte(6) {})
                Else
                    ' Seconds and milliseconds share one big-endian word; 56.789 s gives 56789 =
                    ' &HDDD5, written as DD D5.
                    Dim nValue As Integer = aValue.Second * 1000 + aValue.Millisecond
                    .Write(CByte(nValue \ 256))
                    .Write(CByte(nValue Mod 256))
                    .Write(CByte(aValue.Minute))
                    .Write(CByte(aValue.Hour))
                    ' The weekday goes into the top three bits, Monday = 1 through Sunday = 7;
                    ' DayOfWeek counts Sunday as 0, hence (+6) Mod 7 + 1. Sunday the 31st gives 31 + 7
                    ' * 32 = 255, which still fits a byte.
                    .Write(CByte(aValue.Day + (((CInt(aValue.DayOfWeek) + 6) Mod 7 + 1) << 5)))
                    .Write(CByte(aValue.Month))
                    ' Only two year digits are stored; ReadDate expands them again.
                    .Write(CByte(aValue.Year Mod 100))
                End If
            Else
                Throw New ArgumentException("Invalid encoding parameter")
            End If
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' Reads an array of bytes from the byte stream.
    ''' </summary>
    ''' <param name="aCount">Count of bytes to read or -1 to read all remaining bytes.</param>
    ''' <returns>The array of bytes read.</returns>
    Public Function ReadBytes(ByVal aCount As Int32) As Byte()

        ' Any negative count reads everything from Position to the end.
        If aCount < 0 Then
            aCount = Size - Position
        End If
        Dim arrValues As Byte() = Reader.ReadBytes(aCount)
        ' BinaryReader.ReadBytes returns a short array at the end of the stream; the extra
        ' ReadByte turns that into an EndOfStreamException so callers never get a short result.
        If arrValues.Length < aCount Then
            ' Dummy read to raise an end of steam exception
            Reader.ReadByte()
        End If
        Return arrValues

    End Function

    ''' <summary>
    ''' Writes an array of bytes on the byte stream.
    ''' </summary>
    ''' <param name="aValue">The array of bytes value to write.</param>
    ''' <param name="aCount">Count of bytes to write or -1 to write all remaining bytes.</param>
    Public Sub WriteBytes(ByVal aValue As Byte(), ByVal aCount As Integer)

        ' Bounds come from the array itself, so arrays with a non-zero lower bound work.
        Dim nLowerBound As Integer = aValue.GetLowerBound(0)
        Dim nUpperBound As Integer = aValue.GetUpperBound(0)
        If aCount < 0 Then
            aCount = nUpperBound - nLowerBound + 1
        End If
        With Writer
            ' If aCount exceeds the array the rest is filled with zero bytes; if it is smaller,
            ' the array is cut.
            For nIndex As Integer = 0 To aCount - 1
                If (nLowerBound <= nUpperBound) Then
                    .Write(aValue(nLowerBound))
                Else
                    .Write(CByte(0))
                End If
                nLowerBound += 1
            Next
            .Flush()
        End With

    End Sub

    ''' <summary>
    ''' byte stream as a new array of bytes or get access on byte stream as an array of bytes
    ''' </summary>
    ''' <remarks>When setting the property, position is initialized to stream origin.</remarks>
    Public Property Bytes() As Byte()
        Get
            ' ToArray returns a copy of the first Size bytes, so changes to it do not reach the
            ' stream.
            Return m_Stream.ToArray
        End Get
        Set(ByVal aValue As Byte())
            If aValue IsNot Nothing Then
                m_Stream.SetLength(aValue.Length)
                m_Stream.Position = 0
                ' The data is copied into the stream's own buffer, so later writes do not touch
                ' the caller's array.
                Array.Copy(aValue, m_Stream.GetBuffer, aValue.Length)
            Else
                m_Stream.SetLength(0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Current byte stream position
    ''' </summary>
    Public Property Position() As Int32
        Get
            Return CInt(m_Stream.Position)
        End Get
        Set(ByVal aValue As Int32)
            ' MemoryStream accepts positions past the end; negative values throw
            ' ArgumentOutOfRangeException.
            m_Stream.Position = aValue
        End Set
    End Property

    ''' <summary>
    ''' Byte count in stream (read only)
    ''' </summary>
    Public ReadOnly Property Size() As Int32
        Get
            Return CInt(m_Stream.Length)
        End Get
    End Property

End Class

End Namespace
