' Computes option profit and loss curves for a chart: for a set of positions it traces, day by day
' from the start date to the earliest option expiration, the underlying price at which the
' combined position is worth a given target value. Calculate runs FindandPlotLines, which rebuilds
' only when the settings are marked dirty; PlotLines then builds two 1000-point price/value grids
' with CalculateOutcome and requests curves for fixed loss, fixed profit, the entry value and
' ATR-spaced percentage targets. Each request goes through CalculateCurveSet and
' CalculateCurveSetEx, which choose starting prices with GetSeeds, fill each day with
' BackPropagate and join paired curves with CloseCurves. Results sit in parallel stores keyed by
' curve number (prices, time offsets, target values, captions, bold and real-time-only flags) that
' callers read through ArraySingleData, ArrayName, BooleanValue and OptionCurvesValues. Interface
' members that do not apply raise an error or refuse writes.
Imports System
Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Exposed to COM under fixed class and interface identifiers; registered COM clients bind to these
''' values, so they have to stay unchanged for those clients to keep working.
''' </summary>
<ComClass("3D4157E3-82B8-457A-B98F-1E7F1CF4DACA", "391A9EB8-C458-444C-B4B2-11DB61074E40")> _
Public NotInheritable Class CCalc_OptionP_LCurves
	Inherits CCalculationsBase
	Implements IDisposable
	
	''' <summary>
	''' Price series per curve, keyed by curve number 0, 1, 2 and so on; each array is indexed by
	''' days before mtSettings.dEndDate, so element 0 is the end date, and -1 marks a day where no
	''' price was found.
	''' </summary>
	Private moCurves As SortedList(Of Integer, Single()) = New SortedList(Of Integer, Single())
	''' <summary>
	''' Time offsets parallel to moCurves under the same keys and indexes, holding the trade-period
	''' position for each curve day or -1 where the curve has no point.
	''' </summary>
	Private moTBOs As SortedList(Of Integer, Single()) = New SortedList(Of Integer, Single())
	''' <summary>
	''' Target position value for each curve, indexed like the curve keys; also used to skip targets
	''' and seed prices that match an existing curve.
	''' </summary>
	Private mafCurveValues() As Single
	''' <summary>
	''' Caption per curve, built by CurveCaption or given directly, e.g. "0%".
	''' </summary>
	Private masCurveNames() As String
	''' <summary>
	''' True for the fixed loss, fixed profit and entry-value curves; false for the ATR percentage
	''' curves.
	''' </summary>
	Private mabBold() As Boolean
	''' <summary>
	''' Set only for the narrow ATR set; served through BooleanValue after the bold flags.
	''' </summary>
	Private mabRTOnly() As Boolean		' Real-Time Only
	''' <summary>
	''' Stored and copied by Clone; no calculation in this class reads it.
	''' </summary>
	Private mnTerm As enuTerm

	''' <summary>
	''' Positions, dates, fixed loss and profit levels, label choices and the bDirty flag that gates
	''' recalculation; FindandPlotLines writes dEndDate and fPositionValueAtEntry back into it.
	''' </summary>
	Private mtSettings As TypeOptionCurvesInfo
	''' <summary>
	''' Passed as the IV multiplier to the value calculations; ParameterValue keeps it at -1 or
	''' above.
	''' </summary>
	Private mfIVPercAdjustment As Single

	''' <summary>
	''' Constant display name that UniqueID reuses, so renaming it changes the identifier too. As in
	''' every guarded member here, an exception the native filter accepts is logged and swallowed,
	''' leaving the default result.
	''' </summary>
	Public Overrides ReadOnly Property Name() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Name = "Option Profile/Loss Curves"
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	Public Overrides ReadOnly Property UniqueID() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				UniqueID = Me.Name
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	''' <summary>
	''' lStartRec is ignored: FindandPlotLines rebuilds every curve from the settings, and only when
	''' they are marked dirty.
	''' </summary>
	Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal lStartRec As Integer)
		Dim sNativeStack As String = String.Empty
		Try
			FindandPlotLines(oDP)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	''' <summary>
	''' Copies only the settings structure and the term; curves and the IV adjustment are not
	''' copied, so the clone starts with an adjustment of 0 and recalculates only if the copied
	''' bDirty is set.
	''' </summary>
	Public Overrides Function Clone() As CCalculationsBase
		Dim nTemp As CCalc_OptionP_LCurves

		Dim sNativeStack As String = String.Empty
		Try
			nTemp = New CCalc_OptionP_LCurves
			With nTemp
				.mtSettings = mtSettings
				.mnTerm = mnTerm
			End With
			Clone = nTemp
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	Public Overrides ReadOnly Property UpdateOrder() As Integer
		Get
			Dim sNativeStack As String = String.Empty
			Try
				UpdateOrder = 1
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	''' <summary>
	''' The setter replaces the stored settings and marks them dirty when none were stored yet or
	''' any compared field differs. If nothing compared differs, the incoming value is not stored
	''' and only its bDirty flag is carried over, so fields outside the comparison, such as label
	''' choices or commission, are only taken together with a compared change.
	''' </summary>
	Public Overrides Property OptionCurveSettings() As TypeOptionCurvesInfo
		Get
			Dim sNativeStack As String = String.Empty
			Try
				OptionCurveSettings = mtSettings
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal tSettings As TypeOptionCurvesInfo)
			' Check if there is a change which requires a recalc
			If mtSettings.colPositions Is Nothing OrElse _
			  (mtSettings.colPositions.Count <> tSettings.colPositions.Count) OrElse _
			  (mtSettings.dStartDate <> tSettings.dStartDate) OrElse _
			  (mtSettings.fStockPrice <> tSettings.fStockPrice) OrElse _
			  (mtSettings.bDrawFixedLoss <> tSettings.bDrawFixedLoss) OrElse _
			  (mtSettings.fFixedLoss <> tSettings.fFixedLoss) OrElse _
			  (mtSettings.bDrawFixedProfit <> tSettings.bDrawFixedProfit) OrElse _
			  (mtSettings.fFixedProfit <> tSettings.fFixedProfit) OrElse _
			  (mtSettings.dMultiplierDate <> tSettings.dMultiplierDate) OrElse _
			  (mtSettings.nOptionLabelJustify <> tSettings.nOptionLabelJustify) Then

				mtSettings = tSettings
				mtSettings.bDirty = True
			Else
				' Counts are equal here, so positions are compared pairwise by index; for Contract
				' only its null state is compared, not its contents.
				For i As Integer = 0 To mtSettings.colPositions.Count - 1
					If (mtSettings.colPositions(i).Symbol <> tSettings.colPositions(i).Symbol) OrElse _
					  (mtSettings.colPositions(i).SymbolType <> tSettings.colPositions(i).SymbolType) OrElse _
					  (mtSettings.colPositions(i).Quantity <> tSettings.colPositions(i).Quantity) OrElse _
					  (mtSettings.colPositions(i).EntryPrice <> tSettings.colPositions(i).EntryPrice) OrElse _
					  (mtSettings.colPositions(i).StockPriceAtEntry <> tSettings.colPositions(i).StockPriceAtEntry) OrElse _
					  ((mtSettings.colPositions(i).Contract Is Nothing) <> (tSettings.colPositions(i).Contract Is Nothing)) Then

						' One differing position replaces the whole settings structure and ends
						' the comparison.
						mtSettings = tSettings
						mtSettings.bDirty = True
						Exit Property
					End If
				Next

				' Keeps a dirty request from the caller even when no field changed, which forces a
				' rebuild on the next Calculate.
				If tSettings.bDirty Then
					mtSettings.bDirty = True
				End If
			End If
		End Set
	End Property
	Public Overloads Overrides Property Term() As enuTerm
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Term = mnTerm
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal nTerm As enuTerm)
			mnTerm = nTerm
		End Set
	End Property 
	Public Overrides ReadOnly Property NumParameters() As Short
		Get
			Dim sNativeStack As String = String.Empty
			Try
				NumParameters = 1
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	''' <summary>
	''' Only index 0 exists; any other index throws ArgumentException inside the guarded block.
	''' </summary>
	Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Select Case nIndex
					Case 0	' Implied Volatility
						ParameterName = "Percent IV Adjustment"
					Case Else
						Throw New ArgumentException("Invalid Parameter Index!")
				End Select
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Select Case nIndex
					Case 0	' Implied Volatility
						ParameterValue = mfIVPercAdjustment
					Case Else
						Throw New ArgumentException("Invalid Parameter Index!")
				End Select
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal fPercAdjustment As Single)
			Select Case nIndex
				Case 0
					' Values below -1 become -1, e.g. -1.5 is stored as -1; a real change marks
					' the settings dirty so the next Calculate rebuilds the curves. This setter
					' has no guard, so an invalid index throws straight to the caller.
					If fPercAdjustment < -1 Then fPercAdjustment = -1

					If fPercAdjustment <> mfIVPercAdjustment Then mtSettings.bDirty = True
					mfIVPercAdjustment = fPercAdjustment
				Case Else
					Throw New ArgumentException("Invalid Parameter Index!")
			End Select
		End Set
	End Property
	Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Select Case nIndex
					Case 0	' Implied Volatility
						ParameterValueDefault = 0
					Case Else
						Throw New ArgumentException("Invalid Parameter Index!")
				End Select
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	''' <summary>
	''' Counts only the price curves; ArraySingleData serves the time offsets at indexes from this
	''' count upward, so 0 to Count-1 are prices and Count to 2×Count-1 their offsets.
	''' </summary>
	Public Overrides ReadOnly Property NumArrays() As Short
		Get
			Dim sNativeStack As String = String.Empty
			Try
				NumArrays = CShort(moCurves.Count)
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				ArrayName = masCurveNames(nArrayIndex)
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' Curve keys run 0 to n-1, so looking up the SortedList by key matches the array
				' index.
				ArrayNumRec = moCurves(nArrayIndex).Length
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	''' <summary>
	''' Every exported array, prices and offsets alike, is Single.
	''' </summary>
	Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As enumCalculationArrayType
		Dim sNativeStack As String = String.Empty
		Try
			ArrayType = enumCalculationArrayType.enuSingle
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	''' <summary>
	''' Indexes past the price curves map into moTBOs, e.g. with 6 curves index 8 returns the
	''' offsets of curve 2. The copy is reversed because storage runs backwards from the end date;
	''' callers get the earliest date first, and the stored arrays stay untouched.
	''' </summary>
	Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
		Dim sNativeStack As String = String.Empty
		Try
			Dim afCurve() As Single
			Dim afCurveData() As Single

			If nArrayIndex < moCurves.Count Then
				afCurveData = moCurves(nArrayIndex)
			Else
				afCurveData = moTBOs(nArrayIndex - moCurves.Count)
			End If

			afCurve = CType(afCurveData.Clone, Single())
			Array.Reverse(afCurve)

			ArraySingleData = afCurve
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	''' <summary>
	''' Curves are derived from the settings only; every write is refused.
	''' </summary>
	Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
		Dim sNativeStack As String = String.Empty
		Try
			Throw New InvalidOperationException("Curves cannot be set!")
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Throw New InvalidOperationException("Curves cannot be set!")
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal Value As Single)
			Throw New InvalidOperationException("Curves cannot be set!")
		End Set
	End Property
	Public Function OptionCurveValue(ByVal nIndex As Integer) As Single
		Dim sNativeStack As String = String.Empty
		Try
			OptionCurveValue = mafCurveValues(nIndex)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	''' <summary>
	''' Returns the stored array itself, not a copy, so callers see later rebuilds and any change
	''' they make alters the stored targets.
	''' </summary>
	Public Overrides ReadOnly Property OptionCurvesValues() As Single()
		Get
			Dim sNativeStack As String = String.Empty
			Try
				OptionCurvesValues = mafCurveValues
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
		Dim sNativeStack As String = String.Empty
		Try
			' Integer series are not produced; this and the other unsupported members below raise
			' the same error number, which the guarded ones pass through the error filter.
			Err.Raise(-2147467263)
			ArrayIntegerData = Nothing
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
		Dim sNativeStack As String = String.Empty
		Try
			Err.Raise(-2147467263)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Err.Raise(-2147467263)
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal Value As Integer)
			Err.Raise(-2147467263)
		End Set
	End Property
	Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
		Dim sNativeStack As String = String.Empty
		Try
			Err.Raise(-2147467263)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
		Dim sNativeStack As String = String.Empty
		Try
			Err.Raise(-2147467263)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Err.Raise(-2147467263)
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property
	''' <summary>
	''' Indexes below the curve count return the bold flag; higher ones return the real-time-only
	''' flag of curve nParam minus that count, the same layout ArraySingleData uses.
	''' </summary>
	Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				If nParam < mabBold.Length Then
					BooleanValue = mabBold(nParam)
				Else
					BooleanValue = mabRTOnly(nParam - mabBold.Length)
				End If
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			Err.Raise(-2147467263)
		End Set
	End Property
	''' <summary>
	''' Index 0 returns the start date; any other index returns the end date set by
	''' FindandPlotLines.
	''' </summary>
	Public Overrides Property DateValue(ByVal nParam As Integer) As Date
		Get
			Dim sNativeStack As String = String.Empty
			Try
				If nParam = 0 Then
					DateValue = mtSettings.dStartDate
				Else
					DateValue = mtSettings.dEndDate
				End If
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal Value As Date)
			Err.Raise(-2147467263)
		End Set
	End Property
	Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As DateTime()
		Dim sNativeStack As String = String.Empty
		Try
			Err.Raise(-2147467263)
			ArrayDateData = Nothing
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As DateTime
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Err.Raise(-2147467263)
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal Value As DateTime)
			Err.Raise(-2147467263)
		End Set
	End Property
	Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As DateTime)
		Dim sNativeStack As String = String.Empty
		Try
			Err.Raise(-2147467263)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Err.Raise(-2147467263)
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal Value As Double)
			Err.Raise(-2147467263)
		End Set
	End Property
	Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
		Dim sNativeStack As String = String.Empty
		Try
			Err.Raise(-2147467263)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
		Dim sNativeStack As String = String.Empty
		Try
			Err.Raise(-2147467263)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function

	Public Overrides Property StringValue(ByVal nParam As Integer) As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Err.Raise(-2147467263)
				StringValue = ""
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal Value As String)
			Err.Raise(-2147467263)
		End Set
	End Property
	''' <summary>
	''' Releases the curve lists and the value and name arrays; later reads through NumArrays or the
	''' array accessors fail until FindandPlotLines recreates the lists on a dirty rebuild. mabBold
	''' and mabRTOnly are left as they are.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Dim sNativeStack As String = String.Empty
		Try
			Dim lIndex As Integer

			' Keys 0 to Count-1 exist in both lists because each curve and its offsets are added
			' together.
			For lIndex = 0 To moCurves.Count - 1
				moCurves(lIndex) = Nothing
				moTBOs(lIndex) = Nothing
			Next lIndex

			moCurves.Clear()
			moCurves = Nothing
			moTBOs.Clear()
			moTBOs = Nothing

			mafCurveValues = Nothing

			masCurveNames = Nothing
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub

	''' <summary>
	''' Returns True when nothing needed doing or the curves were rebuilt, False when there are no
	''' positions or the end date falls before the start date; in the False cases bDirty stays set,
	''' so the next Calculate tries again.
	''' </summary>
	Private Function FindandPlotLines(ByVal oDP As COTDPBase) As Boolean
		Dim afPositionAvg() As Single = New Single() {}
		Dim dMinExpDate As DateTime = New Date(1970, 1, 1)

		With mtSettings
			'Only do calc if forced to or data is dirty
			If Not (.bDirty) Then
				Return True
			End If

			Dim oDailyDP As COTDPBase
			' Curves are built on daily bars; any other periodicity or a compression other than 1
			' fetches a daily series from the data provider.
			If oDP.Periodicity <> enuPeriodicity.enuPeriodDaily OrElse oDP.Compression <> 1 Then
				oDailyDP = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodDaily, 1)
			Else
				oDailyDP = oDP
			End If

			' New lists on each rebuild let keys restart at 0; the metadata arrays are cleared
			' here and resized by ReDim Preserve as curves are added.
			moCurves = New SortedList(Of Integer, Single())

			moTBOs = New SortedList(Of Integer, Single())

			If Not mafCurveValues Is Nothing Then Array.Clear(mafCurveValues, 0, mafCurveValues.Length)
			If Not masCurveNames Is Nothing Then Array.Clear(masCurveNames, 0, masCurveNames.Length)

			If .colPositions Is Nothing Then Return False

			' Finds the earliest expiration among option positions, with the sentinel date meaning
			' none found yet; the empty If branch keeps the current minimum, e.g. expirations 20
			' and 48 days out leave the 20-day one.
			For i As Integer = 0 To .colPositions.Count - 1
				If .colPositions(i).SymbolType = enuSymbolType.enuSymbolTypeOption Then
					If dMinExpDate <> New Date(1970, 1, 1) AndAlso _
					  .colPositions(i).Contract.ExpirationDate >= dMinExpDate Then
					Else
						dMinExpDate = .colPositions(i).Contract.ExpirationDate
					End If
				End If
			Next i

			' With no option positions, the end date is one month after the last daily bar.
			If dMinExpDate = New Date(1970, 1, 1) Then
				Dim dDailyMinExpDate As Date = oDailyDP.Date(oDailyDP.NumRec - 1)
				dMinExpDate = dDailyMinExpDate.AddMonths(1)
			End If

			.dEndDate = dMinExpDate

			If .dEndDate < .dStartDate Then Return False

			' Daily records of the start date and of the current time; the gap between them is the
			' number of days that already have real bars.
			Dim nDailyDPRec As Integer = oDailyDP.FindRecordByDate(.dStartDate)
			Dim nCurrentRec As Integer = oDailyDP.FindRecordByDate(modUtilityMain.goGlobals.OT_Now)

			Dim nCurves As Integer
			' Entry value is stored back into the settings and is the baseline for every dollar
			' and percentage gain computed below.
			.fPositionValueAtEntry = CTradeStats.PositionValueAtEntry(.colPositions)
			PlotLines(oDP, oDailyDP, .colPositions, .fPositionValueAtEntry, dMinExpDate, mfIVPercAdjustment, .dMultiplierDate, .fStockPrice, .dStartDate, nDailyDPRec, nCurrentRec, nCurves)

			.bDirty = False
		End With

		Return True
	End Function
	''' <summary>
	''' Builds every curve in a fixed order: fixed loss, fixed profit, the entry-value line, then
	''' the wide and narrow ATR sets. Order matters because CalculateCurveSet skips any target
	''' already present, so an earlier curve wins a tie, and nCurves is a running count that becomes
	''' the next curve's key.
	''' </summary>
	Private Sub PlotLines(ByVal oDP As COTDPBase, ByVal oDailyDP As COTDPBase, ByVal colPositions As List(Of CPositionInfo), ByVal fPositionValueAtEntry As Single, ByVal dMinExpDate As Date, ByVal fIVMultiplier As Single, ByVal dMultiplierDate As Date, ByVal fStockPriceAtEntry As Single, ByVal dEntryDate As Date, ByVal nDailyDPRec As Integer, ByVal nCurrentRec As Integer, ByRef nCurves As Integer)
		Dim fMargin As Single
		Dim nNumShares As Integer
		Dim afStockPrice() As Single
		Dim afPositionValuesAtEntry() As Single
		Dim afPositionValuesAtMinExpiration() As Single

		Const k_fRANGE_ADJUST_PERCENT_RECTANGLE As Single = 5
		Const k_fERROR_PERC_SPACING_RECTANGLE As Single = 0.1

		Dim bRealTime As Boolean = (modUtilityMain.goGlobals.Mode <> enuMode.SIMULATION_MODE)
		Dim nNumDays As Integer = (mtSettings.dEndDate - mtSettings.dStartDate).Days + 1

		fMargin = CTradeStats.Margin(colPositions, 1)
		' Without positive margin there is no basis for percentage gains, so no curves are made.
		If fMargin <= 0 Then Exit Sub

		Dim fATR As Single = oDailyDP.ATR(nDailyDPRec)
		Dim dTickSize As Double = oDailyDP.TickSize
		If dTickSize = 0 Then dTickSize = 0.01

		' Smallest absolute quantity across positions, e.g. quantities 200, -100 and 300 give 100;
		' captions divide dollar gains by it for the per-share figure.
		nNumShares = CInt(Math.Abs(colPositions(0).Quantity))
		For i As Integer = 1 To colPositions.Count - 1
			If CInt(Math.Abs(colPositions(i).Quantity)) < nNumShares Then
				nNumShares = CInt(Math.Abs(colPositions(i).Quantity))
			End If
		Next i

		' Two value grids over the same 1000 prices: the first prices the positions at the current
		' bar with no IV adjustment, the second at the earliest expiration with the adjustment.
		' Forward curves take their seeds from the first grid, backward curves from the second.
		CalculateOutcome(colPositions, True, oDailyDP, mtSettings.fStockPrice, mtSettings.fCommissionPerContract, 0, nNumDays, nDailyDPRec, nCurrentRec, fIVMultiplier, dMultiplierDate, dMinExpDate, afStockPrice, afPositionValuesAtEntry)
		CalculateOutcome(colPositions, False, oDailyDP, mtSettings.fStockPrice, mtSettings.fCommissionPerContract, 0, nNumDays, nDailyDPRec, nCurrentRec, fIVMultiplier, dMultiplierDate, dMinExpDate, afStockPrice, afPositionValuesAtMinExpiration)

		If mtSettings.bDrawFixedLoss Then
			Dim fPositionValueAtMinExp As Single
			Dim fDollarGain As Single
			Dim fPercGain As Single

			' Position value with the underlying at the fixed-loss price on the start bar, priced
			' with an IV adjustment of 0. E.g. a value of 1800 against entry 2000 and margin 4000
			' gives -200 and -5%, and with 100 shares the caption shows -2.00 per share.
			fPositionValueAtMinExp = CTradeStats.PositionValueWithIV(colPositions, nDailyDPRec, 0, oDailyDP.Date(nDailyDPRec), oDailyDP.Date(nDailyDPRec), dMultiplierDate, oDailyDP.Close(nDailyDPRec), mtSettings.fFixedLoss, mtSettings.fCommissionPerContract)

			fDollarGain = fPositionValueAtMinExp - fPositionValueAtEntry
			fPercGain = 100 * fDollarGain / fMargin

			CalculateCurveSet(modLocalize.TL("FL: %1", CurveCaption(fPercGain, "0.0", fDollarGain / nNumShares, fDollarGain)), fPositionValueAtMinExp, oDP, fPositionValueAtEntry, afStockPrice, afPositionValuesAtEntry, afPositionValuesAtMinExpiration, fIVMultiplier, mtSettings.fCommissionPerContract, 0, 0, nDailyDPRec, nCurrentRec, dTickSize, mtSettings.fFixedLoss, True, True, False, nCurves)
		End If

		If mtSettings.bDrawFixedProfit Then
			Dim fPositionValueAtMinExp As Single
			Dim fDollarGain As Single
			Dim fPercGain As Single

			' Same as the fixed-loss case but priced with the IV adjustment; passing the fixed
			' price as fStrikePrice makes GetSeeds start the forward curve exactly at that price.
			fPositionValueAtMinExp = CTradeStats.PositionValueWithIV(colPositions, nDailyDPRec, fIVMultiplier, oDailyDP.Date(nDailyDPRec), oDailyDP.Date(nDailyDPRec), dMultiplierDate, oDailyDP.Close(nDailyDPRec), mtSettings.fFixedProfit, mtSettings.fCommissionPerContract)

			fDollarGain = fPositionValueAtMinExp - fPositionValueAtEntry
			fPercGain = 100 * fDollarGain / fMargin

			CalculateCurveSet(modLocalize.TL("FP: %1", CurveCaption(fPercGain, "0.0", fDollarGain / nNumShares, fDollarGain)), fPositionValueAtMinExp, oDP, fPositionValueAtEntry, afStockPrice, afPositionValuesAtEntry, afPositionValuesAtMinExpiration, fIVMultiplier, mtSettings.fCommissionPerContract, 0, 0, nDailyDPRec, nCurrentRec, dTickSize, mtSettings.fFixedProfit, True, True, False, nCurves)
		End If

		' Draw line at Entry
		CalculateCurveSet("0%", fPositionValueAtEntry, oDP, fPositionValueAtEntry, afStockPrice, afPositionValuesAtEntry, afPositionValuesAtMinExpiration, fIVMultiplier, mtSettings.fCommissionPerContract, 0, 0, nDailyDPRec, nCurrentRec, dTickSize, 0, False, True, False, nCurves)

		' The wide set spans 5 ATR either side of the start close and is always shown; the narrow
		' set spans 0.1 ATR and is flagged real-time only.
		PlotLinesATR(oDP, oDailyDP, colPositions, fPositionValueAtEntry, dMinExpDate, fIVMultiplier, fStockPriceAtEntry, dEntryDate, nDailyDPRec, nCurrentRec, fMargin, nNumShares, fATR, k_fRANGE_ADJUST_PERCENT_RECTANGLE, afStockPrice, afPositionValuesAtEntry, afPositionValuesAtMinExpiration, 0, 0, dTickSize, False, nCurves)
		PlotLinesATR(oDP, oDailyDP, colPositions, fPositionValueAtEntry, dMinExpDate, fIVMultiplier, fStockPriceAtEntry, dEntryDate, nDailyDPRec, nCurrentRec, fMargin, nNumShares, fATR, k_fERROR_PERC_SPACING_RECTANGLE, afStockPrice, afPositionValuesAtEntry, afPositionValuesAtMinExpiration, 0, 0, dTickSize, True, nCurves)
	End Sub
	''' <summary>
	''' Turns an ATR-based price move into percentage-of-margin targets: value the positions at
	''' close plus and minus fATR×ATRRange, make the range symmetric around 0 using the larger
	''' magnitude, cut it into 11 steps rounded by DeterminePriceFormat, then request a non-forward
	''' curve at each step except near 0.
	''' </summary>
	Private Sub PlotLinesATR(ByVal oDP As COTDPBase, ByVal oDailyDP As COTDPBase, ByVal colPositions As List(Of CPositionInfo), ByVal fPositionValueAtEntry As Single, ByVal dMinExpDate As Date, ByVal fIVMultiplier As Single, ByVal fStockPriceAtEntry As Single, ByVal dEntryDate As Date, ByVal nDailyDPRec As Integer, ByVal nCurrentRec As Integer, ByVal fMargin As Single, ByVal nNumShares As Integer, ByVal fATR As Single, ByVal ATRRange As Single, ByVal afPrice() As Single, ByVal afOptionValuesAtEntry() As Single, ByVal afOptionValuesAtMinExpiration() As Single, ByVal fErrorAtEntry As Single, ByVal fBidAskSpread As Single, ByVal dTickSize As Double, ByVal bRTOnly As Boolean, ByRef nCurves As Integer)
		Dim fPositionValueAtMinExp As Single
		Dim fMaxRangePercent As Single
		Dim fMinRangePercent As Single
		Dim fRangeSpacingPercent As Single
		Dim fDollarAmount As Single
		Dim fTotalPositionValueAtEntry As Single
		Dim bRealTime As Boolean = (modUtilityMain.goGlobals.Mode <> enuMode.SIMULATION_MODE)
		' Find Max Loss and Max Gain
		fPositionValueAtMinExp = CTradeStats.PositionValueWithIV(colPositions, nDailyDPRec, fIVMultiplier, mtSettings.dStartDate, mtSettings.dStartDate, mtSettings.dMultiplierDate, _
																 oDailyDP.Close(nDailyDPRec), oDailyDP.Close(nDailyDPRec) + (fATR * ATRRange), mtSettings.fCommissionPerContract)
		fMaxRangePercent = 100 * (fPositionValueAtMinExp - fPositionValueAtEntry) / fMargin

		fPositionValueAtMinExp = CTradeStats.PositionValueWithIV(colPositions, nDailyDPRec, fIVMultiplier, mtSettings.dStartDate, mtSettings.dStartDate, mtSettings.dMultiplierDate, _
																 oDailyDP.Close(nDailyDPRec), oDailyDP.Close(nDailyDPRec) - (fATR * ATRRange), mtSettings.fCommissionPerContract)
		fMinRangePercent = 100 * (fPositionValueAtMinExp - fPositionValueAtEntry) / fMargin

		' E.g. +12% and -8% become ±12%; the span 24/11 ≈ 2.18 is rounded by DeterminePriceFormat
		' to 5 with format "0".
		If Math.Abs(fMaxRangePercent) > Math.Abs(fMinRangePercent) Then
			fMaxRangePercent = Math.Abs(fMaxRangePercent)
			fMinRangePercent = -fMaxRangePercent
		Else
			fMinRangePercent = -Math.Abs(fMinRangePercent)
			fMaxRangePercent = -fMinRangePercent
		End If

		fRangeSpacingPercent = (fMaxRangePercent - fMinRangePercent) / (11)

		Dim sFormat As String = DeterminePriceFormat(fMaxRangePercent, fRangeSpacingPercent)

		'Here the Actual Curves get set.
		Dim fPercAdjuster As Single = fRangeSpacingPercent * Fix(fMaxRangePercent / fRangeSpacingPercent)
		' True only for a positive spacing, so a zero or NaN spacing draws nothing instead of
		' looping without ever decreasing the adjuster.
		If fPercAdjuster - fRangeSpacingPercent < fPercAdjuster Then
			Do While (fPercAdjuster - CSng(fRangeSpacingPercent / 4) > fMinRangePercent)
				If (Math.Abs(fPercAdjuster) > fRangeSpacingPercent / 4) Then
					' Percentage back to dollars: 5% of a 4000 margin is 200, so the target value
					' is the entry value plus 200.
					fDollarAmount = fMargin * (fPercAdjuster / 100)
					fTotalPositionValueAtEntry = fPositionValueAtEntry + fDollarAmount
					CalculateCurveSet(CurveCaption(fPercAdjuster, sFormat, fDollarAmount / nNumShares, fDollarAmount), fTotalPositionValueAtEntry, oDP, fPositionValueAtEntry, afPrice, afOptionValuesAtEntry, afOptionValuesAtMinExpiration, fIVMultiplier, mtSettings.fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDailyDPRec, nCurrentRec, dTickSize, 0, False, False, bRTOnly, nCurves)
				End If
				fPercAdjuster = fPercAdjuster - fRangeSpacingPercent
			Loop
		End If
	End Sub
	''' <summary>
	''' Joins the chosen parts with ", ", then Trim drops the trailing space and Substring the final
	''' comma, e.g. "5.0%, $200.00". The percentage is included whenever neither per-share nor total
	''' is chosen, so the caption is never empty before trimming; currency formatting follows the
	''' current culture.
	''' </summary>
	Private Function CurveCaption(ByVal fPercGain As Single, ByVal sFormat As String, ByVal fGainLoss As Single, ByVal fTotalGainLoss As Single) As String
		Dim sCaption As String = ""

		If mtSettings.bLabelPercGain OrElse (Not mtSettings.bLabelPoints AndAlso Not mtSettings.bLabelTotalGain) Then sCaption = Format(fPercGain, sFormat) & "%, "
		If mtSettings.bLabelPoints Then sCaption = sCaption & Format(fGainLoss, "currency") & ", "
		If mtSettings.bLabelTotalGain Then sCaption = sCaption & Format(fTotalGainLoss, "currency") & ", "

		sCaption = sCaption.Trim
		sCaption = sCaption.Substring(0, sCaption.Length - 1)

		Return sCaption
	End Function
	''' <summary>
	''' Skips a target that already has curves. Non-forward requests first go backward from the
	''' expiration grid; if none of those curves is found on every day, the same target is retried
	''' forward from the entry grid. Curves from an unsuccessful backward pass stay in the lists,
	''' marked -1 from the day they failed.
	''' </summary>
	Private Sub CalculateCurveSet(ByVal sName As String, ByVal fTargetValue As Single, ByVal oDP As COTDPBase, ByVal fPositionValueAtEntry As Single, ByVal afPrice() As Single, ByVal afPositionValuesAtEntry() As Single, ByVal afPositionValuesAtMinExpiration() As Single, ByVal fIVMultiplier As Single, ByVal fCommissionPerContract As Single, ByVal fErrorAtEntry As Single, ByVal fBidAskSpread As Single, ByVal nDPRec As Integer, ByVal nCurrentRec As Integer, ByVal dTickSize As Double, ByVal fStrikePrice As Single, ByVal bForward As Boolean, ByVal bBold As Boolean, ByVal bRTOnly As Boolean, ByRef nCurves As Integer)
		' A zero target becomes 0.1% of the entry value, e.g. 2 for an entry value of 2000.
		If fTargetValue = 0 Then fTargetValue = fPositionValueAtEntry * 0.001F

		If Not (mafCurveValues Is Nothing) Then
			For i As Integer = 0 To mafCurveValues.Length - 1
				If mafCurveValues(i) = fTargetValue Then Exit Sub
			Next i
		End If

		Dim bWasForwardCalced As Boolean
		' bWasForwardCalced is True only when at least one backward curve was found on every day.
		If Not bForward Then bWasForwardCalced = CalculateCurveSetEx(sName, fTargetValue, oDP, fPositionValueAtEntry, afPrice, afPositionValuesAtMinExpiration, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, nCurrentRec, dTickSize, fStrikePrice, bForward, bBold, bRTOnly, nCurves)
		If bForward OrElse (Not bForward AndAlso Not bWasForwardCalced) Then CalculateCurveSetEx(sName, fTargetValue, oDP, fPositionValueAtEntry, afPrice, afPositionValuesAtEntry, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, nCurrentRec, dTickSize, fStrikePrice, True, bBold, bRTOnly, nCurves)
	End Sub
	''' <summary>
	''' Creates one curve per seed, stores its metadata under consecutive keys starting at nCurves,
	''' and fills it day by day. Returns True if at least one of its curves was found on every day.
	''' </summary>
	Private Function CalculateCurveSetEx(ByVal sName As String, ByVal fTargetValue As Single, ByVal oDP As COTDPBase, ByVal fPositionValueAtEntry As Single, ByVal afPrice() As Single, ByVal afPositionValues() As Single, ByVal fIVMultiplier As Single, ByVal fCommissionPerContract As Single, ByVal fErrorAtEntry As Single, ByVal fBidAskSpread As Single, ByVal nDPRec As Integer, ByVal nCurrentRec As Integer, ByVal dTickSize As Double, ByVal fStrikePrice As Single, ByVal bForward As Boolean, ByVal bBold As Boolean, ByVal bRTOnly As Boolean, ByRef nCurves As Integer) As Boolean
		' Days from start to end inclusive; VB arrays get nNumDays+1 slots, so index nNumDays is
		' the day before the start date, e.g. start and end 10 days apart give nNumDays 11 and 12
		' slots.
		Dim nNumDays As Integer = (mtSettings.dEndDate.Date - mtSettings.dStartDate.Date).Days + 1
		' Divisor that scales fErrorAtEntry down to zero on the end date.
		Dim nErrorDaysPerExpiration As Integer = (mtSettings.dEndDate.Date - oDP.Date(nDPRec).Date).Days + 1
		Dim afCurve(nNumDays) As Single
		Dim afTBOs(nNumDays) As Single

		Dim afSeedValues() As Single
		Dim nDaysBeforeExpiration As Integer = 0
		Dim bCurveOK As Boolean = False

		' Without a seed no curve is added and nCurves stays unchanged.
		If Not GetSeeds(fTargetValue, afPositionValues, afPrice, fStrikePrice, afSeedValues) Then Return False

		Dim nCurvesStartNum As Integer = nCurves
		nCurves += afSeedValues.Length

		' All four metadata arrays grow together so that index equals curve key across every call
		' in one rebuild.
		ReDim Preserve mafCurveValues(0 To nCurves - 1)
		ReDim Preserve masCurveNames(0 To nCurves - 1)
		ReDim Preserve mabBold(0 To nCurves - 1)
		ReDim Preserve mabRTOnly(0 To nCurves - 1)

		For i As Integer = 0 To afSeedValues.Length - 1
			ReDim afCurve(nNumDays)
			ReDim afTBOs(nNumDays)

			' Forward curves start at the entry side, index nNumDays; backward ones start at the
			' end date, index 0.
			afCurve(TIIf(bForward, nNumDays, 0)) = afSeedValues(i)

			masCurveNames(nCurvesStartNum + i) = sName
			mafCurveValues(nCurvesStartNum + i) = fTargetValue
			mabBold(nCurvesStartNum + i) = bBold
			mabRTOnly(nCurvesStartNum + i) = bRTOnly

			moCurves.Add(nCurvesStartNum + i, afCurve)
			moTBOs.Add(nCurvesStartNum + i, afTBOs)

			' BackPropagate clears this on the first failed day, after which every remaining day
			' is set to -1.
			bCurveOK = True
			For nDaysBeforeExpiration = TIIf(bForward, nNumDays, 0) To TIIf(bForward, 0, nNumDays) Step TIIf(bForward, -1, 1)
				BackPropagate(oDP, (nCurvesStartNum + i), fTargetValue, nDaysBeforeExpiration, nNumDays, nErrorDaysPerExpiration, afPrice, afPositionValues, fIVMultiplier, fCommissionPerContract, fErrorAtEntry, fBidAskSpread, nDPRec, nCurrentRec, dTickSize, afPrice(0), afPrice(afPrice.Length - 1), bForward, bCurveOK)
			Next nDaysBeforeExpiration

			' Or-accumulated over seeds: one complete curve is enough for True.
			CalculateCurveSetEx = CalculateCurveSetEx Or bCurveOK
		Next
		' Two curves that both fail before reaching the far end are joined where they meet.
		CloseCurves(oDP, nDPRec, nCurvesStartNum, afSeedValues.Length, bForward)
		Return CalculateCurveSetEx
	End Function
	''' <summary>
	''' Finds, for one day, the underlying price at which the positions are worth fTargetValue and
	''' stores it with its time offset. On the seed day the search bracket is the seed's
	''' neighbouring grid prices; on other days it surrounds an estimate from the one or two
	''' previous days and widens on each retry.
	''' </summary>
	Private Sub BackPropagate(ByVal oDP As COTDPBase, ByVal nCurve As Integer, ByVal fTargetValue As Single, ByVal nDaysBeforeExpiration As Integer, ByVal nNumDays As Integer, ByVal nErrorDaysBeforeExpiration As Integer, ByVal afPrice() As Single, ByVal afPositionValues() As Single, ByVal fIVMultiplier As Single, ByVal fCommissionPerContract As Single, ByVal fErrorAtEntry As Single, ByVal fBidAskSpread As Single, ByVal nDPRec As Integer, ByVal nCurrentRec As Integer, ByVal dTickSize As Double, ByVal fMinPrice As Single, ByVal fMaxPrice As Single, ByVal bForward As Boolean, ByRef bSeedGood As Boolean)
		Dim bTradable As Boolean
		' Index k stands for the date k days before the end date.
		Dim dtExpiration As Date = mtSettings.dEndDate.AddDays(-nDaysBeforeExpiration)
		Dim fRange As Single
		Dim fTempPrice As Single
		Dim fMaxForSubsequents As Single
		Dim fMinForSubsequents As Single
		Dim fError As Single
		Dim fPositionValue As Single
		Dim nLoops As Integer
		Dim nError As Integer
		Dim nMidInterval As Integer
		Dim afCurve() As Single
		Dim afTBOs() As Single
		Dim nStep As Integer = TIIf(bForward, -1, 1)

		afCurve = moCurves(nCurve)
		afTBOs = moTBOs(nCurve)

		' Once a curve has failed, each later day is only marked -1.
		If bSeedGood = False Then
			afTBOs(nDaysBeforeExpiration) = -1
			afCurve(nDaysBeforeExpiration) = -1
		Else
			nError = nCurrentRec - nDPRec
			' Bar record for this day: the start record plus days elapsed, capped at the current
			' record, so days after now reuse the latest bar.
			nDPRec += nNumDays - nDaysBeforeExpiration
			If nDPRec >= nCurrentRec Then nDPRec = nCurrentRec

			' Linear error allowance that reaches 0 on the end date; every caller here passes 0.
			fError = fErrorAtEntry * nDaysBeforeExpiration / nErrorDaysBeforeExpiration

			nLoops = 0
			Do
				'First get the very first point needed from one already existing
				If (nDaysBeforeExpiration = TIIf(bForward, nNumDays, 0)) Then 'We always already have the Price or PVAD for either end for this curve
					' Seed day: BinarySearch on the sorted price grid returns the bitwise
					' complement of the insertion point on a miss, which is turned back into an
					' index, and the bracket is the grid prices on either side.
					fPositionValue = afCurve(nDaysBeforeExpiration)
					'Find the min and max of afPrice that contains (the number NOT equal to) fPositionValue
					nMidInterval = Array.BinarySearch(afPrice, afCurve(nDaysBeforeExpiration))
					If nMidInterval < 0 Then nMidInterval = Not nMidInterval
					' A seed at the first or last grid slot has no neighbour on one side and ends
					' the curve.
					If nMidInterval > 0 AndAlso nMidInterval < afPrice.Length - 1 Then
						fMinForSubsequents = afPrice(nMidInterval - 1)
						fMaxForSubsequents = afPrice(nMidInterval + 1)
					Else
						bSeedGood = False
						afTBOs(nDaysBeforeExpiration) = -1
						afCurve(nDaysBeforeExpiration) = -1
						Exit Sub    'Skip the Backpropagation
					End If

				Else
					' One day from the seed only one earlier point exists, so it is reused;
					' further on the last step is extrapolated, e.g. 50.0 then 50.4 gives 50.8.
					If (nDaysBeforeExpiration = TIIf(bForward, nNumDays - 1, 1)) Then
						'If it's the first forward pass, repeat today's values from above tomorrow.
						'If it's the first backwards pass, repeat today's values from below yesterday.
						fPositionValue = afCurve(nDaysBeforeExpiration - (1 * nStep))
					Else 'We always already have at least 2 data points later and/or earlier in the array to use, for a curve. use difference.
						fPositionValue = afCurve(nDaysBeforeExpiration - (1 * nStep)) + (afCurve(nDaysBeforeExpiration - (1 * nStep)) - afCurve(nDaysBeforeExpiration - (2 * nStep)))
					End If
					' Half-width starts at 0.1% of the estimate and doubles on each retry: 50.8
					' gives ±0.0508, up to about ±52 on the 11th try; the lower bound is kept at
					' 0.01 or more.
					fRange = fPositionValue * 0.001F * CSng(2 ^ nLoops)
					fMinForSubsequents = fPositionValue - fRange
					fMaxForSubsequents = fPositionValue + fRange
					If fMinForSubsequents < 0.01 Then fMinForSubsequents = 0.01
				End If

				' bTradable reports whether a price giving fTargetValue was found inside the
				' bracket, and fTempPrice receives it.
				bTradable = CTradeStats.PositionValueToPriceBinSearch(mtSettings.colPositions, fTargetValue, fIVMultiplier, fCommissionPerContract, fError, fBidAskSpread, nDPRec, dTickSize, dtExpiration, fMinForSubsequents, fMaxForSubsequents, Not (modUtilityMain.goGlobals.Mode = enuMode.SIMULATION_MODE), oDP.Date(nDPRec), mtSettings.dMultiplierDate, oDP.Close(nDPRec), fTempPrice)

				' Up to 11 attempts in all, except on the seed day, which gets one.
				nLoops += 1
			Loop While (Not bTradable AndAlso TIIf(bForward, (nDaysBeforeExpiration <= nNumDays - 1), nDaysBeforeExpiration >= 1) AndAlso nLoops <= 10)

			If bTradable Then
				' Offset is the end of this calendar day, 23:59, made a daily trade date and
				' converted to the chart's TBO; minute charts and non-simulation modes add 1.
				afTBOs(nDaysBeforeExpiration) = oDP.TradePeriodPC.ConvertDateToTBO(oDP.TradePeriod(enuPeriodicity.enuPeriodDaily, 1).MakeTradeDate(dtExpiration.AddHours(23).AddMinutes(59)))

				If oDP.Periodicity = enuPeriodicity.enuPeriodMinutes OrElse _
				  (modUtilityMain.goGlobals.Mode <> enuMode.SIMULATION_MODE) Then
					afTBOs(nDaysBeforeExpiration) += 1
				End If

				afCurve(nDaysBeforeExpiration) = fTempPrice
			Else
				' No price found: the day is -1 and the rest of the curve fails.
				afTBOs(nDaysBeforeExpiration) = -1
				afCurve(nDaysBeforeExpiration) = -1
				bSeedGood = False
			End If
		End If
	End Sub
	''' <summary>
	''' Fills afStockPrice with 1000 evenly spaced prices and afOptionValues with the position value
	''' at each. bCurrentBar selects the current bar with no IV adjustment and no multiplier date;
	''' otherwise the earliest expiration with fIVMultiplier. dMinExpDate is recomputed here and
	''' returned through ByRef.
	''' </summary>
	Private Shared Sub CalculateOutcome(ByVal colPositions As List(Of CPositionInfo), ByVal bCurrentBar As Boolean, ByVal oDailyDP As CNSDPBase, ByVal fPriceUnderlier As Single, ByVal fCommissionPerContract As Single, ByVal fBidAskSpread As Single, ByVal nNumDays As Integer, ByVal nDPRec As Integer, ByVal nCurrentRec As Integer, ByVal fIVMultiplier As Single, ByVal dMultiplierDate As Date, ByRef dMinExpDate As Date, ByRef afStockPrice() As Single, ByRef afOptionValues() As Single)
		Dim fHighest As Single
		Dim fLowest As Single
		Dim fPriceChangePerCalculation As Single
		Dim dtExpiration As Date
		Dim nIndex As Integer
		Dim bRealTime As Boolean = (modUtilityMain.goGlobals.Mode <> enuMode.SIMULATION_MODE)
		' For the current bar the record lands on nCurrentRec; otherwise on start plus nNumDays,
		' capped at nCurrentRec. E.g. start 100, current 110 and 30 days give 20 days before
		' expiration, and record 110 in both cases.
		Dim nDaysBeforeExpiration As Integer = TIIf(bCurrentBar, nNumDays - (nCurrentRec - nDPRec), 0)
		nDPRec += (nNumDays - nDaysBeforeExpiration)
		If nDPRec >= nCurrentRec Then nDPRec = nCurrentRec

		' Grid runs from 10% to 500% of the underlying price, widened to take in every strike plus
		' 1% of the price, e.g. price 50 gives 5 to 250 in steps of 245/999 ≈ 0.245, and a 300
		' strike raises the top to 300.5.
		fHighest = fPriceUnderlier * 5
		fLowest = fPriceUnderlier * 0.1F

		dMinExpDate = New Date(1970, 1, 1)

		For i As Integer = 0 To colPositions.Count - 1
			If colPositions(i).SymbolType = enuSymbolType.enuSymbolTypeOption Then
				If colPositions(i).Contract.StrikePrice > fHighest Then fHighest = colPositions(i).Contract.StrikePrice + fPriceUnderlier * 0.01F
				If colPositions(i).Contract.StrikePrice < fLowest Then fLowest = colPositions(i).Contract.StrikePrice - fPriceUnderlier * 0.01F

				If dMinExpDate <> New Date(1970, 1, 1) AndAlso _
				  colPositions(i).Contract.ExpirationDate >= dMinExpDate Then
				Else
					dMinExpDate = colPositions(i).Contract.ExpirationDate
				End If
			End If
		Next i

		fPriceChangePerCalculation = (fHighest - fLowest) / 999

		' With no options, one month after the current time.
		If dMinExpDate = New Date(1970, 1, 1) Then dMinExpDate = modUtilityMain.goGlobals.OT_Now.AddMonths(1)

		dtExpiration = TIIf(bCurrentBar, oDailyDP.Date(nDPRec), dMinExpDate)

		ReDim afOptionValues(999)
		ReDim afStockPrice(999)

		For nIndex = 0 To 999
			afStockPrice(nIndex) = fLowest + (nIndex * fPriceChangePerCalculation)
			afOptionValues(nIndex) = CTradeStats.PositionValueWithIV(colPositions, nDPRec, TIIf(bCurrentBar, 0F, fIVMultiplier), oDailyDP.Date(nDPRec), dtExpiration, TIIf(bCurrentBar, Date.MinValue, dMultiplierDate), fPriceUnderlier, afStockPrice(nIndex), fCommissionPerContract)
		Next
	End Sub
	''' <summary>
	''' Picks the starting prices for a curve. A positive fTargetSeed is used as the only seed.
	''' Otherwise each place where the value grid crosses fSeedValue gives a candidate price; more
	''' than two candidates are reduced to the one nearest the first position's entry price, so the
	''' result holds one or two seeds, and False means none.
	''' </summary>
	Private Function GetSeeds(ByVal fSeedValue As Single, ByVal afOptionValues() As Single, ByVal afStockPrice() As Single, ByVal fTargetSeed As Single, ByRef afSeeds() As Single) As Boolean
		Dim afSeedsList As New ArrayList(10)
		Dim nNumSeeds As Integer
		Dim fTempSeed As Single
		Dim bSeedAlreadyExists As Boolean

		If fTargetSeed > 0 Then
			ReDim afSeeds(0)
			afSeeds(0) = fTargetSeed

			Return True
		End If

		For i As Integer = 1 To afOptionValues.Length - 1
			' A crossing is a pair of neighbouring grid values on opposite sides of, or equal to,
			' the target.
			If (afOptionValues(i) >= fSeedValue AndAlso afOptionValues(i - 1) <= fSeedValue) OrElse (afOptionValues(i - 1) >= fSeedValue AndAlso afOptionValues(i) <= fSeedValue) Then
				' Flat stretches are skipped; at the start of a plateau the price before it is
				' taken, otherwise the price whose value is nearer the target.
				If Not (afOptionValues(i - 1) = afOptionValues(i)) Then
					If i < afOptionValues.Length - 1 AndAlso afOptionValues(i) = afOptionValues(i + 1) Then
						fTempSeed = afStockPrice(i - 1)
					Else
						fTempSeed = TIIf((Math.Abs(afOptionValues(i) - fSeedValue) < Math.Abs(afOptionValues(i - 1) - fSeedValue)), afStockPrice(i), afStockPrice(i - 1))
					End If

					' A candidate equal to any stored curve value is dropped.
					bSeedAlreadyExists = False
					If Not (mafCurveValues Is Nothing) Then
						For j As Integer = 0 To mafCurveValues.Length - 1
							If mafCurveValues(j) = fTempSeed Then bSeedAlreadyExists = True
						Next
					End If

					If Not bSeedAlreadyExists Then
						nNumSeeds += 1
						afSeedsList.Add(fTempSeed)
						' Skipping the next index makes a crossing that lands exactly on a grid
						' value, which the following pair also matches, count once.
						i += 1
					End If
				End If
			End If
		Next

		If nNumSeeds < 0 Then
			afSeeds = Nothing
			Return False
		ElseIf nNumSeeds < afSeedsList.Count Then
			afSeedsList.TrimToSize()
		End If
		afSeeds = CType(afSeedsList.ToArray(GetType(Single)), Single())
		Dim fClosest As Single
		Dim nClosest As Integer = 0
		' E.g. candidates 40, 50 and 60 with entry price 52 keep only 50; exactly two candidates
		' are both kept for CloseCurves to join.
		If afSeeds.Length > 2 Then
			For i As Integer = 0 To afSeeds.Length - 1
				If i = 0 OrElse Math.Abs(afSeeds(i) - mtSettings.colPositions(0).StockPriceAtEntry) < fClosest Then
					fClosest = Math.Abs(afSeeds(i) - mtSettings.colPositions(0).StockPriceAtEntry)
					nClosest = i
				End If
			Next
			fTempSeed = afSeeds(nClosest)
			ReDim afSeeds(0)
			afSeeds(0) = fTempSeed
		End If

		Return afSeeds.Length > 0
	End Function
	''' <summary>
	''' Joins the two curves of one target when both failed before reaching the far end. Works in
	''' place on the stored arrays, reversing forward curves so the scan always runs away from the
	''' seed end, and reverses them back afterwards. Only daily and minute charts with exactly two
	''' seeds are handled.
	''' </summary>
	Private Sub CloseCurves(ByVal oDP As COTDPBase, ByVal nDPRec As Integer, ByVal nStartCurve As Integer, ByVal nNumSeeds As Integer, ByVal bForward As Boolean)
		Dim nCurve1() As Single
		Dim nCurve2() As Single
		Dim nTBO1() As Single
		Dim nTBO2() As Single
		Dim fDiff1 As Single
		Dim nWidenBy As Single

		Dim nIndex As Integer = -1
		If oDP.Periodicity <> enuPeriodicity.enuPeriodDaily AndAlso oDP.Periodicity <> enuPeriodicity.enuPeriodMinutes Then
			Exit Sub
		End If
		If nNumSeeds <> 2 Then
			Exit Sub
		End If

		nCurve1 = moCurves(nStartCurve)
		nCurve2 = moCurves(nStartCurve + 1)
		nTBO1 = moTBOs(nStartCurve)
		nTBO2 = moTBOs(nStartCurve + 1)
		If bForward Then
			If Not (nCurve1(0) = -1 AndAlso nCurve2(0) = -1) Then
				Exit Sub
			End If
			Array.Reverse(nCurve1)
			Array.Reverse(nCurve2)
			Array.Reverse(nTBO1)
			Array.Reverse(nTBO2)
		Else
			If Not (nCurve1(nCurve1.Length - 1) = -1 AndAlso nCurve2(nCurve2.Length - 1) = -1) Then
				Exit Sub
			End If
		End If
		' Acts only at the first day where either curve is -1, then stops.
		For i As Integer = 0 To nCurve1.Length - 1
			If nCurve1(i) = -1 OrElse nCurve2(i) = -1 Then
				' Both fail together: estimate where the two lines cross from their last two
				' points, with fDiff1 as slope 2 minus slope 1 and nWidenBy as steps to the
				' crossing; e.g. curve 1 at 48, 49 and curve 2 at 52, 51 give fDiff1 -2, nWidenBy
				' 1 and a shared point of 50.
				If nCurve1(i) = -1 AndAlso nCurve2(i) = -1 AndAlso i > 1 Then
					nIndex = i
					fDiff1 = (nCurve2(nIndex - 1) - nCurve2(nIndex - 2) - nCurve1(nIndex - 1) + nCurve1(nIndex - 2))
					If fDiff1 <> 0 Then
						nWidenBy = (nCurve1(nIndex - 1) - nCurve2(nIndex - 1)) / fDiff1
						nCurve1(nIndex) = nCurve1(nIndex - 1) + (nCurve1(nIndex - 1) - nCurve1(nIndex - 2)) * nWidenBy
						' The time offset moves at most one unit in the scan's time direction, and
						' not at all when the previous offset is at or before the start bar's TBO.
						If nWidenBy > 1 Then
							nWidenBy = 1
						ElseIf nWidenBy < -1 Then
							nWidenBy = -1
						End If
						If nTBO1(nIndex - 1) <= oDP.TBO(nDPRec) Then
							nWidenBy = 0
						End If
						nTBO1(nIndex) = nTBO1(nIndex - 1) - (nWidenBy * TIIf(bForward, -1, 1))
						nTBO2(nIndex) = nTBO1(nIndex)
						nCurve2(nIndex) = nCurve1(nIndex)
					End If
				ElseIf Not i = (nCurve1.Length - 1) AndAlso nCurve1(i) = -1 AndAlso nCurve2(i + 1) = -1 Then
					nCurve1(i) = nCurve2(i)
					nTBO1(i) = nTBO2(i)
				ElseIf Not i = (nCurve1.Length - 1) AndAlso nCurve1(i + 1) = -1 AndAlso nCurve2(i) = -1 Then
					nCurve2(i) = nCurve1(i)
					nTBO2(i) = nTBO1(i)
				End If
				Exit For
			End If
		Next
		If bForward Then
			Array.Reverse(nCurve1)
			Array.Reverse(nCurve2)
			Array.Reverse(nTBO1)
			Array.Reverse(nTBO2)
		End If
	End Sub
	''' <summary>
	''' Rounds the spacing to the next of 2, 5 or 10 times a power of ten, written back through
	''' ByRef, and returns a matching number format. E.g. 0.37 gives 0.5 with "0.0", 25 gives 50
	''' with "0", 0.08 gives 0.1 with "0.0"; values from 1 to 10 keep exponent 0, e.g. 8 gives 10.
	''' </summary>
	Private Shared Function DeterminePriceFormat(ByVal fMax As Single, ByRef fPriceDiff As Single) As String
		Dim nFix As Integer
		Dim sFormat As String

		If (fPriceDiff <= 0) Then Return "0"

		If fPriceDiff < 1 Or fPriceDiff > 10 Then
			nFix = CInt(Fix(Log10(fPriceDiff)))
			' Fix truncates toward zero, so below 1 the exponent is lowered once more, e.g.
			' log10(0.37) ≈ -0.43 truncates to 0 and becomes -1.
			If nFix <= 0 Then nFix -= 1

			fPriceDiff = CSng(fPriceDiff / (10 ^ nFix))
		End If

		' Decimals follow the exponent; rounding up to 10 moves the magnitude up one, so one fewer
		' decimal is used.
		sFormat = TIIf((nFix < 0), "0." & New String("0"c, Math.Abs(nFix)), "0")
		If fPriceDiff < 2 Then
			fPriceDiff = CSng(2 * (10 ^ nFix))
		ElseIf (fPriceDiff >= 2 And fPriceDiff < 5) Then
			fPriceDiff = CSng(5 * (10 ^ nFix))
		Else
			fPriceDiff = CSng(10 * (10 ^ nFix))
			sFormat = TIIf(((nFix + 1) < 0), "0." & New String("0"c, Math.Abs(nFix + 1)), "0")
		End If

		' A maximum whose integer part formats to more than 5 characters gets thousands
		' separators.
		If Len(Format(Fix(fMax), "0")) > 5 Then
			sFormat = "#,###,###,###,##" & sFormat
		End If

		Return sFormat
	End Function
End Class
