' Builds a packet with one field per setter kind, ids 1 to 16, serializes it with ToBinary, and
' reads every field back for comparison. A second test places two packets back to back in one
' buffer and reads each from its offset. It also checks that a buffer one byte short yields 0 and
' no data. The first four bytes of a packet hold its total length.
Imports ObviRia
Imports Xunit

''' <summary>
''' CBinaryData, the packet of the socket protocols: fields set by id and type, written to bytes
''' (length, type, field mask, then the fields) and read back.
''' </summary>
Public Class BinaryDataTests

    ''' <summary>
    ''' The values sit at or near the edges of their types: a byte above 127, negative shorts and
    ''' singles, an empty string inside a string array, and nine bits, more than fit in one byte.
    ''' </summary>
    Private Shared Function Packet() As CBinaryData
        Dim oData As New CBinaryData
        oData.Type = 27
        oData.SetByte(1, 200)
        oData.SetShort(2, -300)
        oData.SetInt(3, 123456789)
        oData.SetSingle(4, -1.25F)
        oData.SetDouble(5, 2.5E+100)
        oData.SetDate(6, #3/4/2024 10:47:30 AM#)
        oData.SetString(7, "IBM")
        oData.SetByteArray(8, New Byte() {1, 2, 255})
        oData.SetByteArrayLong(9, New Byte() {9, 8})
        oData.SetShortArray(10, New Short() {-2, 3})
        oData.SetIntArray(11, New Integer() {5, -6, 7})
        oData.SetSingleArray(12, New Single() {0.5F, -1.0F})
        oData.SetDoubleArray(13, New Double() {3.25, -4.5})
        oData.SetDateArray(14, New Date() {#1/2/2024#, #12/31/2024 11:59:00 PM#})
        oData.SetStringArray(15, New String() {"US", "", "NYSE"})
        oData.SetBitArray(16, New Boolean() {True, False, True, True, False, False, False, False, True})
        Return oData
    End Function

    <Fact>
    Public Sub PacketOfEveryFieldKindReadsBackAsWritten()
        Dim oData As CBinaryData = Packet()
        Dim abyData() As Byte = oData.ToBinary()

        ' The first four bytes, read as an Int32, equal the size of the whole packet.
        Assert.Equal(abyData.Length, BitConverter.ToInt32(abyData, 0))

        ' The constructor reads from index 0, and Length reports the bytes it consumed.
        Dim oRead As New CBinaryData(abyData, 0)
        Assert.Equal(abyData.Length, oRead.Length)
        Assert.Equal(CByte(27), oRead.Type)
        Assert.Equal(CByte(200), oRead.GetByte(1))
        Assert.Equal(CShort(-300), oRead.GetShort(2))
        Assert.Equal(123456789, oRead.GetInt(3))
        Assert.Equal(-1.25F, oRead.GetSingle(4))
        Assert.Equal(2.5E+100, oRead.GetDouble(5))
        Assert.Equal(#3/4/2024 10:47:30 AM#, oRead.GetDate(6))
        Assert.Equal("IBM", oRead.GetString(7))
        Assert.Equal(New Byte() {1, 2, 255}, oRead.GetByteArray(8))
        Assert.Equal(New Byte() {9, 8}, oRead.GetByteArrayLong(9))
        Assert.Equal(New Short() {-2, 3}, oRead.GetShortArray(10))
        Assert.Equal(New Integer() {5, -6, 7}, oRead.GetIntArray(11))
        Assert.Equal(New Single() {0.5F, -1.0F}, oRead.GetSingleArray(12))
        Assert.Equal(New Double() {3.25, -4.5}, oRead.GetDoubleArray(13))
        Assert.Equal(New Date() {#1/2/2024#, #12/31/2024 11:59:00 PM#}, oRead.GetDateArray(14))
        Assert.Equal(New String() {"US", "", "NYSE"}, oRead.GetStringArray(15))
        Assert.Equal(New Boolean() {True, False, True, True, False, False, False, False, True}, oRead.GetBitArray(16))
    End Sub

    ''' <summary>
    ''' A connection's input holds packets back to back: each is read from its start index, and one
    ''' whose bytes have not all arrived is not read at all.
    ''' </summary>
    <Fact>
    Public Sub PacketsAreReadFromTheirOffsetAndATruncatedOneIsNot()
        Dim abyFirst() As Byte = Packet().ToBinary()
        Dim oSecond As New CBinaryData
        oSecond.Type = 9
        oSecond.SetString(2, "second")
        Dim abySecond() As Byte = oSecond.ToBinary()
        Dim abyStream(abyFirst.Length + abySecond.Length - 1) As Byte
        abyFirst.CopyTo(abyStream, 0)
        abySecond.CopyTo(abyStream, abyFirst.Length)

        Dim oRead As New CBinaryData
        ' FromBinary returns the number of bytes it read, which is why the second packet starts at
        ' abyFirst.Length.
        Assert.Equal(abyFirst.Length, oRead.FromBinary(abyStream, 0))
        Assert.Equal(abySecond.Length, oRead.FromBinary(abyStream, abyFirst.Length))
        ' Reading into the same object leaves Type and field 2 from the second packet.
        Assert.Equal(CByte(9), oRead.Type)
        Assert.Equal("second", oRead.GetString(2))

        ' abyPart drops the last byte, so the second packet, at offset abyFirst.Length, is one
        ' byte short of its stated length.
        Dim abyPart(abyStream.Length - 2) As Byte
        Array.Copy(abyStream, abyPart, abyPart.Length)
        Dim oPart As New CBinaryData
        ' An incomplete packet returns 0 and leaves Length at 0, so a reader can tell that nothing
        ' was consumed.
        Assert.Equal(0, oPart.FromBinary(abyPart, abyFirst.Length))
        Assert.Equal(0, oPart.Length)
    End Sub

End Class
