' Holds the clock state of one indicator for one timeframe. It keeps running trend and leading
' totals with their symbol counts, the derived values from the latest calculation, and the values
' from the calculation before that. Callers fill the totals and counts through the properties,
' then call CalculateClockValues, which copies the current derived values into the Old fields and
' hands all of them to CTransform.CalcClockValues. The ...Ex functions pass each Old/current pair
' and a step position to CTransform.GetValueEx. ResetClock zeroes the totals between rounds,
' Dispose releases the two measurement objects made through goTransform, and most members log
' exceptions accepted by modOTError.FilterNativeException.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTVotingEngine110

Public Class CLeadingIndicator

	''' <summary>
	''' Per-date values kept in ascending date order by SortedList; one entry per date, because
	''' ClockLeadingDataCollectionValueAddNew replaces any existing entry.
	''' </summary>
	Private mcolClockData As SortedList(Of Date, Single)
	''' <summary>
	''' Running totals fed in through the ClockTrend, ClockLeading, ClockLeadingPositive and
	''' ClockLeadingNegative properties; ResetClock sets all four back to zero.
	''' </summary>
	Private mfClockTrend As Single
	Private mfClockLeading As Single
	Private mfClockLeadingPositive As Single
	Private mfClockLeadingNegative As Single
	''' <summary>
	''' Symbol counts that go to CTransform.CalcClockValues beside the totals; ResetClock also
	''' zeroes them.
	''' </summary>
	Private mnClockNumSymbolsTrend As Integer
	Private mnClockNumSymbolsLeading As Integer
	
	''' <summary>
	''' Derived values from the calculation before the latest one; CalculateClockValues overwrites
	''' them from the current fields just before it recalculates.
	''' </summary>
	Private mfClockTrendValueOld As Single
	Private mfClockLeadingValueOld As Single
	Private mfClockLeadingPositiveValueOld As Single
	Private mfClockLeadingNegativeValueOld As Single
	
	''' <summary>
	''' Derived values passed to CTransform.CalcClockValues; each is paired with its Old counterpart
	''' in the matching ...Ex function.
	''' </summary>
	Private mfClockTrendValue As Single
	Private mfClockLeadingValue As Single
	Private mfClockLeadingPositiveValue As Single
	Private mfClockLeadingNegativeValue As Single

	''' <summary>
	''' Periodicity and compression are only stored and returned here; no calculation in this class
	''' reads them.
	''' </summary>
	Private mnPeriodicity As enuPeriodicity
	Private mnCompression As Short
    ''' <summary>
    ''' Measurement objects created by goTransform.CreateMeasurement or assigned through the
    ''' properties; Dispose releases whichever instance is held at that time.
    ''' </summary>
    Private moTransformClockTrend As CMeasurementBase
    Private moTransformClockLeading As CMeasurementBase
	Private msKey As String
	''' <summary>
	''' Stored flag with no effect on the calculations in this class.
	''' </summary>
	Private mbCurrentTimeframe As Boolean
	
	''' <summary>
	''' Sets both timeframe fields in one call, with the same effect as setting the Periodicity and
	''' Compression properties one after the other.
	''' </summary>
	Public Sub PeriodicityCompression(ByVal nPeriod As enuPeriodicity, ByVal nCompression As Short)
		
		Dim sNative As String = String.Empty
		
		Try
			mnPeriodicity = nPeriod
			mnCompression = nCompression
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Sub
	
	Public Property CurrentTimeframe() As Boolean
		
		Get
			
			' Getters use the same filtered handler. When it catches an exception, the property
			' returns the type's default value (False, 0 or Nothing) because the return variable
			' was never assigned.
			Dim sNative As String = String.Empty
			
			Try
				CurrentTimeframe = mbCurrentTimeframe
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Boolean)
			
			mbCurrentTimeframe = value
			
		End Set
		
	End Property
	
	Public Property Periodicity() As enuPeriodicity
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				Periodicity = mnPeriodicity
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As enuPeriodicity)
			
			mnPeriodicity = value
			
		End Set
		
	End Property
	
	Public Property Compression() As Short
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				Compression = mnCompression
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Short)
			
			mnCompression = value
			
		End Set
		
	End Property
	
	''' <summary>
	''' Releases leading first, then trend. Setting each field to Nothing after Dispose means a
	''' second call skips objects that are already released. The numeric state and the date list
	''' stay as they are.
	''' </summary>
	Public Sub Dispose()
		
		Dim sNative As String = String.Empty
		
		Try
			If moTransformClockLeading IsNot Nothing Then
				moTransformClockLeading.Dispose()
				moTransformClockLeading = Nothing
			End If

			If moTransformClockTrend IsNot Nothing Then
				moTransformClockTrend.Dispose()
				moTransformClockTrend = Nothing
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Sub

    Public Sub SetTransformClockLeading(ByVal sProgID As String)

        Dim sNative As String = String.Empty

        Try
            ' Replaces the held leading measurement with a new one from the shared goTransform
            ' factory. If creation throws and the filter accepts it, the field keeps its previous
            ' object.
            moTransformClockLeading = goTransform.CreateMeasurement(sProgID)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Sub
    Public Sub SetTransformClockTrend(ByVal sProgID As String)

        Dim sNative As String = String.Empty

        Try
            ' Same as SetTransformClockLeading, but for the trend measurement.
            moTransformClockTrend = goTransform.CreateMeasurement(sProgID)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Sub

    Public Property Key() As String
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				' Plain stored text; this class never uses it to look anything up.
				Key = msKey
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As String)
			
			msKey = value
			
		End Set
		
	End Property
	
    Public Property TransformClockTrend() As CMeasurementBase
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				TransformClockTrend = moTransformClockTrend
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
        Set(ByVal value As CMeasurementBase)
			
			' The assigned object becomes the one Dispose will release, so an object shared with
			' other code is disposed along with this instance.
			moTransformClockTrend = value
			
		End Set
		
	End Property
	
    Public Property TransformClockLeading() As CMeasurementBase
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				TransformClockLeading = moTransformClockLeading
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
        Set(ByVal value As CMeasurementBase)
			
			moTransformClockLeading = value
			
		End Set
		
	End Property
	
	''' <summary>
	''' Current derived positive leading value, as last passed through CTransform.CalcClockValues or
	''' set directly. Its getter has no error handler.
	''' </summary>
	Public Property ClockLeadingPositiveValue() As Single
		
		Get
			
                ClockLeadingPositiveValue = mfClockLeadingPositiveValue
			
		End Get
		Set(ByVal value As Single)
			mfClockLeadingPositiveValue = value
		End Set

	End Property
	
	Public Property ClockLeadingNegativeValue() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeadingNegativeValue = mfClockLeadingNegativeValue
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeadingNegativeValue = value
			
		End Set
		
	End Property
	
	Public Property ClockLeadingValue() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeadingValue = mfClockLeadingValue
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeadingValue = value
			
		End Set
		
	End Property
	
	Public Property ClockTrendValue() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockTrendValue = mfClockTrendValue
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockTrendValue = value
			
		End Set
		
	End Property
	
	Public Property ClockLeading() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeading = mfClockLeading
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeading = value
			
		End Set
		
	End Property
	
	''' <summary>
	''' Trend input total: callers set or accumulate it before CalculateClockValues, and ResetClock
	''' returns it to zero.
	''' </summary>
	Public Property ClockTrend() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockTrend = mfClockTrend
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockTrend = value
			
		End Set
		
	End Property
	
	Public Property ClockLeadingPositive() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeadingPositive = mfClockLeadingPositive
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeadingPositive = value
			
		End Set
		
	End Property
	
	Public Property ClockLeadingNegative() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeadingNegative = mfClockLeadingNegative
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeadingNegative = value
			
		End Set
		
	End Property
	
	''' <summary>
	''' Positive leading value from the previous calculation. A value set here lasts only until the
	''' next CalculateClockValues copies the current value over it.
	''' </summary>
	Public Property ClockLeadingPositiveValueOld() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeadingPositiveValueOld = mfClockLeadingPositiveValueOld
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeadingPositiveValueOld = value
			
		End Set
		
	End Property
	
	Public Property ClockLeadingNegativeValueOld() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeadingNegativeValueOld = mfClockLeadingNegativeValueOld
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeadingNegativeValueOld = value
			
		End Set
		
	End Property
	
	Public Property ClockLeadingValueOld() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockLeadingValueOld = mfClockLeadingValueOld
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockLeadingValueOld = value
			
		End Set
		
	End Property
	
	Public Property ClockTrendValueOld() As Single
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockTrendValueOld = mfClockTrendValueOld
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Single)
			
			mfClockTrendValueOld = value
			
		End Set
		
	End Property
	
	''' <summary>
	''' Number of symbols counted toward the leading total; it is read by CTransform.CalcClockValues
	''' together with ClockNumSymbolTrend.
	''' </summary>
	Public Property ClockNumSymbolLeading() As Integer
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockNumSymbolLeading = mnClockNumSymbolsLeading
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Integer)
			
			mnClockNumSymbolsLeading = value
			
		End Set
		
	End Property
	
	Public Property ClockNumSymbolTrend() As Integer
		
		Get
			
			Dim sNative As String = String.Empty
			
			Try
				ClockNumSymbolTrend = mnClockNumSymbolsTrend
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
			End Try
			
		End Get
		Set(ByVal value As Integer)
			
			mnClockNumSymbolsTrend = value
			
		End Set
		
	End Property
	
	''' <summary>
	''' Computes a trend value for step nStep of nNumSteps from the previous and current trend
	''' values through CTransform.GetValueEx. The pair only spans the latest update if
	''' CalculateClockValues ran since the last change, so call it before stepping.
	''' </summary>
	Public Function ClockTrendEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
		
		Dim sNative As String = String.Empty
		
		Try
			ClockTrendEx = CTransform.GetValueEx(mfClockTrendValueOld, mfClockTrendValue, nStep, nNumSteps)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Function
	
	''' <summary>
	''' Same stepping as ClockTrendEx, over the previous and current positive leading values.
	''' </summary>
	Public Function ClockLeadingPositiveEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
		
		Dim sNative As String = String.Empty
		
		Try
			ClockLeadingPositiveEx = CTransform.GetValueEx(mfClockLeadingPositiveValueOld, mfClockLeadingPositiveValue, nStep, nNumSteps)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Function
	
	''' <summary>
	''' Same stepping as ClockTrendEx, over the previous and current negative leading values.
	''' </summary>
	Public Function ClockLeadingNegativeEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
		
		Dim sNative As String = String.Empty
		
		Try
			ClockLeadingNegativeEx = CTransform.GetValueEx(mfClockLeadingNegativeValueOld, mfClockLeadingNegativeValue, nStep, nNumSteps)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Function
	
	''' <summary>
	''' Same stepping as ClockTrendEx, over the previous and current leading values.
	''' </summary>
	Public Function ClockLeadingEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
		
		Dim sNative As String = String.Empty
		
		Try
			ClockLeadingEx = CTransform.GetValueEx(mfClockLeadingValueOld, mfClockLeadingValue, nStep, nNumSteps)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Function
	
	''' <summary>
	''' The copy must come before the CalcClockValues call. The Old fields then keep the results of
	''' the previous round, and the ...Ex functions can step from them to the new results. Calling
	''' this twice without new input makes each Old value equal to the current value it was copied
	''' from.
	''' </summary>
	Public Sub CalculateClockValues()
		
		Dim sNative As String = String.Empty
		
		Try
			mfClockTrendValueOld = mfClockTrendValue
			mfClockLeadingValueOld = mfClockLeadingValue
			
			mfClockLeadingPositiveValueOld = mfClockLeadingPositiveValue
			mfClockLeadingNegativeValueOld = mfClockLeadingNegativeValue
			
			' Passes the four totals, the two symbol counts and the four current value fields in
			' one call. The totals and counts are left as they are, so another round adds to them
			' unless ResetClock runs first.
			CTransform.CalcClockValues(mfClockLeading, mfClockTrend, mnClockNumSymbolsLeading, mnClockNumSymbolsTrend, mfClockLeadingPositive, mfClockLeadingNegative, mfClockLeadingPositiveValue, mfClockLeadingNegativeValue, mfClockTrendValue, mfClockLeadingValue)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Sub
	
	Public Function ClockLeadingDataCollectionContainsKey(ByVal dDate As Date) As Boolean
		
		Dim sNative As String = String.Empty
		
		Try
			' Lets callers test a date before ClockLeadingDataCollectionValue, whose SortedList
			' lookup throws KeyNotFoundException for a date that has no entry.
			ClockLeadingDataCollectionContainsKey = mcolClockData.ContainsKey(dDate)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Function
	
	Public Function ClockLeadingDataCollectionValue(ByVal dDate As Date) As Single
		
		Dim sNative As String = String.Empty
		
		Try
			' The lookup needs an exact Date match, including the time part. A missing date raises
			' KeyNotFoundException, which goes through the filtered handler and yields 0 if
			' caught.
			ClockLeadingDataCollectionValue = mcolClockData.Item(dDate)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Function
	
	Public Sub ClockLeadingDataCollectionValueAddNew(ByVal dDate As Date, ByVal fValue As Single)
		
		Dim sNative As String = String.Empty
		
		Try
			' SortedList.Add throws ArgumentException on a duplicate key, so any existing entry is
			' removed first. For example, adding 10:00 with 1.5 and then 10:00 with 2.0 leaves a
			' single 10:00 entry holding 2.0.
			If mcolClockData.ContainsKey(dDate) Then
				mcolClockData.Remove(dDate)
			End If
			mcolClockData.Add(dDate, fValue)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Sub
	
	''' <summary>
	''' Clears only the input totals and symbol counts for a new round. The derived values and their
	''' Old copies stay, so the next CalculateClockValues still moves the last results into the Old
	''' fields, and the date list is not cleared.
	''' </summary>
	Public Sub ResetClock()
		
		Dim sNative As String = String.Empty
		
		Try
			mfClockTrend = 0
			mfClockLeading = 0
			mfClockLeadingPositive = 0
			mfClockLeadingNegative = 0
			
			mnClockNumSymbolsTrend = 0
			mnClockNumSymbolsLeading = 0
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
		End Try
		
	End Sub
End Class
