' Holds the per-symbol state of a real-time data object exposed to COM: identity and listing
' details, earnings figures, session and dirty flags, three bookmarks, a streaming handle, and
' lookups of per-period records. Most getters read one backing field inside a Try whose Catch runs
' only when FilterNativeException accepts the exception, and the Catch then logs it. Most setters
' store the value as given, but AllSessions may reload data and Handle also clears the bad-symbol
' flag that InvalidSymbol reports. StreamingData is derived from that same handle, while TP and
' DPObject search the first mnPCCount entries of maryPCS by periodicity and compression.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Imports VelnoMex.modUtilities
Imports VelnoMex.modUtilityMain

Imports ZenveLor.modTypes
Imports ZenveLor.modEnumerations
Imports ZenveLor.modConstants
Imports ZenveLor.modOTError
Imports VelnoMex.modSynchronization
Imports ZenveLor.modNotify

<ComClass("4A059A47-BC92-45B1-A823-32B8896B882B", "BDF389C4-1D39-4583-86B0-A8D8BE4AD8DF")> Partial Public Class CRTData
  Implements IOTDataNotify
  Implements IOTRTData

  ''' <summary>
  ''' Read-only: there is no setter, so mtRatioSettings changes only through code inside the class.
  ''' </summary>
  Public ReadOnly Property RatioSettings() As t_RatioSettings
    Get
      ' sNativeInfo starts empty and is passed to the exception filter, so the log carries
      ' whatever native details the filter leaves in it. If the filter returns False, the Catch is
      ' skipped and the exception propagates to the caller.
      Dim sNativeInfo As String = String.Empty
      Try

        ' If this assignment throws and the filter accepts it, the Catch swallows the exception
        ' and the property returns the default value of t_RatioSettings.
        RatioSettings = mtRatioSettings

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        ' Err.Number and Err.Description are filled by VB when the Catch runs. The stack trace, a
        ' blank line, a header and the native details are joined into one message.
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ' Property to ascertain whether current symbol is a pair trade
  Public Property PairTrader() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        PairTrader = mbPairTrader

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(Value As Boolean)
      ' The setter has no Try, so any exception here reaches the caller directly.
      mbPairTrader = Value
    End Set
  End Property

  ' Property to request weight for current symbol
  Public Property Weight() As Single
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        Weight = mfweight

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(Value As Single)
      ' The value is stored unchecked; zero and negative weights are accepted as given.
      mfweight = Value
    End Set
  End Property

  ''' <summary>
  ''' Friend and unguarded, unlike the public properties: it has no exception filter and no logging.
  ''' </summary>
  Friend Property EventsPriority() As enuEventPriority
    Get
      EventsPriority = mnEventsPriority
    End Get
    Set(ByVal nEventsPriority As enuEventPriority)
      mnEventsPriority = nEventsPriority
    End Set
  End Property

  ' Gets/Sets the current symbol.
  Public Property Symbol() As String Implements IOTRTData.Symbol
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        Symbol = msSymbol

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal sSymbol As String)
      ' The setter only stores the value; it does not reload or validate anything. TP passes
      ' msSymbol to the trade period manager, and the Name getter uses it in server game mode.
      msSymbol = sSymbol
    End Set
  End Property

  Public Property BaseSymbol() As String
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        BaseSymbol = msBaseSymbol

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(sBaseSymbol As String)
      msBaseSymbol = sBaseSymbol
    End Set
  End Property

  ''' <summary>
  ''' Passed with Symbol and Exchange to the trade period manager when TP finds no cached record.
  ''' </summary>
  Public Property Country() As String Implements IOTRTData.Country
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        Country = msCountry

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal sCountry As String)
      msCountry = sCountry
    End Set
  End Property

  ''' <summary>
  ''' The AllSessions setter compares msExchange against ExchangeAll to decide whether a reload is
  ''' needed.
  ''' </summary>
  Public Property Exchange() As String Implements IOTRTData.Exchange
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        Exchange = msExchange

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal sExchange As String)
      msExchange = sExchange
    End Set
  End Property

  ''' <summary>
  ''' When this is Nothing or empty, changing AllSessions never triggers a reload.
  ''' </summary>
  Public Property ExchangeAll() As String Implements IOTRTData.ExchangeAll
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        ExchangeAll = msExchangeAll

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal sExchangeAll As String)
      msExchangeAll = sExchangeAll
    End Set
  End Property

  Public Property EarningsDate() As Date Implements IOTRTData.EarningsDate
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        EarningsDate = mdEarningsDate

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal dEarningsDate As Date)
      mdEarningsDate = dEarningsDate
    End Set
  End Property

  Public Property ConsensusEstimate() As Single Implements IOTRTData.ConsensusEstimate
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        ConsensusEstimate = mfConsensusEstimate

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal fConsensusEstimate As Single)
      mfConsensusEstimate = fConsensusEstimate
    End Set
  End Property

  Public Property SymbolType() As enuSymbolType Implements IOTRTData.SymbolType
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        SymbolType = mnSymbolType

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal nSymbolType As enuSymbolType)
      mnSymbolType = nSymbolType
    End Set
  End Property

  ' This flags indicates whether to reload the current data set to include
  ' all trading sessions.

  Public Property AllSessions() As Boolean Implements IOTRTData.AllSessions
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        AllSessions = mbAllSessions

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal bAllSessions As Boolean)
      ' Value has changed.
      If mbAllSessions <> bAllSessions Then
        ' The flag is stored before ReloadData runs, so the reload happens after the new value is
        ' already in place. Assigning the current value again does nothing at all.
        mbAllSessions = bAllSessions

        ' Reload only when the full session set differs from the current session.
        If msExchangeAll IsNot Nothing AndAlso _
         msExchangeAll.Length > 0 AndAlso _
         StrComp(msExchange, msExchangeAll, CompareMethod.Text) <> 0 Then
          ' The comparison ignores case: with Exchange "x" and ExchangeAll "X" no reload occurs,
          ' while "x" against "y" reloads. The setter has no Try, so a failure in ReloadData
          ' reaches the caller.
          ReloadData(True, True)
        End If
      End If
    End Set
  End Property

  ' Get the current symbol validity.
  Public ReadOnly Property InvalidSymbol() As Boolean Implements IOTRTData.InvalidSymbol
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        ' mbBadSymbol is cleared whenever Handle is assigned, so this reports False after any
        ' handle assignment.
        InvalidSymbol = mbBadSymbol

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ' See BaseSymbol for actual symbol name.
  Public Property Name() As String Implements IOTRTData.Name
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        ' The result depends on both the symbol type and goGlobals.ServerGameMode. In server game
        ' mode the name comes from goGlobals, keyed by msSymbol, so a value assigned through the
        ' setter is returned only outside that mode.
        If mnSymbolType = enuSymbolType.enuSymbolTypeGroup Then
          If goGlobals.ServerGameMode Then
            ' A group symbol in server game mode is displayed through DisplayGroup rather than
            ' DisplaySymbol.
            Name = goGlobals.DisplayGroup(msSymbol)
          Else
            Name = msName

          End If
        Else
          If goGlobals.ServerGameMode Then
            Name = goGlobals.DisplaySymbol(msSymbol)
          Else
            Name = msName

          End If
        End If

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal sName As String)
      ' The stored name is returned only when ServerGameMode is off; otherwise the getter ignores
      ' it.
      msName = sName
    End Set
  End Property

  Public Property Group() As String Implements IOTRTData.Group
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        Group = msGroup

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal sGroup As String)
      msGroup = sGroup
    End Set
  End Property

  Public ReadOnly Property IsGroupSymbol() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        ' Or is VB's non-short-circuit operator here. The result is True exactly when mnSymbolType
        ' is enuSymbolTypeGroup.
        IsGroupSymbol = (mnSymbolType = enuSymbolType.enuSymbolTypeGroup) Or (mnSymbolType = enuSymbolType.enuSymbolTypeGroup)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ' Where the bit is on so that the symbol is one of those listed. So if the symbol class
  ' does not show up then it is the default symbol class (Stock, fund, indicies, ....)
  Public ReadOnly Property IsGroupSymbolClass() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        ' 6 covers the bits with values 2 and 4. For example, a class of 5 gives 5 And 6 = 4, so
        ' the result is True; classes of 1 or 8 give 0, so it is False.
        IsGroupSymbolClass = ((mnSymbolClass And 6) <> 0)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  Public ReadOnly Property IsETFSymbol() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        ' Tests only the bit with value 4, which also lies inside the mask used by
        ' IsGroupSymbolClass. Any symbol for which this is True therefore also reports True from
        ' IsGroupSymbolClass.
        IsETFSymbol = ((mnSymbolClass And 4) <> 0)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ' Gets/Sets 'True' if data store is dirty.
  Public Property Dirty() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        Dirty = mbDirty

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal bDirty As Boolean)
      ' A plain flag: nothing in these members sets it, so it changes only when the setter is
      ' called.
      mbDirty = bDirty
    End Set
  End Property

  ' Set the FOCUS bookmark.
  Public Sub SetFocusBookMark(ByVal vFocusBookMark As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      ' The bookmark arrives as Object. Under Option Strict Off, its conversion for the String
      ' getter happens at run time, and a value with no string form raises an exception at that
      ' point.
      msFocusBookMark = vFocusBookMark
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ' Get the FOCUS bookmark.
  Public Function GetFocusBookMark() As String
    Dim sNativeInfo As String = String.Empty
    Try
      GetFocusBookMark = msFocusBookMark
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ' Set the WORKSPACE bookmark.
  Public Sub SetWatchBookMark(ByRef vWatchBookMark As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      ' The parameter is taken ByRef but is only read, so the caller's variable is never changed.
      msWatchBookMark = vWatchBookMark
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ' Get the WORKSPACE bookmark.
  Public Function GetWatchBookMark() As String
    Dim sNativeInfo As String = String.Empty
    Try
      GetWatchBookMark = msWatchBookMark
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ' Set the group bookmark.
  Public Sub SetGroupBookMark(ByRef vGroupBookMark As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      ' Also ByRef and read only, like the watch bookmark setter.
      msGroupBookMark = vGroupBookMark
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ' Get the group bookmark.
  Public Function GetGroupBookMark() As String
    Dim sNativeInfo As String = String.Empty
    Try
      GetGroupBookMark = msGroupBookMark
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ' Gets the current state of the object

  Friend ReadOnly Property IsDisposed() As Boolean
    Get
      ' Friend and without a Try; it simply reports mbIsDisposed.
      IsDisposed = mbIsDisposed
    End Get
  End Property

  ' Make TradePeriod a read only property.
  Public ReadOnly Property TP(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC Implements IOTRTData.TradePeriodPC
    Get
      Dim sNativeInfo As String = String.Empty
      ' hTradePeriodPC starts as Nothing. It stays Nothing unless the loop finds a match, which is
      ' what triggers the fallback below.
      Dim nCount As Integer
      Dim hTradePeriodPC As INSTradePeriodPC

      Try

        ' Get the first entry with the correct prediodicity
        ' then walk down the list until we get a match. None
        ' found means create a new TradePeriodPC otherwise
        ' use the one in the list.
        For nCount = 0 To mnPCCount - 1
          If nPeriodicity = maryPCS(nCount).oPeriod.Periodicity And _
           nCompression = maryPCS(nCount).oPeriod.Compression Then
            hTradePeriodPC = maryPCS(nCount).oTradePeriodPC
            Exit For
          End If
        Next nCount
        ' Get the specific PC configuration.
        If hTradePeriodPC Is Nothing Then
          ' Reached both when no entry matches and when a matching entry holds Nothing. For
          ' example, asking for compression 5 when only compression 1 of that periodicity is
          ' listed ends here. The reference obtained is returned but not added to maryPCS, so each
          ' such call asks the manager again.
          hTradePeriodPC = goTradePeriodMgr.GetReference(msSymbol, msCountry, msExchange, nPeriodicity, nCompression, 0, Nothing)

        End If

        TP = hTradePeriodPC

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ' Symbol handle. If the handle value = 0, no value has been set.
  Public Property Handle() As Integer
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        Handle = mnHandle

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal nHandle As Integer)
      ' No range check is made: any value is stored, including 0, which StreamingData treats as
      ' not streaming.
      mnHandle = nHandle
      ' Assigning any handle, zero included, marks the symbol valid again for InvalidSymbol.
      mbBadSymbol = False
    End Set
  End Property

  ' Property indicates if we are streaming data.
  Public ReadOnly Property StreamingData() As Boolean Implements IOTRTData.StreamingData
    Get
      Dim sNativeInfo As String = String.Empty
      Try

        ' Derived from the handle alone: a handle of 42 gives True, and 0 gives False.
        StreamingData = (mnHandle <> 0)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  ' This is a read only property.
  Public ReadOnly Property DPObject(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As IOTDP Implements IOTRTData.DP
    Get
      Dim sNativeInfo As String = String.Empty
      Dim nIndex As Integer
      Dim hDP As IOTDP

      Try

        ' A negative index from PCRecord means no record was found for this periodicity and
        ' compression.
        nIndex = PCRecord(nPeriodicity, nCompression)
        If nIndex >= 0 Then
          hDP = maryPCS(nIndex).oDP
        End If
        ' Unlike TP, there is no fallback here, so a missing record returns Nothing instead of
        ' creating an object.
        DPObject = hDP

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

End Class
