' Keeps one symbol's bar history as parallel arrays (open, high, low, close, volume, open
' interest, bar date, close date and an integer per bar) and a sorted set of attached
' calculations, and exposes them to COM clients. AddBar either appends a bar or rewrites the
' newest one in place, and it grows the arrays ahead of the record count. The getters return
' cloned arrays. One ReaderWriterLock guards the arrays and the record count: AddBar and
' AddCalculation take the writer lock, and the getters take the reader lock, each with a
' ten-second timeout. Most members pass exceptions through FilterNativeException and LogError,
' then return their type's default value.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ZenveLor
Imports System.Threading

<ComClass("D48F4E5A-9931-487B-B048-B206A7B1DB88", "084046CB-C3E9-409D-B5C0-96B4A0B488F9")> _
Partial Public Class CDP
    Inherits COTDPBase
    Implements IDisposable

    ''' <summary>
    ''' One second as a fraction of a day, in the Date/OLE-date convention where 1.0 is one day: 1 /
    ''' 86400 ≈ 0.0000115741.
    ''' </summary>
    Private Const DATE_SECOND As Double = 1.0# / (24.0# * 60.0# * 60.0#)
    ''' <summary>
    ''' Half a second in the same day-fraction units.
    ''' </summary>
    Private Const DATE_EPSILON As Double = DATE_SECOND / 2
    Private Const RANGELIMIT As Single = 0.5

    ''' <summary>
    ''' Timeout in milliseconds passed to every lock acquire in this class (10 seconds). If the lock
    ''' is not obtained in time, the acquire throws, and the surrounding Catch handles it.
    ''' </summary>
    Private Const TIMEOUT As Integer = 10000

    ''' <summary>
    ''' Integer codes 0 through 6, one constant per name. The field mnSpreadoperator below is typed
    ''' as enuSpreadOperation, not as these integers.
    ''' </summary>
    Private Const SPREAD_OP_NONE As Integer = 0
    Private Const SPREAD_OP_ADDAB As Integer = 1
    Private Const SPREAD_OP_SUBAB As Integer = 2
    Private Const SPREAD_OP_SUBBA As Integer = 3
    Private Const SPREAD_OP_MULTAB As Integer = 4
    Private Const SPREAD_OP_DIVAB As Integer = 5
    Private Const SPREAD_OP_DIVBA As Integer = 6

    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    Private mdTickSize As Double
    Private msName As String
    Private msGroup As String
    Private mfCalcParam As Single
    Private mnCalcParamUnit As enuPriceUnit
    Private mnCalcATRPeriods As Integer
    Private mfUserParam1 As Single
    Private mbUpdateOnTicks As Boolean

    Private moPeriod As IPeriod
    Private moTradePeriodPC As INSTradePeriodPC
    Private moDPMgr As IOTDPMgr
    Private moCOTCmdtyData As CCOTCommodityDataBase

    Private moSeasonalityData As CSeasonalityBase
    Private moProfitData As IProfitData
    Private moOptionData As IOptionable

    Private mbOHLC As Boolean = True
    Private mbOHLCCalculated As Boolean
    Private mbCOTUpdate As Boolean
    ''' <summary>
    ''' Element count for the first allocation of the bar arrays, made by AddBar when there are no
    ''' records yet.
    ''' </summary>
    Private mnInitialSize As Integer = 100
    Private mbFilterBadTicks As Boolean

    ''' <summary>
    ''' Guards the bar arrays, mlNumRec and mcolCalculations. Writers use the writer lock and
    ''' readers use the reader lock.
    ''' </summary>
    Private moDataLock As New ReaderWriterLock
    ''' <summary>
    ''' Count of filled records. Valid data sits at indexes 0 to mlNumRec - 1, and the arrays may be
    ''' longer than this count.
    ''' </summary>
    Private mlNumRec As Integer
    Private mnCapacity As Integer

    Private mafOpen() As Single
    Private mafHigh() As Single
    Private mafLow() As Single
    Private mafClose() As Single
    Private mafVolume() As Single
    Private madDate() As Date
    Private madCloseDate() As Date
    Private mafOpenInt() As Single
    ''' <summary>
    ''' One integer per bar. AddBar compares it with the incoming value to decide whether a last-bar
    ''' update applies to the newest record.
    ''' </summary>
    Private malTBO() As Integer
    Private mbDirty As Boolean
    ''' <summary>
    ''' Calculations keyed by UniqueID. SortedList.Add throws on a duplicate key, so the same ID
    ''' cannot be attached twice.
    ''' </summary>
    Private mcolCalculations As New SortedList
    Private mdLastCalcDate As Date
    Private mdOpenCalcDate As Date
    Private mbUseOHLCForNTB As Boolean
    Private mbAdjustDailyData As Boolean
    Private mdLastUpdated As Date
    Private mdLastOptionChainSorted As Date
    Private mfOptionStrikeIncrement As Single
    Private mfLastOptionSortPrice As Single

    Private moDp1 As IOTDP
    Private moDP2 As IOTDP
    Private mfPairWt1 As Single
    Private mfPairWt2 As Single
    Private mafRatios() As Single
    Private mnSpreadoperator As enuSpreadOperation
    Private mbPairTrader As Boolean
    Private mcolChildDPs As Dictionary(Of String, CDP)

    Private mbVariableTickSize As Boolean

#Region "Mapped Properties"

#End Region

#Region "Public Interface"
#Region "IDataProvider Implementations"

    ''' <summary>
    ''' Stores the commodity data reference and raises mbCOTUpdate. No lock is taken, so only these
    ''' two field writes happen here.
    ''' </summary>
    Public Overrides Sub UpdateCOTData(ByVal oCOTData As CCOTCommodityDataBase)
        Dim sTrace As String = String.Empty

        Try
            moCOTCmdtyData = oCOTData
            mbCOTUpdate = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a bar, or, when bLastBar is True, overwrites the prices of the newest bar without
    ''' changing its date or count. A last-bar call is ignored when there are no records, or when
    ''' lTBO differs from the newest bar's value. For example, if the newest bar holds 7 and an
    ''' update arrives with 8, the call exits and nothing changes.
    ''' </summary>
    Public Overrides Sub AddBar(ByVal dDate As Date, ByVal lTBO As Integer, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, ByVal fOpenInt As Single, ByVal bLastBar As Boolean)
        Dim sTrace As String = String.Empty
        Try
            ' The acquire sits outside the inner Try. That way the Finally only releases a lock
            ' this call actually holds; a timed-out acquire never reaches the release.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If malTBO Is Nothing Then
                    ' Allocates the per-bar integer array with as many elements as there are
                    ' records when it has never been created.
                    ReDim malTBO(0 To mlNumRec - 1)
                End If

                If bLastBar Then
                    ' Exit Sub inside the Try still runs the Finally, so the writer lock is
                    ' released on this early return.
                    If mlNumRec = 0 OrElse malTBO(mlNumRec - 1) <> lTBO Then Exit Sub
                Else
                    If mlNumRec > 0 Then
                        ' Grows the arrays when the next index would pass the end. Example: with
                        ' 100 elements, UBound is 99; when mlNumRec reaches 100, the arrays are
                        ' resized to 132 before index 100 is written.
                        If mlNumRec > UBound(madDate) Then
                            ResizeArrays(True, mlNumRec + 32)
                        End If
                    Else
                        ' The first bar allocates mnInitialSize elements. The False argument tells
                        ' ResizeArrays there are no existing records.
                        ResizeArrays(False, mnInitialSize)
                    End If

                    ' The count is raised before the writes, so index mlNumRec - 1 is the new
                    ' slot. The shared writes below then target either the new bar or the existing
                    ' newest bar.
                    mlNumRec += 1
                    malTBO(mlNumRec - 1) = lTBO
                    madDate(mlNumRec - 1) = dDate
                    If moPeriod IsNot Nothing AndAlso moPeriod.TimeBased = False Then
                        'Renko
                        madCloseDate(mlNumRec - 1) = dDate
                    End If
                End If

                ' Runs for both appends and last-bar updates, filling the slot chosen above.
                mafOpen(mlNumRec - 1) = fOpen
                mafHigh(mlNumRec - 1) = fHigh
                mafLow(mlNumRec - 1) = fLow
                mafClose(mlNumRec - 1) = fClose
                mafVolume(mlNumRec - 1) = fVolume
                mafOpenInt(mlNumRec - 1) = fOpenInt

                ' Local wall-clock time of the latest change, returned by LastUpdated.
                mdLastUpdated = Date.Now
                ' Cleared to Date.MinValue on every bar change, so the stored option-chain sort
                ' time predates the new data.
                mdLastOptionChainSorted = Date.MinValue
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Registers a calculation and runs it immediately with start index 0 while the writer lock is
    ''' held. ReaderWriterLock lets the thread holding the writer lock also take reader locks, so
    ''' reads back into this object on the same thread during Calculate do not block. A duplicate
    ''' UniqueID throws before Calculate runs.
    ''' </summary>
    Public Overrides Sub AddCalculation(ByVal oCalculation As CCalculationsBase)
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                mcolCalculations.Add(oCalculation.UniqueID, oCalculation)
                oCalculation.Calculate(Me, 0)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a copy of the array to the client.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ArrClose() As Single()
        ' The clone has the array's full length, which can exceed mlNumRec because AddBar grows
        ' arrays ahead of use. Callers must limit themselves to the record count. Changes to the
        ' copy do not affect this object.
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                ' Returns Nothing before any bar has been added, since the arrays are allocated on
                ' the first AddBar.
                If mafClose Is Nothing Then Return Nothing

                Return DirectCast(mafClose.Clone, Single())
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns a copy of the array to the client.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ArrPairRatio() As Single()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                ' Nothing is also returned while mafRatios has not been assigned. Otherwise a
                ' full-length copy is returned, like the other array getters.
                If mafRatios Is Nothing Then Return Nothing

                Return DirectCast(mafRatios.Clone, Single())
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Function ArrDate() As Date()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                If madDate Is Nothing Then Return Nothing

                ' Bar dates as stored. For periods that are not time-based, AddBar also copies
                ' each new bar's date into the close-date array.
                Return DirectCast(madDate.Clone, Date())
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Function ArrHigh() As Single()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                If mafHigh Is Nothing Then Return Nothing

                Return DirectCast(mafHigh.Clone, Single())
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Function ArrLow() As Single()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                If mafLow Is Nothing Then Return Nothing

                Return DirectCast(mafLow.Clone, Single())
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Function ArrOpen() As Single()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                If mafOpen Is Nothing Then Return Nothing

                Return DirectCast(mafOpen.Clone, Single())
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides ReadOnly Property ArrOpenInt() As Single()
        Get
            Dim sTrace As String = String.Empty

            Try
                moDataLock.AcquireReaderLock(TIMEOUT)
                Try
                    If mafOpenInt Is Nothing Then Return Nothing

                    Return DirectCast(mafOpenInt.Clone, Single())
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Copy of the per-bar integers that AddBar matches for last-bar updates. It is allocated with
    ''' the record count on the first AddBar.
    ''' </summary>
    Public Overrides ReadOnly Property ArrTBO() As Integer()
        Get
            Dim sTrace As String = String.Empty

            Try
                moDataLock.AcquireReaderLock(TIMEOUT)
                Try
                    If malTBO Is Nothing Then Return Nothing

                    Return DirectCast(malTBO.Clone, Integer())
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    Public Overrides Function ArrVolume() As Single()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                If mafVolume Is Nothing Then Return Nothing

                Return DirectCast(mafVolume.Clone, Single())
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ATR of this CC for the given record number
    ''' </summary>
    Default Public Overrides ReadOnly Property ATR(ByVal nRec As Integer) As Single
        Get
            Dim sTrace As String = String.Empty

            Try
                ' Looks up the volatility calculation with a single parameter of 14 and reads
                ' output series 0 at record nRec. No lock is taken here; the calculation object
                ' serves the value.
                Return DirectCast(GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeVolatility, enuTerm.enuTermNone, New Single() {14}), CCalculationsBase).SingleData(0, nRec)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ArrATR() As Single()
        Get
            Dim sTrace As String = String.Empty

            Try
                ' Returns the whole series 0 array of the same 14-parameter volatility calculation
                ' used by ATR.
                Return DirectCast(GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeVolatility, enuTerm.enuTermNone, New Single() {14}), CCalculationsBase).ArraySingleData(0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Overload that returns the ATR for the given number of periods.
    ''' </summary>
    Public Overrides ReadOnly Property ATREx(ByVal nRec As Integer, ByVal lPeriods As Integer) As Single
        Get
            Dim sTrace As String = String.Empty

            Try
                ' Same lookup as ATR, with lPeriods widened to Single as the only parameter. For
                ' example, lPeriods = 20 selects the calculation created with parameter 20.0.
                Return DirectCast(GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeVolatility, enuTerm.enuTermNone, New Single() {lPeriods}), CCalculationsBase).SingleData(0, nRec)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

#Region "Fundamentals"
    Public Overrides Function ArrFundamentalsSingle(ByVal nFundamental As enuFundamentalHistoricalField) As Single()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                ' Passes the live date array reference and the record count while the reader lock
                ' is held. AddBar therefore cannot change either of them during this call; the
                ' lock is released once it returns.
                Return moDPMgr.GetFundamentalsSingle(msSymbol, msCountry, msExchange, mnSymbolType, nFundamental, madDate, mlNumRec)
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Function ArrFundamentalsDate(ByVal nFundamental As enuFundamentalHistoricalField) As Date()
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                ' Same pattern as ArrFundamentalsSingle, but for fields that return dates.
                Return moDPMgr.GetFundamentalsDate(msSymbol, msCountry, msExchange, mnSymbolType, nFundamental, madDate, mlNumRec)
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

#End Region

    Public Overrides Function CalculationExist(ByVal sIdentifier As String) As Boolean
        Dim sTrace As String = String.Empty

        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                ' Checks for a key that AddCalculation stored from a calculation's UniqueID.
                Return mcolCalculations.ContainsKey(sIdentifier)
            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Compression() As Short
        Get
            Dim sTrace As String = String.Empty

            Try
                ' Taken directly from the period object with no lock.
                Return (moPeriod.Compression)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property TickSize() As Double
        Get
            Dim sTrace As String = String.Empty

            Try
                ' Funds and indexes always use the stored tick size, and the bar data is not
                ' consulted for them.
                If mnSymbolType = enuSymbolType.enuSymbolTypeFund OrElse mnSymbolType = enuSymbolType.enuSymbolTypeIndex OrElse mnSymbolType = enuSymbolType.enuSymbolTypeIndex Then Return mdTickSize
                ' Variable tick size is derived from the newest close. Examples: a close of 0.05
                ' gives 0.001, 1.50 gives 0.005, 25.00 gives 0.01, and no records gives 0.01.
                If mbVariableTickSize Then
                    moDataLock.AcquireReaderLock(TIMEOUT)
                    Try
                        If mlNumRec > 0 Then
                            If mafClose(mlNumRec - 1) < 0.1 Then
                                Return 0.001
                            ElseIf mafClose(mlNumRec - 1) < 2.0 Then
                                Return 0.005
                            Else
                                Return 0.01
                            End If
                        Else
                            Return 0.01
                        End If
                    Finally
                        moDataLock.ReleaseReaderLock()
                    End Try
                Else
                    ' Fixed tick size comes from the trade-period object.
                    Return (moTradePeriodPC.TickSize)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LastUpdated() As Date
        Get
            Dim sTrace As String = String.Empty

            Try
                Return mdLastUpdated
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get
    End Property

    Public Overrides Property InitialSize() As Integer
        Get
            Dim sTrace As String = String.Empty

            Try
                Return (mnInitialSize)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get

        Set(ByVal Value As Integer)
            ' Only affects the next first allocation in AddBar, which happens when there are no
            ' records.
            mnInitialSize = Value
        End Set

    End Property

    Public Property Capacity() As Integer
        Get
            Dim sTrace As String = String.Empty

            Try
                Return (mnCapacity)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try
        End Get

        Set(ByVal Value As Integer)
            ' Resizes before storing the value, telling ResizeArrays whether records already
            ' exist. The getter returns the value stored here, not the arrays' current length.
            ResizeArrays(mlNumRec > 0, Value)
            mnCapacity = Value
        End Set
    End Property

#End Region

#End Region

End Class 'CDP
