Option Explicit On
Imports System.IO
Imports ZenveLor
Imports VelnoMex
''' <summary>
''' The class is COM-visible, and the two GUIDs are the class and interface IDs registered for COM
''' clients. Changing them breaks existing registrations.
''' </summary>
<ComClass("C682A0A5-CC77-45AA-91E9-630D56ED28C6", "5FA3265D-EA0C-4DEB-B66E-939F3C8FAE3C")> _
Public Class CLSCSI
        Implements ZenveLor.INSLoadSave

#Region "***PRIVATE DATA***"
#Region " *****Type Declarations*****"
    ' The Structure for the current master file.
    Private Structure MasterRec
        Public Sub Initialize()

        End Sub
        Public Sub ReadData(ByVal oBin As BinaryReader)
            ' The fields are read in file order and together consume one 64-byte QMASTER record,
            ' given a single-byte Deleted character. Changing any width shifts every later record.
            id = oBin.ReadBytes(4) '0 to 3
            sName = CLSMetaStock.StringFromBinary(oBin, 20).Trim '4 to 23 position from 1 to 20
            sPeriod = CLSMetaStock.StringFromBinary(oBin, 1).Trim '24
            DeliveryMonth = CLSMetaStock.StringFromBinary(oBin, 2).Trim ' 25, 26
            DeliveryYear = CLSMetaStock.StringFromBinary(oBin, 2).Trim ' 27, 28
            ConversionFactor = CLSMetaStock.StringFromBinary(oBin, 2).Trim ' 29, 30
            PriceUnit = oBin.ReadBytes(5) ' MBF Format 31 to 35
            sCommoditySymbol = CLSMetaStock.StringFromBinary(oBin, 2).Trim ' 36, 37
            sCommodityOrStock = CLSMetaStock.StringFromBinary(oBin, 1).Trim ' 38
            sOptionFlag = CLSMetaStock.StringFromBinary(oBin, 1) ' 39
            StrikePrice = oBin.ReadBytes(5) ' 40 - 44 MBF Format
            StockSymbol = CLSMetaStock.StringFromBinary(oBin, 6).Trim ' 45 - 50
            ' Deleted is "0" for a live record and "9" for the end of the list. LoadMasterFile,
            ' FindSymbol and GetSymbols all depend on these two values.
            Deleted = oBin.ReadChar ' 51
            ShortEndDate = oBin.ReadInt16 ' 52,53
            x1 = oBin.ReadBytes(10)  ' dummy
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            If id Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oWriter) Else oWriter.Write(id)
            If sName Is Nothing Then CLSMetaStock.WriteEmptySpace(20, oWriter) Else CLSMetaStock.StringToBinary(sName, 20, oWriter)
            If sPeriod Is Nothing Then CLSMetaStock.WriteEmptySpace(1, oWriter) Else CLSMetaStock.StringToBinary(sPeriod, 1, oWriter)
            If DeliveryMonth Is Nothing Then CLSMetaStock.WriteEmptySpace(2, oWriter) Else CLSMetaStock.StringToBinary(DeliveryMonth, 2, oWriter)
            If DeliveryYear Is Nothing Then CLSMetaStock.WriteEmptySpace(2, oWriter) Else CLSMetaStock.StringToBinary(DeliveryYear, 2, oWriter)
            If ConversionFactor Is Nothing Then CLSMetaStock.WriteEmptySpace(2, oWriter) Else oWriter.Write(ConversionFactor)
            If PriceUnit Is Nothing Then CLSMetaStock.WriteEmptySpace(5, oWriter) Else oWriter.Write(PriceUnit)
            If sCommoditySymbol Is Nothing Then CLSMetaStock.WriteEmptySpace(2, oWriter) Else CLSMetaStock.StringToBinary(sCommoditySymbol, 2, oWriter)
            If sCommodityOrStock Is Nothing Then CLSMetaStock.WriteEmptySpace(1, oWriter) Else CLSMetaStock.StringToBinary(sCommodityOrStock, 1, oWriter)
            If sOptionFlag Is Nothing Then CLSMetaStock.WriteEmptySpace(1, oWriter) Else CLSMetaStock.StringToBinary(sOptionFlag, 1, oWriter)
            If StrikePrice Is Nothing Then CLSMetaStock.WriteEmptySpace(5, oWriter) Else oWriter.Write(StrikePrice)
            If StockSymbol Is Nothing Then CLSMetaStock.WriteEmptySpace(6, oWriter) Else CLSMetaStock.StringToBinary(StockSymbol, 6, oWriter)
            oWriter.Write(Deleted) '51
            oWriter.Write(ShortEndDate)
            If x1 Is Nothing Then CLSMetaStock.WriteEmptySpace(10, oWriter) Else oWriter.Write(x1)
        End Sub

        ' These are just the types we use to get the fields that we need.
        Friend id As Byte()       ' Record Id/Checksum.
        ' RecordId Ignored.
        Friend sName As String ' According to DM26, The Name can be filled only
        ' upto 15 characters.
        ' sPeriod will be 'M' for Monthly
        Friend sPeriod As String

        Friend DeliveryMonth As String
        Friend DeliveryYear As String

        Friend ConversionFactor As String
        ' Type : CHAR value
        ' Fact	Meaning	  Algorithm	           Example
        ' 0	   Points	normal price         123.125
        ' -1	 32 ths	(P/10)+((P mod 10)/8)	12314
        ' -2	 64 ths	(P/100)+(P mod 100)/16	12312
        ' 
        ' -3	 128 ths	(P/100)+(P mod 100)/32	 12331 
        ' 
        ' -4	 2^16	        (P/100)+(P mod 100)/63		12363
        Friend PriceUnit As Byte() ' Indicates the proce that is less than a dollar in which
        ' the data is recorded
        ' Price Unit	               Fact	           Meaning
        ' 63	                        Floating point format	  Conversion Factor ignored.
        ' 64	                        Points (the price as recorded in the data file). Simple format.
        ' 96	                        Fractions (specified by conversion factor).
        Friend sCommoditySymbol As String  ' 		The short form of the stock symbol (e.g., IBM).
        Friend sCommodityOrStock As String ' Indicates whether the security is a commodity or stock.
        Friend sOptionFlag As String '' for Standard Numbering and SPACE for options numbering
        Friend StrikePrice As Byte() ' In Micc (MBF) format 63 bit exponent and 1 bit sign
        Friend StockSymbol As String
        Friend Deleted As Char
        Friend ShortEndDate As Int16
        Friend x1 As Byte()

    End Structure

    ' The Structure for the Qmaster file. all the records are readfrom the
    ' qmaster file and traversed directly from memory.

    '******************FILE ATTRIBUTES********************************************************
    'FILE NAME:				        MASTER
    'FILE HEADER/RECORD SIZE:	    64 BYTES
    'MAXIMUM NUMBER OF RECORDS:     NO LIMIT (LIMITED BY STORAGE DEVICE)
    'FILE TYPE:				        ASCII
    'FILE ORGANIZATION			    SEQUENTIAL
    'FILE ACCESSING:			    SI Index File (QMaster)
    '# OF CHARACTERS PER RECORD:    64
    '********************************************************************************************
    '
    '**NOTE: The first line of the file is used as a FILE HEADER. All records in file MUST
    '***be delimited with a CR-LF
    '**NOTE: For date fields, use the following format YY, MM, DD
    '**NOTE: For string data items, left justify when filling a fixed field
    '**NOTE: For date and numeric data items, ALWAYS right justify when filling a fixed
    '***field length
    '**NOTE: The Last Day On File is defined as: DATELEGAL - this is the last date at which
    '**NOTE: data is available from the vendor.
    '**NOTE: Those fields not used will be filled with spaces.


    Private Structure CSIDataHeader
        Public Sub Initialize()

        End Sub
        Public Sub ReadData(ByVal oBin As BinaryReader)
            nEndRecord = oBin.ReadBytes(4)
            dMaxDate = oBin.ReadBytes(4)
            fHighestHigh = oBin.ReadBytes(4)
            fLowestLow = oBin.ReadBytes(4)
            dFirstDate = oBin.ReadBytes(4)
            dLastDate = oBin.ReadBytes(4)
            nExtendedFlag = oBin.ReadChar
            x1 = oBin.ReadBytes(3)
            x2 = oBin.ReadBytes(4)

        End Sub

        Public Sub WriteDate(ByVal oBin As BinaryWriter)
            If nEndRecord Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(nEndRecord)
            If dMaxDate Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(dMaxDate)
            If fHighestHigh Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(fHighestHigh)
            If fLowestLow Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(fLowestLow)
            If dFirstDate Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(dFirstDate)
            If dLastDate Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(dLastDate)
            oBin.Write(nExtendedFlag)
            If x1 Is Nothing Then CLSMetaStock.WriteEmptySpace(3, oBin) Else oBin.Write(x1)
            If x2 Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(x2)
        End Sub


        ' It could be a Zero at the end.
        Friend nEndRecord As Byte()
        '         Zero indicates that the control record hasn't been written/updated
        '         extremely unlikely value. This is usually written when no characters have
        ' been written to a record
        ' Is the max date in date-format of days since Jan 1, 1970
        Friend dMaxDate As Byte()
        ' the max in mbf format
        Friend fHighestHigh As Byte()
        ' the min in mbf format
        Friend fLowestLow As Byte()
        ' these are the dates on the first and last rec in mbf format
        ' days since Jan 1, 1970
        Friend dFirstDate As Byte()
        Friend dLastDate As Byte()
        ' any byte appropriate 'Y' or 0 ?
        Friend nExtendedFlag As Char
        ' If 0 - ignore extended bits
        Friend x1 As Byte()
        Friend x2 As Byte()
    End Structure

    Structure CSIDataRec
        '# OF CHARACTERS PER RECORD:   23 BYTES
        '********************************************************************************************
        '
        '**NOTE: The first line of the file is used as a file header. All records in a file MUST
        '***be delimited with a CR-LF.
        '**NOTE: For date fields, use the following format YY, MM, DD
        '**NOTE: For string data items, left justify when filling a fixed field
        '***length
        '**NOTE: Leave unused characters or portions of a field blank (space).
        '**NOTE: Field lengths in a header must match the field length in all corresponding
        '**NOTE: Date format is Julian day number that represents the present day. Julian
        '**NOTE: day numbers are de fined as the number of days that have elapsed between a past
        '**NOTE: date (usually December 31, 1899) and the present day plus the number of days
        '**NOTE: represented by the whole number portion of a fraction itional portion
        '**NOTE: NOTE: The MAX High, MIN Low fields are NOT used.
        Sub ReadData(ByVal oBin As BinaryReader)
            ' One record is 32 bytes: a 4-byte date, a day-of-week byte, six 16-bit prices, four
            ' 3-byte counts, 2 extended bytes and one spare byte. Reads must keep this order and
            ' these sizes or every later bar is misaligned.
            dDate = oBin.ReadBytes(4)
            nDayOfWeek = oBin.ReadByte
            ' Prices are unsigned 16-bit values, 0 to 65535, before extended bits or conversion
            ' factors are applied.
            fOpen = oBin.ReadUInt16()
            fHigh = oBin.ReadUInt16()
            fLow = oBin.ReadUInt16()
            fClose = oBin.ReadUInt16()
            fNoon = oBin.ReadUInt16()
            fCash = oBin.ReadUInt16()
            fVolume = oBin.ReadBytes(3)
            fOpenInt = oBin.ReadBytes(3)
            fcontractVolume = oBin.ReadBytes(3)
            fcontractOpenInt = oBin.ReadBytes(3)
            extendedBits = oBin.ReadBytes(2)
            x1 = oBin.ReadByte()
        End Sub
        Sub WriteDate(ByVal oBin As BinaryWriter)
            If dDate Is Nothing Then CLSMetaStock.WriteEmptySpace(4, oBin) Else oBin.Write(dDate)
            oBin.Write(nDayOfWeek)
            oBin.Write(fOpen)
            oBin.Write(fHigh)
            oBin.Write(fLow)
            oBin.Write(fClose)
            oBin.Write(fNoon)
            oBin.Write(fCash)
            If fVolume Is Nothing Then CLSMetaStock.WriteEmptySpace(3, oBin) Else oBin.Write(fVolume)
            If fOpenInt Is Nothing Then CLSMetaStock.WriteEmptySpace(3, oBin) Else oBin.Write(fOpenInt)
            If fcontractVolume Is Nothing Then CLSMetaStock.WriteEmptySpace(3, oBin) Else oBin.Write(fcontractVolume)
            If fcontractOpenInt Is Nothing Then CLSMetaStock.WriteEmptySpace(3, oBin) Else oBin.Write(fcontractOpenInt)
            If extendedBits Is Nothing Then CLSMetaStock.WriteEmptySpace(2, oBin) Else oBin.Write(extendedBits)
            oBin.Write(x1)
        End Sub

        Public dDate As Byte() ' Date is stored as days from jan1, 1970. usually numbre of days until the month

        Public nDayOfWeek As Byte
        Public fOpen As UInt16
        Public fHigh As UInt16
        Public fLow As UInt16
        Public fClose As UInt16
        Public fNoon As UInt16
        Public fCash As UInt16
        Public fVolume As Byte()
        Public fOpenInt As Byte()
        Public fcontractVolume As Byte()
        Public fcontractOpenInt As Byte()
        Public extendedBits As Byte()
        Public x1 As Byte

    End Structure

#End Region

#Region "***ENUMERATIONS***"
    Private Enum enuDirType
        NODATA = 0
        CSIDATA = 1
        MSDATA = 2
        CSVDATA = 3
    End Enum
#End Region

#Region " *****Constants***** "
    ''' <summary>
    ''' These are format strings for data file numbers. Number 5 becomes "005" or "0000005".
    ''' </summary>
    Const DATAFILEFORMAT1 = "000"
    Const DATAFILEFORMAT2 = "0000000"
#End Region

#Region " *****Class Wide VARIABLES/ARRAYS/COLLECTIONS/ETC*****"

    ''' <summary>
    ''' mtSymbols indexes follow QMASTER record positions, deleted records included, because each
    ''' data file number is the index plus one.
    ''' </summary>
    Private msPath As String          'A pointer to the current path we are
    ' supposed to look at
    Private mtSymbols() As MasterRec   ' Just for our memory's sake
    Private mnNumSymbols As Int32
    ''' <summary>
    ''' FindSymbol sets this for the most recently found symbol, and LoadCSIData reads it.
    ''' </summary>
    Private mnConvertionFactor As Single

    Private mnMaxRecs As Int32


#End Region
#End Region

    Public Function GetOtherFormat(ByVal sFormatName As String) As ZenveLor.INSLoadSave Implements ZenveLor.INSLoadSave.GetOtherFormat
        Dim sMsg As String = String.Empty
        Try
            GetOtherFormat = Nothing

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Function

    Public Sub DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String,
                            ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType,
                             ByVal sPath As String, ByVal nProfileMode As ZenveLor.enuProfileMode,
                            ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short,
                            ByVal bRefresh As Boolean) Implements ZenveLor.INSLoadSave.DeleteSymbol
        Dim sMsg As String = String.Empty
        Try

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Sub

    Private Sub ZenveLor_INSLoadSave_DeleteAllData(ByVal nProfileMode As ZenveLor.enuProfileMode) Implements ZenveLor.INSLoadSave.DeleteAllData

    End Sub

    Public ReadOnly Property DirectoryBased As Boolean Implements ZenveLor.INSLoadSave.DirectoryBased
        Get
            Dim sMsg As String = String.Empty
            Try
                DirectoryBased = True

            Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

            End Try
        End Get
    End Property

    Public ReadOnly Property FullPath(ByVal sSymbol As String, ByVal sCountry As String,
                                    ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType,
                                    ByVal sPath As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity,
                                      ByVal nCompression As Short) As String Implements ZenveLor.INSLoadSave.FullPath
        Get
            Dim sMsg As String = String.Empty
            Try
                Dim nIndex As Int32

                SwitchToPath(sPath)

                nIndex = FindSymbol(sSymbol)
                If nIndex >= 0 Then
                    ' Data files are numbered by QMASTER record position plus one, deleted records
                    ' included, so index 4 gives F005.dta with the 3-digit format. An unknown
                    ' symbol returns the directory itself.
                    FullPath = sPath & "\F" & String.Format("{0:" & GetRightDataFormat(sPath) & "}", (nIndex + 1)) & ".dta"
                Else
                    FullPath = sPath
                End If

            Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

            End Try
        End Get
    End Property

    Public Sub GetCountries(ByRef nNumCountries As Short, ByRef asCountries() As String) Implements ZenveLor.INSLoadSave.GetCountries
        Dim sMsg As String = String.Empty
        Try
            nNumCountries = 0

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Sub


    Public Sub GetLists(ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String) Implements ZenveLor.INSLoadSave.GetLists
        Dim sMsg As String = String.Empty
        Try


        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Sub

    Public Function GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tSymbolInfo As ZenveLor.TypeSymbolInfo) As Boolean Implements ZenveLor.INSLoadSave.GetSymbolInfo
        Dim sMsg As String = String.Empty
        Try
            SwitchToPath(sPath)

            Dim nIndex As Int32 = FindSymbol(sSymbol)
            If nIndex >= 0 Then
                ' Only the name comes from QMASTER. Country, exchange, dates and prices are fixed
                ' values.
                tSymbolInfo.sCountry = "US"
                tSymbolInfo.sName = CString2VB(mtSymbols(nIndex).sName)
                tSymbolInfo.sExchange = "N/A"
                tSymbolInfo.dStartDate = #1/1/1970#
                tSymbolInfo.dEndDate = #1/1/1970#
                tSymbolInfo.fPrevClose = 0!
                tSymbolInfo.fOpen = 0!    ' Open field is not supported
                tSymbolInfo.fhigh = 0!
                tSymbolInfo.fLow = 0!
                tSymbolInfo.fClose = 0!
                tSymbolInfo.fVOlume = 0! ' Volume field is not supported
                GetSymbolInfo = True
            Else
                GetSymbolInfo = False
            End If

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Function

    Public Sub GetSymbols(ByVal sList As String, ByRef lNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As ZenveLor.enuFieldType, ByRef avInfo(,) As Object) Implements ZenveLor.INSLoadSave.GetSymbols
        Dim sMsg As String = String.Empty
        Try
            Dim nCount, nIndex As Integer
            SwitchToPath(sList)
            lNumSymbols = CType(mnNumSymbols, Integer)
            nNumFields = 3
            ' With no live symbols the routine returns before the caption, type and info arrays
            ' are allocated, although nNumFields is already 3.
            If lNumSymbols <= 0 Then Exit Sub
            ReDim asCaption(nNumFields - 1)
            ReDim anType(nNumFields - 1)
            ReDim avInfo(lNumSymbols - 1, nNumFields - 1)
            asCaption(0) = "Symbol" : anType(0) = ZenveLor.enuFieldType.enuFieldTypeString
            asCaption(1) = "Name" : anType(1) = ZenveLor.enuFieldType.enuFieldTypeString
            asCaption(2) = "End" : anType(2) = ZenveLor.enuFieldType.enuFieldTypeDate
            For nIndex = 0 To mtSymbols.Length - 1

                ' Rows are packed by nCount over live records only, so the row count matches
                ' lNumSymbols. The "End" column is left empty.
                If mtSymbols(nIndex).Deleted = "0" Then
                    avInfo(nCount, 0) = CString2VB(mtSymbols(nIndex).StockSymbol)
                    avInfo(nCount, 1) = CString2VB(mtSymbols(nIndex).sName)
                    nCount = nCount + 1
                End If
            Next
        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try


    End Sub

    Public Sub Initialize() Implements ZenveLor.INSLoadSave.Initialize
        Dim sMsg As String = String.Empty
        Try

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Sub

    Public ReadOnly Property IsInstalled(ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bFuzzyAnswer As Boolean) As Boolean Implements ZenveLor.INSLoadSave.IsInstalled
        Get
            Dim sMsg As String = String.Empty
            Try
                IsInstalled = True

            Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

            End Try
        End Get
    End Property

    Public Function LoadData(ByVal sSymbol As String, ByVal sCountry As String,
                             ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal sPath As String,
                             ByVal nProfileMode As ZenveLor.enuProfileMode, ByVal lMaxNumRec As Integer,
                             ByVal dMarketDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity,
                             ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single,
                             ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single,
                             ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As Date,
                             ByRef dStartDateRequested As Date) As Integer Implements ZenveLor.INSLoadSave.LoadData
        Dim sMsg As String = String.Empty
        Try
            ' Intraday requests return 0 bars without touching the directory cache.
            If nPeriodicity = ZenveLor.enuPeriodicity.enuPeriodMinutes Then
                LoadData = 0
                Exit Function
            End If
            ' Switch the File Handles to this Path
            SwitchToPath(sPath)
            ' Find the right File --> sSymbol
            Dim nIndex As Integer = FindSymbol(sSymbol)
            ' LoadCSIData scales prices with mnConvertionFactor, which the FindSymbol call just
            ' above set for this symbol. Any other FindSymbol call between the two would apply
            ' another symbol's factor.
            If nIndex >= 0 Then
                LoadData = LoadCSIData(sPath & "\F" & String.Format("{0:" & GetRightDataFormat(sPath) & "}", (nIndex + 1)) & ".dta", adDate, afOpen, afHigh, afLow, afClose,
                                         afVolume, afOpenInt)
            Else
                LoadData = 0
            End If


        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Function

    Public ReadOnly Property [ReadOnly]() As Boolean Implements ZenveLor.INSLoadSave.ReadOnly
        Get
            Dim sMsg As String = String.Empty
            Try
                [ReadOnly] = True

            Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

            End Try
        End Get
    End Property

    Public Sub Refresh(ByVal nSymbolType As ZenveLor.enuSymbolType) Implements ZenveLor.INSLoadSave.Refresh
        Dim sMsg As String = String.Empty
        Try

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Sub
    Public Function SaveData(ByVal sSymbol As String,
                                  ByVal sCountry As String,
                                  ByVal sExchange As String,
                                  ByVal nSymbolType As ZenveLor.enuSymbolType,
                                  ByVal sName As String,
                                  ByVal sPath As String,
                                  ByVal nProfileMode As ZenveLor.enuProfileMode,
                                  ByVal nPeriodicity As ZenveLor.enuPeriodicity,
                                  ByVal nCompression As Short,
                                  ByVal bAppend As Boolean,
                                  ByVal lNumRec As Integer,
                                  ByRef adDate() As Date, ByRef afOpen() As Single,
                                  ByRef afHigh() As Single,
                                  ByRef afLow() As Single, ByRef afClose() As Single,
                                  ByRef afVolume() As Single, ByRef afOpenInt() As Single,
                                  ByVal nBarsSaved As Integer,
                                  ByVal dStartDateRequested As Date) As Integer Implements ZenveLor.INSLoadSave.SaveData
        Dim sMsg As String = String.Empty

        Try

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Function

    Public Sub Terminate() Implements ZenveLor.INSLoadSave.Terminate
        Dim sMsg As String = String.Empty
        Try

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Sub

    Public Function ValidPath(ByVal sPath As String) As Boolean Implements ZenveLor.INSLoadSave.ValidPath
        Dim sMsg As String = String.Empty

        Try
            Try
                ' A usable directory must exist and contain a qmaster file. Any failure returns
                ' False, including errors logged by the inner Catch.
                If System.IO.Directory.Exists(sPath) = False Then
                    ValidPath = False
                    Exit Function
                Else
                    ' Check for the Type. Make sure it is a directory
                    If (SafeGetAttr(sPath) And FileAttribute.Directory) <> FileAttribute.Directory Then
                        ' User may just click on the result when displaying the program information when on path selection. In which case
                        ' we end up checking the msinfo32.nfo's attributes and the check fails.
                        Exit Function
                    End If
                    ' Check for the Qmaster
                    ValidPath = Len(Dir(sPath & "\QMASTER", FileAttribute.Normal)) > 0
                End If

            Catch exc As Exception
                Log("INSLoadSave_ValidPath: '" & sPath & "'")
                LogError(exc, Err.Number, Err.Description, True)
            End Try

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Function

    Public ReadOnly Property VendorName() As String Implements ZenveLor.INSLoadSave.VendorName
        Get
            Dim sMsg As String = String.Empty
            Try
                VendorName = "CSI"

            Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

            End Try
        End Get
    End Property

    Public Function VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String,
                                 ByVal sOTExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String Implements ZenveLor.INSLoadSave.VendorSymbol
        Dim sMsg As String = String.Empty
        Try
            ' Symbols pass through unchanged. Callers must use the StockSymbol from QMASTER or the
            ' commodity symbol built in LoadMasterFile.
            VendorSymbol = sOTSymbol

        Catch oExc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)

        End Try
    End Function

    Private Function LoadCSIData(ByVal sPath As String, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single) As Integer
        Dim nTotalRecords As Int32   ' Total Records Read
        ' Check if the file exists
        If File.Exists(sPath) = False Then Return 0
        ' Otherwise Open the file in binary mode
        Dim oMSFile As New FileStream(sPath, FileMode.Open, FileAccess.Read)
        Dim oMSBin As New BinaryReader(oMSFile)
        Dim nIndex As Integer

        Dim tHeader As CSIDataHeader
        ' The header takes 32 bytes, the same size as one data record, so the first bar starts
        ' right after it.
        tHeader.ReadData(oMSBin)
        ' The bar count comes from the header's end-record field, and the arrays are sized from it
        ' before any record is read. A count of 0 returns with the arrays left as passed.
        nTotalRecords = ConvertMSBin2Float(tHeader.nEndRecord(0))
        If (nTotalRecords = 0) Then Return 0

        ' variable to decide on whether we need pick up the stuff from the extended bits
        Dim nUseExtendedData As Boolean = If(tHeader.nExtendedFlag = "0"c, False, True)

        ' If we have a record Load It.
        Dim tDataRec As CSIDataRec
        If nTotalRecords > 0 Then


            ReDim adDate(nTotalRecords - 1)
            ReDim afOpen(nTotalRecords - 1)
            ReDim afHigh(nTotalRecords - 1)
            ReDim afLow(nTotalRecords - 1)
            ReDim afClose(nTotalRecords - 1)
            ReDim afVolume(nTotalRecords - 1)
            ReDim afOpenInt(nTotalRecords - 1)

            For nIndex = 0 To nTotalRecords - 1

                ' A file shorter than the header count ends the loop early, and the arrays are
                ' trimmed after the file is closed.
                If oMSBin.BaseStream.Position >= oMSBin.BaseStream.Length Then Exit For

                tDataRec.ReadData(oMSBin) ' once read, nUseExtendedData can be used to pick up data for prices
                ' Only records with a day-of-week of 1 to 5 are kept. Decrementing nIndex before
                ' Continue For makes the next record reuse this slot, so skipped records leave no
                ' gaps in the arrays.
                If tDataRec.nDayOfWeek > 5 OrElse tDataRec.nDayOfWeek < 1 Then
                    nIndex = nIndex - 1
                    Continue For
                End If
                adDate(nIndex) = CLSMetaStock.ConvertMSDate2VBDate(tDataRec.dDate)
                ' see if we need to do some conversions
                If mnConvertionFactor = 0 Then
                    afOpen(nIndex) = CSng(tDataRec.fOpen + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 3))

                    afHigh(nIndex) = CSng(tDataRec.fHigh + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 2))
                    afLow(nIndex) = CSng(tDataRec.fLow + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 1))
                    afClose(nIndex) = CSng(tDataRec.fClose + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 0))
                Else
                    afOpen(nIndex) = CSIApplyConversionFactor(tDataRec.fOpen + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 3))

                    afHigh(nIndex) = CSIApplyConversionFactor(tDataRec.fHigh + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 2))
                    afLow(nIndex) = CSIApplyConversionFactor(tDataRec.fLow + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 1))
                    afClose(nIndex) = CSIApplyConversionFactor(tDataRec.fClose + UseExtendedBit(nUseExtendedData, tDataRec.extendedBits(0), 0))
                End If

                afVolume(nIndex) = CalculateVolAndOpenInt(tDataRec.fVolume)
                afOpenInt(nIndex) = CalculateVolAndOpenInt(tDataRec.fOpenInt)
            Next
        End If
        oMSBin.Close()
        oMSFile.Close()
        ' After a full loop nIndex equals nTotalRecords and nothing is trimmed. After an early
        ' exit nIndex is the number of filled slots, so ReDim to nIndex - 1 keeps that many bars,
        ' and that count is returned.
        If nIndex < nTotalRecords Then
            ReDim Preserve adDate(nIndex - 1)
            ReDim Preserve afOpen(nIndex - 1)

            ReDim Preserve afHigh(nIndex - 1)
            ReDim Preserve afLow(nIndex - 1)
            ReDim Preserve afClose(nIndex - 1)
            ReDim Preserve afVolume(nIndex - 1)
            ReDim Preserve afOpenInt(nIndex - 1)
            nTotalRecords = nIndex
        End If
        Return nTotalRecords
    End Function

    ' This part of code Deals and ignores the extended bits. need to verify how doing it properly
    Private Function CalculateVolAndOpenInt(ByVal aBytes As Byte()) As Single
        Dim fOpenInt As Single

        ' The 3-byte field is a little-endian 16-bit low part followed by a high byte counted in
        ' units of 65536. Example: bytes &H10, &H27, &H02 give 10000 + 2 * 65536 = 141072.
        Dim nExtended As Byte = aBytes(2)

        ' ReDim Preserve builds a new 2-byte array bound only to this parameter. The caller's
        ' 3-byte array keeps its length.
        ReDim Preserve aBytes(1)
        fOpenInt = BitConverter.ToUInt16(aBytes, 0) ' Unsigned representation of INTEGER

        If nExtended > 0 Then
            fOpenInt = CSng(fOpenInt + (65536.0 * nExtended)) ' we use the surface as the range of the int exceeds
        End If
        Return fOpenInt
    End Function
    ' Deal with application of conversion factors
    Private Function CSIApplyConversionFactor(ByVal fValue As Single) As Single
        Dim nDenom As Single
        Dim fCents As Single
        Dim fOriginal As Single
        nDenom = 1
        fCents = 0
        fOriginal = 0
        Dim nCount As Integer = 1
        ' Factors outside -4..4 return the value unscaled. A factor of 0 must not reach this
        ' function, because no branch sets fOriginal and it would return 0. LoadCSIData takes the
        ' direct cast path for 0.
        If mnConvertionFactor < -4 OrElse mnConvertionFactor > 4 Then Return fValue ' Just a band to avoid errors
        ' Conversion factor affects the store of data. Please see Readme http://www.csidata.com/Readme/readme.txt for more info.
        ' The important info is at the bottom. Can also be found at our file's location at Deep Discount/Readme/readme.txt
        '  Example : If conversion factor =-1 then the value should be 32nds. So store values needs to be 10 times the display
        'value. So, division by 10. and so on
        If mnConvertionFactor > 0 Then
            ' Positive factors divide by 10 raised to the factor. Example: factor 2 turns 12345
            ' into 123.45.
            While nCount <= mnConvertionFactor
                nDenom = nDenom * 10
                fOriginal = fValue / nDenom
                nCount = nCount + 1
            End While
        Else
            ' fCents holds the last two digits, used by cases -2 to -4. Case -1 uses only the last
            ' digit.
            fCents = CType(fValue, Int64) Mod 100

            Select Case mnConvertionFactor

                Case -1
                    ' Example: 12314 gives 1231 + 4/8 = 1231.5.
                    fOriginal = CType(fValue \ 10, Integer) + CType((CType(fValue, Int64) Mod 10) / 8, Single)
                Case -2
                    ' Example: 12312 gives 123 + 12/16 = 123.75.
                    fOriginal = CType(fValue \ 100, Integer) + fCents / 16
                Case -3
                    ' Example: 12331 gives 123 + 31/32 = 123.96875.
                    fOriginal = CType(fValue \ 100, Integer) + fCents / 32
                Case -4
                    ' Example: 12363 gives 123 + 63/63 = 124.
                    fOriginal = CType(fValue \ 100, Integer) + fCents / 63
            End Select
        End If

        Return fOriginal
    End Function
    Private Function UseExtendedBit(ByVal bUseExtend As Boolean, ByVal nByte As Byte, ByVal nPos As Short) As Single
        ' Each price has its own 2-bit pair in extendedBits(0): close uses bits 0-1, low bits 2-3,
        ' high bits 4-5 and open bits 6-7. The pair is masked in place and shifted so it lands at
        ' bits 16-17, which adds a multiple of 65536 to the 16-bit price. Example for open (nPos
        ' 3): byte &HC0 gives (&HC0 And &HC0) << 10 = 196608, so a stored 65535 becomes 262143.
        ' When bUseExtend is False the added term is 0.
        Return TIIf(bUseExtend, (nByte And (3 << (2 * nPos))) << (16 - (2 * nPos)), 0)
    End Function

    Private Function FindSymbol(ByVal sSymbol As String) As Integer
        Dim nFirst As Int32 = -1
        Dim nIndex As Int32
        Dim sValue As String
        Try
            For nIndex = 0 To mtSymbols.Length - 1

                If mtSymbols(nIndex).Deleted = "0"c Then
                    sValue = CString2VB(mtSymbols(nIndex).StockSymbol)
                    ' Matching ignores case and stops at the first live record. Deleted records
                    ' with the same symbol are skipped.
                    If StrComp(sValue, sSymbol, CompareMethod.Text) = 0 Then
                        ' The class-wide factor is set here as a side effect of the lookup, and
                        ' the string is converted implicitly to Single. If that conversion throws,
                        ' the Catch runs before nFirst is set. The symbol is then reported as not
                        ' found and the previous factor stays in place.
                        mnConvertionFactor = mtSymbols(nIndex).ConversionFactor.Trim
                        nFirst = nIndex
                        Exit For
                    End If
                End If
            Next


        Catch exc As Exception
            Log("The conversion factor in QMaster is invalid to convert to single")

        End Try
        FindSymbol = nFirst
    End Function


    Private Function GetFileFormatType(ByVal sFilePath As String) As enuDirType
        If sFilePath Is Nothing Then Return enuDirType.NODATA
        If sFilePath.Length = 0 Then Return enuDirType.NODATA
        ' MASTER is checked first, so a directory holding both files is treated as MSDATA.
        If File.Exists(sFilePath & "\MASTER") Then
            Return enuDirType.MSDATA
        ElseIf File.Exists(sFilePath & "\QMASTER") Then
            Return enuDirType.CSIDATA
        ElseIf File.Exists(sFilePath & "\*.csv") Then
            Return enuDirType.CSVDATA
        Else
            Return enuDirType.NODATA
        End If
    End Function

    ''' <summary>
    ''' The master index is cached per path and reloaded only when the path string differs from the
    ''' last one.
    ''' </summary>
    Private Sub SwitchToPath(ByVal sPath As String)
        '   Purpose     :   This Routine will switch from file pointer to the one
        '                   needed.
        '   Inputs      :   sPath - The Path that we are switching the directory to.
        '   Outputs     :   None
        If sPath <> msPath Then
            ' Set the File Pointer Variable
            msPath = sPath
            ' Reset the Symbol Pointer
            ReDim mtSymbols(-1)
            ' mtSymbols is emptied before validation, so an invalid path leaves no symbols from
            ' the previous directory, and FindSymbol then returns -1.
            If ValidPath(sPath) Then
                ' Load the Master File.
                LoadMasterFile(sPath)
            End If
        End If
    End Sub

    Private Sub LoadMasterFile(ByVal sFilePath As String)
        ' This Function Loads up the Master File into a TYPE array
        Dim oMSFile As New FileStream(sFilePath & "\QMASTER", FileMode.Open, FileAccess.Read)
        Dim oMSBin As New BinaryReader(oMSFile)
        Dim nIndex As Int32
        Dim nSymb As Int32
        ' The array starts with one slot more than the number of whole 64-byte records in the
        ' file.
        nSymb = CInt(oMSFile.Length \ 64)
        ReDim mtSymbols(nSymb)
        mnNumSymbols = 0
        Do While oMSBin.BaseStream.Position < oMSBin.BaseStream.Length
            If nIndex <= nSymb Then
                mtSymbols(nIndex).ReadData(oMSBin)

                ' A "9" record ends the list, and records after it are not read. Exit Do skips the
                ' increment below, so nIndex is left on the last record before the marker and the
                ' trim drops the marker slot. A marker in slot 0 leaves an empty array.
                If mtSymbols(nIndex).Deleted = "9"c Then
                    nIndex = nIndex - 1
                    Exit Do

                End If
                ' Only live records count toward mnNumSymbols. Deleted ones keep their slot, so
                ' array positions still match data file numbers.
                If mtSymbols(nIndex).Deleted = "0"c Then
                    mnNumSymbols = mnNumSymbols + 1
                    ' Commodity records get a symbol built from their commodity code and delivery
                    ' date. This replaces StockSymbol in memory only.
                    If StrComp(mtSymbols(nIndex).sCommodityOrStock, "C", CompareMethod.Text) = 0 Then
                        mtSymbols(nIndex).StockSymbol = ConstructCommoditySymbol(mtSymbols(nIndex))
                    End If

                End If
            Else
                ReDim Preserve mtSymbols(nSymb * 2)
                nSymb = nSymb * 2
            End If
            nIndex = nIndex + 1
        Loop
        oMSBin.Close()
        oMSFile.Close()
        If nIndex < nSymb Then
            ReDim Preserve mtSymbols(nIndex)
        End If
    End Sub


    Private Function ConstructCommoditySymbol(ByVal tSymbol As MasterRec) As String
        ' Example: "SB", "03" and "05" give "SB03/05". ReadData has already trimmed each part.
        Return tSymbol.sCommoditySymbol & tSymbol.DeliveryMonth & "/" & tSymbol.DeliveryYear
    End Function

    Private Function GetRightDataFormat(ByVal sPath As String) As String
        Dim sFiles() As String
        sFiles = Directory.GetFiles(sPath)
        Dim nIndex As Int32
        While 1
            ' The first file path containing an uppercase "F" decides the width of the data file
            ' numbers.
            If sFiles(nIndex).IndexOf("F") >= 0 Then Exit While
            nIndex = nIndex + 1
        End While
        ' Names of up to 4 characters, like F001, use 3-digit numbers. Longer names use 7 digits,
        ' e.g. F0000001.
        If Path.GetFileNameWithoutExtension(sFiles(nIndex)).Length <= 4 Then
            mnMaxRecs = 999
            Return DATAFILEFORMAT1
        Else
            mnMaxRecs = 9999999
            Return DATAFILEFORMAT2
        End If
    End Function

End Class
