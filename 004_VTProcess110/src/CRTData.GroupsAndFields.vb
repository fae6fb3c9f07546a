' Keeps a real-time symbol's periodic collections (maryPCS, with mnPCCount live entries), the
' member symbols of a group (mcolRTData, keyed by CProcessUtils.Key), and the set of fields
' requested from goDataServer. Group members are references taken from goDataServer and must be
' handed back through FreeReference, either one at a time or all at once in TerminateGroup.
' CompactData and ReduceBars shrink or discard stored bars and then tell the subscribers in
' mcolNotify, always under a lock on that collection. Field interest registrations are OR-ed into
' one mask and pushed to goDataServer by SetFieldInterest. Most members catch exceptions accepted
' by FilterNativeException and log them, so a failing call returns the type's default value
' instead of throwing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Partial Public Class CRTData
	Implements IOTRTData
	Implements IOTDataNotify
	
	''' <summary>
	''' Returns True only when every periodic collection has bDataRequested set, and stops at the
	''' first one that has not. With mnPCCount = 0 the loop never runs, so the result is True. A
	''' logged exception leaves the result at its default of False.
	''' </summary>
	Public Function DataRequested() As Boolean
		Const sPROCEDURE As String = "CRTData.DataRequested"
		
		Dim i As Integer
		Dim sNativeErrDetail As String = ""
		
		Try
			
            For i = 0 To mnPCCount - 1
                If maryPCS(i).bDataRequested = False Then
                    DataRequested = False
                    Exit Function
                End If
            Next i
			
			DataRequested = True
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Function
	
	''' <summary>
	''' Finds the first collection whose periodicity and compression both match and returns its
	''' bDataRequested flag. If no collection matches, or an exception is logged, the result stays
	''' False from the assignment below.
	''' </summary>
	Public Function DataRequestedPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean
		Const sPROCEDURE As String = "CRTData.DataRequestedPC"
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			DataRequestedPC = False
			
            For i As Integer = 0 To mnPCCount - 1
                If nPeriodicity = maryPCS(i).oPeriod.Periodicity And nCompression = maryPCS(i).oPeriod.Compression Then
                    DataRequestedPC = maryPCS(i).bDataRequested
                    Exit For
                End If
            Next i
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Function
	
	'-------------------------------------------------------------------------------------------
	' GROUP MANAGMENT FUNCTIONS
	'-------------------------------------------------------------------------------------------
	Public Property Enabled() As Boolean
		Get
			Const sPROCEDURE As String = "CRTData.Enabled"

			Dim sNativeErrDetail As String = ""

			Try

				Enabled = mbEnabled

			Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

				LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

			End Try

		End Get
		Set(ByVal bEnabled As Boolean)
            mbEnabled = bEnabled
		End Set
	End Property
	
	''' <summary>
	''' The key is built from the properties of the object goDataServer returns, not from the
	''' arguments, so it reflects how the data server resolved the symbol. SortedList.Add throws
	''' ArgumentException for a key that is already present, so adding the same symbol twice does
	''' not create a second entry.
	''' </summary>
	Public Sub AddSymbolToGroupVT(ByVal sSymbol As String, ByVal sDisplaySymbol As String, ByVal sBaseSymbol As String, ByVal sName As String, ByVal sCountry As String, ByVal sExchange As String, ByVal sGroup As String, ByVal nSymbolType As enuSymbolType)
		Const sPROCEDURE As String = "CRTData.AddSymbolToGroupVT"
		
		Dim oRTData As CRTData
		Dim sKey As String
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			oRTData = goDataServer.GetReferenceVT(sSymbol, sDisplaySymbol, sName, sCountry, sExchange, sGroup, nSymbolType, False, False, Me)
			' BaseSymbol is set on the returned reference before it joins the group, so the group
			' never holds a member without it.
			oRTData.BaseSymbol = sBaseSymbol
			sKey = CProcessUtils.Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
			mcolRTData.Add(sKey, oRTData)
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
        
    End Sub
	
	''' <summary>
	''' Looks the member up by the key of the passed object, but frees the instance stored in
	''' mcolRTData, which is the one obtained when the symbol was added. If the key is absent,
	''' nothing is freed and no collection is rebuilt.
	''' </summary>
	Public Sub RemoveSymbolFromGroupVT(ByVal oRTData As CRTData)
		Const sPROCEDURE As String = "CRTData.RemoveSymbolFromGroupVT"
		
        Dim nPC As Integer
		Dim sKey As String
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			sKey = CProcessUtils.Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
			If mcolRTData.ContainsKey(sKey) Then
				goDataServer.FreeReference(mcolRTData.Item(sKey), Me)
				mcolRTData.Remove(sKey)
				
                ' The member set has changed, so each periodic collection's composite data is
                ' recreated and its historical-update subscribers are notified. This happens once
                ' per collection, in maryPCS order.
                For nPC = 0 To mnPCCount - 1
                    
                    Me.CompositeCreateDP(maryPCS(nPC).oPeriod.Periodicity, maryPCS(nPC).oPeriod.Compression)
                    
                    Me.NotifyForHistoricalUpdates(nPC, True, True)
                Next nPC
				
			End If
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try

    End Sub
	
	''' <summary>
	''' Same flow as AddSymbolToGroupVT, but it takes the reference through GetReference and sets no
	''' base symbol. A duplicate key makes SortedList.Add throw.
	''' </summary>
	Public Sub AddSymbolToGroup(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
		Const sPROCEDURE As String = "CRTData.AddSymbolToGroup"

		Dim oRTData As CRTData
		Dim sKey As String
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			oRTData = goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Me)
			sKey = CProcessUtils.Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
			mcolRTData.Add(sKey, oRTData)
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Sub
	
	'------------------------------------------------------------------------------------
	' ROUTINE:      AddSymbolToPairTrader
	'
	' DESCRIPTION:  This is similar to AddSymbolToGroup, except that it also expects
	'               the symbol's weight coefficient for the Pair-Trader algorithm.
	'------------------------------------------------------------------------------------
    Public Sub AddSymbolToPairTrader(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal fWeight As Single)
        Const sPROCEDURE As String = "CRTData.AddSymbolToPairTrader"

        Dim oRTData As CRTData
        Dim sKey As String

        Dim sNativeErrDetail As String = ""

        Try

            oRTData = goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Me)
            sKey = CProcessUtils.Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
            ' The weight is stored on the returned reference before it is added to mcolRTData. A
            ' member added through AddSymbolToGroup keeps whatever Weight its object already has.
            oRTData.Weight = fWeight
            mcolRTData.Add(sKey, oRTData)

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Sub
    
	'------------------------------------------------------------------------------------
	' ROUTINE:      TerminateGroup
	'
	' DESCRIPTION:  frees references to symbols in the group.
	'------------------------------------------------------------------------------------
    Public Sub TerminateGroup()
        Const sPROCEDURE As String = "CRTData.TerminateGroup"

        Dim oRTData As CRTData
        Dim sNativeErrDetail As String = ""

        Try

            'Free each symbol reference
            For Each oRTData In mcolRTData.Values
                ' Members are only released inside the loop. The collection is replaced
                ' afterwards, because removing entries from mcolRTData.Values while For Each
                ' enumerates it would throw.
                goDataServer.FreeReference(oRTData, Me)
            Next oRTData

            'Reset the collection
            mcolRTData = New SortedList(Of String, CRTData)

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Sub
	
	''' <summary>
	''' Throws away the stored bars for this symbol in every periodic collection and resets their
	''' load state. It then tells all subscribers that the symbol changed. It returns without doing
	''' anything in an invalid profile mode, when goDataServer is not connected, or for index
	''' symbols. It has no Try block, so failures reach the caller.
	''' </summary>
	Private Sub CompactData(ByVal bRefresh As Boolean)
		Const sPROCEDURE As String = "CRTData.CompactData"
		
		Dim nPC As Integer
		Dim oLoadSave As INSLoadSave
		Dim oNotify As IOTDataNotify
		
		If goWorld.ProfileMode = enuProfileMode.enuInvalid Then Exit Sub
		If goDataServer.RTConnected = False Then Exit Sub
		
		If mnSymbolType = enuSymbolType.enuSymbolTypeIndex Then Exit Sub
		
		oLoadSave = moLoadSave
		
		If Not oLoadSave Is Nothing Then
			
			For nPC = 0 To mnPCCount - 1
				
				' The delete uses each collection's trade-period exchange rather than one exchange
				' for the whole symbol. A read-only store is left untouched, but the flags below
				' are reset anyway.
				If oLoadSave.ReadOnly = False Then
					oLoadSave.DeleteSymbol(msSymbol, msCountry, maryPCS(nPC).oTradePeriodPC.Exchange, mnSymbolType, msDataPath, goWorld.ProfileMode, maryPCS(nPC).oPeriod.Periodicity, maryPCS(nPC).oPeriod.Compression, bRefresh)
				End If
				
				' Periodicities with history are marked as pending, not loaded and outdated, which
				' forces a reload. Periodicities without history are marked as loaded and current,
				' so nothing waits on a load that will never come.
				If HaveHistory(maryPCS(nPC).oPeriod.Periodicity) Then
					maryPCS(nPC).DataLoadIsPending = True
					maryPCS(nPC).InitialDataLoaded = False
					maryPCS(nPC).DataOutdated = True
				Else
					maryPCS(nPC).DataLoadIsPending = False
					maryPCS(nPC).InitialDataLoaded = True
					maryPCS(nPC).DataOutdated = False
				End If
				
			Next nPC
			
		End If
		
		'Notify subscribers of a symbol change
        SyncLock mcolNotify
			' Subscribers are notified even when moLoadSave is Nothing and no data was deleted.
			' Nothing entries in mcolNotify are skipped.
			For	Each oNotify in mcolNotify
				If Not oNotify Is Nothing Then
					oNotify.NotifyChange(Me, enuDataChangedType.DataChangedTypeSymbol, enuPeriodicity.enuPeriodInvalid, 0)
				End If
			Next oNotify
		End SyncLock
		
	End Sub
	
	'------------------------------------------------------------------------------------
	' ROUTINE:      ReduceBars
	'
	' DESCRIPTION:  Removes the older bars of each periodic collection and notifies
	'               the subscribers of each reduced collection.
	'------------------------------------------------------------------------------------
    Public Sub ReduceBars(ByVal bExcludeIntraday As Boolean, ByVal bNotifySubscribers As Boolean)
        ' Collections are handled one at a time. Each collection is reduced, reprocessed and
        ' announced before the next one is looked at.
        Const sPROCEDURE As String = "CRTData.ReduceBars"

        Dim bReduced As Boolean

        Dim nPC As Integer
        Dim oNotify As IOTDataNotify

        Dim sNativeErrDetail As String = ""

        Try

            oNotify = Nothing
            For nPC = 0 To mnPCCount - 1

                bReduced = False

                With maryPCS(nPC)

                    ' With bExcludeIntraday set, intraday collections are skipped completely: they
                    ' are neither reduced nor announced.
                    If bExcludeIntraday Then

                        'DataServer code is already performing intraday data compaction on
                        ' the most granular periodicities only, so if we're excluding intraday,
                        ' just move on to the next periodicity here since compaction has
                        ' already happened.
                        If VelnoMex.CPeriod.IsIntradayPeriodicity(maryPCS(nPC).oPeriod.Periodicity) Then Continue For

                    End If

                    ' ReduceData is given the collection's MinRecs. ProcessDP runs and a
                    ' notification is allowed only when ReduceData returns True. A False result
                    ' leaves the collection alone and notifies nobody.
                    If .oDP.ReduceData(.MinRecs) Then
                        .oDP.ProcessDP(False, False, 0, gbTraceData)
                        bReduced = True
                    End If

                    'notify subscribers to the specified PC that it's been reduced
                    If bNotifySubscribers Then
                        If bReduced Then

                            SyncLock mcolNotify
                                'First, do the analysis objects so that the data is reduced *before*
                                ' any of the system watchers are notified.  This ensures that the code
                                ' which monitors for bar changes, for example, will not run into
                                ' any gaps in the data array since the watchers will not be notified
                                ' until the data is reduced.
                                For Each oNotify In mcolNotify
                                    ' The two passes split the subscribers by whether they are
                                    ' CAnalyze. Each non-Nothing subscriber therefore receives
                                    ' exactly one ShiftOnly notice per reduced collection, with
                                    ' the analysis objects always served first.
                                    If oNotify IsNot Nothing AndAlso TypeOf oNotify Is CAnalyze Then
                                        oNotify.NotifyChange(Me, enuDataChangedType.DataChangedTypeShiftOnly, .oPeriod.Periodicity, .oPeriod.Compression)
                                    End If
                                Next

                                'Now do the 'watcher' objects so that any data needed for decision-making
                                ' code will be reduced before the watchers are run.
                                For Each oNotify In mcolNotify
                                    If oNotify IsNot Nothing AndAlso Not TypeOf oNotify Is CAnalyze Then
                                        oNotify.NotifyChange(Me, enuDataChangedType.DataChangedTypeShiftOnly, .oPeriod.Periodicity, .oPeriod.Compression)
                                    End If
                                Next

                            End SyncLock

                        End If

                    End If

                End With

            Next nPC

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Sub
	
	'--------------------------------------------------------------------------------------------------------
	' PERIODIC COLLECTION MANAGMENT FUNCTIONS
	'--------------------------------------------------------------------------------------------------------
	Public Sub AddPCToLoad(ByVal oPeriod As CPeriod)
		' Convenience overload that never forces a reload. Its effect is exactly that of calling
		' the two-argument form with False.
		Const sPROCEDURE As String = "CRTData.AddPCToLoad"
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			AddPCToLoad(oPeriod, False)
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Sub
	
	''' <summary>
	''' When bForceReload is True it returns at once and does nothing. Otherwise its only action is
	''' the call to PCRecord for the given period.
	''' </summary>
	Public Sub AddPCToLoad(ByVal oPeriod As CPeriod, ByVal bForceReload As Boolean)
		Const sPROCEDURE As String = "CRTData.AddPCToLoad"
		'DEFUNCT
		Dim i As Integer
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			If bForceReload Then
				Exit Sub
			Else
				i = PCRecord(oPeriod)
			End If
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Sub
	
	'------------------------------------------------------------------------------------------
	' STATS Functions
	'------------------------------------------------------------------------------------------
	Public Function GetRTFieldDate(ByVal nFieldID As enuField) As Date
		' Logging wrapper around IOTRTData_GetRTFieldDate. If an exception is logged, it returns
		' the Date default value.
		Const sPROCEDURE As String = "CRTData.GetRTFieldDate"
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			GetRTFieldDate = IOTRTData_GetRTFieldDate(nFieldID)
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Function
	
	''' <summary>
	''' Logging wrapper around IOTRTData_GetRTFieldString. If an exception is logged, it returns
	''' Nothing.
	''' </summary>
	Public Function GetRTFieldString(ByVal nFieldID As enuField) As String
		Const sPROCEDURE As String = "CRTData.GetRTFieldString"
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			GetRTFieldString = IOTRTData_GetRTFieldString(nFieldID)
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Function
	
	''' <summary>
	''' Logging wrapper around IOTRTData_GetRTFieldDouble. If an exception is logged, it returns 0.
	''' </summary>
	Public Function GetRTFieldDouble(ByVal nFieldID As enuField) As Double
		Const sPROCEDURE As String = "CRTData.GetRTFieldDouble"
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			GetRTFieldDouble = IOTRTData_GetRTFieldDouble(nFieldID)
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Function
	
	''' <summary>
	''' Returns the string from IOTRTData_GetRTStatistic for the field. If an exception is logged,
	''' it returns Nothing.
	''' </summary>
	Public Function GetRTStat(ByVal nFieldID As enuField) As String
		Const sPROCEDURE As String = "CRTData.GetRTStat"
		
		Dim sNativeErrDetail As String = ""
		
		Try
			
			GetRTStat = IOTRTData_GetRTStatistic(nFieldID)
			
		Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)
			
			LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)
			
		End Try
		
	End Function
	
	'------------------------------------------------------------------------------------------
	' REFRESH DATA INTERFACE
	'------------------------------------------------------------------------------------------
    Public Sub RemoveTimeframe(oPeriod As CPeriod)
        ' Removes only the first collection whose period Key matches, by shifting the later
        ' entries down one place and shrinking the array. Example: with three collections and a
        ' match at index 0, the old entries 1 and 2 move to indices 0 and 1, mnPCCount becomes 2
        ' and maryPCS is resized to indices 0..1. If nothing matches, nothing changes.
        Const sPROCEDURE As String = "CRTData.RemoveTimeframe"

        Dim i As Integer, j As Integer

        Dim sNativeErrDetail As String = ""

        Try

            For i = 0 To mnPCCount - 1

                If oPeriod.Key = maryPCS(i).oPeriod.Key Then

                    For j = i To mnPCCount - 2
                        maryPCS(j) = maryPCS(j + 1)
                    Next j
                    ' The count is decremented before the ReDim so that the new upper bound is
                    ' mnPCCount - 1. When the last collection is removed, this becomes ReDim
                    ' Preserve maryPCS(-1), which leaves a zero-length array.
                    mnPCCount -= 1

                    'adjust the array
                    ReDim Preserve maryPCS(mnPCCount - 1)

                    Exit Sub

                End If

            Next i

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Sub

    '------------------------------------------------------------------------------------------
    ' Routine:  AddFieldInterest/RemoveFieldInterest
    '
    ' Desc:     These records maintain a set of all fields which are
    '           currently 'in use' and update the DataServer field
    '           interest accordingly.
    '------------------------------------------------------------------------------------------
    Public Function AddFieldInterest(ByVal lFieldInterest As enuField) As Integer Implements IOTRTData.AddFieldInterest
        Const sPROCEDURE As String = "CRTData.AddFieldInterest"

        Dim sNativeErrDetail As String = ""

        Try
            ' A handle is mlFIELDINTERESTHANDLEOFFSET plus the slot index, and slots are only ever
            ' added. For example, after two earlier registrations the new field goes into slot 2
            ' and the handle is the offset plus 2. Removed slots are zeroed, never reused, so
            ' handles already given out stay valid.
            Dim lHandle As Integer = mlFIELDINTERESTHANDLEOFFSET + mnNumFieldInterest

            ReDim Preserve malFieldInterest(mnNumFieldInterest)
            malFieldInterest(mnNumFieldInterest) = lFieldInterest
            mnNumFieldInterest += 1

            ' Cached field values are reset for every symbol type except groups. The whole mask is
            ' recomputed on every call, not patched.
            SetFieldInterest(mnSymbolType <> enuSymbolType.enuSymbolTypeGroup, sPROCEDURE)

            Return lHandle

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            ' If an exception is logged, the function returns 0, which RemoveFieldInterest and
            ' UpdateFieldInterest treat as no handle.
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Function

    Public Sub RemoveFieldInterest(ByVal lHandle As Integer)
        Const sPROCEDURE As String = "CRTData.RemoveFieldInterest"

        Dim sNativeErrDetail As String = ""

        Try
            ' A zero handle means nothing was registered, so the call does nothing.
            If lHandle = 0 Then Exit Sub

            lHandle = lHandle - mlFIELDINTERESTHANDLEOFFSET

            ' Handles that fall outside the registered slots after subtracting the offset are
            ' ignored without any error.
            If lHandle >= 0 And lHandle < mnNumFieldInterest Then
                ' Zeroing a slot removes its field from the mask, because OR with 0 adds nothing.
                ' The array keeps its length so that the indices of later handles do not move.
                malFieldInterest(lHandle) = 0
                SetFieldInterest(mnSymbolType <> enuSymbolType.enuSymbolTypeGroup, sPROCEDURE)
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Sub

    Public Sub UpdateFieldInterest(ByVal lHandle As Integer, ByVal lFieldInterest As enuField)
        Const sPROCEDURE As String = "CRTData.RemoveFieldInterest"

        Dim sNativeErrDetail As String = ""

        Try
            ' Same handle decoding as RemoveFieldInterest: the slot's field is replaced with the
            ' new value, and the mask is rebuilt only when the handle is valid.
            If lHandle = 0 Then Exit Sub

            lHandle -= mlFIELDINTERESTHANDLEOFFSET

            If lHandle >= 0 And lHandle < mnNumFieldInterest Then
                malFieldInterest(lHandle) = lFieldInterest
                SetFieldInterest(mnSymbolType <> enuSymbolType.enuSymbolTypeGroup, sPROCEDURE)
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Sub

    ''' <summary>
    ''' Builds one field mask from a fixed base set, from the history fields needed by minute or
    ''' tick collections, and from every registered slot. It writes the mask to goDataServer for
    ''' mnHandle and can clear cached values of fields that are no longer requested.
    ''' </summary>
    Public Sub SetFieldInterest(ByVal bResetFields As Boolean, ByVal sCaller As String)
        Const sPROCEDURE As String = "CRTData.SetFieldInterest"

        Dim sNativeErrDetail As String = ""
        Dim bHistRequired As Boolean

        Try
            Dim nPC As Integer
            Dim lField As enuField
            Dim lPos As Integer

            ' mnHandle = 0 means there is no data-server handle to set interest on, so nothing is
            ' computed, pushed or reset.
            If mnHandle = 0 Then Exit Sub

            ' History fields are needed as soon as any one collection is by minutes or ticks. The
            ' flag is never cleared inside the loop.
            For nPC = 0 To mnPCCount - 1
                If (maryPCS(nPC).oPeriod.Periodicity = enuPeriodicity.enuPeriodMinutes) Or (maryPCS(nPC).oPeriod.Periodicity = enuPeriodicity.enuPeriodTicks) Then
                    bHistRequired = True
                End If
            Next nPC

            ' Trade time, close and trade size are always requested, whatever is registered.
            lField = enuField.enuFieldTradeTime Or enuField.enuFieldClose Or enuField.enuFieldTradeSize
            If bHistRequired Then
                lField = lField Or enuField.enuFieldOpen Or enuField.enuFieldHigh Or enuField.enuFieldLow Or enuField.enuFieldClose Or enuField.enuFieldVolume
                lField = lField Or enuField.enuFieldNetPct Or enuField.enuFieldPrevClose
            End If

            ' Every slot is OR-ed in, including zeroed ones, which add no bits. For example, with
            ' slots holding Bid and 0, only the Bid bit joins the base mask.
            For lPos = 0 To mnNumFieldInterest - 1
                lField = lField Or malFieldInterest(lPos)
            Next lPos

            ' The caller's name is passed along with the mask to the FieldInterest property of
            ' goDataServer.
            goDataServer.FieldInterest(mnHandle, sCaller) = lField

            ' When resetting, each cached value whose field bit is missing from the final mask is
            ' cleared, so a field that is no longer requested keeps no old value. Fields that are
            ' still requested keep their current values.
            If bResetFields Then
                If (lField And enuField.enuFieldOpen) = 0 Then mfFieldOpen = 0#
                If (lField And enuField.enuFieldHigh) = 0 Then mfFieldHigh = 0#
                If (lField And enuField.enuFieldLow) = 0 Then mfFieldLow = 0#
                ' mfFieldLast is tied to the Close bit, which is always in the base mask, so this
                ' line never clears it.
                If (lField And enuField.enuFieldClose) = 0 Then mfFieldLast = 0#
                If (lField And enuField.enuFieldPrevClose) = 0 Then mfFieldPrevClose = 0#

                If (lField And enuField.enuFieldBid) = 0 Then mfFieldBid = 0#
                If (lField And enuField.enuFieldAsk) = 0 Then mfFieldAsk = 0#
                If (lField And enuField.enuFieldVolume) = 0 Then mfFieldVolume = 0#
                If (lField And enuField.enuFieldOpenInt) = 0 Then mfFieldOpenInt = 0#
                If (lField And enuField.enuFieldTradeSize) = 0 Then mfFieldTradeSize = 0#
                If (lField And enuField.enuFieldBidSize) = 0 Then mfFieldBidSize = 0#
                If (lField And enuField.enuFieldAskSize) = 0 Then mfFieldAskSize = 0#
                If (lField And enuField.enuFieldBidExchange) = 0 Then msFieldBidExchange = ""
                If (lField And enuField.enuFieldAskExchange) = 0 Then msFieldAskExchange = ""
                ' The trade time is reset to the Date type's default value. Like Close, its bit is
                ' always in the base mask, so this line never clears it either.
                If (lField And enuField.enuFieldTradeTime) = 0 Then mdFieldTradeTime = #12:00:00 AM#
                If (lField And enuField.enuField52WeekHigh) = 0 Then mfField52WeekHigh = 0#
                If (lField And enuField.enuField52WeekLow) = 0 Then mfField52WeekLow = 0#
                ' The Net bit is never part of the base or history masks, so mfFieldNet is kept
                ' only while some registered slot requests it.
                If (lField And enuField.enuFieldNet) = 0 Then mfFieldNet = 0#
                If (lField And enuField.enuFieldNetPct) = 0 Then mfFieldNetPct = 0#
                If (lField And enuField.enuFieldBidIndicator) = 0 Then msFieldBidIndicator = ""
            End If

        Catch exc As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrDetail)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDetail, False)

        End Try

    End Sub

End Class
