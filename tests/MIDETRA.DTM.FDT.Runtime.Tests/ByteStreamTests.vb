Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports Coding = MIDETRA.DTM.FDT.Runtime.Comm.CRTByteStream.RTByteStreamStringCoding
Imports DateCoding = MIDETRA.DTM.FDT.Runtime.Comm.CRTByteStream.RTByteStreamDateCoding

Public Class ByteStreamTests

    <Fact>
    Public Sub TelegramValuesEncodeBigEndianAndDecodeBack()
        Dim s As New CRTByteStream
        s.WriteUI2(&H1234)
        s.WriteI3(-2)
        s.WriteSingle(1.0F)
        s.WriteString("TAG1", 3, Coding.bsscPackedASCII)
        s.WriteDate(New DateTime(2024, 3, 5), DateCoding.bsdcHARTDate)
        ' Fifteen bytes in all. The UI2 takes two, the I3 three and the Single four. The
        ' packed-ASCII field takes three bytes for four characters at six bits each, and the HART
        ' date takes three. &H1234 appears as &H12, &H34, most significant byte first.
        Assert.Equal(New Byte() {&H12, &H34, &HFF, &HFF, &HFE, &H3F, &H80, 0, 0, &H50, &H11, &HF1, 5, 3, 124}, s.Bytes)

        ' Reads start from Position, so it is set back to the start before decoding.
        s.Position = 0
        Assert.Equal(&H1234, s.ReadUI2())
        Assert.Equal(-2, s.ReadI3())
        Assert.Equal(1.0F, s.ReadSingle())
        Assert.Equal("TAG1", s.ReadString(3, Coding.bsscPackedASCII))
        Assert.Equal(New DateTime(2024, 3, 5), s.ReadDate(DateCoding.bsdcHARTDate))
    End Sub

    <Fact>
    Public Sub ByteOrderAndBitOrderOptionsChangeTheLayout()
        Dim s As New CRTByteStream
        ' For UI2, True swaps the byte order, so &H1234 becomes &H34, &H12. For UI1 it reverses
        ' the bit order, turning 1 into &H80. The UI4 written without it stays most significant
        ' byte first.
        s.WriteUI2(&H1234, True)
        s.WriteUI1(&H1, True)
        s.WriteUI4(&HFFFFFFFEL)
        Assert.Equal(New Byte() {&H34, &H12, &H80, &HFF, &HFF, &HFF, &HFE}, s.Bytes)
        s.Position = 0
        Assert.Equal(&H1234, s.ReadUI2(True))
        Assert.Equal(CByte(1), s.ReadUI1(True))
        Assert.Equal(&HFFFFFFFEL, s.ReadUI4())
    End Sub

    <Fact>
    Public Sub PackedAsciiFieldIsPaddedToItsByteLength()
        Dim s As New CRTByteStream
        s.WriteString("ab", 6, Coding.bsscPackedASCII)
        Assert.Equal(6, s.Size)
        s.Position = 0
        ' Six bytes of packed ASCII hold 6 × 8 / 6 = 8 characters, so "ab" comes back upper-cased
        ' and padded with six spaces.
        Assert.Equal("AB      ", s.ReadString(6, Coding.bsscPackedASCII))
    End Sub

    <Fact>
    Public Sub AsciiFieldsStopAtTheFirstZeroByteAndKeepTheirLength()
        Dim s As New CRTByteStream
        s.WriteString("PT", 5, Coding.bsscASCII)
        s.WriteUI1(7)
        s.Position = 0
        ' The five-byte field keeps its full length in the stream, so the following UI1 is still
        ' read at offset 5 even though the text stops at the first zero byte.
        Assert.Equal("PT", s.ReadString(5, Coding.bsscASCII))
        Assert.Equal(CByte(7), s.ReadUI1())
    End Sub

    <Fact>
    Public Sub LimitedStringsAreCutOrRefusedInStrictMode()
        Dim s As New CRTByteStream
        ' In strict mode an overlong string is refused with False and nothing is written, as the
        ' zero Size shows.
        Assert.False(s.WriteString("TOO LONG", Coding.bsscASCII, 4, bStrictCheck:=True))
        Assert.Equal(0, s.Size)
        ' The limit of 3 counts bytes: "h" takes one and "é" two in UTF-8, so "hé" is kept and
        ' "llo" is cut.
        Assert.True(s.WriteString("héllo", Coding.bsscUTF8, 3))
        ' With a fixed byte size of 6, the UTF-16 field holds three two-byte characters, so "ab"
        ' is padded with one "-".
        Assert.True(s.WriteString("ab", Coding.bsscUTF16, 6, bFixedByteSize:=True, ccChar:="-"c))
        s.Position = 0
        Assert.Equal("hé", s.ReadString(Coding.bsscUTF8, 3))
        Assert.Equal("ab-", s.ReadString(Coding.bsscUTF16))
    End Sub

    <Fact>
    Public Sub FieldbusDatesCarryWeekdayAndTwoDigitYear()
        Dim s As New CRTByteStream
        Dim d As New DateTime(2029, 12, 30, 23, 59, 56, 789)   ' a Sunday
        s.WriteDate(d, DateCoding.bsdcFFDate)
        ' The day byte carries the weekday in its top three bits (7 for Sunday) above the day of
        ' month 30. The year is stored as 29 for 2029.
        Assert.Equal(New Byte() {&HDD, &HD5, 59, 23, 30 + (7 << 5), 12, 29}, s.Bytes)
        s.Position = 0
        Assert.Equal(d, s.ReadDate(DateCoding.bsdcFFDate))
    End Sub

    <Fact>
    Public Sub EmptyDatesUseTheirMarkers()
        Dim s As New CRTByteStream
        s.WriteDate(Nothing, DateCoding.bsdcHARTDate)
        s.WriteDate(Nothing, DateCoding.bsdcDPV1Date)
        ' An empty HART date is three &HFA bytes and an empty DPV1 date is seven zero bytes. Both
        ' read back as DateTime.MinValue.
        Assert.Equal(New Byte() {&HFA, &HFA, &HFA, 0, 0, 0, 0, 0, 0, 0}, s.Bytes)
        s.Position = 0
        Assert.Equal(DateTime.MinValue, s.ReadDate(DateCoding.bsdcHARTDate))
        Assert.Equal(DateTime.MinValue, s.ReadDate(DateCoding.bsdcDPV1Date))
    End Sub

    <Fact>
    Public Sub ReadingPastTheEndThrows()
        Dim s As New CRTByteStream
        s.Bytes = New Byte() {1}
        ' Only one of the two bytes a UI2 needs is present.
        Assert.Throws(Of EndOfStreamException)(Sub() s.ReadUI2())
    End Sub

End Class
