' Declares the native data-handling functions and one Win32 call used by the rest of the process,
' and supplies two date helpers. The helpers convert between a Date and an Integer count of
' seconds since 1970, with the year counted from 1900 and the parts ordered year, day, month. The
' Declare statements expose OTUtil110.dll and OTMain110.dll functions, most of which take an
' Integer that identifies a data block. The user32 region provides the TRACKMOUSEEVENT structure,
' its flag constants and TrackMouseEvent itself.
Option Strict On
Option Explicit On

Imports ZenveLor

Public Module modDLLs


#Region "OTUTIL.DLL"
    'VB5 Connectors (OTUtil.dll)
    ''' <summary>
    ''' The data files' date: seconds since 1/1/1970 (ConvertDateToLong), from years counted from
    ''' 1900 and the day before the month.
    ''' </summary>
    Friend Function ConvertDateToInteger(ByVal year As Short, ByVal mday As Short, ByVal month As Short, ByVal hour As Short, ByVal minute As Short, ByVal second As Short) As Integer
        ' Builds the Date and subtracts the origin; CInt rounds TotalSeconds to the nearest whole
        ' number. Year 70, month 1, mday 2, hour 1, minute 0, second 0 gives 86400 + 3600 = 90000.
        ' Parts out of range, such as month 13, make the Date constructor throw
        ' ArgumentOutOfRangeException. Results above Integer.MaxValue (about 68 years after the
        ' origin) throw OverflowException. No time-zone conversion is applied.
        Return CInt((New Date(year + 1900, month, mday, hour, minute, second) - NativeDateOrigin).TotalSeconds)
    End Function
    ''' <summary>
    ''' The reverse (ConvertLongToDate); date parts come back in year, day, month order, the same
    ''' as ConvertDateToInteger above.
    ''' </summary>
    Friend Sub ConvertIntegerToDate(ByVal lTime As Integer, ByRef year As Short, ByRef mday As Short, ByRef month As Short, ByRef hour As Short, ByRef minute As Short, ByRef second As Short)
        ' Adds lTime seconds to the origin, so 90000 returns year 70, mday 2, month 1, hour 1,
        ' minute 0, second 0. Negative values give times before the origin.
        Dim dDate As Date = NativeDateOrigin.AddSeconds(lTime)
        year = CShort(dDate.Year - 1900) : mday = CShort(dDate.Day) : month = CShort(dDate.Month)
        hour = CShort(dDate.Hour) : minute = CShort(dDate.Minute) : second = CShort(dDate.Second)
    End Sub
    ''' <summary>
    ''' A ReadOnly module field assigned once, so both helpers share the same origin.
    ''' </summary>
    Private ReadOnly NativeDateOrigin As New Date(1970, 1, 1)
    ''' <summary>
    ''' A Declare without Ansi, Unicode or Auto marshals String arguments as ANSI. The library is
    ''' loaded on the first call to one of its functions, so a missing DLL at this relative path
    ''' shows up then as DllNotFoundException.
    ''' </summary>
    Friend Declare Function GetNumRec Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer) As Integer
    Friend Declare Function GetPeriodDP Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal lPeriod As Integer, ByVal iCompression As Short) As Integer
    Friend Declare Function GetDPObject Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer) As IOTDP

    Friend Declare Function AddDPToChain Lib "Dlls\OTUtil110.dll" (ByVal newdp As Integer, ByVal chaindp As Integer) As Integer
    ''' <summary>
    ''' Bar data goes in as seven parallel arrays plus nNumBars. nNumBarsAdded is ByRef, so the
    ''' library can write a count back to the caller.
    ''' </summary>
    Friend Declare Function AddBarsToDP Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal aDate() As Date, ByVal aOpen() As Single, ByVal aHigh() As Single, ByVal aLow() As Single, ByVal aClose() As Single, ByVal aVolume() As Single, ByVal aOpenInt() As Single, ByVal nNumBars As Integer, ByVal bLocalTime As Boolean, ByRef nNumBarsAdded As Integer) As Integer
    Friend Declare Function UpdateMinuteDP Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal arrTime() As Integer, ByVal arrPrices() As Single, ByVal arrVolume() As Single, ByVal nNumTicks As Short, ByRef nAdded As Short) As Boolean

    ''' <summary>
    ''' Unlike its neighbours, this function comes from OTMain110.dll. Its flags are Integer,
    ''' whereas elsewhere flags are Boolean. The marshaller sends a Boolean as a 4-byte Win32 BOOL,
    ''' so both forms are four bytes wide.
    ''' </summary>
    Friend Declare Sub ProcessDataPtrsVB Lib "Dlls\OTMain110.dll" (ByVal DP As Integer, ByVal nSymbolType As enuSymbolType, ByVal lMarketDate As Integer, ByVal bLimitDataLoad As Integer, ByVal lMaxRecords As Integer, ByVal nStartRec As Short, ByVal bPrimaryAnalysis As Integer, ByVal nATRPeriods As Short, ByVal bFilterData As Integer)
    Friend Declare Function ReduceData Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nPeriodicity As Byte, ByVal nCompression As Short, ByVal nNumBars As Short) As Boolean
    Friend Declare Function CreateDPObject Lib "Dlls\OTUtil110.dll" (ByVal lDP As Integer, ByVal bSetTrendlines As Boolean, ByRef oDP As IOTDP, ByRef sCountry As String, ByRef sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCommodityData As IOTCOTCommodityData, ByVal oSeasonalityData As IOTSeasonalityData) As Integer
    Friend Declare Function GetNumAlloc Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer) As Integer
    Friend Declare Sub FreeData Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer)


    Friend Declare Function AllocDataPtrsStruct Lib "Dlls\OTUtil110.dll" () As Integer
    Friend Declare Function AllocDataPtrs Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nNumRec As Integer) As Boolean
    Friend Declare Function DPGrowArrays Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nAddRecs As Integer) As Boolean
    Friend Declare Sub FreeDataPtrsStruct Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer)

    Friend Declare Function ConvertTimeToRecord Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nTime As Integer) As Short
    Friend Declare Function GetDateOfRec Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nPeriodicity As Byte, ByVal iCompression As Short, ByVal nIndex As Short) As Integer
    ''' <summary>
    ''' Record numbers and indexes in these calls are Short, so converting a larger Integer record
    ''' number with CShort throws OverflowException above 32767.
    ''' </summary>
    Friend Declare Function GetDPData Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal NumRec As Short, ByRef lDate As Integer, ByRef fOpen As Single, ByRef fHigh As Single, ByRef fLow As Single, ByRef fClose As Single, ByRef fVolume As Single, ByRef fOpenInt As Single) As Integer
    Friend Declare Function SetDPData Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal NumRec As Short, ByVal lDate As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single) As Integer
    ''' <summary>
    ''' sSymbol is ByRef, so it is passed as an ANSI buffer and any change the library makes is
    ''' copied back into the caller's string.
    ''' </summary>
    Friend Declare Sub SetDPFromArray Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByRef sSymbol As String, ByVal nPeriodicity As Byte, ByVal iCompression As Short, ByVal nNumRec As Short, ByVal oTP As INSTradePeriodPC, ByVal aDate() As Integer, ByVal aOpen() As Single, ByVal aHigh() As Single, ByVal aLow() As Single, ByVal aClose() As Single, ByVal aVolume() As Single, ByVal aOpenInt() As Single)

    Friend Declare Function GetDPTP Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer) As INSTradePeriodPC
    Friend Declare Sub SetDPTP Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal oTP As INSTradePeriodPC)
    Friend Declare Sub SetDPObject Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal oDP As IOTDP)
    Friend Declare Sub SetDPPeriodicity Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nPeriodicity As Byte)
    Friend Declare Sub SetDPCompression Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByVal nCompression As Short)
    Friend Declare Sub SetDPSymbol Lib "Dlls\OTUtil110.dll" (ByVal DP As Integer, ByRef SymbolId As String)

#End Region

#Region "user32.dll"
    ''' <summary>
    ''' Mirrors the Win32 TRACKMOUSEEVENT layout as four 32-bit fields. cbSize must hold the
    ''' structure size, which is 16 bytes here, before TrackMouseEvent is called.
    ''' </summary>
    Public Structure tTRACKMOUSEEVENT
        Dim cbSize As Integer
        Dim dwFlags As Integer
        Dim hWnd As Integer
        Dim dwHoverTime As Integer
    End Structure

    ''' <summary>
    ''' TME_HOVER and TME_LEAVE ask Windows to post WM_MOUSEHOVER and WM_MOUSELEAVE to hWnd.
    ''' TME_QUERY fills the structure with the current tracking state instead. TME_CANCEL, combined
    ''' with another flag, cancels that request. &amp;H80000000 is a negative Integer literal in VB
    ''' that keeps the bit pattern the API expects.
    ''' </summary>
    Public Const TME_HOVER As Integer = &H1
    Public Const TME_LEAVE As Integer = &H2
    Public Const TME_QUERY As Integer = &H40000000
    Public Const TME_CANCEL As Integer = &H80000000

    ''' <summary>
    ''' Placing this in dwHoverTime selects the system's default hover time.
    ''' </summary>
    Public Const HOVER_DEFAULT As Integer = -1

    ''' <summary>
    ''' The argument is ByRef so that TME_QUERY results can come back in the structure; a nonzero
    ''' return means success.
    ''' </summary>
    Public Declare Function TrackMouseEvent Lib "user32" (ByRef tEventTrack As tTRACKMOUSEEVENT) As Integer
#End Region

End Module
