' Builds MetaStock and CSI data folders byte by byte on disk and checks what the program's
' readers, and its MetaStock writer, make of them. Each test takes a fresh folder from
' ProgramFolder.NewDataFolder and writes a master file and one data file with BinaryWriter, which
' writes integers little-endian. It then opens the folder through the INSLoadSave interface. Mbf,
' MsDate and Text turn test values into the files' field encodings, and each expected array holds
' the values that were written, as decoded back through those encodings.
Imports System.IO
Imports System.Text
Imports Xunit
Imports ZenveLor
Imports VTLoadSave110

''' <summary>
''' The data folders of other programs, made here byte by byte: MetaStock (master and F1.dat) and
''' CSI (QMASTER and F001.dta), whose numbers and dates are Microsoft Binary Format singles. File
''' names are spelt as the readers ask for them: names here are case-sensitive.
''' </summary>
Public Class VendorFileTests

    ''' <summary>A positive single as MBF: 23-bit mantissa, sign bit, exponent biased by 129.</summary>
    Private Shared Function Mbf(ByVal fValue As Single) As Byte()
        ' Zero has no logarithm, so it is written directly as four zero bytes.
        If fValue = 0 Then Return New Byte(3) {}
        ' nExp is the power of two at or below the value, so the value divided by 2^nExp lies in
        ' [1, 2) and its fractional part fills the 23-bit mantissa. For 10.5: nExp = 3, 10.5 / 8 =
        ' 1.3125, and the mantissa is 0.3125 * 2^23 = 2621440 (hex 280000). That gives the bytes
        ' 00 00 28, then 3 + 129 = 132.
        Dim nExp As Integer = CInt(Math.Floor(Math.Log(fValue, 2)))
        Dim nMantissa As Integer = CInt((fValue / 2 ^ nExp - 1) * 2 ^ 23)
        ' The mantissa's top byte is masked to seven bits, leaving the sign bit at 0, so this
        ' helper only produces positive numbers.
        Return {CByte(nMantissa And &HFF), CByte((nMantissa >> 8) And &HFF), CByte((nMantissa >> 16) And &H7F), CByte(nExp + 129)}
    End Function

    Private Shared Function MsDate(ByVal dDate As Date) As Byte()
        ' A date is stored as the number (year - 1900) * 10000 + month * 100 + day, written in
        ' MBF: 2/1/2024 gives 124 * 10000 + 200 + 1 = 1240201.
        Return Mbf((dDate.Year - 1900) * 10000 + dDate.Month * 100 + dDate.Day)
    End Function

    Private Shared Function Text(ByVal sValue As String, ByVal nLength As Integer) As Byte()
        ' Pads with spaces to the field's width; a longer string is not cut, so callers must pass
        ' values that fit.
        Return Encoding.ASCII.GetBytes(sValue.PadRight(nLength))
    End Function

    <Fact>
    Public Sub AMetaStockFolderIsRead()
        Dim sDir As String = ProgramFolder.NewDataFolder()
        Using oMaster As New BinaryWriter(File.Create(Path.Combine(sDir, "master")))
            oMaster.Write(1S) : oMaster.Write(1S) : oMaster.Write(New Byte(48) {})
            oMaster.Write({CByte(1), CByte(0), CByte(0), CByte(28), CByte(7), CByte(0), CByte(0)})
            oMaster.Write(Text("TEST CORP", 16)) : oMaster.Write({CByte(0), CByte(0)})
            oMaster.Write(MsDate(#2/1/2024#)) : oMaster.Write(MsDate(#2/2/2024#))
            oMaster.Write(Text("D", 1)) : oMaster.Write({CByte(0), CByte(0)})
            oMaster.Write(Text("TEST", 14)) : oMaster.Write({CByte(0), CByte(0), CByte(0)})
        End Using
        Using oData As New BinaryWriter(File.Create(Path.Combine(sDir, "F1.dat")))
            ' The header is 2 + 2 + 24 = 28 bytes, the same length as one bar record, which is a
            ' date plus six values at four MBF bytes each.
            oData.Write(0S) : oData.Write(3S) : oData.Write(New Byte(23) {})
            For Each afBar As Single() In {New Single() {10.5F, 12.25F, 10, 12, 150000, 30}, New Single() {12, 13, 11.75F, 12.5F, 98000, 31}}
                ' Each bar's date is picked by its open: 10.5 marks the first bar, dated 2/1, and
                ' the other bar is dated 2/2.
                oData.Write(MsDate(If(afBar(0) = 10.5F, #2/1/2024#, #2/2/2024#)))
                For Each fValue As Single In afBar
                    oData.Write(Mbf(fValue))
                Next
            Next
        End Using

        Dim oLoadSave As INSLoadSave = New CLSMetaStock
        Assert.True(oLoadSave.ValidPath(sDir))
        Dim lNumSymbols As Integer, nNumFields As Short, asCaption() As String = Nothing, anType() As enuFieldType = Nothing, avInfo(,) As Object = Nothing
        oLoadSave.GetSymbols(sDir, lNumSymbols, nNumFields, asCaption, anType, avInfo)
        Assert.Equal(1, lNumSymbols)
        ' The first four columns of a symbol's avInfo row hold its symbol, name, first date and
        ' last date, with the dates decoded from the master's MBF fields.
        Assert.Equal({"TEST", "TEST CORP", #2/1/2024#, #2/2/2024#}, {avInfo(0, 0), avInfo(0, 1), avInfo(0, 2), avInfo(0, 3)})

        Dim adDate() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        ' The symbol is asked for in lower case and still matches the master's TEST entry.
        Assert.Equal(2, oLoadSave.LoadData("test", "US", "", enuSymbolType.enuSymbolTypeStock, sDir, enuProfileMode.enuRT, 0, Now, enuPeriodicity.enuPeriodDaily, 1,
                                           adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({#2/1/2024#, #2/2/2024#}, adDate)
        Assert.Equal({10.5F, 12}, afO)
        Assert.Equal({12.25F, 13}, afH)
        Assert.Equal({10.0F, 11.75F}, afL)
        Assert.Equal({12.0F, 12.5F}, afC)
        Assert.Equal({150000.0F, 98000}, afV)
        Assert.Equal({30.0F, 31}, afOI)
    End Sub

    ''' <summary>
    ''' A CSI record's prices are whole numbers scaled by the symbol's conversion factor (2: hundredths);
    ''' records not dated Monday to Friday are left out.
    ''' </summary>
    <Fact>
    Public Sub ACsiFolderIsReadWeekdaysOnly()
        Dim sDir As String = ProgramFolder.NewDataFolder()
        Using oMaster As New BinaryWriter(File.Create(Path.Combine(sDir, "QMASTER")))
            oMaster.Write(New Byte(3) {}) : oMaster.Write(Text("TEST CORP", 20)) : oMaster.Write(Text("D", 1))
            oMaster.Write(Text("", 4)) : oMaster.Write(Text("2", 2)) : oMaster.Write(New Byte(4) {})
            oMaster.Write(Text("", 2)) : oMaster.Write(Text("S", 1)) : oMaster.Write(Text("", 1)) : oMaster.Write(New Byte(4) {})
            oMaster.Write(Text("TEST", 6)) : oMaster.Write(Text("0", 1)) : oMaster.Write(0S) : oMaster.Write(New Byte(9) {})
        End Using
        Using oData As New BinaryWriter(File.Create(Path.Combine(sDir, "F001.dta")))
            oData.Write(Mbf(3)) : oData.Write(New Byte(19) {}) : oData.Write(Text("1", 1)) : oData.Write(New Byte(6) {})
            ' Each row is a date, a byte, open, high, low and close in hundredths, then volume.
            ' 3/2/2024 is a Saturday, so only the Friday 3/1 and Monday 3/4 records come back.
            For Each anBar As Integer() In {New Integer() {20240301, 5, 1050, 1100, 1000, 1075, 2500}, New Integer() {20240302, 6, 1, 1, 1, 1, 1}, New Integer() {20240304, 1, 1075, 1200, 1070, 1190, 70000}}
                oData.Write(MsDate(Date.ParseExact(CStr(anBar(0)), "yyyyMMdd", Nothing))) : oData.Write(CByte(anBar(1)))
                For n As Integer = 2 To 5
                    ' Prices are written as 16-bit unsigned whole numbers. With the conversion
                    ' factor 2 they read as hundredths, so 1050 becomes 10.5 and 1190 becomes
                    ' 11.9.
                    oData.Write(CUShort(anBar(n)))
                Next
                oData.Write(New Byte(3) {})
                ' Volume is written as three little-endian bytes, so values up to 2^24 - 1 fit.
                ' For example, 70000 is hex 011170 and is written as 70, 11, 01.
                oData.Write({CByte(anBar(6) And &HFF), CByte((anBar(6) >> 8) And &HFF), CByte(anBar(6) >> 16)})
                ' Twelve zero bytes end the record, making each one 4 + 1 + 8 + 4 + 3 + 12 = 32
                ' bytes long.
                oData.Write(New Byte(11) {})
            Next
        End Using

        Dim oLoadSave As INSLoadSave = New CLSCSI
        Assert.True(oLoadSave.ValidPath(sDir))
        Dim adDate() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        Assert.Equal(2, oLoadSave.LoadData("TEST", "US", "", enuSymbolType.enuSymbolTypeStock, sDir, enuProfileMode.enuRT, 0, Now, enuPeriodicity.enuPeriodDaily, 1,
                                           adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({#3/1/2024#, #3/4/2024#}, adDate)
        Assert.Equal({10.5F, 10.75F}, afO)
        Assert.Equal({11.0F, 12}, afH)
        Assert.Equal({10.0F, 10.7F}, afL)
        Assert.Equal({10.75F, 11.9F}, afC)
        Assert.Equal({2500.0F, 70000}, afV)
    End Sub

    ''' <summary>
    ''' A CSI file whose header's extended flag is "0" has its records' extended bits ignored: the
    ''' close stays the stored 1075 (10.75), however its bits are set.
    ''' </summary>
    <Fact>
    Public Sub ACsiFileFlaggedZeroIgnoresTheExtendedBits()
        Dim sDir As String = ProgramFolder.NewDataFolder()
        Using oMaster As New BinaryWriter(File.Create(Path.Combine(sDir, "QMASTER")))
            oMaster.Write(New Byte(3) {}) : oMaster.Write(Text("TEST CORP", 20)) : oMaster.Write(Text("D", 1))
            oMaster.Write(Text("", 4)) : oMaster.Write(Text("2", 2)) : oMaster.Write(New Byte(4) {})
            oMaster.Write(Text("", 2)) : oMaster.Write(Text("S", 1)) : oMaster.Write(Text("", 1)) : oMaster.Write(New Byte(4) {})
            oMaster.Write(Text("TEST", 6)) : oMaster.Write(Text("0", 1)) : oMaster.Write(0S) : oMaster.Write(New Byte(9) {})
        End Using
        Using oData As New BinaryWriter(File.Create(Path.Combine(sDir, "F001.dta")))
            ' This header matches the previous test's layout, except that its one-character flag
            ' is "0" where that test wrote "1".
            oData.Write(Mbf(1)) : oData.Write(New Byte(19) {}) : oData.Write(Text("0", 1)) : oData.Write(New Byte(6) {})
            oData.Write(MsDate(#3/1/2024#)) : oData.Write(CByte(5))
            For Each nPrice As Integer In {1050, 1100, 1000, 1075}
                oData.Write(CUShort(nPrice))
            Next
            ' The record is still 4 + 1 + 8 + 16 + 3 = 32 bytes, but its last three bytes, which
            ' were zero in the previous test, now carry 3, 0, 0. Those are the bits the "0" flag
            ' makes the reader ignore.
            oData.Write(New Byte(15) {}) : oData.Write({CByte(3), CByte(0), CByte(0)})
        End Using

        Dim oLoadSave As INSLoadSave = New CLSCSI
        Assert.True(oLoadSave.ValidPath(sDir))
        Dim adDate() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        Assert.Equal(1, oLoadSave.LoadData("TEST", "US", "", enuSymbolType.enuSymbolTypeStock, sDir, enuProfileMode.enuRT, 0, Now, enuPeriodicity.enuPeriodDaily, 1,
                                           adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({10.75F}, afC)
    End Sub

    ''' <summary>
    ''' A bar saved with bAppend after the last bar of a MetaStock file lands right behind it, and
    ''' the header counts it: the file then reads back as the three bars, no blank one between.
    ''' </summary>
    <Fact>
    Public Sub ABarAppendedToAMetaStockFileFollowsTheLastOne()
        Dim sDir As String = ProgramFolder.NewDataFolder()
        Using oMaster As New BinaryWriter(File.Create(Path.Combine(sDir, "master")))
            oMaster.Write(1S) : oMaster.Write(1S) : oMaster.Write(New Byte(48) {})
            oMaster.Write({CByte(1), CByte(0), CByte(0), CByte(28), CByte(7), CByte(0), CByte(0)})
            oMaster.Write(Text("TEST CORP", 16)) : oMaster.Write({CByte(0), CByte(0)})
            oMaster.Write(MsDate(#2/1/2024#)) : oMaster.Write(MsDate(#2/2/2024#))
            oMaster.Write(Text("D", 1)) : oMaster.Write({CByte(0), CByte(0)})
            oMaster.Write(Text("TEST", 14)) : oMaster.Write({CByte(0), CByte(0), CByte(0)})
        End Using
        Using oData As New BinaryWriter(File.Create(Path.Combine(sDir, "F1.dat")))
            oData.Write(0S) : oData.Write(3S) : oData.Write(New Byte(23) {})
            For Each dDate As Date In {#2/1/2024#, #2/2/2024#}
                oData.Write(MsDate(dDate))
                For Each fValue As Single In {10.0F, 12, 9, 11, 1000, 5}
                    oData.Write(Mbf(fValue))
                Next
            Next
        End Using

        Dim oSave As INSLoadSave = New CLSMetaStock
        ' With bAppend set to True, one bar dated 2/5 is written after the stored 2/2, and
        ' SaveData returns 1, the number of bars written.
        Assert.Equal(1, oSave.SaveData("TEST", "US", "", enuSymbolType.enuSymbolTypeStock, "TEST CORP", sDir, enuProfileMode.enuRT, enuPeriodicity.enuPeriodDaily, 1, True, 1,
                                       {#2/5/2024#}, {11.0F}, {13.0F}, {10.5F}, {12.5F}, {2000.0F}, {6.0F}, 0, #2/5/2024#))

        ' A new CLSMetaStock reads the folder again, so the three bars come from the files on disk
        ' and not from oSave.
        Dim oLoadSave As INSLoadSave = New CLSMetaStock
        Dim adDate() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        Assert.Equal(3, oLoadSave.LoadData("TEST", "US", "", enuSymbolType.enuSymbolTypeStock, sDir, enuProfileMode.enuRT, 0, Now, enuPeriodicity.enuPeriodDaily, 1,
                                           adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({#2/1/2024#, #2/2/2024#, #2/5/2024#}, adDate)
        ' The first two closes are the 11 written for each existing bar, and 12.5 is the appended
        ' bar's close, with no zero bar in between.
        Assert.Equal({11.0F, 11, 12.5F}, afC)
    End Sub

End Class
