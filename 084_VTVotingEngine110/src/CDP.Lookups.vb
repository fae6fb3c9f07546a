' Provides the lookup side of CDP: it converts between dates and TBO values, reads bars and state,
' searches records, and hands out calculations and related DP objects. Date and TBO conversions,
' and the TradePeriod property, choose a trade period object in one way. They use the cached
' moTradePeriodPC when periodicity and compression match, the base periodicity's trade period for
' calculated time-based periodicities, and otherwise one fetched from moDPMgr for the exact
' request. Bar arrays, mlNumRec, mbDirty and mcolCalculations are read under a reader lock on
' moDataLock, and GetDPCalculation takes the writer lock because it may add to mcolCalculations.
' Every member traps failures through the modOTError filter, logs them, and returns the type's
' default value.
#Region "Imports"
Imports System.Threading
Imports VelnoMex
Imports VTLanguage110
Imports ZenveLor
Imports VTIndi110
Imports VTDataStoreAPI110
Imports VTReportingEngine110
Imports VTGraphs110
Imports System.Runtime.InteropServices
#End Region

Partial Public Class CDP : Inherits COTDPBase : Implements IDisposable

    ' ********************************************************************************
    '   Module Name:     DailyProcessing
    '
    '   Descriptions:   Daily Processing Module for the TBO System
    '
    '   Date:           07/22/99
    '
    '   Modification history:
    ' ********************************************************************************

#Region "Data Members"


    'Thread syncronization object...

#End Region

#Region "Public Properties/Methods"

    ''' <summary>
    ''' Returns the TBO for a date, converted by the trade period object that fits the requested
    ''' periodicity and compression. If the filtered Catch handles an error, the result stays 0, the
    ''' Integer default.
    ''' </summary>
    Public Overrides Function ConvertDateToTBO(ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer

        Dim sNativeStack As String = String.Empty
        Dim lTBO As Integer

        Try

            ' Daily or invalid periodicity is replaced with this object's own periodicity. For
            ' example, a daily request on an object whose moPeriod is weekly is converted as
            ' weekly, with the caller's compression.
            If nPeriodicity = enuPeriodicity.enuPeriodDaily Or nPeriodicity = enuPeriodicity.enuPeriodInvalid Then
                nPeriodicity = moPeriod.Periodicity
            End If
            With moTradePeriodPC
                ' Fast path: if the cached trade period already has this periodicity and
                ' compression (for example weekly and 1 against weekly and 1), no lookup through
                ' moDPMgr is needed.
                If .Periodicity = nPeriodicity And .Compression = nCompression Then
                    lTBO = moTradePeriodPC.ConvertDateToTBO(dDate)
                Else
                    ' Calculated time-based periodicities have no trade period of their own here,
                    ' so conversion uses the trade period for moPeriod's base periodicity and base
                    ' compression.
                    If CPeriod.IsCalculated(nPeriodicity) AndAlso CPeriod.IsTimeBased(nPeriodicity) Then
                        lTBO = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, moPeriod.BasePeriodicity, moPeriod.BaseCompression).ConvertDateToTBO(dDate)
                    Else
                        ' Any other combination asks the manager for a trade period with the same
                        ' symbol, country and exchange as the cached one, but with the requested
                        ' periodicity and compression.
                        lTBO = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, nPeriodicity, nCompression).ConvertDateToTBO(dDate)
                    End If

                End If
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

        ' Reached both on success and after a handled error, so a 0 result cannot be told apart
        ' from a failure by the caller.
        Return lTBO

    End Function


    ''' <summary>
    ''' Inverse of ConvertDateToTBO, with the same periodicity substitution and trade period
    ''' selection. After a handled error it returns the default Date, midnight on 1 January of year
    ''' 1.
    ''' </summary>
    Public Overrides Function ConvertTBOToDate(ByVal lTBO As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date

        Dim sNativeStack As String = String.Empty
        Dim dDate As Date

        Try

            ' Kept identical to ConvertDateToTBO, so that a date converted to a TBO and back goes
            ' through the same trade period object.
            If nPeriodicity = enuPeriodicity.enuPeriodDaily Or nPeriodicity = enuPeriodicity.enuPeriodInvalid Then
                nPeriodicity = moPeriod.Periodicity
            End If

            With moTradePeriodPC
                If .Periodicity = nPeriodicity And .Compression = nCompression Then
                    dDate = moTradePeriodPC.ConvertTBOToDate(lTBO)
                Else
                    If CPeriod.IsCalculated(nPeriodicity) AndAlso CPeriod.IsTimeBased(nPeriodicity) Then
                        ' Calculated time-based periodicities map their TBO values through the
                        ' base periodicity's trade period, matching the forward conversion.
                        dDate = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, moPeriod.BasePeriodicity, moPeriod.BaseCompression).ConvertTBOToDate(lTBO)
                    Else
                        dDate = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, nPeriodicity, nCompression).ConvertTBOToDate(lTBO)
                    End If

                End If
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

        Return dDate

    End Function

    ''' <summary>
    ''' Exposes the trade period object the conversions would use. Unlike them, it does not
    ''' substitute this object's periodicity for daily or invalid requests, so those values are
    ''' compared and looked up exactly as given. It returns Nothing after a handled error.
    ''' </summary>
    Public Overrides ReadOnly Property TradePeriod(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As INSTradePeriodPC

        Get

            Dim sNativeStack As String = String.Empty

            Try

                With moTradePeriodPC
                    ' Returns the cached instance itself when periodicity and compression match,
                    ' so callers share it rather than receiving a separate lookup result.
                    If .Periodicity = nPeriodicity And .Compression = nCompression Then
                        TradePeriod = moTradePeriodPC
                    Else
                        If CPeriod.IsCalculated(nPeriodicity) AndAlso CPeriod.IsTimeBased(nPeriodicity) Then
                            ' Same base-periodicity rule as the conversions for calculated
                            ' time-based periodicities.
                            TradePeriod = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, moPeriod.BasePeriodicity, moPeriod.BaseCompression)
                        Else
                            TradePeriod = moDPMgr.GetTradePeriod(.Symbol, .Country, .Exchange, nPeriodicity, nCompression)
                        End If
                    End If
                End With

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get

    End Property


    ''' <summary>
    ''' Returns the stored country code as is, with no lock.
    ''' </summary>
    Public Overrides ReadOnly Property Country() As String
        Get

            Dim sNativeStack As String = String.Empty

            Try

                Country = msCountry

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    '*******************************************************************************
    '*                      Public Sub Members
    '   Name:   Dirty
    '   Dec:    Property to get the Dirty Flag
    '*******************************************************************************
    Public Overrides ReadOnly Property Dirty() As Boolean
        Get

            Dim sNativeStack As String = String.Empty

            Try

                ' The reader lock is taken outside the inner Try. If AcquireReaderLock times out,
                ' the Finally never runs ReleaseReaderLock on a lock that was not held. The
                ' timeout goes to the outer filtered Catch, and Dirty then returns False.
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Dirty = mbDirty
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Lazily computed flag. The first read while mbOHLCCalculated is False runs CalculateOHLC, and
    ''' later reads return mbOHLC directly.
    ''' </summary>
    Public Overrides ReadOnly Property OHLC() As Boolean
        Get

            Dim sNativeStack As String = String.Empty

            Try
                If Not mbOHLCCalculated Then CalculateOHLC()

                OHLC = mbOHLC

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Returns the stored exchange code as is, with no lock.
    ''' </summary>
    Public Overrides ReadOnly Property Exchange() As String
        Get

            Dim sNativeStack As String = String.Empty

            Try

                Exchange = msExchange

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Searches the bar date array madDate through FindDate and returns whatever record index
    ''' FindDate produces, or 0 after a handled error.
    ''' </summary>
    Public Overrides Function FindRecordByDate(ByVal dDate As Date) As Integer
        Dim sNativeStack As String = String.Empty

        Try

            FindRecordByDate = FindDate(madDate, dDate)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function


    ''' <summary>
    ''' Searches madCloseDate instead of madDate. Close dates are rejected for time-based
    ''' timeframes.
    ''' </summary>
    Public Overrides Function FindRecordByCloseDate(ByVal dDate As Date) As Integer

        Dim sNativeStack As String = String.Empty

        Try

            If moPeriod.TimeBased Then
                ' This throw happens inside the Try, so it goes to the same filtered Catch: it is
                ' logged and the function returns 0. If the filter declines, the exception reaches
                ' the caller.
                Throw New ApplicationException("FindRecordByCloseDate: Close bar date not valid for time-based timeframes.")
            End If
            FindRecordByCloseDate = FindDate(madCloseDate, dDate)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


    ''' <summary>
    ''' Delegates TBO lookup to FindTBO and returns its record index, or 0 after a handled error.
    ''' </summary>
    Public Overrides Function FindRecordByTBO(ByVal lTBO As Integer) As Integer
        Dim sNativeStack As String = String.Empty

        Try

            FindRecordByTBO = FindTBO(lTBO)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Looks up an existing calculation by its identifier without creating one. GetDPCalculation is
    ''' the member that creates and registers calculations.
    ''' </summary>
    Public Overrides Function GetCalculation(ByVal sIdentifier As String) As CCalculationsBase
        ' Preset to Nothing, so any failure caught below, such as an identifier lookup that
        ' throws, returns Nothing instead of a partial value.
        GetCalculation = Nothing
        Dim sNativeStack As String = String.Empty

        Try

            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                GetCalculation = CType(mcolCalculations.Item(sIdentifier), CCalculationsBase)

            Finally
                moDataLock.ReleaseReaderLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function


    ''' <summary>
    ''' Returns the DP for another timeframe of this same symbol. When the requested periodicity and
    ''' compression equal this object's, the object returns itself instead of asking the manager.
    ''' </summary>
    Public Overrides Function GetDP(ByVal nType As enuDPConfirmation, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
        Dim nDPType As enuSymbolType
        Dim sDPCountry As String
        Dim sDPExchange As String
        Dim sSymbol As String

        Dim sNativeStack As String = String.Empty

        Try

            ' Return if current period is equal or action type.
            If nType = enuDPConfirmation.enuDPConfirmationTimeFrame Then
                ' Both periodicity and compression must match. For example, weekly with
                ' compression 2 on a weekly object with compression 1 falls through to the manager
                ' lookup.
                If moPeriod.Periodicity = nPeriodicity Then
                    If moPeriod.Compression = nCompression Then
                        GetDP = Me
                        Exit Function
                    End If
                End If
            End If


            ' Only timeframe confirmation is handled: the lookup reuses this object's own symbol,
            ' country, exchange and symbol type.
            If nType = enuDPConfirmation.enuDPConfirmationTimeFrame Then
                sSymbol = msSymbol
                sDPCountry = msCountry
                sDPExchange = msExchange
                nDPType = mnSymbolType
            Else
                ' Any other confirmation type raises an error inside the Try, which the filtered
                ' Catch logs, and GetDP then returns Nothing.
                Err.Raise(-2147467263, , , , )
            End If

            ' Len returns 0 for an empty or Nothing symbol, which counts as False here. An object
            ' with no symbol therefore yields Nothing instead of a manager lookup.
            If Len(sSymbol) Then
                ' Goes through GetDPExEx with bKeepReference False. Because the identity equals
                ' this object's, GetDPExEx passes True for the base DP check.
                GetDP = GetDPExEx(sSymbol, sDPCountry, sDPExchange, nDPType, nPeriodicity, nCompression, False)
            Else
                GetDP = Nothing
            End If


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function


    ''' <summary>
    ''' Factory and cache for calculations. It builds a new calculation object for nType, applies
    ''' the term and parameters, and then either returns an equal calculation already in
    ''' mcolCalculations or registers the new one. The writer lock is held throughout because the
    ''' collection may be changed.
    ''' </summary>
    Public Overrides Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase
        GetDPCalculation = Nothing
        Dim oNewCalc As CCalculationsBase
        Dim nIdx As Integer
        Dim sIndyID As String

        Dim sNativeStack As String = String.Empty

        Try

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try

                ' Each supported calculation type maps to one concrete class. Adding a type
                ' requires a new Case here, or the request is only logged.
                Select Case nType
                    Case enuDPCalculationType.enuDPCalculationTypeVolatility
                        oNewCalc = New CCalc_DPVolatility
                    Case enuDPCalculationType.enuDPCalculationTypeTrendLines
                        oNewCalc = New CCalc_DPTrendLines
                    Case enuDPCalculationType.enuDPCalculationTypePivotPoints
                        oNewCalc = New CCalc_DPZigZags
                    Case enuDPCalculationType.enuDPCalculationTypeSimpleMovAvg
                        oNewCalc = New CCalc_SimpleMovAvg
                    Case enuDPCalculationType.enuDPCalculationTypeMedian
                        oNewCalc = New CCalc_DPMedian
                    Case enuDPCalculationType.enuDPCalculationTypeCOTNetLongData
                        oNewCalc = New CCalc_DPCOTData
                    Case enuDPCalculationType.enuDPCalculationTypePointAndFigure
                        oNewCalc = New CCalc_PointAndFigure
                    Case enuDPCalculationType.enuDPCalculationSWLevels
                        oNewCalc = New CCalc_DPSWLevels
                    Case enuDPCalculationType.enuDPCalculationEquityCurve
                        oNewCalc = New CCalc_EquityCurve
                    Case enuDPCalculationType.enuDPCalculationOptionPLCurve
                        oNewCalc = New CCalc_OptionP_LCurves
                    Case enuDPCalculationType.enuDPCalculationWildersPivots
                        oNewCalc = New CCalc_WildersPivots
                    Case enuDPCalculationType.enuDPCalculationDynamicTarget
                        oNewCalc = New CCalc_DynamicTarget
                    Case Else
                        ' Exit Function inside this Try still runs the Finally below, so the
                        ' writer lock is released even for an unknown type.
                        modOTError.Log("GetDPCalculation: Unknown calculation type: " & CStr(nType))
                        GetDPCalculation = Nothing
                        Exit Function
                End Select

                oNewCalc.Term = nTerm

                ' A Nothing parameter array leaves the new object's parameter defaults untouched.
                If Not (afParam Is Nothing) Then
                    ' Copies exactly NumParameters values from the start of afParam. For example,
                    ' with NumParameters 2 and afParam {14, 3, 9}, only 14 and 3 are used. A
                    ' shorter array makes GetValue throw, and that ends in the Catch.
                    For nIdx = 0 To oNewCalc.NumParameters - 1
                        oNewCalc.ParameterValue(nIdx) = afParam.GetValue(nIdx)
                    Next
                End If

                ' The key is read only after Term and the parameters have been applied to the new
                ' object, so it is taken from the configured calculation.
                sIndyID = oNewCalc.UniqueID

                ' A cached entry is reused unless mbCOTUpdate is set, and the freshly built object
                ' is then dropped. Callers can therefore receive a shared instance.
                If mcolCalculations.ContainsKey(sIndyID) AndAlso Not mbCOTUpdate Then
                    'Indicator already exists...simply return it
                    GetDPCalculation = CType(mcolCalculations.Item(sIndyID), CCalculationsBase)
                Else

                    ' During an mbCOTUpdate pass, the old entry under the same key is removed
                    ' first, so the new object takes its place in the collection.
                    If (mbCOTUpdate) AndAlso (mcolCalculations.ContainsKey(sIndyID)) Then
                        mcolCalculations.Remove(sIndyID)
                    End If

                    AddCalculation(oNewCalc)
                    GetDPCalculation = oNewCalc
                End If
                ' mbCOTUpdate acts for one call only: it is cleared after every successful
                ' request, whether the cache was used or replaced.
                mbCOTUpdate = False

            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        Finally
            ' Clears only the local variable. The reference already returned, or stored by
            ' AddCalculation, is not affected.
            oNewCalc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the manager whether the given symbol is in the list named "VTFocusList". It returns
    ''' False after a handled error.
    ''' </summary>
    Public Function IsSymbolInVTFocusList(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean

        Dim sNativeStack As String = String.Empty

        Try
            IsSymbolInVTFocusList = moDPMgr.InList("VTFocusList", sSymbol, sCountry, sExchange, nSymbolType)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    '*******************************************************************************
    '*                      Public Sub Members
    '   Name:   GetDPEx
    '*******************************************************************************
    Public Overrides Function GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CNSDPBase
        ' Thin wrapper over GetDPExEx that always passes bKeepReference False, for callers that do
        ' not need the manager to keep the result.
        Dim sNativeStack As String = String.Empty

        Try

            ' This is just a front for GetDPExEx...not keeping reference.
            GetDPEx = GetDPExEx(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, False)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    '*******************************************************************************
    '*                      Public Sub Members
    '   Name:   GetDPExEx
    '*******************************************************************************
    Public Overrides Function GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bKeepReference As Boolean) As CNSDPBase
        ' Flags whether the requested symbol is this object's own, then passes both identities to
        ' the manager, which returns the DP.
        Dim bBaseDPCheck As Boolean
        Dim tSymbol As tSymbol
        Dim sNativeStack As String = String.Empty

        Try

            ' Comparisons are case-insensitive text comparisons, so "es" and "ES" count as the
            ' same symbol. All four parts, including symbol type, must match for bBaseDPCheck to
            ' be True.
            If StrComp(sSymbol, msSymbol, CompareMethod.Text) = 0 _
            And StrComp(sCountry, msCountry, CompareMethod.Text) = 0 _
            And StrComp(sExchange, msExchange, CompareMethod.Text) = 0 _
            And nSymbolType = mnSymbolType Then
                bBaseDPCheck = True
            Else

                bBaseDPCheck = False
            End If

            'Set type and keep a reference to the local associated DP
            tSymbol.sSymbol = msSymbol
            ' tSymbol always carries this object's identity, not the requested one, so the manager
            ' is told which DP made the request.
            tSymbol.sCountry = msCountry
            tSymbol.sExchange = msExchange
            tSymbol.nSymbolType = mnSymbolType

            ' The manager receives the requested identity, the requester in tSymbol, the
            ' timeframe, the base check result and the keep-reference choice, and its result is
            ' returned unchanged.
            GetDPExEx = moDPMgr.GetDPExEx(sSymbol, sCountry, sExchange, nSymbolType, tSymbol, nPeriodicity, nCompression, bBaseDPCheck, bKeepReference)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit function on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dTickSize As Double, ByVal oPeriod As IPeriod, ByVal oTradePeriod As INSTradePeriodPC, ByVal oDPMgr As IOTDPMgr, ByVal oCOTCmdtyData As CCOTCommodityDataBase, ByVal oSeasonalityData As CSeasonalityBase, ByVal bSetTradePeriodDP As Boolean)
        Dim sNativeStack As String = String.Empty

        Try

            ' Set before InitializeInternal runs, so any setup inside it that reads
            ' mbAdjustDailyData already sees True.
            mbAdjustDailyData = True

            ' All arguments pass straight through. The lookups in this file dereference moPeriod,
            ' moTradePeriodPC and moDPMgr without checks, so they fail into their Catch blocks
            ' until those are available.
            InitializeInternal(sSymbol, sCountry, sExchange, nSymbolType, dTickSize, oPeriod, oTradePeriod, oDPMgr, oCOTCmdtyData, oSeasonalityData, bSetTradePeriodDP)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            'Exit sub on error
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '*******************************************************************************
    '*                       Public Sub Members - NumRec
    '*******************************************************************************
    Public Overrides ReadOnly Property NumRec() As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Record count read under the reader lock, so it is consistent with any writer
                ' holding moDataLock. It returns 0 after a timeout or another handled error.
                moDataLock.AcquireReaderLock(TIMEOUT)
                Try
                    NumRec = mlNumRec
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    '*******************************************************************************
    '*                       Public Sub Members - Open
    '*******************************************************************************
    Public Overrides ReadOnly Property Open(ByVal nRec As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' nRec indexes mafOpen directly, with no range check. An index outside the array
                ' throws, the Finally releases the lock first, and the Catch then makes Open
                ' return 0.
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Open = mafOpen(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    '*******************************************************************************
    '*                       Public Sub Members - High
    '*******************************************************************************
    Public Overrides ReadOnly Property High(ByVal nRec As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Same locked, unchecked indexing as Open, applied to mafHigh.
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    High = mafHigh(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    '*******************************************************************************
    '*                       Public Sub Members - Low
    '*******************************************************************************
    Public Overrides ReadOnly Property Low(ByVal nRec As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Same locked, unchecked indexing as Open, applied to mafLow.
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Low = mafLow(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    '*******************************************************************************
    '*                       Public Sub Members - Close
    '*******************************************************************************
    Public Overrides ReadOnly Property Close(ByVal nRec As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Same locked, unchecked indexing as Open, applied to mafClose. An out-of-range
                ' record reads as 0 after a handled error.
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Close = mafClose(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    '*******************************************************************************
    '*                       Public Sub Members - Volume
    '*******************************************************************************
    Public Overrides ReadOnly Property Volume(ByVal nRec As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try
                ' Same pattern for mafVolume: the lock is acquired outside the inner Try so that a
                ' timeout never triggers a release, and bad indexes end in the Catch with 0.
                moDataLock.AcquireReaderLock(TIMEOUT)

                Try
                    Volume = mafVolume(nRec)
                Finally
                    moDataLock.ReleaseReaderLock()
                End Try

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                'Exit function on error
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

#End Region

End Class
