' Wraps a trade period and a second periodicity/compression reference, called the base, which it
' obtains from goTradePeriodMgr. It forwards session, time zone and calendar questions to that
' base. It answers symbol, tick, session-count and holiday questions from the CTradePeriod. It
' maps dates to trade bar offsets (TBOs) through an attached data source set by SetDP. Initialize
' must run before any forwarding member, since moBasePC and moTradePeriod stay Nothing until then,
' and Terminate releases the base and clears both. Date navigation converts a date to a TBO, moves
' by whole bars, and converts back.
Imports System.Runtime.InteropServices
Imports ZenveLor.VTException
Imports ZenveLor.NSConstants
Imports VelnoMex
Imports ZenveLor

''' <summary>
''' The periodicity, compression, offset, notify list and reference count live in base-class fields
''' (mnPeriodicity, mcolNotify, mlRefCount and so on). This class only assigns them in Initialize
''' and Destroy.
''' </summary>
Public Class CTradePeriodPCNT
  Inherits CTradePeriodPCBase
  Implements INSTradePeriodPC

  ''' <summary>
  ''' Obtained once in Initialize and released in Terminate. Session, DST, bar-date and bounds
  ''' queries all go through it, so those members hit Nothing outside that window.
  ''' </summary>
  Private moBasePC As INSTradePeriodPC
  ''' <summary>
  ''' Source of symbol, country, exchange, tick size, session counts and holidays. Refresh replaces
  ''' it without touching moBasePC.
  ''' </summary>
  Private moTradePeriod As CTradePeriod
  ''' <summary>
  ''' Set only through SetDP and not cleared by Terminate. When it is Nothing or has no records, the
  ''' TBO conversions return fallback values instead of looking anything up.
  ''' </summary>
  Private moDP As COTDPBase

  ''' <summary>
  ''' Stores all five settings first, so a later Refresh can replay them. A base reference is
  ''' requested only when none is held, so repeated calls through Refresh or Reset reuse the first
  ''' reference. This holds even if the new trade period has a different exchange or time zone. An
  ''' invalid base periodicity throws before any reference is taken.
  ''' </summary>
  Friend Overrides Sub Initialize(oTradePeriod As CTradePeriod, nPeriodicity As enuPeriodicity, nCompression As Short, nBasePeriodicity As enuPeriodicity, nBaseCompression As Short)
    moTradePeriod = oTradePeriod
    mnPeriodicity = nPeriodicity
    mnCompression = nCompression
    mnBasePeriodicity = nBasePeriodicity
    mnBaseCompression = nBaseCompression
    If moBasePC Is Nothing Then
      If nBasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
        Throw New ApplicationException("Invalid base PC: " & nBasePeriodicity.ToString())
      End If
      ' The base is looked up by country, exchange, base periodicity and compression, and the
      ' calculated time zone. That time zone is what later DST conversions use. Terminate gives
      ' the reference back through FreeReference.
      moBasePC = goTradePeriodMgr.GetReference(Nothing, oTradePeriod.Country, oTradePeriod.Exchange,
                                             nBasePeriodicity, nBaseCompression, moTradePeriod.CalculatedTimeZone, Nothing)

    End If
    ' Sent after the fields are assigned, so clients receive the new periodicity and compression
    ' in the notice.
    NotifyClients(ITradePeriodNotify.enuTradePeriodChangedType.OTTP_CHANGED_INITIALIZE)
  End Sub

  ''' <summary>
  ''' Clients are told before the references are dropped, so they can still query this object while
  ''' handling the terminate notice.
  ''' </summary>
  Friend Overrides Sub Terminate()
    NotifyClients(ITradePeriodNotify.enuTradePeriodChangedType.OTTP_CHANGED_TERMINATE)
    If Not moBasePC Is Nothing Then
      DirectCast(goTradePeriodMgr, CTradePeriodMgr).FreeReference(moBasePC, Nothing)
    End If
    moBasePC = Nothing
    moTradePeriod = Nothing
  End Sub

  ''' <summary>
  ''' Terminate must come first because it notifies through mcolNotify; the list is cleared only
  ''' afterwards.
  ''' </summary>
  Friend Overrides Sub Destroy()
    Terminate()
    mcolNotify = Nothing
    mlRefCount = 0
  End Sub

  ''' <summary>
  ''' Re-runs initialization with the current trade period and the stored settings, keeping the
  ''' existing base reference.
  ''' </summary>
  Friend Overrides Sub Reset()
    Refresh(moTradePeriod)
  End Sub

  ''' <summary>
  ''' Swaps the trade period and replays Initialize, which also sends an initialize notice to every
  ''' client.
  ''' </summary>
  Friend Overrides Sub Refresh(oTradePeriod As CTradePeriod)
    moTradePeriod = oTradePeriod
    Initialize(moTradePeriod, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression)
  End Sub

  ''' <summary>
  ''' These base-class overrides and the matching interface properties further down read the same
  ''' moTradePeriod values, so both routes return identical results.
  ''' </summary>
  Friend Overrides ReadOnly Property Country As String
    Get
      Return moTradePeriod.Country
    End Get
  End Property

  Friend Overrides ReadOnly Property Exchange As String
    Get
      Return moTradePeriod.Exchange
    End Get
  End Property

  Friend Overrides ReadOnly Property CalculatedTimeZone As enuNSTimeZone
    Get
      Return moTradePeriod.CalculatedTimeZone
    End Get
  End Property

  ''' <summary>
  ''' Nothing entries in the list are skipped rather than removed. Each client receives this object
  ''' plus the current periodicity and compression.
  ''' </summary>
  Friend Sub NotifyClients(nMessage As ITradePeriodNotify.enuTradePeriodChangedType)

    For Each oClient As ITradePeriodNotify In mcolNotify
      If Not oClient Is Nothing Then
        oClient.NotifyChange(Me, nMessage, mnPeriodicity, mnCompression)
      End If

    Next oClient
  End Sub

  ''' <summary>
  ''' The Private members implementing INSTradePeriodPC are reachable only through an interface
  ''' reference, not through a CTradePeriodPCNT variable.
  ''' </summary>
  Private ReadOnly Property Symbol As String Implements INSTradePeriodPC.Symbol
    Get
      Return moTradePeriod.Symbol
    End Get
  End Property

  Private ReadOnly Property Country1 As String Implements INSTradePeriodPC.Country
    Get
      Return moTradePeriod.Country
    End Get
  End Property

  Private ReadOnly Property Exchange1 As String Implements INSTradePeriodPC.Exchange
    Get
      Return moTradePeriod.Exchange
    End Get
  End Property

  Private ReadOnly Property Periodicity As enuPeriodicity Implements INSTradePeriodPC.Periodicity
    Get
      Return mnPeriodicity
    End Get
  End Property

  Private ReadOnly Property Compression As Short Implements INSTradePeriodPC.Compression
    Get
      Return mnCompression
    End Get
  End Property

  ''' <summary>
  ''' The Catch filter calls FilterNativeException before the stack unwinds. When it returns True
  ''' the error is logged and the property falls through to its type's default value. When it
  ''' returns False the exception propagates unchanged. The same pattern wraps the guarded members
  ''' below.
  ''' </summary>
  Public ReadOnly Property BasePeriodicity As enuPeriodicity Implements INSTradePeriodPC.BasePeriodicity
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.BasePeriodicity-Get"

        Return mnBasePeriodicity

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public ReadOnly Property BaseCompression As Short Implements INSTradePeriodPC.BaseCompression
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.BaseCompression-Get"

        Return mnBaseCompression

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns the base-class mnOffset; nothing in this class assigns it.
  ''' </summary>
  Private ReadOnly Property Offset As Integer Implements INSTradePeriodPC.Offset
    Get
      Return mnOffset
    End Get
  End Property

  Public ReadOnly Property TickSize As Double Implements INSTradePeriodPC.TickSize
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.TickSize-Get"

        Return moTradePeriod.TickSize

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public ReadOnly Property PriceModifier As Double Implements INSTradePeriodPC.PriceModifier
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.PriceModifier-Get"

        Return moTradePeriod.PriceModifier

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Private ReadOnly Property AllSessions As Boolean Implements INSTradePeriodPC.AllSessions
    Get
      Return moTradePeriod.AllSessions
    End Get
  End Property

  Private ReadOnly Property NumSessions As Short Implements INSTradePeriodPC.NumSessions
    Get
      Return moTradePeriod.NumSessions
    End Get
  End Property

  Private ReadOnly Property NumDailySessions As Short Implements INSTradePeriodPC.NumDailySessions
    Get
      Return moTradePeriod.NumDailySessions
    End Get
  End Property

  Private ReadOnly Property TimeZone As enuNSTimeZone Implements INSTradePeriodPC.TimeZone
    Get
      ' Returns the Id of the trade period's TimeZone object. DST conversions, by contrast, go
      ' through the base reference.
      Return moTradePeriod.TimeZone.Id
    End Get
  End Property

  ''' <summary>
  ''' Conversion uses the base reference, which was requested with the trade period's calculated
  ''' time zone.
  ''' </summary>
  Private Function DateTZExchangeToLocal(dDate As Date, bUseDST As Boolean) As Date Implements INSTradePeriodPC.DateTZExchangeToLocal
    Return moBasePC.DateTZExchangeToLocal(dDate, bUseDST)
  End Function

  Private Function DateTZLocalToExchange(dDate As Date, bUseDST As Boolean) As Date Implements INSTradePeriodPC.DateTZLocalToExchange
    Return moBasePC.DateTZLocalToExchange(dDate, bUseDST)
  End Function

  Public ReadOnly Property HasOvernightSessions As Boolean Implements INSTradePeriodPC.HasOvernightSessions
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.HasOvernightSessions-Get"

        Return moTradePeriod.HasOvernightSessions

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' May be called at any time, including with Nothing, which switches the TBO conversions to their
  ''' fallbacks.
  ''' </summary>
  Private Sub SetDP(oDP As COTDPBase) Implements INSTradePeriodPC.SetDP
    moDP = oDP
  End Sub

  Private Function IsDuringDST(dDate As Date) As Boolean Implements INSTradePeriodPC.IsDuringDST
    Return moBasePC.IsDuringDST(dDate)
  End Function

  ''' <summary>
  ''' Holidays come from the trade period itself, while InSession below asks the base reference.
  ''' </summary>
  Public Function IsHoliday(dDate As Date) As Boolean Implements INSTradePeriodPC.IsHoliday
    'Return TRUE if the specified date falls on a holiday, FALSE otherwise
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.IsHoliday"

      Return moTradePeriod.IsHoliday(dDate)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Session membership comes from the base's session table, not from the data records. A time with
  ''' no stored bar can therefore still report True.
  ''' </summary>
  Public Function InSession(dDate As Date) As Boolean Implements INSTradePeriodPC.InSession
    'Return TRUE if the specified date/time falls within a valid session for the given weekday
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.InSession"

      Return moBasePC.InSession(dDate)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' dAdjustDate is passed ByRef straight through, so whatever the base writes into it reaches the
  ''' caller.
  ''' </summary>
  Public Function AdjustDailyDate(dDate As Date, bLocalTime As Boolean, ByRef dAdjustDate As Date) As Boolean Implements INSTradePeriodPC.AdjustDailyDate
    'dAdjustDate = the date and time to adjust
    'bLocalTime = True to adjust in local time, False for exchange time
    'Returns TRUE if DST is in effect and the time was adjusted
    'Returns FALSE if the no adjustment was made
    'Daily offset is necessary to prevent dates like 12/31/10  5pm EST from being plotted at 1/1/11
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.AdjustDailyDate"
      Return moBasePC.AdjustDailyDate(dDate, bLocalTime, dAdjustDate)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function AdjustDateDST(dDate As Date, bReverse As Boolean) As Date Implements INSTradePeriodPC.AdjustDateDST
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.AdjustDateDST"

      Return moBasePC.AdjustDateDST(dDate, bReverse)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Private ReadOnly Property SessionStart(dWeekDate As Date, nSession As Short) As Date Implements INSTradePeriodPC.SessionOpen
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.SessionStart-Get"

        Return moBasePC.SessionOpen(dWeekDate, nSession)

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Private ReadOnly Property SessionEnd(dWeekDate As Date, nSession As Short) As Date Implements INSTradePeriodPC.SessionClose
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.SessionEnd-Get"

        Return moBasePC.SessionClose(dWeekDate, nSession)

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Private ReadOnly Property SessionNumber(dDate As Date) As Short Implements INSTradePeriodPC.SessionNumber
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.SessionNumber-Get"

        Return moBasePC.SessionNumber(dDate)

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public ReadOnly Property NumBarsPerYear As Integer Implements INSTradePeriodPC.NumBarsPerYear
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Const sPROC As String = "CTradePeriodPCNT.NumBarsPerYear-Get"

        Return moBasePC.NumBarsPerYear

      Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property


  ''' <summary>
  ''' Dates inside the data range map to the TBO of the record FindRecordByDate returns. Dates
  ''' outside it map to exactly one step past the nearest end, however far away they are. For
  ''' example, with TBOs 0 to 99, a date years before the first record gives -1 and any date after
  ''' the last gives 100. With no data source or no records the result is 0.
  ''' </summary>
  Public Function ConvertDateToTBO(dDate As Date) As Integer Implements INSTradePeriodPC.ConvertDateToTBO
    'Given the date, return the TBO
    'If there are any missing trade dates, increment the TBO, e.g. [2] MLK day, [4] Presidents day
    'Given trade date, return a trade bar offset (TBO)
    'TBO is the row number in the DP file that the given date falls on (0-based)
    'If the input date is between trade dates, the next higher TBO is returned
    'e.g. 10/3/05 [0]
    'e.g. 10/4/05 [1]
    'e.g. 10/5/05 [2]
    'e.g. 10/4/05 5:45 pm = 1
    'e.g. 10/5/05 4:00 am = 2
    'The function returns the next Trade bar offest

    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.ConvertDateToTBO"
      Dim nRecNum As Integer
      If (moDP Is Nothing) Then
        'Expected. happens if not DP is assigned for this period
        Return 0
      End If
      If (moDP.NumRec = 0) Then
        'happens if not data has been loaded -- for example, chart are set but user has not processed
        Return 0
      End If
      'Search for the date in the DP file
      nRecNum = moDP.FindRecordByDate(dDate)

      ' A negative record number means the search failed. Direction is decided only by comparing
      ' against the first record's date.
      If (nRecNum < 0) Then
        'Date was not found. Did the user request a date that was too early or too late?
        If (dDate < moDP.Date(0)) Then
          Return moDP.TBO(0) - 1
        Else
          Return (moDP.TBO(moDP.NumRec - 1) + 1)
        End If
      End If

      ' Covers a search that returns the first record for a date earlier than it, giving the same
      ' one-before result as a failed search.
      If ((nRecNum = 0) AndAlso (dDate < moDP.Date(0))) Then
        'a date is specified prior to the first date in the DP file
        Return moDP.TBO(0) - 1
      End If
      ' Mirror case at the top end: a date later than the last record gets one past the last TBO.
      If ((nRecNum = (moDP.NumRec - 1)) AndAlso (dDate > moDP.Date(moDP.NumRec - 1))) Then
        Return moDP.TBO(moDP.NumRec - 1) + 1
      End If

      Return moDP.TBO(nRecNum)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Mirrors ConvertDateToTBO. TBOs inside the data map to the stored record date. Any TBO below
  ''' the first maps to the base's previous trade date before the first record, and any above the
  ''' last maps to the base's next trade date after it. With TBOs 0 to 99, both -5 and 140 therefore
  ''' land on a single neighbouring date. Without data, the base's trade date for the current time
  ''' is returned.
  ''' </summary>
  Public Function ConvertTBOToDate(lTBO As Integer) As Date Implements INSTradePeriodPC.ConvertTBOToDate
    'Given a TBO (Trade Bar Offset), determine the date
    'e.g lTBO = 0: return the first date in the DP dataset
    '    lTBO = 1: return the 2nd date in the DP dataset
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.ConvertTBOToDate"
      'Given a TBO, find the Date
      If (moDP Is Nothing) Then
        'Expected. happens if not DP is assigned for this period
        Return moBasePC.MakeTradeDate(Now)
      End If
      If (moDP.NumRec = 0) Then
        'happens if not data has been loaded -- for example, chart are set but user has not processed
        Return moBasePC.MakeTradeDate(Now)
      End If
      'Search for the date in the DP file
      Dim nRec As Integer
      nRec = moDP.FindRecordByTBO(lTBO)
      If (nRec < 0) Then
        'Date was not found. Did the user request a date that was too early or too late?
        If (lTBO < moDP.TBO(0)) Then
          Return moBasePC.PrevTradeDate(moDP.Date(0))
        Else
          Return moBasePC.NextTradeDate(moDP.Date(moDP.NumRec - 1))
        End If
      End If

      If ((nRec = 0) AndAlso (lTBO < moDP.TBO(0))) Then
        'a date is specified prior to the first date in the DP file
        Return moBasePC.PrevTradeDate(moDP.Date(0))
      End If
      If ((nRec = (moDP.NumRec - 1)) AndAlso (lTBO > moDP.TBO(moDP.NumRec - 1))) Then
        Return moBasePC.NextTradeDate(moDP.Date(moDP.NumRec - 1))
      End If
      'return the date
      Return moDP.Date(nRec)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' The round trip snaps dDate to the date of the record it resolves to. When a data source is
  ''' attached but empty, ConvertDateToTBO gives 0 and the result becomes the base's trade date for
  ''' Now rather than dDate.
  ''' </summary>
  Public Function MakeTradeDate(dDate As Date) As Date Implements INSTradePeriodPC.MakeTradeDate
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.MakeTradeDate"

      If (moDP Is Nothing) Then
        Return dDate
      End If
      Return ConvertTBOToDate(ConvertDateToTBO(dDate))

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' With data, the move is offset arithmetic. For a date at TBO 10 and lNumBars 5, the date of TBO
  ''' 15 is returned. Targets past either end stop at one trade date beyond it. Without a data
  ''' source the base does the counting.
  ''' </summary>
  Public Function DateBarsAfter(dDate As Date, lNumBars As Integer) As Date Implements INSTradePeriodPC.DateBarsAfter
    Dim sNativeInfo As String = String.Empty
    Try
      If moDP Is Nothing Then
        Return moBasePC.DateBarsAfter(dDate, lNumBars)
      End If
      Return ConvertTBOToDate(ConvertDateToTBO(dDate) + lNumBars)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' There is no Nothing check here, unlike DateBarsAfter. Without a data source, ConvertDateToTBO
  ''' gives 0, and TBO 1 then falls back to the base's trade date for Now.
  ''' </summary>
  Public Function NextTradeDate(dDate As Date) As Date Implements INSTradePeriodPC.NextTradeDate
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.NextTradeDate"
      Return ConvertTBOToDate(ConvertDateToTBO(dDate) + 1)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Same round trip one bar back. From the first record (TBO 0) it yields the base's trade date
  ''' before that record.
  ''' </summary>
  Public Function PrevTradeDate(dDate As Date) As Date Implements INSTradePeriodPC.PrevTradeDate
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.PrevTradeDate"
      Return ConvertTBOToDate(ConvertDateToTBO(dDate) - 1)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Signed difference of the two offsets. For TBOs 3 and 8 the result is 5, and it is -5 if the
  ''' dates are swapped. Dates outside the data count as only one bar beyond the end, and with no
  ''' data both offsets are 0, giving 0.
  ''' </summary>
  Public Function NumTradeBarsBetween(dDate1 As Date, dDate2 As Date) As Integer Implements INSTradePeriodPC.NumTradeBarsBetween
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.NumTradeBarsBetween"
      Dim lTBO1 As Integer = ConvertDateToTBO(dDate1)
      Dim lTBO2 As Integer = ConvertDateToTBO(dDate2)
      Return lTBO2 - lTBO1

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function MakeOpenDate(dDate As Date) As Date Implements INSTradePeriodPC.MakeOpenDate
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.MakeOpenDate"

      Return moBasePC.MakeOpenDate(dDate)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Delegated entirely to the base, which applies the session-close rule described above.
  ''' </summary>
  Public Function MakeCloseDate(dDate As Date) As Date Implements INSTradePeriodPC.MakeCloseDate
    'Given a Date, return the Close date
    'Close date is entered as the Start date but the time it will close
    '7/12/2008 -- ensure date does not go past the session close
    '     even when snapping outside hours by a second (1)

    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.MakeCloseDate"

      Return moBasePC.MakeCloseDate(dDate)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Bar open and close times come from the base's session rules and are not snapped to stored
  ''' records.
  ''' </summary>
  Private Function MakeBarOpenDate(dDate As Date) As Date Implements INSTradePeriodPC.MakeBarOpenDate
    Return moBasePC.MakeBarOpenDate(dDate)
  End Function

  Private Function MakeBarCloseDate(dDate As Date) As Date Implements INSTradePeriodPC.MakeBarCloseDate
    Return moBasePC.MakeBarCloseDate(dDate)
  End Function

  ''' <summary>
  ''' Bounds are filled by the base and are not narrowed to the attached data range.
  ''' </summary>
  Public Sub GetDateBounds(ByRef dMinDate As Date, ByRef dMaxDate As Date) Implements INSTradePeriodPC.GetDateBounds
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.GetDateBounds"
      moBasePC.GetDateBounds(dMinDate, dMaxDate)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Inside the data the range is half-open: from the first record's date up to, but not including,
  ''' the last record's date. The last record's date and anything outside the range fall through to
  ''' the base's check.
  ''' </summary>
  Public Function IsValidDate(dDate As Date) As Boolean Implements INSTradePeriodPC.IsValidDate
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.IsValidDate"
      If ((moDP IsNot Nothing) AndAlso (moDP.NumRec > 0)) Then
        If ((dDate >= moDP.Date(0)) AndAlso (dDate < moDP.Date(moDP.NumRec - 1))) Then
          Return True
        End If
      End If
      Return moBasePC.IsValidDate(dDate)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' nRec is ignored and the date is accepted as is. Each call adds one to the caller's lTBO, so a
  ''' caller looping over records gets consecutive offsets starting one past its initial value. The
  ''' result is True unless a filtered exception is logged, in which case it defaults to False.
  ''' </summary>
  Public Overloads Function ValidateDate(dDate As Date, nRec As Integer, ByRef dValidDate As Date, ByRef lTBO As Integer) As Boolean Implements INSTradePeriodPC.ValidateDate
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.ValidateDate"

      'With N TRADING, the Date is already a TBO
      dValidDate = dDate
      lTBO = lTBO + 1
      Return True

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Both arrays are passed ByRef to the trade period, which fills them. Its return value is handed
  ''' back unchanged.
  ''' </summary>
  Public Function GetHolidays(ByRef adHolidayStart() As Date, ByRef adHolidayEnd() As Date) As Integer Implements INSTradePeriodPC.GetHolidays
    Dim sNativeInfo As String = String.Empty
    Try
      Const sPROC As String = "CTradePeriodPCNT.GetHolidays"

      Return moTradePeriod.GetHolidays(adHolidayStart, adHolidayEnd)

    Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

End Class
