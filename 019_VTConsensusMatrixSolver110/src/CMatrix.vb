' Holds a binned scoring matrix (one coefficient per input per bin), each input's bin boundaries,
' a 101-point output grid and per-bin target statistics. It moves them between memory and Jet
' database tables named by a unique ID plus a long or short suffix. PerformTraining draws every
' random coefficient from mafOutputGrid and, in data-mining mode, copies matVariableStats, both of
' which CreateGrid fills, so CreateGrid (after GetDataSet and optionally ResizeDataSet) must run
' first; SaveMatrix then writes what is in memory, and LoadMatrix with LoadMatrixStatistics
' restores it for GetCoefficient, RescaleScore and the reports. SetBinArray is the only place
' mnMaxBins and mnGridPoints are set, so it must run before any sizing that uses them. Most public
' members end in a Catch whose filter, when it accepts the exception, passes it to LogError, after
' which the member returns its type's default value.
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports ZenveLor
Imports VelnoMex

<Serializable()> _
Public Class CMatrix
	Implements ISerializable

	Public Sub New()
	End Sub

	''' <summary>
	''' Rebuilds an instance from the values GetObjectData wrote, under the same keys and types.
	''' Only the fields listed here travel; manBins, mnMaxBins, mnGridPoints, mafOutputGrid,
	''' matVariableStats, msPath and the genetic settings start at their defaults. SetBinArray and a
	''' load of the grid tables are therefore needed before bins can be searched.
	''' </summary>
	Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)

		mafMatrix = CType(oData.GetValue("mafMatrix", GetType(Single(,))), Single(,))
		mnNumInputs = CShort(oData.GetValue("mnNumInputs", GetType(Short)))
		mnNumBins = CShort(oData.GetValue("mnNumBins", GetType(Short)))
		mnMaxSamples = CInt(oData.GetValue("mnMaxSamples", GetType(Integer)))
		mabPerf = CType(oData.GetValue("mabPerf", GetType(Boolean())), Boolean())
		mafGrid = CType(oData.GetValue("mafGrid", GetType(Single(,))), Single(,))
		mafCertainty = CType(oData.GetValue("mafCertainty", GetType(Single())), Single())
		mnLastEpoch = CInt(oData.GetValue("mnLastEpoch", GetType(Integer)))
		mbGlobal = CBool(oData.GetValue("mbGlobal", GetType(Boolean)))
		mdLastDate = CDate(oData.GetValue("mdLastDate", GetType(Date)))
		mnBarsPriorTo = CInt(oData.GetValue("mnBarsPriorTo", GetType(Integer)))
		mbBackTest = CBool(oData.GetValue("mbBackTest", GetType(Boolean)))
		mbAutomatic = CBool(oData.GetValue("mbAutomatic", GetType(Boolean)))
		' mnTrainFor is written as an Integer and cast back to enuTrainFor here.
		mnTrainFor = CType(oData.GetValue("mnTrainFor", GetType(Integer)), enuTrainFor)
		mnNumEpochs = CInt(oData.GetValue("mnNumEpochs", GetType(Integer)))
		mnConvergenceStop = CInt(oData.GetValue("mnConvergenceStop", GetType(Integer)))
		mbDataMining = CBool(oData.GetValue("mbDataMining", GetType(Boolean)))

	End Sub

	''' <summary>
	''' Writes each persisted field under its own name. Keys and types must match the
	''' deserialization constructor one for one, so a field added on one side must be added on the
	''' other. The attribute demands serialization-formatter permission from callers.
	''' </summary>
	<SecurityPermissionAttribute(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
	Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

		oData.AddValue("mafMatrix", mafMatrix, GetType(Single(,)))
		oData.AddValue("mnNumInputs", mnNumInputs, GetType(Short))
		oData.AddValue("mnNumBins", mnNumBins, GetType(Short))
		oData.AddValue("mnMaxSamples", mnMaxSamples, GetType(Integer))
		oData.AddValue("mabPerf", mabPerf, GetType(Boolean()))
		oData.AddValue("mafGrid", mafGrid, GetType(Single(,)))
		oData.AddValue("mafCertainty", mafCertainty, GetType(Single()))
		oData.AddValue("mnLastEpoch", mnLastEpoch, GetType(Integer))
		oData.AddValue("mbGlobal", mbGlobal, GetType(Boolean))
		oData.AddValue("mdLastDate", mdLastDate, GetType(Date))
		oData.AddValue("mnBarsPriorTo", mnBarsPriorTo, GetType(Integer))
		oData.AddValue("mbBackTest", mbBackTest, GetType(Boolean))
		oData.AddValue("mbAutomatic", mbAutomatic, GetType(Boolean))
		oData.AddValue("mnTrainFor", mnTrainFor, GetType(Integer))
		oData.AddValue("mnNumEpochs", mnNumEpochs, GetType(Integer))
		oData.AddValue("mnConvergenceStop", mnConvergenceStop, GetType(Integer))
		oData.AddValue("mbDataMining", mbDataMining, GetType(Boolean))

	End Sub

	''' <summary>
	''' Table names are the unique ID followed by one of these suffixes, so each block has a long
	''' and a short copy of every table; an ID of ABC gives ABC_Matrix-L and ABC_Matrix-S. The
	''' per-input statistics tables follow the same scheme without a constant: ID &amp; "_Stats"
	''' &amp; n &amp; "-L" or "-S", with n starting at 1.
	''' </summary>
	Public Const LONG_DATA_TABLE As String = "_Data-L"
	Public Const SHORT_DATA_TABLE As String = "_Data-S"
	Public Const LONG_MATRIX_TABLE As String = "_Matrix-L"
	Public Const SHORT_MATRIX_TABLE As String = "_Matrix-S"
	Public Const LONG_GRID_TABLE As String = "_Grid-L"
	Public Const SHORT_GRID_TABLE As String = "_Grid-S"
	Public Const LONG_OUTPUT_GRID_TABLE As String = "_OutputGrid-L"
	Public Const SHORT_OUTPUT_GRID_TABLE As String = "_OutputGrid-S"
	''' <summary>
	''' The certainty tables hold one row per training epoch. Their mere existence is what
	''' CheckMatrixExistance takes as a trained matrix.
	''' </summary>
	Public Const LONG_INFO_TABLE As String = "_Certainty-L"
	Public Const SHORT_INFO_TABLE As String = "_Certainty-S"

	Public Enum enuTargetType As Integer
		enuProfit = 0
		enuAPR = 1
		enuDirection = 2
		enuSignalToNoise = 3
		enuExcursion = 4
		enuWildersRisk = 5
		enuOmniLanguageFormula = 6
	End Enum

	''' <summary>
	''' GetNetArrays reads this to skip the long or short side when only the other one is trained.
	''' </summary>
	Public Enum enuTrainFor As Integer
		enuBoth = 0
		enuLong = 1
		enuShort = 2
	End Enum

	''' <summary>
	''' mafOutputGrid always gets GRID_POINTS + 1 entries (indices 0 to 100), so RescaleScore yields
	''' scores from 0 to 100. The constant is also formatted as "100.00" to report a finished
	''' progress step.
	''' </summary>
	Public Const GRID_POINTS As Integer = 100

	''' <summary>
	''' PerformTraining raises this once per epoch with the epoch number and the certainty array
	''' filled so far; index 0 of that array is unused.
	''' </summary>
	Public Event Run(ByVal lCurrentRecord As Integer, ByVal afError() As Single)
	''' <summary>
	''' Progress notices. The first text names the step and the second is a percentage built with
	''' TL("%1%", ...); either may be empty.
	''' </summary>
	Public Event Message(ByVal sMessage1 As String, ByVal sMessage2 As String)

	''' <summary>
	''' Number of inputs. It sets the first dimension of the matrix, grid, mabPerf and
	''' matVariableStats, and how many InputN/ConditionN columns are read from the data table.
	''' </summary>
	Private mnNumInputs As Short
	''' <summary>
	''' Bin count for ordinary inputs; SetBinArray gives type 1 and type 2 inputs fixed counts
	''' instead.
	''' </summary>
	Private mnNumBins As Short
	''' <summary>
	''' Population is the number of children bred per epoch. Survivors are extra top-ranked
	''' individuals kept unchanged, so the population array holds Population + Survivors
	''' individuals.
	''' </summary>
	Private mnPopulation As Integer
	Private mnSurvivors As Short
	''' <summary>
	''' Percentage from 0 to 100: the chance that a non-survivor gets one mutated cell in Evolve.
	''' </summary>
	Private mnMutationRate As Short
	Private mnNumEpochs As Integer
	''' <summary>
	''' Early-stop window. Training ends when the best certainty equals the value recorded this many
	''' epochs earlier.
	''' </summary>
	Private mnConvergenceStop As Integer
	Private mnMaxSamples As Integer
	Private mnWarmUp As Integer

	''' <summary>
	''' Coefficients indexed (input, bin), both zero based. The width is mnMaxBins; cells past
	''' manBins(input) are never looked up by FindBin.
	''' </summary>
	Private mafMatrix As Single(,)
	''' <summary>
	''' Upper bounds of each input's bins, indexed (input, point). Bin k covers (grid(k-1),
	''' grid(k)]; the first bin is open below and the last is open above.
	''' </summary>
	Private mafGrid As Single(,)

	Private manBins() As Short
	''' <summary>
	''' SetBinArray only raises mnMaxBins and mnGridPoints and never lowers them. They hold the
	''' largest sizes seen since the instance was created.
	''' </summary>
	Private mnMaxBins As Short
	Private mnGridPoints As Short

	''' <summary>
	''' 101 ascending values spread evenly from the lowest to the highest bin average (CreateGrid).
	''' RescaleScore maps a coefficient to its interval index, and PerformTraining and Evolve draw
	''' random coefficients from these intervals.
	''' </summary>
	Private mafOutputGrid() As Single
	''' <summary>
	''' True for inputs binned by value (ordinary inputs). False for inputs of type 1 or 2, whose
	''' bins are fixed at the values 0, 1 and 2.
	''' </summary>
	Private mabPerf() As Boolean

	''' <summary>
	''' Best certainty per epoch, indexed by epoch number with index 0 unused. mnLastEpoch is the
	''' highest epoch stored.
	''' </summary>
	Private mafCertainty() As Single
	Private mnLastEpoch As Integer

	''' <summary>
	''' Database file used as the Data Source by every instance method. The Shared methods take
	''' their path as a parameter instead.
	''' </summary>
	Private msPath As String
	''' <summary>
	''' Stop flag, set through Quit and polled between steps of CreateGrid, CalculateStatistics and
	''' PerformTraining.
	''' </summary>
	Private mbQuit As Boolean

	Private mnTrainFor As enuTrainFor
	Private mbAutomatic As Boolean
	''' <summary>
	''' When set, PerformTraining copies the bin averages into the matrix instead of searching, and
	''' ResultDescription words its text as data mining.
	''' </summary>
	Private mbDataMining As Boolean
	Private mbBackTest As Boolean
	Private mnBarsPriorTo As Integer
	Private mdLastDate As DateTime
	''' <summary>
	''' Global mode stores one matrix for all symbols: tables have no SYMBOL column, ID is the sole
	''' key, and AddWhereStatement adds no symbol filter. Local mode keys every row by ID and
	''' SYMBOL.
	''' </summary>
	Private mbGlobal As Boolean
	Private mbManual As Boolean

	''' <summary>
	''' Per-input bin statistics: counts, averages, bounds and spread. CreateGrid and
	''' CalculateStatistics fill them, or LoadMatrixStatistics does; GetScores, PerformTraining and
	''' SaveMatrixData read them.
	''' </summary>
	Public matVariableStats() As VelnoMex.modMiningUtils.tVariableStatistics

	''' <summary>
	''' Drops only the matrix and the grid. mafOutputGrid, mabPerf and the statistics stay, so
	''' CheckGridExistance can still report True afterwards.
	''' </summary>
	Public Sub ResetMatrix()
		Dim sResult As String = ""

		Try
			mafGrid = Nothing
			mafMatrix = Nothing
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Reads whole tables, with no symbol filter, for the LoadMatrix overload that takes
	''' DataTables. The matrix, grid and output grid tables must each have rows; otherwise the
	''' function returns False at that point and leaves later tables unread. Statistics tables are
	''' read from _Stats1 upward until the first missing number, growing adtStats by one slot each.
	''' adtStats therefore stays as passed in when _Stats1 is absent.
	''' </summary>
	Public Function LoadDataTables(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, _
				ByVal sUniqueID As String, ByRef dtDataMatrix As DataTable, ByRef dtDataGrid As DataTable, _
				ByRef dtDataOutputGrid As DataTable, ByRef dtInfo As DataTable, ByRef adtStats() As DataTable) As Boolean
		'Purpose: Get all tables (2008-03-31).

		Dim sResult As String = ""
		Dim sTable As String
		Dim nBin As Integer

		Try
			sTable = sUniqueID & IIf(bLong, LONG_MATRIX_TABLE, SHORT_MATRIX_TABLE)
			If Not GetDataTable(oConn, sTable, "ID", dtDataMatrix) Then
				Return False
			End If
			sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
			If Not GetDataTable(oConn, sTable, "ID", dtDataGrid) Then
				Return False
			End If
			sTable = sUniqueID & IIf(bLong, LONG_OUTPUT_GRID_TABLE, SHORT_OUTPUT_GRID_TABLE)
			If Not GetDataTable(oConn, sTable, "ID", dtDataOutputGrid) Then
				Return False
			End If
			sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
			' The result is not checked, so an empty certainty table leaves dtInfo as Nothing
			' without failing the load.
			GetDataTable(oConn, sTable, "Epoch", dtInfo)
			Do
				sTable = sUniqueID & "_Stats" & (nBin + 1) & IIf(bLong, "-L", "-S")
				If Not oConn.TableExists(sTable) Then
					Exit Do
				End If
				ReDim Preserve adtStats(nBin)
				GetDataTable(oConn, sTable, "Bin", adtStats(nBin))
				nBin += 1
			Loop

			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Fills the matrix, grid, mabPerf and output grid from DataTables already ordered by ID, as
	''' LoadDataTables supplies them. In local mode rows of other symbols are skipped. The n-th
	''' matching row is stored as input n (or output point n), so the tables must list inputs in
	''' order. Returns True only when each of the three tables supplied at least one matching row.
	''' </summary>
	Public Function LoadMatrix(ByVal dtDataWih As DataTable, ByVal dtDataGrid As DataTable, ByVal dtDataOutputGrid As DataTable, _
			ByVal sSymbol As String, ByVal anInputTypes() As Integer) As Boolean
		'Purpose: Set matrix (2008-03-31).

		Dim sResult As String = ""
		Dim bResult As Boolean
		Dim bFound As Boolean
		Dim lRow As Integer
		Dim lBin As Integer
		Dim lCount As Integer

		Try
			ReDim mafOutputGrid(GRID_POINTS)
			ReDim mabPerf(mnNumInputs - 1)
			' SetBinArray must run before the matrix and grid are sized, because it is what sets
			' mnMaxBins and mnGridPoints.
			SetBinArray(anInputTypes)
			ReDim mafMatrix(mnNumInputs - 1, mnMaxBins - 1)
			ReDim mafGrid(mnNumInputs - 1, mnGridPoints - 1)
			For lRow = 0 To dtDataWih.Rows.Count - 1
				bFound = True
				If Not mbGlobal Then
					' The stored symbol is passed through modDBUtils.SQLFixup before it is
					' compared with sSymbol.
					bFound = (sSymbol = modDBUtils.SQLFixup(CType(dtDataWih.Rows(lRow)("Symbol"), String)))
				End If
				If bFound Then
					For lBin = 0 To mnMaxBins - 1
						' Matrix columns are named H0, H1, ..., one per bin.
						mafMatrix(lCount, lBin) = CType(dtDataWih.Rows(lRow)("H" & lBin), Single)
					Next
					lCount += 1
				End If
			Next
			' bResult records whether any matrix row matched. lCount is reset so each later table
			' starts again at input 0.
			bResult = (lCount > 0)
			lCount = 0
			For lRow = 0 To dtDataGrid.Rows.Count - 1
				bFound = True
				If Not mbGlobal Then
					bFound = (sSymbol = modDBUtils.SQLFixup(CType(dtDataGrid.Rows(lRow)("Symbol"), String)))
				End If
				If bFound Then
					' Perf is a BIT column; any non-zero value counts as True.
					mabPerf(lCount) = (CInt(dtDataGrid.Rows(lRow)("Perf")) <> 0)
					For lBin = 0 To mnGridPoints - 1
						mafGrid(lCount, lBin) = CType(dtDataGrid.Rows(lRow)("Bound" & lBin), Single)
					Next
					lCount += 1
				End If
			Next
			bResult = bResult And (lCount > 0)
			lCount = 0
			For lRow = 0 To dtDataOutputGrid.Rows.Count - 1
				bFound = True
				If Not mbGlobal Then
					bFound = (sSymbol = modDBUtils.SQLFixup(CType(dtDataOutputGrid.Rows(lRow)("Symbol"), String)))
				End If
				If bFound Then
					mafOutputGrid(lCount) = CType(dtDataOutputGrid.Rows(lRow)("Value"), Single)
					lCount += 1
				End If
			Next
			bResult = bResult And (lCount > 0)
			LoadMatrix = bResult
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Loads the matrix and the certainty history for one side and symbol straight from the
	''' database at msPath. It clears the matrix and grid and returns False in four cases: the
	''' side's certainty table is missing; in local mode the symbol is not in the trained list; the
	''' matrix query yields no rows; or an error occurs inside the inner Try. The grid and output
	''' grid are only allocated here, as zeros; LoadMatrixStatistics fills them. mnMaxBins and
	''' mnGridPoints must already be set by SetBinArray.
	''' </summary>
	Public Function LoadMatrix(ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String) As Boolean
		'Purpose: Get matrix from the DB (2004-02-14).

		Dim sResult As String = ""
		Dim bLongNet, bShortNet As Boolean
		Dim bBail As Boolean

		Try
			Dim dtMat As DataTable
			Dim sSQL As String
			Dim sTable As String
			Dim nRow As Integer
			Dim nCol As Integer

			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()

			CheckMatrixExistance(oConn, sUniqueID, bLongNet, bShortNet)
			' Only the requested side counts: bLong picks the long or short flag returned by
			' CheckMatrixExistance.
			If Not CType(IIf(bLong, bLongNet, bShortNet), Boolean) Then
				bBail = True
			End If

			If Not mbGlobal Then
				' The trained list comes from the first statistics table, so a symbol without
				' statistics is refused even if it has matrix rows.
				If Not IsTrainedSymbol(oConn, sUniqueID, sSymbol) Then bBail = True
			End If

			If bBail Then
				ResetMatrix()
				oConn.Close()
				oConn.Dispose()
				Return False
			End If

			Try
				sTable = sUniqueID & IIf(bLong, LONG_MATRIX_TABLE, SHORT_MATRIX_TABLE)
				sSQL = "SELECT * FROM [" & sTable & "]"
				' In local mode this adds the symbol filter. ORDER BY ID keeps row n as input n.
				sSQL &= AddWhereStatement(sSymbol)
				sSQL &= " ORDER BY ID ASC"
				dtMat = oConn.GetDataTable(sSQL, sTable)
				If dtMat Is Nothing OrElse dtMat.Rows.Count = 0 Then
					ResetMatrix()
					If dtMat IsNot Nothing Then dtMat.Dispose()
					dtMat = Nothing
					oConn.Close()
					oConn.Dispose()
					Return False
				End If

				' Initialize the matrices.
				ReDim mafMatrix(mnNumInputs - 1, mnMaxBins - 1)
				ReDim mafGrid(mnNumInputs - 1, mnGridPoints - 1)
				ReDim mabPerf(mnNumInputs - 1)
				ReDim mafOutputGrid(GRID_POINTS)

				' Set the values in the matrices.
				For nRow = 0 To dtMat.Rows.Count - 1
					For nCol = 0 To mnMaxBins - 1
						mafMatrix(nRow, nCol) = CType(dtMat.Rows(nRow)("H" & nCol), Single)
					Next nCol
				Next nRow

				dtMat.Dispose()
				dtMat = Nothing

				' Get the information (will be thrown away anyway).
				sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
				sSQL = "SELECT * FROM [" & sTable & "]"
				sSQL &= AddWhereStatement(sSymbol)
				' Sorting by Epoch descending puts the highest epoch first, and that epoch sizes
				' mafCertainty. Epochs 1 to 50 give mafCertainty(0 To 50), with index 0 left at
				' zero. With no rows mnLastEpoch stays -1 and the array is empty.
				sSQL &= " ORDER BY Epoch DESC"
				mnLastEpoch = -1
				dtMat = oConn.GetDataTable(sSQL, sTable)
				If dtMat Is Nothing Then
					oConn.Close()
					oConn.Dispose()
					Return False
				End If
				If dtMat.Rows.Count > 0 Then
					mnLastEpoch = CInt(dtMat.Rows(0)("Epoch"))
				End If
				ReDim mafCertainty(mnLastEpoch)
				For nRow = 0 To dtMat.Rows.Count - 1
					' Each certainty is stored at its own epoch number, so row order does not
					' matter here.
					mafCertainty(CInt(dtMat.Rows(nRow)("Epoch"))) = CType(dtMat.Rows(nRow)("Certainty"), Single)
				Next nRow

				dtMat.Dispose()
				dtMat = Nothing
			Catch
				ResetMatrix()
				oConn.Close()
				oConn.Dispose()
				Return False
			End Try
			oConn.Close()
			oConn.Dispose()

			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Restores the grid, mabPerf, output grid and matVariableStats for one side and symbol. Each
	''' step runs only if the earlier ones succeeded, so a missing grid table means no output grid
	''' and no statistics. Statistics tables are read for inputs 1 to mnNumInputs. Reading stops
	''' quietly at the first missing table, which does not count as failure, while an existing but
	''' empty table does. On failure the matrix and grid are cleared.
	''' </summary>
	Public Function LoadMatrixStatistics(ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String) As Boolean
		'Purpose: Get statistics from the DB (2005-07-14).

		Dim sResult As String = ""
		Dim dtStat As DataTable = Nothing
		Dim bResult As Boolean
		Dim sSQL As String

		Try
			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()

			Try
				Dim sTable As String
				Dim nRow As Integer
				Dim nCol As Integer
				Dim nBin As Integer

				sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
				bResult = oConn.TableExists(sTable)
				If bResult Then
					sSQL = "SELECT * FROM [" & sTable & "]"
					sSQL &= AddWhereStatement(sSymbol)
					sSQL &= " ORDER BY ID ASC"
					dtStat = oConn.GetDataTable(sSQL, sTable)
					If dtStat Is Nothing Then bResult = False
					If bResult Then
						' Rows are taken in ID order as input 0, 1, ...; mnGridPoints must already
						' be set.
						ReDim mabPerf(mnNumInputs - 1)
						ReDim mafGrid(mnNumInputs - 1, mnGridPoints - 1)
						For nRow = 0 To dtStat.Rows.Count - 1
							mabPerf(nRow) = (CInt(dtStat.Rows(nRow)("Perf")) <> 0)
							For nCol = 0 To mnGridPoints - 1
								mafGrid(nRow, nCol) = CType(dtStat.Rows(nRow)("Bound" & nCol), Single)
							Next nCol
						Next nRow
						dtStat.Dispose()
						dtStat = Nothing
					End If
				End If

				sTable = sUniqueID & IIf(bLong, LONG_OUTPUT_GRID_TABLE, SHORT_OUTPUT_GRID_TABLE)
				' AndAlso ensures the output grid is read only when the grid step succeeded.
				bResult = bResult AndAlso oConn.TableExists(sTable)
				If bResult Then
					sSQL = "SELECT * FROM [" & sTable & "]"
					sSQL &= AddWhereStatement(sSymbol)
					sSQL &= " ORDER BY ID ASC"
					dtStat = oConn.GetDataTable(sSQL, sTable)
					If dtStat Is Nothing Then bResult = False
					If bResult Then
						ReDim mafOutputGrid(GRID_POINTS)
						For nRow = 0 To dtStat.Rows.Count - 1
							mafOutputGrid(nRow) = CType(dtStat.Rows(nRow)("Value"), Single)
						Next nRow
						dtStat.Dispose()
						dtStat = Nothing
					End If
				End If

				' matVariableStats is replaced outright, so earlier statistics are lost even if
				' this step then fails.
				ReDim matVariableStats(mnNumInputs - 1)
				For nRow = 0 To mnNumInputs - 1
					If Not bResult Then Exit For

					sTable = sUniqueID & "_Stats" & (nRow + 1) & IIf(bLong, "-L", "-S")
					If Not oConn.TableExists(sTable) Then Exit For
					sSQL = "SELECT * FROM [" & sTable & "]"
					sSQL &= AddWhereStatement(sSymbol)
					sSQL &= " ORDER BY BIN ASC"
					dtStat = oConn.GetDataTable(sSQL, sTable)
					If dtStat Is Nothing OrElse dtStat.Rows.Count = 0 Then
						bResult = False
						Exit For
					End If
					nBin = dtStat.Rows.Count
					With matVariableStats(nRow)
						' Every array gets one slot per stored row, so the bin count comes from
						' the table rather than from manBins.
						ReDim .afAvg(nBin - 1)
						ReDim .afBinHigh(nBin - 1)
						ReDim .afBinLow(nBin - 1)
						ReDim .afMax(nBin - 1)
						ReDim .afMin(nBin - 1)
						ReDim .afMedian(nBin - 1)
						ReDim .afQuartileDown(nBin - 1)
						ReDim .afQuartileUp(nBin - 1)
						ReDim .afStDev(nBin - 1)
						ReDim .anSamples(nBin - 1)
						For nCol = 0 To nBin - 1
							.anSamples(nCol) = CInt(dtStat.Rows(nCol)("Samples"))
							' Bins with no samples keep zeros in every field except anSamples.
							If .anSamples(nCol) > 0 Then
								.afAvg(nCol) = CType(dtStat.Rows(nCol)("AvgTarget"), Single)
								' Bin bounds mirror FindBin. With grid row [a, b, c] and four bins
								' they are (-inf, a], (a, b], (b, c] and (c, +inf).
								If nCol = (nBin - 1) Then
									.afBinHigh(nCol) = Single.PositiveInfinity
								Else
									.afBinHigh(nCol) = mafGrid(nRow, nCol)
								End If
								If nCol = 0 Then
									.afBinLow(nCol) = Single.NegativeInfinity
								Else
									.afBinLow(nCol) = mafGrid(nRow, nCol - 1)
								End If
								.afMax(nCol) = CType(dtStat.Rows(nCol)("Max"), Single)
								.afMin(nCol) = CType(dtStat.Rows(nCol)("Min"), Single)
								' Median is read only when the column exists. Tables without it
								' still load, with the median left at zero.
								If dtStat.Columns.Contains("Median") Then .afMedian(nCol) = CType(dtStat.Rows(nCol)("Median"), Single)
								.afQuartileDown(nCol) = CType(dtStat.Rows(nCol)("LowerQuartile"), Single)
								.afQuartileUp(nCol) = CType(dtStat.Rows(nCol)("UpperQuartile"), Single)
								.afStDev(nCol) = CType(dtStat.Rows(nCol)("StDeviation"), Single)
							End If
						Next nCol
					End With
				Next nRow
				If Not bResult Then ResetMatrix()
				If dtStat IsNot Nothing Then
					dtStat.Dispose()
					dtStat = Nothing
				End If
			Catch
				bResult = False
				ResetMatrix()
			End Try
			oConn.Close()
			oConn.Dispose()

			Return bResult
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Scans input n (one based) through RescaleScore, so the results are scores from 0 to 100.
	''' fMin starts at 100, the top of that range, and can only fall. Returns False, leaving both
	''' values untouched, when the grid or matrix is not loaded.
	''' </summary>
	Public Function GetMatrixRange(ByVal n As Integer, ByRef fMin As Single, ByRef fMax As Single) As Boolean
		'Purpose: Find the min and max values in the matrix (2004-01-05).
		'Parameter n: One based index.

		Dim sResult As String = ""
		Dim nCol As Integer

		Try
			If mafGrid Is Nothing Then Return False
			If mafMatrix Is Nothing Then Return False
			fMin = 100
			For nCol = 0 To manBins(n - 1) - 1
				fMin = Math.Min(fMin, RescaleScore(mafMatrix(n - 1, nCol)))
				fMax = Math.Max(fMax, RescaleScore(mafMatrix(n - 1, nCol)))
			Next nCol

			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Walks input nInput's bins in order and stops at the first whose range holds fValue. It
	''' returns that bin's one-based number and leaves the bin's bounds in fLow and fHigh. FindBin
	''' doubles as the loop counter, and the final + 1 turns the zero-based index into a bin number.
	''' With grid [0, 1, 2] and three bins, 0 falls in (-inf, 0] and returns 1, 1 falls in (0, 1]
	''' and returns 2, and 2 falls in (1, +inf) and returns 3.
	''' </summary>
	Private Function FindBin(ByVal nInput As Integer, ByVal fValue As Single, ByRef fLow As Single, ByRef fHigh As Single) As Integer
		'Purpose: Find the bin that qualifies the condition (2004-01-05).
		'Parameter nInput: Zero based index.

		For FindBin = 0 To manBins(nInput) - 1
			If FindBin = 0 Then
				fLow = Single.NegativeInfinity
			Else
				fLow = mafGrid(nInput, FindBin - 1)
			End If
			If FindBin = manBins(nInput) - 1 Then
				fHigh = Single.PositiveInfinity
			Else
				fHigh = mafGrid(nInput, FindBin)
			End If
			' Degenerate bin: repeated grid values give equal or inverted bounds, so only the
			' lower bound is tested and the bin takes anything above it.
			If fLow >= fHigh Then
				If fValue > fLow Then
					Exit For
				End If
			Else
				If fValue > fLow And fValue <= fHigh Then
					Exit For
				End If
			End If
		Next FindBin

		Return FindBin + 1
	End Function

	''' <summary>
	''' Returns the coefficient of the bin holding fValue and passes back that bin's bounds and
	''' one-based number. A value in the second bin returns mafMatrix(nInput, 1) with nBin = 2.
	''' Returns 0 and leaves the ByRef values untouched when the matrix or grid is missing.
	''' </summary>
	Public Function GetCoefficient(ByVal nInput As Integer, ByVal fValue As Single, ByRef fLow As Single, ByRef fHigh As Single, ByRef nBin As Integer) As Single
		'Purpose: Find the right coefficient given an input value (2004-01-05).
		'Parameter nInput: Zero based index.

		Dim sResult As String = ""

		Try
			If mafMatrix Is Nothing Then Return 0
			If mafGrid Is Nothing Then Return 0

			nBin = FindBin(nInput, fValue, fLow, fHigh)
			Return mafMatrix(nInput, nBin - 1)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Builds two one-based arrays for input nInput, with entry k for bin k and index 0 unused. One
	''' holds the trained coefficients, the other the bin average targets, both converted to 0 to
	''' 100 scores by RescaleScore. Without a matrix the predicted array stays all zeros; without a
	''' grid the function returns False. matVariableStats must already hold this input's averages.
	''' </summary>
	Public Function GetScores(ByVal nInput As Integer, ByRef afPredictedScore() As Single, ByRef afActualScore() As Single) As Boolean
		'Purpose: Get the calculated and the averaged target (2004-01-05).

		Dim sResult As String = ""
		Dim nBin As Integer
		Dim nBins As Integer

		Try
			If mafGrid Is Nothing Then Return False
			nBins = manBins(nInput)
			ReDim afPredictedScore(nBins)
			ReDim afActualScore(nBins)
			For nBin = 0 To nBins - 1
				If Not mafMatrix Is Nothing Then
					afPredictedScore(nBin + 1) = RescaleScore(mafMatrix(nInput, nBin))
				End If
				afActualScore(nBin + 1) = RescaleScore(matVariableStats(nInput).afAvg(nBin))
			Next nBin

			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Same one-based layout as GetScores, but with raw values: afAvgTarget copies the averages
	''' passed in and afPredictedTarget the coefficients. fMinScale and fMaxScale span both series
	''' together; averages [2, 5] and coefficients [3, 4] give 2 and 5.
	''' </summary>
	Public Function GetMatrixPrediction(ByVal nInput As Integer, ByVal afAvgTargetIn() As Single, _
				ByRef afAvgTarget() As Single, ByRef afPredictedTarget() As Single, _
				ByRef fMinScale As Single, ByRef fMaxScale As Single) As Boolean
		'Purpose: Get the calculated and average coefficients. Also calculate scaling (2004-01-09).

		Dim sResult As String = ""
		Dim nVar As Integer
		Dim nCount As Integer

		Try
			fMinScale = Single.PositiveInfinity
			fMaxScale = Single.NegativeInfinity
			nVar = manBins(nInput)
			ReDim afPredictedTarget(nVar)
			ReDim afAvgTarget(nVar)
			For nCount = 0 To nVar - 1
				If Not mafMatrix Is Nothing Then
					afPredictedTarget(nCount + 1) = mafMatrix(nInput, nCount)
					fMinScale = Math.Min(fMinScale, mafMatrix(nInput, nCount))
					fMaxScale = Math.Max(fMaxScale, mafMatrix(nInput, nCount))
				End If
				afAvgTarget(nCount + 1) = afAvgTargetIn(nCount)
				fMinScale = Math.Min(fMinScale, afAvgTargetIn(nCount))
				fMaxScale = Math.Max(fMaxScale, afAvgTargetIn(nCount))
			Next nCount
			' Without a matrix the predicted series is filled with the shared minimum rather than
			' left at zero.
			If mafMatrix Is Nothing Then
				For nCount = 0 To nVar - 1
					afPredictedTarget(nCount + 1) = fMinScale
				Next nCount
			End If

			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Fills the standard deviation and quartiles of every bin that has samples.
	''' GetSortedTargetPerBin reads the bin's targets back from the data table in ascending order.
	''' The average is not recomputed: deviations are measured from afAvg as CreateGrid set it,
	''' using the n - 1 divisor. Bins with fewer than two returned targets keep their previous
	''' deviation and quartiles. Once Quit is called, the method returns and later bins stay
	''' untouched.
	''' </summary>
	Private Sub CalculateStatistics(ByVal sUniqueID As String, ByVal sSymbol As String, ByVal bLong As Boolean)
		'Purpose: Calculate the deviation for each bin (avg and st.dev).

		Dim sMsg As String
		Dim afTarget() As Single
		Dim fAvg As Single
		Dim fStd As Single
		Dim lRow As Integer
		Dim lCol As Integer
		Dim lIndex As Integer
		Dim lVariables As Integer
		Dim lSamples As Integer

		sMsg = TL("Calculating Statistics for " & IIf(bLong, "Long", "Short") & " Matrix.")
		RaiseEvent Message(sMsg, TL("%1%", Format(0, "#.00")))
		For lRow = 0 To mnNumInputs - 1
			lVariables = manBins(lRow)
			With matVariableStats(lRow)
				For lCol = 0 To lVariables - 1
					If .anSamples(lCol) > 0 Then
						fStd = 0
						lSamples = 0
						fAvg = .afAvg(lCol)
						lSamples = GetSortedTargetPerBin(sUniqueID, afTarget, bLong, sSymbol, lRow + 1, .afBinLow(lCol), .afBinHigh(lCol))
						For lIndex = 0 To lSamples - 1
							fStd += CType(Math.Pow(afTarget(lIndex) - fAvg, 2), Single)
						Next lIndex
						If lSamples > 1 Then
							.afStDev(lCol) = CType(Math.Sqrt(fStd / (lSamples - 1)), Single)
							' Quartiles are picked by position in the sorted targets. CInt rounds
							' halves to even, so 10 targets give the upper quartile at index
							' CInt(7.5) = 8 and the lower at CInt(2.5) = 2. Math.Min keeps the
							' upper index inside the array.
							.afQuartileUp(lCol) = afTarget(CInt(Math.Min(lSamples - 1, lSamples / 4 * 3)))
							.afQuartileDown(lCol) = afTarget(CInt(lSamples / 4))
						End If
					End If
					' Overall progress is the completed inputs plus the share of the current one.
					' For input 2 of 4 (lRow 1) with bin 5 of 10 done: (1/4 + 5/40) * 100 = 37.5.
					RaiseEvent Message(sMsg, TL("%1%", Format(((lRow / mnNumInputs + (lCol + 1) / (mnNumInputs * lVariables)) * 100), "#.00")))
					If mbQuit Then Exit Sub
					modMain.goProcess.DoEvents(True)
				Next lCol
			End With
		Next lRow
	End Sub

	''' <summary>
	''' Shows the samples that fall into the same bin as afValues on every input at once. For each
	''' input it finds the bin through GetCoefficient, which reads the grid, so the grid must be
	''' loaded. It adds the bin's finite bounds and the required condition flag to a WHERE clause,
	''' then passes the query result to the sample report. A message box appears instead when the
	''' side's data table is missing.
	''' </summary>
	Public Sub DisplaySampleReport(ByVal sUniqueID As String, ByVal afValues() As Single, ByVal abValues() As Boolean, ByVal bLong As Boolean)
		'Purpose: Display the report (2003-09-02).

		Dim sResult As String = ""
		Dim dssData As DataSet
		Dim fLowerBound As Single
		Dim fHigherBound As Single
		Dim fCoefficient As Single
		Dim nBin As Integer
		Dim nInput As Integer
		Dim sSQL As String

		Try
			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			Dim oRpt As New VTReportingEngine110.CConsensusSampleReport

			oConn.Open()
			Dim sTable As String = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)
			If Not oConn.TableExists(sTable) Then
				MsgBox(TL("The sample data is not available. The report cannot be displayed."), MsgBoxStyle.Exclamation, TL("No samples available"))
				oConn.Close()
				oConn.Dispose()
				Exit Sub
			End If

			For nInput = 0 To afValues.Length - 1
				fCoefficient = GetCoefficient(nInput, afValues(nInput), fLowerBound, fHigherBound, nBin)
				If fLowerBound > Single.NegativeInfinity Then _
					sSQL &= "(Input" & (nInput + 1).ToString & " > " & modDBUtils.NumericToUS(fLowerBound) & ") AND "
				If fHigherBound < Single.PositiveInfinity Then _
					sSQL &= "(Input" & (nInput + 1).ToString & " <= " & modDBUtils.NumericToUS(fHigherBound) & ") AND "
				' Condition flags are compared with -1 for True and 0 for False, the values Jet
				' stores for Boolean columns.
				sSQL &= "(Condition" & (nInput + 1).ToString & " = " & CType(IIf(abValues(nInput), -1, 0), String) & ") AND "
			Next nInput
			' Removes the trailing " AND " (five characters) left by the last term. For one input
			' in bin (1.5, 3] with its flag set, the clause is (Input1 > 1.5) AND (Input1 <= 3)
			' AND (Condition1 = -1).
			sSQL = sSQL.Substring(0, sSQL.Length - 5)
			sSQL = "SELECT Symbol, [Date], TargetDate, Target FROM [" & sTable & "] WHERE " & sSQL
			dssData = oConn.GetDataSet(sSQL, "[" & sTable & "]")
			oRpt.Initialize(sUniqueID, dssData)
			oRpt.GenerateReport(False)
			dssData.Dispose()
			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Shows the samples of one bin of one input (zero-based indexes) whose condition flag is set.
	''' The bin statistics passed in go straight to the bin report. Bounds are taken from the grid
	''' as FindBin takes them.
	''' </summary>
	Public Sub DisplayBinReport(ByVal sUniqueID As String, ByVal nInputIndex As Integer, ByVal nBinIndex As Integer, _
				ByVal sVariable As String, ByVal sCondition As String, ByVal sBin As String, _
				ByVal nNumSamples As Integer, ByVal fAvgTarget As Single, ByVal fMaxTarget As Single, _
				ByVal fMinTarget As Single, ByVal fUpperQuartile As Single, ByVal fLowerQuartile As Single, _
				ByVal fStDeviation As Single, ByVal bLong As Boolean)
		'Purpose: Display the bin report (2005-07-14).

		Dim sResult As String = ""

		Try
			Dim dssData As DataSet
			Dim fLowerBound As Single
			Dim fHigherBound As Single
			Dim sSql As String

			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			Dim oRpt As New VTReportingEngine110.CConsensusBinReport
			oConn.Open()

			Dim sTable As String = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)
			If nBinIndex > 0 Then
				fLowerBound = mafGrid(nInputIndex, nBinIndex - 1)
			Else
				fLowerBound = Single.NegativeInfinity
			End If
			If nBinIndex = manBins(nInputIndex) - 1 Then
				fHigherBound = Single.PositiveInfinity
			Else
				fHigherBound = mafGrid(nInputIndex, nBinIndex)
			End If
			sSql = "SELECT Symbol, [Date], TargetDate, Target FROM [" & sTable & "] WHERE "
			If fLowerBound > Single.NegativeInfinity Then sSql &= "Input" & (nInputIndex + 1).ToString & " > " & modDBUtils.NumericToUS(fLowerBound) & " And "
			' The upper test is left out for the open top bin and for degenerate bins whose upper
			' bound is not above the lower. Such a bin selects everything above its lower bound,
			' as FindBin does.
			If fHigherBound < Single.PositiveInfinity AndAlso fHigherBound > fLowerBound Then sSql &= "Input" & (nInputIndex + 1).ToString & " <= " & modDBUtils.NumericToUS(fHigherBound) & " And "
			sSql &= "Condition" & (nInputIndex + 1).ToString & " = -1"
			dssData = oConn.GetDataSet(sSql, "[" & sTable & "]")
			oRpt.Initialize(sUniqueID, sVariable, sCondition, sBin, nNumSamples, fAvgTarget, fMaxTarget, _
					fMinTarget, fUpperQuartile, fLowerQuartile, fStDeviation, dssData)
			oRpt.GenerateReport(False)
			dssData.Dispose()
			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Reads a whole table sorted by sOrderField, with no symbol filter. An empty or failed read
	''' disposes any empty table, sets dtData to Nothing and returns False, so callers only ever
	''' receive a table with rows.
	''' </summary>
	Private Function GetDataTable(ByVal oConn As VelnoMex.CADOConnection, ByVal sTable As String, _
				ByVal sOrderField As String, ByRef dtData As DataTable) As Boolean
		'Purpose: Retrieve the data for a single table (2008-03-31).

		Dim sResult As String

		sResult = "SELECT * FROM [" & sTable & "]"
		sResult &= " ORDER BY " & sOrderField & " ASC"
		dtData = oConn.GetDataTable(sResult, sTable)
		If dtData Is Nothing OrElse dtData.Rows.Count = 0 Then
			If dtData IsNot Nothing Then dtData.Dispose()
			dtData = Nothing
			Return False
		End If

		Return True

	End Function

	''' <summary>
	''' Creates any missing tables for the side, then inserts the in-memory state. Rows are
	''' inserted, not replaced, and each table is keyed by ID (plus SYMBOL in local mode), so rows
	''' for the same key must not already be present. DeleteMatrix and DeleteStats drop these
	''' tables. With bMining False only the matrix and certainty tables are written.
	''' </summary>
	Public Sub SaveMatrix(ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal bMining As Boolean)
		'Purpose: Save the matrix into the DB (2006-03-06).

		Dim sResult As String = ""

		Try
			' Gets the Data from the Network file.
			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()
			CreateAllTables(oConn, bLong, sUniqueID, bMining)
			SaveMatrixData(oConn, bLong, sUniqueID, sSymbol, bMining)
			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Creates only tables that do not yet exist: matrix and certainty always, and grid, output
	''' grid and per-input statistics only for data mining. Column layouts follow mbGlobal,
	''' mnMaxBins, mnGridPoints and mnNumInputs at the time of the call. They must match the data
	''' SaveMatrixData later writes.
	''' </summary>
	Public Sub CreateAllTables(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, _
			ByVal sUniqueID As String, ByVal bMining As Boolean)
		'Purpose: Create tables (2008-03-31).

		Dim sResult As String = ""

		Try
			CreateMatrixTable(oConn, bLong, sUniqueID)
			CreateInfoTable(oConn, bLong, sUniqueID)
			If bMining Then
				CreateGridTable(oConn, bLong, sUniqueID)
				CreateOutputGridTable(oConn, bLong, sUniqueID)
				CreateStatTables(oConn, bLong, sUniqueID)
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' The returned text is appended right after "[ID] INT " (or another first column). Global mode
	''' makes that column the primary key, giving "[ID] INT PRIMARY KEY NOT NULL". Local mode adds a
	''' SYMBOL column after it and leaves the key to CreateConstraint.
	''' </summary>
	Private Function CreateNecessaryFields() As String
		'Purpose: Build the required fields depending on local or global mode (2008-03-31).

		If mbGlobal Then
			Return "PRIMARY KEY NOT NULL"
		Else
			Return ", [SYMBOL] TEXT(255) NOT NULL"
		End If
	End Function

	''' <summary>
	''' In local mode, inserts the quoted symbol with a trailing comma right after the first value.
	''' SaveMatrixData's INSERTs name no columns, so this must line up with the SYMBOL column that
	''' CreateNecessaryFields places second.
	''' </summary>
	Private Function AddNecessaryFields(ByVal sSymbol As String) As String
		'Purpose: Add the necessary field values depending on local or global mode (2008-03-31).

		AddNecessaryFields = ""
		If Not mbGlobal Then AddNecessaryFields &= "'" & modDBUtils.SQLFixup(sSymbol) & "', "

	End Function

	''' <summary>
	''' Local mode only: adds a composite primary key over the first column and SYMBOL, so each
	''' symbol has its own ID sequence, e.g. ALTER TABLE [ABC_Matrix-L] ADD CONSTRAINT Matrix
	''' PRIMARY KEY ([ID], [SYMBOL]). Global tables already got their key in CREATE TABLE.
	''' </summary>
	Private Sub CreateConstraint(ByVal oConn As VelnoMex.CADOConnection, ByVal sTable As String, _
				ByVal sFirstField As String, ByVal sConstraint As String)
		'Purpose: Create the constraint (2008-03-31).

		If mbGlobal Then Exit Sub
		Dim sSQL As String

		sSQL = "ALTER TABLE [" & sTable & "] ADD CONSTRAINT " & sConstraint & " PRIMARY KEY ([" & sFirstField & "]"
		If Not mbGlobal Then sSQL &= ", [SYMBOL]"
		sSQL &= ")"
		oConn.ExecuteNonQuery(sSQL)

	End Sub

	''' <summary>
	''' One FLOAT column per bin, H0 to H(mnMaxBins - 1), after the ID and optional SYMBOL columns.
	''' LoadMatrix reads the same names.
	''' </summary>
	Private Sub CreateMatrixTable(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
		'Purpose: Create the matrix table (2008-03-31).

		Dim sSQL As String
		Dim sTable As String
		Dim nBin As Integer

		sTable = sUniqueID & IIf(bLong, LONG_MATRIX_TABLE, SHORT_MATRIX_TABLE)
		If Not oConn.TableExists(sTable) Then
			sSQL = "CREATE TABLE [" & sTable & "] ([ID] INT " & CreateNecessaryFields()
			For nBin = 0 To mnMaxBins - 1
				sSQL &= ", [H" & nBin & "] FLOAT NOT NULL"
			Next nBin
			sSQL &= ")"
			oConn.ExecuteNonQuery(sSQL)
			CreateConstraint(oConn, sTable, "ID", "Matrix")
		End If

	End Sub

	''' <summary>
	''' Layout: ID, optional SYMBOL, Perf, then Bound0 to Bound(mnGridPoints - 1).
	''' </summary>
	Public Sub CreateGridTable(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
		'Purpose: Create the grid table (2008-03-31).

		Dim sResult As String = ""

		Try
			Dim sSQL As String
			Dim sTable As String
			Dim nInput As Integer

			sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
			If Not oConn.TableExists(sTable) Then
				sSQL = "CREATE TABLE [" & sTable & "] ([ID] INT " & CreateNecessaryFields()
				sSQL &= ", [Perf] BIT NOT NULL, "
				For nInput = 0 To mnGridPoints - 1
					sSQL &= "[Bound" & nInput & "] FLOAT NOT NULL, "
				Next nInput
				' Drops the final ", " before closing the column list.
				sSQL = sSQL.Substring(0, sSQL.Length - 2) & ")"
				oConn.ExecuteNonQuery(sSQL)
				CreateConstraint(oConn, sTable, "ID", "Bounds")
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	Public Sub CreateOutputGridTable(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
		'Purpose: Save the output grid (2008-03-31).

		Dim sResult As String = ""

		Try
			Dim sSql As String
			Dim sTable As String

			sTable = sUniqueID & IIf(bLong, LONG_OUTPUT_GRID_TABLE, SHORT_OUTPUT_GRID_TABLE)
			If Not oConn.TableExists(sTable) Then
				' One row per output grid point, with IDs 0 to GRID_POINTS, each holding its
				' value.
				sSql = "CREATE TABLE [" & sTable & "] ([ID] INT " & CreateNecessaryFields() & ", [Value] FLOAT NOT NULL)"
				oConn.ExecuteNonQuery(sSql)
				CreateConstraint(oConn, sTable, "ID", "OutputGrid")
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	Private Sub CreateInfoTable(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
		'Purpose: Create the info table (2008-03-31).

		Dim sSQL As String
		Dim sTable As String

		sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
		If Not oConn.TableExists(sTable) Then
			' One row per epoch with its certainty; Epoch is the key column.
			sSQL = "CREATE TABLE [" & sTable & "] ([Epoch] INT " & CreateNecessaryFields()
			sSQL &= ", [Certainty] FLOAT NOT NULL)"
			oConn.ExecuteNonQuery(sSQL)
			CreateConstraint(oConn, sTable, "Epoch", "Info")
		End If

	End Sub

	Private Sub CreateStatTables(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
		'Purpose: Create the stat tables (2008-03-31).

		Dim sSQL As String
		Dim sTable As String
		Dim nInput As Integer

		For nInput = 0 To mnNumInputs - 1
			sTable = sUniqueID & "_Stats" & (nInput + 1) & IIf(bLong, "-L", "-S")
			If Not oConn.TableExists(sTable) Then
				' One table per input, numbered from 1. SaveMatrixData's positional INSERT must
				' follow this column order.
				sSQL = "CREATE TABLE [" & sTable & "] ([Bin] INT " & CreateNecessaryFields()
				sSQL &= ", [AvgTarget] FLOAT NOT NULL, [Max] FLOAT NOT NULL, [Min] FLOAT NOT NULL, [Median] FLOAT NOT NULL, [LowerQuartile] FLOAT NOT NULL, [UpperQuartile] FLOAT NOT NULL, [StDeviation] FLOAT NOT NULL, [Samples] INT NOT NULL)"
				oConn.ExecuteNonQuery(sSQL)
				CreateConstraint(oConn, sTable, "Bin", "Stats")
			End If
		Next nInput

	End Sub

	''' <summary>
	''' Writes the in-memory state with positional INSERTs, one statement per row, formatting
	''' numbers through modDBUtils.NumericToUS. Nothing at all is written when there is no matrix.
	''' Matrix and grid rows use the zero-based input index as ID. Output grid rows use points 0 to
	''' GRID_POINTS, certainty rows epochs 1 to mnLastEpoch, and statistics rows a one-based bin
	''' number.
	''' </summary>
	Private Sub SaveMatrixData(ByVal oConn As VelnoMex.CADOConnection, ByVal bLong As Boolean, _
				ByVal sUniqueID As String, ByVal sSymbol As String, ByVal bMining As Boolean)
		'Purpose: Save the matrix into the DB (2008-03-31).

		Dim sValues As String
		Dim sInsert As String
		Dim sTable As String
		Dim lVariable As Integer
		Dim lCount As Integer

		If mafMatrix Is Nothing Then Exit Sub
		sTable = sUniqueID & IIf(bLong, LONG_MATRIX_TABLE, SHORT_MATRIX_TABLE)
		For lVariable = 0 To mnNumInputs - 1
			sValues = modDBUtils.NumericToUS(lVariable) & ", " & AddNecessaryFields(sSymbol)
			For lCount = 0 To mnMaxBins - 1
				sValues &= modDBUtils.NumericToUS(mafMatrix(lVariable, lCount)) & ", "
			Next lCount
			sValues = sValues.Substring(0, sValues.Length - 2)
			sInsert = "INSERT INTO [" & sTable
			sInsert &= "] VALUES(" & sValues & ")"
			oConn.ExecuteNonQuery(sInsert)
		Next lVariable

		sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
		If bMining Then
			For lVariable = 0 To mnNumInputs - 1
				sValues = modDBUtils.NumericToUS(lVariable) & ", " & AddNecessaryFields(sSymbol)
				' The Boolean is concatenated in its text form, True or False, as the value of the
				' BIT column.
				sValues &= mabPerf(lVariable) & ", "
				For lCount = 0 To mnGridPoints - 1
					sValues &= modDBUtils.NumericToUS(mafGrid(lVariable, lCount)) & ", "
				Next lCount
				sValues = sValues.Substring(0, sValues.Length - 2)
				sInsert = "INSERT INTO [" & sTable
				sInsert &= "] VALUES(" & sValues & ")"
				oConn.ExecuteNonQuery(sInsert)
			Next lVariable
		End If

		sTable = sUniqueID & IIf(bLong, LONG_OUTPUT_GRID_TABLE, SHORT_OUTPUT_GRID_TABLE)
		If bMining Then
			For lCount = 0 To GRID_POINTS
				sValues = modDBUtils.NumericToUS(lCount) & ", " & AddNecessaryFields(sSymbol)
				sInsert = "INSERT INTO [" & sTable
				sInsert &= "] VALUES(" & sValues & modDBUtils.NumericToUS(mafOutputGrid(lCount)) & ")"
				oConn.ExecuteNonQuery(sInsert)
			Next lCount
		End If

		sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
		' Epoch 0 is never written. When mnLastEpoch is 0 or below, the loop writes nothing.
		For lCount = 1 To mnLastEpoch
			sValues = modDBUtils.NumericToUS(lCount) & ", " & AddNecessaryFields(sSymbol)
			' Negative certainties are stored as -1, the value ResultDescription reads as a run
			' that did not converge.
			sValues &= modDBUtils.NumericToUS(CType(IIf(mafCertainty(lCount) < 0, -1, mafCertainty(lCount)), Single))
			sInsert = "INSERT INTO [" & sTable
			sInsert &= "] VALUES(" & sValues & ")"
			oConn.ExecuteNonQuery(sInsert)
		Next lCount

		' Statistics are written only in mining mode and only when they exist.
		If matVariableStats Is Nothing Then Exit Sub
		If Not bMining Then Exit Sub

		For lVariable = 0 To mnNumInputs - 1
			sTable = sUniqueID & "_Stats" & (lVariable + 1) & IIf(bLong, "-L", "-S")
			For lCount = 0 To manBins(lVariable) - 1
				' Bin numbers are one based; GetNetArrays relies on this when it selects Bin = 1.
				sValues = modDBUtils.NumericToUS(lCount + 1) & ", " & AddNecessaryFields(sSymbol)
				With matVariableStats(lVariable)
					sValues &= modDBUtils.NumericToUS(.afAvg(lCount)) & ", " & _
						modDBUtils.NumericToUS(.afMax(lCount)) & ", " & _
						modDBUtils.NumericToUS(.afMin(lCount)) & ", " & _
						modDBUtils.NumericToUS(.afMedian(lCount)) & ", " & _
						modDBUtils.NumericToUS(.afQuartileDown(lCount)) & ", " & _
						modDBUtils.NumericToUS(.afQuartileUp(lCount)) & ", " & _
						modDBUtils.NumericToUS(.afStDev(lCount)) & ", " & _
						.anSamples(lCount)
					sInsert = "INSERT INTO [" & sTable
					sInsert &= "] VALUES(" & sValues & ")"
				End With
				oConn.ExecuteNonQuery(sInsert)
			Next lCount
		Next lVariable

	End Sub

	''' <summary>
	''' Drops the sample, matrix and certainty, grid and statistics tables for both sides, long
	''' first, and then calls modDBUtils.DBCompact on the file. Each delete opens its own connection
	''' and skips tables that are absent.
	''' </summary>
	Public Shared Sub DeleteResults(ByVal sPath As String, ByVal sUniqueID As String, ByVal bResume As Boolean)
		'Purpose: Delete results from the DB (2004-02-05).

		Dim sResult As String = ""

		Try
			DeleteSamples(sPath, sUniqueID, True)
			DeleteMatrix(sPath, sUniqueID, True)
			DeleteStats(sPath, sUniqueID, True)
			DeleteSamples(sPath, sUniqueID, False)
			DeleteMatrix(sPath, sUniqueID, False)
			DeleteStats(sPath, sUniqueID, False)

			modDBUtils.DBCompact(sPath)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Drops the grid and output grid tables, then the statistics tables _Stats1, _Stats2, ... for
	''' one side. It stops at the first missing number, so a gap in the numbering leaves later
	''' tables in place.
	''' </summary>
	Public Shared Sub DeleteStats(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean)
		'Purpose: Delete the statistic table (2005-07-14).

		Dim sResult As String = ""
		Dim nCol As Integer

		Try
			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
			oConn.Open()

			Dim sTable As String = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)

			If oConn.TableExists(sTable) Then
				oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
			End If

			sTable = sUniqueID & IIf(bLong, LONG_OUTPUT_GRID_TABLE, SHORT_OUTPUT_GRID_TABLE)
			If oConn.TableExists(sTable) Then
				oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
			End If

			Do While oConn.TableExists(sUniqueID & "_Stats" & (nCol + 1) & IIf(bLong, "-L", "-S"))
				oConn.ExecuteNonQuery("DROP TABLE [" & sUniqueID & "_Stats" & (nCol + 1) & IIf(bLong, "-L", "-S") & "]")
				nCol += 1
			Loop

			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	Public Shared Sub DeleteSamples(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean)
		'Purpose: Delete the samples from the DB (2004-01-05).

		Dim sResult As String = ""

		Try
			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
			oConn.Open()

			Dim sTable As String = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)
			If oConn.TableExists(sTable) Then
				oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
			End If

			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Removes the matrix and certainty tables together. CheckMatrixExistance looks at the
	''' certainty table, so the side then reads as untrained.
	''' </summary>
	Public Shared Sub DeleteMatrix(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean)
		'Purpose: Delete information from the DB (2004-01-15).

		Dim sResult As String = ""

		Try
			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
			oConn.Open()
			Dim sTable As String = sUniqueID & IIf(bLong, LONG_MATRIX_TABLE, SHORT_MATRIX_TABLE)

			If oConn.TableExists(sTable) Then
				oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
			End If

			sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
			If oConn.TableExists(sTable) Then
				oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
			End If

			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Tests only mafOutputGrid, which ResetMatrix does not clear. The answer says whether an
	''' output grid has been allocated, not whether a matrix is loaded.
	''' </summary>
	Public Function CheckGridExistance() As Boolean
		'Purpose: Check if matrix has been loaded or set (2005-07-14).

		Dim sResult As String = ""

		Try
			Return (Not mafOutputGrid Is Nothing)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' A side counts as trained when its certainty table exists; rows are not checked. Returns True
	''' if either side qualifies, with each side's answer in the ByRef flags.
	''' </summary>
	Public Function CheckMatrixExistance(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, _
				ByRef bLongNet As Boolean, ByRef bShortNet As Boolean) As Boolean
		'Purpose: If the matrix has been trained on (2003-08).

		Dim sResult As String = ""

		Try
			bLongNet = oConn.TableExists(sUniqueID & LONG_INFO_TABLE)
			bShortNet = oConn.TableExists(sUniqueID & SHORT_INFO_TABLE)
			Return (bLongNet Or bShortNet)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Same existence test as CheckMatrixExistance, applied to the sample data tables.
	''' </summary>
	Public Function CheckDataExistance(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, _
				ByRef bLongNet As Boolean, ByRef bShortNet As Boolean) As Boolean
		'Purpose: If the sample data exist (2005-07-18).

		Dim sResult As String = ""

		Try
			bLongNet = oConn.TableExists(sUniqueID & LONG_DATA_TABLE)
			bShortNet = oConn.TableExists(sUniqueID & SHORT_DATA_TABLE)
			Return (bLongNet Or bShortNet)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Only _Stats1 is checked; it stands for the whole set of statistics tables of that side.
	''' </summary>
	Public Function CheckStatsExistance(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, _
				ByRef bLongStats As Boolean, ByRef bShortStats As Boolean) As Boolean
		'Purpose: If the statistics exist (2005-07-14).

		Dim sResult As String = ""

		Try
			bLongStats = oConn.TableExists(sUniqueID & "_Stats1-L")
			bShortStats = oConn.TableExists(sUniqueID & "_Stats1-S")
			Return (bLongStats Or bShortStats)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Builds the status text for both sides from ResultDescription, which returns an empty string
	''' for an untrained side. When neither side has text, a single notice goes into sResultLong.
	''' Otherwise the sample collection range is read through VelnoMex.CIni under Samples. It is
	''' appended to the long text only when both dates differ from their defaults: the start must
	''' lie before today and the end after 1 January 1970.
	''' </summary>
	Public Sub GetNetworkInfo(ByVal sPath As String, ByVal sUniqueID As String, ByVal sSymbol As String, ByRef sResultLong As String, ByRef sResultShort As String)
		'Purpose: If a net for sSymbol has been trained (2003-09).

		Dim sResult As String = ""
		Dim ini As VelnoMex.CIni
		Dim dtStartDate As Date
		Dim dtEndDate As Date

		Try
			sResultLong = ResultDescription(sPath, sUniqueID, True, sSymbol)
			sResultShort = ResultDescription(sPath, sUniqueID, False, sSymbol)

			If sResultLong.Length + sResultShort.Length = 0 Then
				sResultLong = TL("No matrices for this Consensus block were trained yet.")
			Else
				'Add the data collection date range.
				ini = New VelnoMex.CIni(sPath, sUniqueID)
				dtStartDate = ini.LoadData("Samples", "StartDate", Today())
				dtEndDate = ini.LoadData("Samples", "EndDate", New Date(1970, 1, 1))
				ini.Dispose()

				If dtStartDate < Today() And dtEndDate > New Date(1970, 1, 1) Then
					sResultLong &= vbCrLf & "Data Collection Date Range: " & dtStartDate & " to " & dtEndDate & "." & vbCrLf & vbCrLf

					If sResultLong.Length = 0 Then
						sResultLong = vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & sResultLong
					End If
				End If
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Describes one side, or returns an empty string when its certainty table is missing.
	''' Otherwise it reads the last epoch and its certainty, plus the table's last-update time
	''' through DAO. A stored certainty of -1 produces the non-convergence sentence. Data mining
	''' replaces the opening sentence, and iteration and certainty figures appear only in global
	''' mode or when a symbol is given. Global mode also appends the NumLong or NumShort sample
	''' count from the settings when it is above zero.
	''' </summary>
	Private Function ResultDescription(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal sSymbol As String) As String
		'Purpose: If a net for sSymbol has been trained (2007-02-17).

		Dim nIterations As Integer
		Dim fFinalCertainty As Single
		Dim nSamples As Integer

		Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
		Dim Accessdb As DAO.Database
		Dim ini As VelnoMex.CIni
		Dim sDate As String
		Dim sTable As String

		sTable = CType(IIf(bLong, sUniqueID & LONG_INFO_TABLE, sUniqueID & SHORT_INFO_TABLE), String)
		oConn.Open()
		If Not oConn.TableExists(sTable) Then
			oConn.Close()
			oConn.Dispose()
			Return ""
		End If
		oConn.Close()

		GetFinalCertainty(sPath, sUniqueID, bLong, sSymbol, nIterations, fFinalCertainty)

		Accessdb = modUtility.goDBEngine.OpenDatabase(sPath, False, True)
		' The date shown is the table definition's LastUpdated time, not a value stored in any
		' row.
		sDate = CStr(Accessdb.TableDefs(sTable).LastUpdated)
		Accessdb.Close()

		ResultDescription = TL("A matrix for " & IIf(bLong, "longs", "shorts") & " was trained on " & sDate) & ". " & vbCrLf
		' Compares the text form with "-1", the value SaveMatrixData writes for any negative
		' certainty.
		If CStr(fFinalCertainty) = "-1" Then
			ResultDescription &= TL("The training process did not converge. " & vbCrLf & vbCrLf)
		Else
			If mbDataMining Then
				ResultDescription = TL("Data mining for " & IIf(bLong, "longs", "shorts") & " was performed on " & sDate) & ". " & vbCrLf
			ElseIf mbGlobal OrElse (Not sSymbol Is Nothing AndAlso sSymbol.Length > 0) Then
				ResultDescription &= TL("Number of iterations: ") & CStr(nIterations) & ". " & vbCrLf & _
				TL("Final certainty: ") & CStr(fFinalCertainty) & " %. " & vbCrLf
			End If
		End If

		If mbGlobal Then
			ini = New VelnoMex.CIni(sPath, sUniqueID)
			nSamples = ini.LoadData("Samples", CType(IIf(bLong, "NumLong", "NumShort"), String), 0)
			ini.Dispose()
			If nSamples > 0 Then ResultDescription &= TL("Number of collected samples: ") & CStr(nSamples) & ". " & vbCrLf
		End If

		If mbDataMining Then
			ResultDescription &= vbCrLf & vbCrLf
		End If

	End Function

	''' <summary>
	''' Reads the side's certainty rows in ascending epoch order and overwrites the outputs on each
	''' row, so they end with the highest epoch and its certainty. With no rows or a failed query,
	''' nCount and fCertainty keep the values passed in.
	''' </summary>
	Private Sub GetFinalCertainty(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, _
				ByVal sSymbol As String, ByRef nCount As Integer, ByRef fCertainty As Single)
		'Purpose: Get the final certainty (2007-02-17).

		Dim dtEpoch As Date = New DateTime(1970, 1, 1)
		Dim dtCert As DataTable
		Dim sSQL As String
		Dim sTable As String
		Dim lRecord As Integer

		Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)

		oConn.Open()

		' Get the information.
		If bLong Then
			sTable = sUniqueID & LONG_INFO_TABLE
		Else
			sTable = sUniqueID & SHORT_INFO_TABLE
		End If
		sSQL = "SELECT * FROM [" & sTable & "]"
		sSQL &= AddWhereStatement(sSymbol)
		sSQL &= " ORDER BY Epoch ASC"
		dtCert = oConn.GetDataTable(sSQL, sTable)
		If dtCert IsNot Nothing Then
			If dtCert.Rows.Count = 0 Then
				bLong = False
			Else
				For lRecord = 0 To dtCert.Rows.Count - 1
					nCount = CInt(dtCert.Rows(lRecord)("Epoch"))
					fCertainty = CType(dtCert.Rows(lRecord)("Certainty"), Single)
				Next lRecord
			End If
			dtCert.Dispose()
			dtCert = Nothing
		End If

		oConn.Close()
		oConn.Dispose()
		oConn = Nothing

	End Sub

	''' <summary>
	''' Checks for an exact string match of sSymbol in the list from GetTrainedNets. Returns False
	''' when no list is available.
	''' </summary>
	Public Function IsTrainedSymbol(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, ByVal sSymbol As String) As Boolean
		Dim sResult As String = ""
		Dim asNets() As String = Nothing

		Try
			If GetTrainedNets(oConn, sUniqueID, asNets) Then
				For Each sNet As String In asNets
					If sNet = sSymbol Then Return True
				Next sNet
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Lists symbols that have statistics on either side: long symbols first, then short ones not
	''' already present. Longs [A, B] and shorts [B, C] give [A, B, C]. Returns False with asSymbols
	''' set to Nothing when no _Stats1 table exists or neither side yields names. The lists are read
	''' from the database at msPath, not through oConn.
	''' </summary>
	Public Function GetTrainedNets(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, ByRef asSymbols() As String) As Boolean
		'Purpose: Set array of trained symbols (2004-05-24).

		Dim sResult As String = ""
		Dim bLongStats, bShortStats As Boolean

		Try
			Dim asLongs() As String = Nothing
			Dim asShorts() As String = Nothing
			Dim adtmFrom() As Date = Nothing
			Dim adtmTo() As Date = Nothing
			Dim anBackTest() As Integer = Nothing
			Dim anAutomatic() As Integer = Nothing
			Dim nCount As Integer
			Dim sSymbol As String

			' Erase sets the array to Nothing, so a False result never leaves a stale list behind.
			Erase asSymbols

			If Not CheckStatsExistance(oConn, sUniqueID, bLongStats, bShortStats) Then Return False
			If bLongStats Then
				GetNetArrays(msPath, sUniqueID, True, asLongs)
			End If
			If bShortStats Then
				GetNetArrays(msPath, sUniqueID, False, asShorts)
			End If
			If asLongs Is Nothing AndAlso asShorts Is Nothing Then Return False
			If asShorts Is Nothing Then
				asSymbols = asLongs
			ElseIf asLongs Is Nothing Then
				asSymbols = asShorts
			Else
				asSymbols = asLongs
				' Each new short symbol grows the array by one with ReDim Preserve. IndexOf also
				' sees symbols added earlier in this loop, so duplicates within the short list are
				' skipped too.
				For Each sSymbol In asShorts
					nCount = UBound(asSymbols)
					If Array.IndexOf(asSymbols, sSymbol) < 0 Then
						ReDim Preserve asSymbols(nCount + 1)
						asSymbols(nCount + 1) = sSymbol
					End If
				Next sSymbol
			End If

			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Collects distinct symbols from the side's _Stats1 table, reading one row per symbol through
	''' Bin = 1. A side excluded by TrainFor (long when only shorts are trained, or the reverse) is
	''' skipped before the connection opens. Entries are written from index 0, so asSymbols is
	''' expected to arrive as Nothing.
	''' </summary>
	Private Sub GetNetArrays(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, _
				ByRef asSymbols() As String)
		'Purpose: Get the information (2004-01-05).

		Dim nCount As Integer
		Dim nIndex As Integer
		Dim sSymbol As String
		Dim dtData As DataTable
		Dim sSQL As String
		Dim sTable As String

		Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
		If CType(IIf(bLong, mnTrainFor = enuTrainFor.enuShort, mnTrainFor = enuTrainFor.enuLong), Boolean) Then Exit Sub
		oConn.Open()
		sTable = sUniqueID & "_Stats1" & "-" & IIf(bLong, "L", "S")
		sSQL = "SELECT * FROM [" & sTable & "] WHERE Bin = 1"
		If Not mbGlobal Then sSQL &= " ORDER BY Symbol ASC"
		dtData = oConn.GetDataTable(sSQL, sTable)
		If dtData Is Nothing Then
			oConn.Close()
			oConn.Dispose()
			Exit Sub
		End If
		For nCount = 0 To dtData.Rows.Count - 1
			sSymbol = CType(dtData.Rows(nCount)("Symbol"), String)
			If asSymbols Is Nothing OrElse Array.IndexOf(asSymbols, sSymbol) < 0 Then
				ReDim Preserve asSymbols(nIndex)
				asSymbols(nIndex) = sSymbol
				nIndex += 1
			End If
		Next nCount
		dtData.Dispose()
		dtData = Nothing
		oConn.Close()
		oConn.Dispose()
		oConn = Nothing
	End Sub

	''' <summary>
	''' For each side with more than one epoch, sizes the certainty array to epochs + 1 and fills it
	''' one based through GetInfo; otherwise that array is left as passed in. Both iteration counts
	''' are returned, and both are 0 when neither certainty table exists.
	''' </summary>
	Public Sub GetCertainty(ByVal sPath As String, ByVal sUniqueID As String, ByVal bGlobal As Boolean, _
				ByVal sSymbol As String, ByRef nLongIterations As Integer, ByRef afCertaintyLong() As Single, _
				ByRef nShortIterations As Integer, ByRef afCertaintyShort() As Single)
		'Purpose: Get the statistics for the training process (2003-09-01).

		Dim sResult As String = ""

		Try
			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
			oConn.Open()

			If oConn.TableExists(sUniqueID & LONG_INFO_TABLE) _
						Or oConn.TableExists(sUniqueID & SHORT_INFO_TABLE) Then
				nLongIterations = GetNoOfIterations(sPath, sUniqueID, True, sSymbol)
				If nLongIterations > 1 Then
					ReDim afCertaintyLong(nLongIterations)
					GetInfo(sPath, sUniqueID, True, sSymbol, afCertaintyLong)
				End If
				nShortIterations = GetNoOfIterations(sPath, sUniqueID, False, sSymbol)
				If nShortIterations > 1 Then
					ReDim afCertaintyShort(nShortIterations)
					GetInfo(sPath, sUniqueID, False, sSymbol, afCertaintyShort)
				End If
			Else
				nLongIterations = 0
				nShortIterations = 0
			End If
			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Returns the last Epoch value in ascending order, which is the highest epoch recorded for the
	''' side and symbol. Returns 0 when the table is missing, empty or unreadable.
	''' </summary>
	Public Function GetNoOfIterations(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal sSymbol As String) As Integer
		'Purpose: Get the number of iterations trained (2004-02-04).

		Dim sResult As String = ""
		Dim nIterations As Integer

		Try
			Dim dtSignals As DataTable
			Dim sSQL As String
			Dim nRow As Integer
			Dim dtRetrained As Date
			Dim sTable As String
			Dim bExist As Boolean

			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
			oConn.Open()
			sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
			bExist = oConn.TableExists(sTable)
			dtRetrained = New Date(1970, 1, 1)
			If bExist Then
				sSQL = "SELECT * FROM [" & sTable & "]"
				sSQL &= AddWhereStatement(sSymbol)
				sSQL &= " ORDER BY Epoch ASC"
				dtSignals = oConn.GetDataTable(sSQL, sTable)
				If dtSignals Is Nothing Then
					oConn.Close()
					oConn.Dispose()
					Return 0
				Else
					For nRow = 0 To dtSignals.Rows.Count - 1
						nIterations = CInt(dtSignals.Rows(nRow)("Epoch"))
					Next nRow
				End If
				dtSignals.Dispose()
				dtSignals = Nothing
			Else
				nIterations = 0
			End If
			oConn.Close()
			oConn.Dispose()
			Return nIterations
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Copies certainties into afError by row position, row k going to index k + 1. That matches
	''' epoch numbers when epochs run 1, 2, 3, ... as SaveMatrixData writes them. The caller must
	''' size afError to at least the row count plus one; GetCertainty does so from
	''' GetNoOfIterations.
	''' </summary>
	Public Sub GetInfo(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal sSymbol As String, ByRef afError() As Single)
		'Purpose: Get the information (2004-01-05).

		Dim sResult As String = ""

		Try
			Dim nRow As Integer
			Dim dtSignals As DataTable
			Dim sSQL As String
			Dim sTable As String
			Dim dtRetrained As Date

			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
			dtRetrained = New Date(1970, 1, 1)
			oConn.Open()
			sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
			sSQL = "SELECT * FROM [" & sTable & "]"
			sSQL &= AddWhereStatement(sSymbol)
			sSQL &= " ORDER BY Epoch ASC"
			dtSignals = oConn.GetDataTable(sSQL, sTable)
			If dtSignals Is Nothing Then
				oConn.Close()
				oConn.Dispose()
				Exit Sub
			End If
			For nRow = 0 To dtSignals.Rows.Count - 1
				afError(nRow + 1) = CType(dtSignals.Rows(nRow)("Certainty"), Single)
			Next nRow
			dtSignals.Dispose()
			dtSignals = Nothing
			oConn.Close()
			oConn.Dispose()
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Derives each input's bin count from its type and raises mnGridPoints and mnMaxBins, which
	''' later size the matrix and grid. Type 1 gets two bins and two grid points, type 2 three bins
	''' and three points, and any other type mnNumBins bins with mnNumBins - 1 boundaries. mnNumBins
	''' 10 with types [0, 1, 2] gives bins [10, 2, 3], mnGridPoints 9 and mnMaxBins 10.
	''' </summary>
	Public Sub SetBinArray(ByVal anInputTypes() As Integer)
		'Purpose: Set the bins for each input, (-) 2 bins, (0) maxbins bins, (+) 3 bins (2005-07-14).

		Dim sResult As String = ""

		Try
			Dim nInput As Integer

			ReDim manBins(mnNumInputs - 1)
			For nInput = 0 To mnNumInputs - 1
				Select Case anInputTypes(nInput)
					Case 1  '-
						manBins(nInput) = 2
						mnGridPoints = CType(Math.Max(mnGridPoints, 2), Short)
					Case 2  '+
						manBins(nInput) = 3
						mnGridPoints = CType(Math.Max(mnGridPoints, 3), Short)
					Case Else
						manBins(nInput) = mnNumBins
						mnGridPoints = CType(Math.Max(mnGridPoints, mnNumBins - 1), Short)
				End Select
				mnMaxBins = Math.Max(mnMaxBins, manBins(nInput))
			Next nInput
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Both indexes are zero based, and the matrix must already be allocated.
	''' </summary>
	Public Sub SetCoefficient(ByVal nInput As Integer, ByVal nBin As Integer, ByVal fCoefficient As Single)
		'Purpose: Set the coefficient (2004-01-15).

		Dim sResult As String = ""

		Try
			mafMatrix(nInput, nBin) = fCoefficient
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	Public Sub SetGridValue(ByVal nInput As Integer, ByVal nBin As Integer, ByVal fValue As Single)
		'Purpose: Set the Grid values of RangeLow to RangeHigh (2004-01-15).

		Dim sResult As String = ""

		Try
			mafGrid(nInput, nBin) = fValue
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' nBin runs from 0 to GRID_POINTS. Values must stay ascending, because RescaleScore and the
	''' random draws in PerformTraining and Evolve treat them as ordered intervals.
	''' </summary>
	Public Sub SetOutputGridValue(ByVal nBin As Integer, ByVal fValue As Single)
		'Purpose: Set the Output Grid values of RangeLow to RangeHigh (2004-02-27).

		Dim sResult As String = ""

		Try
			mafOutputGrid(nBin) = fValue
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Sizes the arrays from mnNumBins rather than the per-input counts: mnNumBins 10 gives a
	''' matrix 10 wide, a grid of 9 boundaries and 101 output points, all zero. Unlike SetBinArray
	''' it leaves manBins, mnMaxBins and mnGridPoints alone.
	''' </summary>
	Public Sub ResetMatrixDimension()
		'Purpose: Resize the matrix (2004-02-09).

		Dim sResult As String = ""

		Try
			ReDim mafMatrix(mnNumInputs - 1, mnNumBins - 1)
			ReDim mafGrid(mnNumInputs - 1, mnNumBins - 2)
			ReDim mafOutputGrid(GRID_POINTS)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Runs a genetic search for the coefficient matrix and returns the Quit flag, so True means
	''' the run was stopped. Each epoch breeds a generation with Evolve, then scores every
	''' individual by loading it into mafMatrix and comparing RunFuzzyLogic with the targets. It
	''' then sorts best first and records the best score as that epoch's certainty. At the end the
	''' best individual is copied into mafMatrix.
	''' </summary>
	Public Function PerformTraining(ByVal afDataSet(,) As Single, ByVal abDataSet(,) As Boolean, _
				ByVal afTarget() As Single, ByRef afCertainty() As Single, ByRef nLastEpoch As Integer, _
				ByVal bCheckConvergence As Boolean, ByVal anInputTypes() As Integer) As Boolean
		'Purpose: Calculate the grid values and create the matrix (2004-01-13).

		Dim sResult As String = ""
		Dim nEpochs As Integer
		Dim bConverged As Boolean

		Try
			If mbQuit Then Return True
			SetBinArray(anInputTypes)
			' afCertainty is indexed by epoch number, 1 to mnNumEpochs; index 0 stays zero.
			ReDim afCertainty(mnNumEpochs)
			Dim bContinue As Boolean
			Dim bInputFound As Boolean
			Dim fTotalError As Single
			Dim afInputs(mnNumInputs - 1) As Single
			Dim abInputs(mnNumInputs - 1) As Boolean
			' Population array of Population + Survivors individuals, each a full (input, bin)
			' coefficient table.
			Dim afPopulation(mnPopulation + mnSurvivors - 1, mnNumInputs - 1, mnMaxBins - 1) As Single
			Dim afError(mnPopulation + mnSurvivors - 1) As Single
			ReDim mafMatrix(mnNumInputs - 1, mnMaxBins - 1)
			Dim nBestError As Single
			Dim fAverageError As Single
			Dim nCount As Integer
			Dim nPair As Integer
			Dim nInput As Integer
			Dim nBin As Integer
			Dim nRow As Integer
			Dim fPredicted As Single
			Dim fActual As Single
			Dim afSwap(,) As Single
			Dim fTempError As Single
			Dim nSamples As Integer
			Dim nBoundCount As Integer

			' Data mining skips the search: the matrix becomes the bin averages and the function
			' returns False, leaving nLastEpoch and the freshly sized afCertainty unset.
			If mbDataMining Then
				For nInput = 0 To mnNumInputs - 1
					For nBin = 0 To matVariableStats(nInput).afAvg.Length - 1
						mafMatrix(nInput, nBin) = matVariableStats(nInput).afAvg(nBin)
					Next nBin
				Next nInput
				Return False
			End If

			' Set initial population randomly.
			Randomize()
			For nPair = 0 To mnPopulation + mnSurvivors - 1
				For nInput = 0 To mnNumInputs - 1
					For nBin = 0 To manBins(nInput) - 1
						' Picks an output grid interval from 1 to 100, then a uniform point inside
						' it. CInt rounds halves to even: Rnd() = 0.5 gives 50.5, then 50, so the
						' value lies between mafOutputGrid(49) and mafOutputGrid(50).
						nBoundCount = CInt(Math.Max(Rnd() * 99 + 1, 1))
						afPopulation(nPair, nInput, nBin) = mafOutputGrid(nBoundCount - 1) + Rnd() * (mafOutputGrid(nBoundCount) - mafOutputGrid(nBoundCount - 1))
					Next nBin
				Next nInput
			Next nPair

			Do
				nEpochs += 1

				nBestError = Single.PositiveInfinity
				' fTotalError holds the best, that is the highest, score of the epoch.
				fTotalError = Single.NegativeInfinity

				' Evolve the population.
				Evolve(afPopulation)

				' Train the population.
				For nPair = 0 To mnPopulation + mnSurvivors - 1
					' Copy the values from the setup array to the matrix.
					fAverageError = 0
					' mafMatrix is scratch space here: it holds the individual under test, and its
					' earlier contents are overwritten.
					For nInput = 0 To mnNumInputs - 1
						For nBin = 0 To manBins(nInput) - 1
							mafMatrix(nInput, nBin) = afPopulation(nPair, nInput, nBin)
						Next nBin
					Next nInput
					' Loop through the data set until we encounter values present in all s or none.
					nSamples = 0
					For nRow = 0 To afTarget.Length - 1
						For nInput = 0 To mnNumInputs - 1
							afInputs(nInput) = afDataSet(nInput, nRow)
						Next nInput
						bInputFound = False
						For nInput = 0 To mnNumInputs - 1
							abInputs(nInput) = abDataSet(nInput, nRow)
							bInputFound = bInputFound Or abInputs(nInput)
						Next nInput
						' Only rows with at least one condition set are scored. RunFuzzyLogic
						' averages the coefficients of just those inputs.
						If bInputFound Then
							fPredicted = RunFuzzyLogic(afInputs, abInputs)
							fActual = afTarget(nRow)
							fAverageError += Math.Pow(fActual - fPredicted, 2)
							nSamples += 1
						End If
					Next nRow
					If nSamples > 0 Then
						' Score = 100 minus the root mean squared error, so higher is better.
						' Errors of 2 and -4 give RMSE sqrt(10) = 3.16 and a score of 96.84. If no
						' row qualifies, afError keeps whatever value that slot already held.
						afError(nPair) = CType(100 - Math.Sqrt(fAverageError / nSamples), Single)
					End If
					fTotalError = Math.Max(fTotalError, afError(nPair))
					modMain.goProcess.DoEvents(True)
				Next nPair

				' Sort the individuals according to the error.
				ReDim afSwap(mnNumInputs - 1, mnMaxBins - 1)
				' Exchange sort in descending score order, swapping whole tables. Afterwards
				' individual 0 is the best, and the first mnSurvivors entries are the ones Evolve
				' keeps.
				For nPair = 0 To mnPopulation + mnSurvivors - 2
					For nCount = nPair + 1 To mnPopulation + mnSurvivors - 1
						If afError(nPair) < afError(nCount) Then
							For nInput = 0 To mnNumInputs - 1
								For nBin = 0 To mnMaxBins - 1
									afSwap(nInput, nBin) = afPopulation(nCount, nInput, nBin)
									afPopulation(nCount, nInput, nBin) = afPopulation(nPair, nInput, nBin)
									afPopulation(nPair, nInput, nBin) = afSwap(nInput, nBin)
								Next nBin
							Next nInput
							fTempError = afError(nCount)
							afError(nCount) = afError(nPair)
							afError(nPair) = fTempError
						End If
					Next nCount
				Next nPair

				' The epoch's certainty is the best score found in this epoch.
				afCertainty(nEpochs) = fTotalError
				RaiseEvent Run(nEpochs, afCertainty)

				If bCheckConvergence Then
					bContinue = (nEpochs < mnNumEpochs And Not bConverged And Not mbQuit)
				Else
					bContinue = (nEpochs < mnNumEpochs And Not mbQuit)
				End If
				' Early stop: past mnConvergenceStop epochs, training halts when the best score
				' equals the one mnConvergenceStop epochs earlier. With mnConvergenceStop 20,
				' epoch 35 compares afCertainty(15) with afCertainty(35).
				If nEpochs > mnConvergenceStop Then bContinue = bContinue And afCertainty(nEpochs - mnConvergenceStop) <> afCertainty(nEpochs)
			Loop While bContinue

			' Copy the best individual into the matrix.
			For nInput = 0 To mnNumInputs - 1
				For nBin = 0 To mnMaxBins - 1
					' Index 0 holds the best individual after the last sort.
					mafMatrix(nInput, nBin) = afPopulation(0, nInput, nBin)
				Next nBin
			Next nInput

			' The epoch count is passed back through a Short conversion.
			nLastEpoch = (CShort(nEpochs))

			Return (mbQuit)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Breeds the next generation in place. Individuals 0 and 1, 2 and 3, and so on are crossed at
	''' one random input: inputs before the cut come from the child's own parent, the rest from the
	''' partner. The Population children are written into slots mnSurvivors onward, so the first
	''' mnSurvivors individuals, the best after PerformTraining's sort, carry over unchanged. Each
	''' child may then get one mutated cell.
	''' </summary>
	Public Sub Evolve(ByRef afPopulation(,,) As Single)
		'Purpose: Repopulate (2004-01-15).

		Dim sResult As String = ""

		Try
			Dim afChild(,,) As Single
			Dim nInput As Integer
			Dim nBin As Integer
			Dim nPair As Integer
			Dim n1stCrossOver As Short
			Dim nMutationBin As Short
			Dim nMutationInput As Short
			Dim nBoundCount As Integer

			ReDim afChild(mnPopulation + mnSurvivors - 1, mnNumInputs - 1, mnMaxBins - 1)

			' Take the current individual matrices and for each pair randomly populate a child with half values from both parents and rest from the other.
			Randomize()
			For nPair = 0 To mnPopulation / 2 - 1
				'Use (n input <<< n inputs) individual values.
				n1stCrossOver = CType(Rnd() * (mnNumInputs - 1) + 0.5, Short)
				For nInput = 0 To mnNumInputs - 1
					For nBin = 0 To manBins(nInput) - 1
						If nInput < n1stCrossOver Then
							afChild(2 * nPair, nInput, nBin) = afPopulation(2 * nPair, nInput, nBin)
							afChild(2 * nPair + 1, nInput, nBin) = afPopulation(2 * nPair + 1, nInput, nBin)
						Else
							afChild(2 * nPair, nInput, nBin) = afPopulation(2 * nPair + 1, nInput, nBin)
							afChild(2 * nPair + 1, nInput, nBin) = afPopulation(2 * nPair, nInput, nBin)
						End If
					Next nBin
				Next nInput
			Next nPair

			' Copy the children from the pipeline back into the population.
			For nPair = 0 To mnPopulation - 1
				For nInput = 0 To mnNumInputs - 1
					For nBin = 0 To manBins(nInput) - 1
						afPopulation(nPair + mnSurvivors, nInput, nBin) = afChild(nPair, nInput, nBin)
					Next nBin
				Next nInput
			Next nPair
			' Randomly select data points in the population and change them to random values.
			For nPair = mnSurvivors To mnPopulation + mnSurvivors - 1
				' Rnd() * 100 lies in [0, 100), so a rate of 10 mutates about one child in ten.
				If mnMutationRate > Rnd() * 100 Then
					' Subtracting 0.5 before the rounding conversion keeps the input index within
					' 0 to mnNumInputs - 1. The bin index may land past manBins(input), where
					' FindBin never looks.
					nMutationInput = CType(Rnd() * mnNumInputs - 0.5, Short)
					nMutationBin = CType(Rnd() * mnMaxBins - 0.5, Short)
					nBoundCount = CInt(Math.Max(Rnd() * 99 + 1, 1))
					afPopulation(nPair, nMutationInput, nMutationBin) = mafOutputGrid(nBoundCount - 1) + Rnd() * (mafOutputGrid(nBoundCount) - mafOutputGrid(nBoundCount - 1))
				End If
			Next nPair
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Predicts one sample as the plain average of the bin coefficients of inputs whose flag is
	''' set; inputs with a False flag are ignored. Two flagged inputs whose bins hold 2 and 4 give
	''' 3. Returns 0 when no input is flagged or no matrix exists.
	''' </summary>
	Public Function RunFuzzyLogic(ByVal afInputs() As Single, ByVal abInputs() As Boolean) As Single
		'Purpose: Calculate a target based on 'fuzzy logic' (2004-01-13).

		Dim sResult As String = ""
		Dim fTotalCoefficient As Single
		Dim fLowerBound As Single
		Dim fHigherBound As Single
		Dim nBin As Integer
		Dim nCount As Integer

		Try
			Dim nInput As Integer
			Dim fCoefficient As Single

			' Calculate an output value where bInputs()=true.
			If mafMatrix Is Nothing Then Exit Function
			For nInput = 0 To mnNumInputs - 1
				If abInputs(nInput) Then
					fCoefficient = GetCoefficient(nInput, afInputs(nInput), fLowerBound, fHigherBound, nBin)
					fTotalCoefficient += fCoefficient
					nCount += 1
				End If
			Next nInput
			If nCount = 0 Then Return 0

			Return (fTotalCoefficient / nCount)
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Returns the index of the output grid interval holding fValue: 0 at or below
	''' mafOutputGrid(0), k for (mafOutputGrid(k-1), mafOutputGrid(k)], and 100 above the top. With
	''' a grid from 0 to 10 in steps of 0.1, 2.35 lies in (2.3, 2.4] and scores 24. Only whole
	''' numbers are returned.
	''' </summary>
	Public Function RescaleScore(ByVal fValue As Double) As Single
		'Purpose: Calculate the score.
		' (coefficient - min_coefficient) / (max_coefficient - min_coefficient)
		' This produces a percentile ranking of the coefficient value within the output  min and max - and not just what is seen in the distribution of the matrix.

		Dim sResult As String = ""

		Try
			Dim nCount As Integer

			' The matrix includes lower and upper bounds.
			If fValue <= mafOutputGrid(0) Then Return 0

			For nCount = 1 To GRID_POINTS
				If fValue > mafOutputGrid(nCount - 1) And fValue <= mafOutputGrid(nCount) Then
					Return nCount
				End If
			Next nCount

			Return 100
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Chooses the training rows and marks them in the data table's Use column, which GetSortedData
	''' and GetSortedTargetPerBin filter on. In local mode, or when nSize is below 1.05 times
	''' nNumSamples, every row is copied and marked and nSize is returned; 1000 rows against 980
	''' wanted is under 1029, so all are kept. Otherwise nNumSamples distinct rows are drawn at
	''' random and marked by Rec = index + 1. Rows not drawn keep their existing Use value.
	''' </summary>
	Public Function ResizeDataSet(ByVal afDataSetIn As Single(,), ByVal abConditionIn As Boolean(,), _
				ByVal afTargetIn() As Single, ByRef afDataSetOut As Single(,), ByRef abConditionOut As Boolean(,), _
				ByRef afTargetOut() As Single, ByVal nSize As Integer, _
				ByVal nNumSamples As Integer, ByVal sUniqueID As String, ByVal bLong As Boolean) As Integer
		'Purpose: Get a new smaller sized data set for training (2005-07-14).
		'Note: If this function was not called for LoadMatrix, then nNumSamples=nSize. The function returns a temporary data set in local format,
		'if the function was called for training. If called for data mining, then this would be the full data set in Global mode and less than 
		'MAX_RECORDS in Local mode.

		Dim sResult As String = ""

		Try
			Dim abSelected() As Boolean
			Dim nCount As Integer
			Dim nRange As Integer
			Dim nLowerRange As Integer
			Dim nRand As Integer
			Dim nInput As Integer
			Dim sTable As String

			Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()

			sTable = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)

			If nSize < 1.05 * nNumSamples Or Not mbGlobal Then
				afDataSetOut = CType(afDataSetIn.Clone(), Single(,))
				abConditionOut = CType(abConditionIn.Clone(), Boolean(,))
				afTargetOut = CType(afTargetIn.Clone(), Single())
				oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Use] = True")
				oConn.Close()
				oConn.Dispose()
				Return nSize
			End If

			nRange = nSize - 1
			nLowerRange = 0

			Try     ' Catch possible MEMORY EXCEPTION
				ReDim abSelected(nRange)
				ReDim afTargetOut(nNumSamples - 1)
				ReDim afDataSetOut(mnNumInputs - 1, nNumSamples - 1)
				ReDim abConditionOut(mnNumInputs - 1, nNumSamples - 1)
				ReDim abConditionOut(mnNumInputs - 1, nNumSamples - 1)

				For nCount = 0 To nNumSamples - 1
PickSample:
					Randomize()
					' Draws a uniform index from 0 to nRange. An index already taken sends control
					' back to draw again, so picks are without replacement and slow down as the
					' selection fills.
					nRand = CInt(Int((nRange - nLowerRange + 1) * Rnd()) + nLowerRange)
					If Not abSelected(nRand) Then
						For nInput = 0 To mnNumInputs - 1
							afDataSetOut(nInput, nCount) = afDataSetIn(nInput, nRand)
						Next nInput
						For nInput = 0 To mnNumInputs - 1
							abConditionOut(nInput, nCount) = abConditionIn(nInput, nRand)
						Next nInput
						afTargetOut(nCount) = afTargetIn(nRand)
						oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Use] = True WHERE [Rec] = " & CType(nRand + 1, String))
						abSelected(nRand) = True
					Else
						GoTo PickSample
					End If
					If nCount Mod 250 = 0 Then RaiseEvent Message("", TL("%1%", Format(((nCount / nNumSamples) * 100), "#.00")))
				Next nCount

				' GRID_POINTS formats as 100.00, reporting completion.
				RaiseEvent Message("", TL("%1%", Format(GRID_POINTS, "#.00")))
				oConn.Close()
				oConn.Dispose()

				Return nNumSamples
			Catch oMemErr As System.OutOfMemoryException
				MsgBox(TL("Try collecting fewer data samples (use a smaller data collection period and/or symbol list)."), MsgBoxStyle.Exclamation, TL("Insufficient memory"))
				Throw New VelnoMex.CException(Err.Number, Err.Description, oMemErr)
			End Try
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Builds each input's bins and statistics, then the output grid. Ordinary inputs read their
	''' Use-marked values, sorted, from the database and are cut into bins with about equal counts
	''' of condition-true samples. Type 1 and 2 inputs get fixed bins for the values 0, 1 and 2,
	''' filled from the in-memory afDataSet. CalculateStatistics adds spread and quartiles, and
	''' mafOutputGrid is laid out evenly between the lowest and highest bin average. Quit ends it
	''' early.
	''' </summary>
	Public Sub CreateGrid(ByVal afDataSet(,) As Single, ByVal afTarget() As Single, _
				ByVal abCondition(,) As Boolean, ByVal lSize As Long, ByVal anInputTypes() As Integer, _
				ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal sSymbol As String)
		'Purpose: Create the new grid on the population of input data (2005-07-14).
		'The data set in local format is created earlier. It contains up to MAX_RECORDS samples.

		Dim sResult As String = ""
		Dim afUniqueSet() As Single
		Dim abUniqueCondition() As Boolean
		Dim afUniqueTarget() As Single
		Dim lNow As Integer

		Try
			Dim fMin As Single
			Dim fMax As Single
			Dim fMinScale As Single
			Dim fMaxScale As Single
			Dim fValue As Single
			Dim lInput As Integer
			Dim lBin As Integer
			Dim lSample As Integer
			Dim lBinTot As Integer
			Dim sMsg As String
			Dim lLine As Integer
			Dim lIndex As Integer
			Dim lBins As Integer
			Dim lSampleBinTot As Integer
			Dim lTotSamples As Integer

			' For each of the inputs, find the input range and the cutoff values.
			ReDim mafOutputGrid(GRID_POINTS)
			ReDim mabPerf(mnNumInputs - 1)
			SetBinArray(anInputTypes)
			ReDim mafGrid(mnNumInputs - 1, mnGridPoints - 1)
			Dim afMatrix(mnNumInputs - 1, mnMaxBins - 1) As Single
			ReDim matVariableStats(mnNumInputs - 1)
			For lInput = 0 To mnNumInputs - 1
				lBins = manBins(lInput)
				ReDim matVariableStats(lInput).afAvg(lBins - 1)
				ReDim matVariableStats(lInput).afMedian(lBins - 1)
				ReDim matVariableStats(lInput).afMax(lBins - 1)
				ReDim matVariableStats(lInput).afMin(lBins - 1)
				ReDim matVariableStats(lInput).afBinHigh(lBins - 1)
				ReDim matVariableStats(lInput).afBinLow(lBins - 1)
				ReDim matVariableStats(lInput).anSamples(lBins - 1)
				ReDim matVariableStats(lInput).afStDev(lBins - 1)
				ReDim matVariableStats(lInput).afQuartileUp(lBins - 1)
				ReDim matVariableStats(lInput).afQuartileDown(lBins - 1)
				With matVariableStats(lInput)
					' There are nCount unique values where the condition is true in afUnique(lInput,)
					mabPerf(lInput) = Not (anInputTypes(lInput) = 1) And Not (anInputTypes(lInput) = 2)

					If mabPerf(lInput) Then
						lTotSamples = GetSortedData(sUniqueID, afUniqueSet, abUniqueCondition, afUniqueTarget, bLong, sSymbol, lInput + 1)
						If lTotSamples > 0 Then
							lSampleBinTot = 0
							For lSample = 0 To lTotSamples - 1
								If abUniqueCondition(lSample) Then lSampleBinTot += 1
							Next lSample
							' Per-bin quota: condition-true samples divided by the bin count,
							' rounded half to even.
							Dim nSamplesPerBin As Integer = CInt(lSampleBinTot / mnNumBins)
							lBinTot = 0
							lSample = 0
							fMin = 0
							fMax = 0
							fMinScale = Single.PositiveInfinity
							fMaxScale = Single.NegativeInfinity
							' During the walk, fMin sums targets, fMax sums input values and
							' fMinScale/fMaxScale track the target range. lSample counts
							' condition-true samples so far and lNow those in the open bin. When
							' lSample reaches the running threshold, the bin closes at the current
							' input value.
							For lLine = 0 To lTotSamples - 1
								If abUniqueCondition(lLine) Then
									lSample += 1
									lNow += 1
									fValue = afUniqueTarget(lLine)
									fMin += fValue
									fMax += afUniqueSet(lLine)
									fMinScale = Math.Min(fMinScale, fValue)
									fMaxScale = Math.Max(fMaxScale, fValue)
									If lSample >= nSamplesPerBin Then
										If lBinTot < mnNumBins - 1 Then
											' Only the first mnNumBins - 1 bins store an upper
											' boundary; the last bin is open above.
											mafGrid(lInput, lBinTot) = afUniqueSet(lLine)
										End If
										' Samples sharing the boundary value are pulled into the
										' closing bin, so equal input values never straddle two
										' bins.
										Do While lLine < lTotSamples - 1 AndAlso afUniqueSet(lLine + 1) = afUniqueSet(lLine)
											lLine += 1
											If abUniqueCondition(lLine) Then
												lSample += 1
												lNow += 1
												fValue = afUniqueTarget(lLine)
												fMin += fValue
												fMax += afUniqueSet(lLine)
												fMinScale = Math.Min(fMinScale, fValue)
												fMaxScale = Math.Max(fMaxScale, fValue)
											End If
										Loop
										' Bin record: the count, bounds from the grid as FindBin
										' uses them, the mean target in afAvg and the mean input
										' value in afMedian.
										.anSamples(lBinTot) = lNow
										If lBinTot = 0 Then
											.afBinLow(lBinTot) = Single.NegativeInfinity
										Else
											.afBinLow(lBinTot) = mafGrid(lInput, lBinTot - 1)
										End If
										If lBinTot = mnNumBins - 1 Then
											.afBinHigh(lBinTot) = Single.PositiveInfinity
										Else
											.afBinHigh(lBinTot) = mafGrid(lInput, lBinTot)
										End If
										.afAvg(lBinTot) = fMin / lNow
										.afMedian(lBinTot) = fMax / lNow
										.afMin(lBinTot) = fMinScale
										.afMax(lBinTot) = fMaxScale
										lBinTot += 1
										fMin = 0
										fMax = 0
										lNow = 0
										fMinScale = Single.PositiveInfinity
										fMaxScale = Single.NegativeInfinity
										nSamplesPerBin = 0
										' Next threshold = samples already placed plus one quota,
										' capped at the total. With 9 samples and 3 bins (quota
										' 3), bins close at samples 3, 6 and 9. If samples 3 and 4
										' share a value, the first bin takes sample 4 and the next
										' threshold becomes 7.
										For lIndex = 0 To lBinTot - 1
											nSamplesPerBin += .anSamples(lIndex)
										Next lIndex
										nSamplesPerBin += CInt(lSampleBinTot / mnNumBins)
										If nSamplesPerBin > lSampleBinTot Then nSamplesPerBin = lSampleBinTot
										' Stops once all mnNumBins bins are closed.
										If lBinTot = mnNumBins Then Exit For
									End If
								End If
							Next lLine
						End If
					Else
						' The values are 0 or 1, see that there are two bins - One for 0 and one for 1.  for + there are 3 bins.
						mafGrid(lInput, 0) = 0
						' Fixed boundaries 0, 1 (and 2 for type 2) make FindBin put the values 0,
						' 1 and 2 into bins 1, 2 and 3. SetBinArray already sized the grid for
						' these points.
						mafGrid(lInput, 1) = 1
						If anInputTypes(lInput) = 2 Then mafGrid(lInput, 2) = 2
						sMsg = TL("Creating Grid for " & IIf(bLong, "Long", "Short") & " Matrix (Variable " & (lInput + 1) & " of " & mnNumInputs & ").")
						For lBin = 0 To lBins - 1
							lSampleBinTot = 0
							fMin = 0
							lNow = 0
							fMinScale = Single.PositiveInfinity
							fMaxScale = Single.NegativeInfinity
							For lLine = 0 To lSize - 1
								' Counts a row only when its stored value equals the bin number
								' exactly and its condition is set.
								If afDataSet(lInput, lLine) = lBin AndAlso abCondition(lInput, lLine) Then
									fValue = afTarget(lLine)
									fMinScale = Math.Min(fMinScale, fValue)
									fMaxScale = Math.Max(fMaxScale, fValue)
									fMin += fValue
									lSampleBinTot += 1
								End If
								If lLine Mod 250 = 0 Then RaiseEvent Message(sMsg, TL("%1%", Format(((((lLine * (lBin + 1)) / (lSize * lBins)) * 100)), "#.00")))
							Next lLine
							If lSampleBinTot > 0 Then
								.afAvg(lBin) = fMin / lSampleBinTot
								.afMin(lBin) = fMinScale
								.afMax(lBin) = fMaxScale
								.anSamples(lBin) = lSampleBinTot
							End If
							' Equal low and high bounds mark a discrete bin, which
							' GetSortedTargetPerBin turns into an equality test.
							.afMedian(lBin) = lBin
							.afBinLow(lBin) = lBin
							.afBinHigh(lBin) = lBin
						Next lBin
					End If
					modMain.goProcess.DoEvents(True)
					If mbQuit Then Exit Sub
				End With
			Next lInput

			CalculateStatistics(sUniqueID, sSymbol, bLong)
			If mbQuit Then Exit Sub

			' Create the output mapping.
			fMinScale = Single.PositiveInfinity
			fMaxScale = Single.NegativeInfinity
			For lInput = 0 To mnNumInputs - 1
				With matVariableStats(lInput)
					For lBin = 0 To manBins(lInput) - 1
						fMinScale = Math.Min(.afAvg(lBin), fMinScale)
						fMaxScale = Math.Max(.afAvg(lBin), fMaxScale)
					Next lBin
				End With
			Next lInput

			For lBin = 0 To GRID_POINTS
				' 101 evenly spaced points. Averages ranging from -2 to 3 give a step of 0.05,
				' with point 40 at 0.
				mafOutputGrid(lBin) = CType(fMinScale + (fMaxScale - fMinScale) * lBin / 100, Single)
			Next lBin
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Loads the side's sample table into memory: afData and abCondition indexed (input, row),
	''' afTarget by row, from the InputN, ConditionN and Target columns. Returns 0 when the table is
	''' missing or has no matching rows, otherwise the COUNT(*) result. Global mode reads in blocks
	''' of 100000 by Rec and places block k's rows from index k * 100000. Rec values are therefore
	''' expected to run 1, 2, 3, ... without gaps.
	''' </summary>
	Public Function GetDataSet(ByVal sUniqueID As String, ByRef afData(,) As Single, _
				ByRef abCondition(,) As Boolean, ByRef afTarget() As Single, _
				ByVal bLong As Boolean, ByVal sSymbol As String) As Integer
		'Purpose: Set the local data set (2006-03-03). Up to MAX_RECORDS.

		Dim sResult As String = ""
		Dim lState As Integer

		Try
			Dim bExists As Boolean
			Dim dtCurrent As DataTable
			Dim oCmd As OleDb.OleDbCommand
			Dim oConnDAO As OleDb.OleDbConnection
			Dim oConn As VelnoMex.CADOConnection
			Dim lColumns As Integer
			Dim lValues As Integer
			Dim lRows As Integer
			Dim lRow As Integer
			Dim lInput As Integer
			Dim sSQL As String
			Dim sMsg As String
			Dim sTable As String
			Dim lRecord As Integer

			sTable = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)

			oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
			oConn.Open()
			bExists = oConn.TableExists(sTable)
			oConn.Close()
			oConn.Dispose()
			If Not bExists Then
				Return 0
			End If
			oConnDAO = New OleDb.OleDbConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

			' The count sizes the arrays, so it uses the same symbol filter as the data query.
			sSQL = "SELECT COUNT (*) FROM [" & sTable & "]" & AddWhereStatement(sSymbol)

			oConnDAO.Open()
			oCmd = New OleDb.OleDbCommand(sSQL, oConnDAO)
			lRecord = CInt(oCmd.ExecuteScalar)
			oCmd.Dispose()
			oCmd = Nothing
			oConnDAO.Close()
			oConnDAO.Dispose()
			If lRecord <= 0 Then
				Return 0
			End If

			Try     ' Catch possible MEMORY EXCEPTION
				ReDim afData(mnNumInputs - 1, lRecord - 1)
				ReDim abCondition(mnNumInputs - 1, lRecord - 1)
				ReDim afTarget(lRecord - 1)
				oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
				oConn.Open()
				sSQL = "SELECT * FROM [" & sTable & "]" & AddWhereStatement(sSymbol)

				Do
					RaiseEvent Message("", TL("%1%", Format(0, "#.00")) & IIf(lState > 0, " (" & CStr(lState + 1) & ").", ""))

					' Collect the data in blocks to ensure we get all the data.
					lColumns = lState * 100000 ' Index of the first record to collect
					lValues = (lState + 1) * 100000 ' Index of the last record to collect

					' Global mode has no symbol filter, so the block condition opens the WHERE
					' clause. 250000 rows are read as (0, 100000], (100000, 200000] and (200000,
					' 300000], and the empty fourth block ends the loop.
					dtCurrent = oConn.GetDataTable(sSQL & IIf(mbGlobal, " WHERE [Rec] > " & lColumns & " AND [Rec] <= " & lValues, ""), sTable)
					If dtCurrent Is Nothing OrElse dtCurrent.Rows.Count = 0 Then Exit Do
					lRows = dtCurrent.Rows.Count

					For lRow = 0 To lRows - 1
						afTarget(lColumns + lRow) = CType(dtCurrent.Rows(lRow)("Target"), Single)
						For lInput = 1 To mnNumInputs
							afData(lInput - 1, lColumns + lRow) = CType(dtCurrent.Rows(lRow)("Input" & lInput), Single)
						Next lInput
						For lInput = 1 To mnNumInputs
							abCondition(lInput - 1, lColumns + lRow) = CType(dtCurrent.Rows(lRow)("Condition" & lInput), Boolean)
						Next lInput
						If lRow Mod 250 = 0 Then
							sMsg = TL("%1%", Format(((lRow / lRows) * 100), "#.00"))
							If lState > 0 Then sMsg &= " (" & (lState + 1) & ")."
							RaiseEvent Message("", sMsg)
						End If
					Next lRow
					dtCurrent.Dispose()
					dtCurrent = Nothing

					' Local mode reads the symbol's rows in one query, so a single pass is enough.
					If Not mbGlobal Then Exit Do
					lState += 1
				Loop

				oConn.Close()
				oConn.Dispose()

				RaiseEvent Message("", TL("%1%", Format(GRID_POINTS, "#.00")))

				Return lRecord
			Catch oMemErr As System.OutOfMemoryException
				MsgBox(TL("Try collecting fewer data samples (use a smaller data collection period and/or symbol list)."), MsgBoxStyle.Exclamation, TL("Insufficient memory"))
				Throw New VelnoMex.CException(Err.Number, Err.Description, oMemErr)
			End Try
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Reads one input's value, condition and target for Use-marked rows, sorted by input value
	''' ascending; CreateGrid's equal-count cut depends on that order. Whether WHERE or AND is used
	''' depends on whether AddWhereStatement already opened a WHERE (local mode). Returns the loop
	''' counter, which equals the row count after a full pass. When the query yields no table it is
	''' 0 and the arrays stay as passed in.
	''' </summary>
	Private Function GetSortedData(ByVal sUniqueID As String, ByRef afData() As Single, _
				ByRef abCondition() As Boolean, ByRef afTarget() As Single, _
				ByVal bLong As Boolean, ByVal sSymbol As String, ByVal nVariable As Integer) As Integer
		'Purpose: Get the sorted data (2005-07-14).

		Dim dtData As DataTable
		Dim sInput As String
		Dim sCond As String
		Dim sTarget As String
		Dim sSql As String
		Dim sResult As String
		Dim sTable As String

		Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
		Dim lRecord As Integer
		Dim lRows As Integer

		sResult = TL("Creating Grid for " & IIf(bLong, "Long", "Short") & " Matrix (Variable " & nVariable & " of " & mnNumInputs & ").")

		sInput = "Input" & nVariable
		sCond = "Condition" & nVariable
		sTarget = "Target"
		oConn.Open()

		sTable = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)
		sSql = "SELECT " & sInput & ", " & sCond & ", " & sTarget & " FROM [" & sTable & "]" & AddWhereStatement(sSymbol)
		sSql &= IIf(mbGlobal, " WHERE ", " AND ") & "USE = True"
		sSql &= " ORDER BY " & sInput & " ASC"

		dtData = oConn.GetDataTable(sSql, sTable)
		If dtData IsNot Nothing Then
			lRows = dtData.Rows.Count
			ReDim afData(lRows - 1)
			ReDim abCondition(lRows - 1)
			ReDim afTarget(lRows - 1)
			For lRecord = 0 To lRows - 1
				afTarget(lRecord) = CType(dtData.Rows(lRecord)(sTarget), Single)
				afData(lRecord) = CType(dtData.Rows(lRecord)(sInput), Single)
				abCondition(lRecord) = CType(dtData.Rows(lRecord)(sCond), Boolean)
				If lRecord Mod 250 = 0 Then RaiseEvent Message(sResult, TL("%1%", Format(((lRecord / lRows) * 100), "#.00")))
			Next lRecord
			RaiseEvent Message(sResult, TL("%1%", Format(GRID_POINTS, "#.00")))
			dtData.Dispose()
			dtData = Nothing
		End If

		oConn.Close()
		oConn.Dispose()

		Return lRecord

	End Function

	''' <summary>
	''' Returns the targets of one bin's condition-true, Use-marked rows, sorted ascending as
	''' CalculateStatistics needs for positional quartiles. A bin with equal bounds (a discrete
	''' input) becomes an equality test; otherwise bounds follow (low, high] with infinite sides
	''' left out. Returns 0 when the query fails, leaving afTarget as passed in.
	''' </summary>
	Private Function GetSortedTargetPerBin(ByVal sUniqueID As String, ByRef afTarget() As Single, _
				ByVal bLong As Boolean, ByVal sSymbol As String, ByVal nVariable As Integer, _
				ByVal fBinLow As Single, ByVal fBinHigh As Single) As Integer
		'Purpose: Get the sorted target for each bin (2005-07-14).
		Dim dtData As DataTable
		Dim sSql As String
		Dim lRecord As Integer
		Dim nRows As Integer
		Dim sTable As String

		Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
		oConn.Open()

		sTable = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)
		sSql = "SELECT * FROM [" & sTable & "]" & AddWhereStatement(sSymbol)
		sSql &= IIf(mbGlobal, " WHERE ", " AND ") & "USE = True"

		If fBinLow = fBinHigh Then
			sSql &= " AND Input" & CType(nVariable, String) & " = " & modDBUtils.NumericToUS(fBinHigh)
		Else
			If Not Single.IsNegativeInfinity(fBinLow) Then sSql &= " AND Input" & CType(nVariable, String) & " > " & modDBUtils.NumericToUS(fBinLow)
			If Not Single.IsPositiveInfinity(fBinHigh) Then sSql &= " AND Input" & CType(nVariable, String) & " <= " & modDBUtils.NumericToUS(fBinHigh)
		End If
		sSql &= " AND Condition" & CType(nVariable, String) & " = True"
		sSql &= " ORDER BY Target ASC"
		dtData = oConn.GetDataTable(sSql, sTable)
		If dtData IsNot Nothing Then
			nRows = dtData.Rows.Count
			ReDim afTarget(nRows - 1)
			For lRecord = 0 To nRows - 1
				afTarget(lRecord) = CType(dtData.Rows(lRecord)("Target"), Single)
			Next lRecord
			dtData.Dispose()
			dtData = Nothing
		End If

		oConn.Close()
		oConn.Dispose()

		Return nRows

	End Function

	''' <summary>
	''' Returns " WHERE Symbol = '...'" in local mode and an empty string in global mode. Callers
	''' that add further conditions choose WHERE or AND on the same mbGlobal test.
	''' </summary>
	Public Function AddWhereStatement(ByVal sSymbol As String) As String
		'Purpose: To add the where string (2008-03-31).

		Dim sResult As String = ""

		Try
			Dim sWhere As String = ""
			If Not mbGlobal Then sWhere &= " WHERE Symbol = '" & modDBUtils.SQLFixup(sSymbol) & "'"
			Return sWhere
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Function

	''' <summary>
	''' Setting this resizes nothing. The next SetBinArray, CreateGrid, load or PerformTraining
	''' sizes the arrays from the new value.
	''' </summary>
	Public Property Inputs() As Short
		Get
			Dim sResult As String = ""

			Try
				Return mnNumInputs
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Short)
			mnNumInputs = nValue
		End Set
	End Property

	''' <summary>
	''' SetBinArray reads this for ordinary inputs, and CreateGrid uses it as the number of
	''' equal-count bins.
	''' </summary>
	Public Property NumBins() As Short
		Get
			Dim sResult As String = ""

			Try
				Return mnNumBins
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Short)
			mnNumBins = nValue
		End Set
	End Property

	''' <summary>
	''' Evolve breeds pairs 0-1, 2-3, ... from the first Population individuals and writes that many
	''' children.
	''' </summary>
	Public Property Population() As Integer
		Get
			Dim sResult As String = ""

			Try
				Return mnPopulation
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Integer)
			mnPopulation = nValue
		End Set
	End Property

	''' <summary>
	''' Survivors keep their slots each epoch; only slots from Survivors onward are replaced and
	''' mutated.
	''' </summary>
	Public Property Survivors() As Short
		Get
			Dim sResult As String = ""

			Try
				Return mnSurvivors
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Short)
			mnSurvivors = nValue
		End Set
	End Property

	''' <summary>
	''' A percentage, compared with Rnd() * 100 in Evolve.
	''' </summary>
	Public Property MutationRate() As Short
		Get
			Dim sResult As String = ""

			Try
				Return mnMutationRate
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Short)
			mnMutationRate = nValue
		End Set
	End Property

	Public Property ConvergenceStop() As Integer
		Get
			Dim sResult As String = ""

			Try
				Return mnConvergenceStop
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Integer)
			mnConvergenceStop = nValue
		End Set
	End Property

	''' <summary>
	''' Upper limit on epochs in PerformTraining, and the size of its certainty array.
	''' </summary>
	Public Property Epochs() As Integer
		Get
			Dim sResult As String = ""

			Try
				Return mnNumEpochs
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Integer)
			mnNumEpochs = nValue
		End Set
	End Property

	Public Property MaxSamples() As Integer
		Get
			Dim sResult As String = ""

			Try
				Return mnMaxSamples
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Integer)
			mnMaxSamples = nValue
		End Set
	End Property

	Public Property WarmUp() As Integer
		Get
			Dim sResult As String = ""

			Try
				Return mnWarmUp
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Integer)
			mnWarmUp = nValue
		End Set
	End Property

	''' <summary>
	''' Sets the flag that CreateGrid, CalculateStatistics and PerformTraining poll. It must be
	''' cleared before a new run, since PerformTraining returns at once while it is set.
	''' </summary>
	Public Sub Quit(ByVal bStop As Boolean)
		Dim sResult As String = ""

		Try
			mbQuit = bStop
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub

	''' <summary>
	''' Database file for all instance methods. Set it before any load, save or data call.
	''' </summary>
	Public Property Path() As String
		Get
			Dim sResult As String = ""

			Try
				Return msPath
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As String)
			msPath = nValue
		End Set
	End Property

	Public Property TrainFor() As enuTrainFor
		Get
			Dim sResult As String = ""

			Try
				Return mnTrainFor
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As enuTrainFor)
			mnTrainFor = nValue
		End Set
	End Property

	Public Property Automatic() As Boolean
		Get
			Dim sResult As String = ""

			Try
				Return mbAutomatic
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Boolean)
			mbAutomatic = nValue
		End Set
	End Property

	Public Property DataMining() As Boolean
		Get
			Dim sResult As String = ""

			Try
				Return mbDataMining
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Boolean)
			mbDataMining = nValue
		End Set
	End Property

	Public Property BackTest() As Boolean
		Get
			Dim sResult As String = ""

			Try
				Return mbBackTest
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Boolean)
			mbBackTest = nValue
		End Set
	End Property

	Public Property BarsPriorTo() As Integer
		Get
			Dim sResult As String = ""

			Try
				Return mnBarsPriorTo
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Integer)
			mnBarsPriorTo = nValue
		End Set
	End Property

	Public Property LastDate() As Date
		Get
			Dim sResult As String = ""

			Try
				Return mdLastDate
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Date)
			mdLastDate = nValue
		End Set
	End Property

	''' <summary>
	''' Created table schemas, INSERT value lists and WHERE clauses all follow this flag, so it must
	''' match the layout of tables that already exist.
	''' </summary>
	Public Property [Global]() As Boolean
		Get
			Dim sResult As String = ""

			Try
				Return mbGlobal
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Boolean)
			mbGlobal = nValue
		End Set
	End Property

	Public Property Manual() As Boolean
		Get
			Dim sResult As String = ""

			Try
				Return mbManual
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
			End Try
		End Get
		Set(ByVal nValue As Boolean)
			mbManual = nValue
		End Set
	End Property

	''' <summary>
	''' Stores the array reference, not a copy. SaveMatrixData later writes indices 1 to nLastEpoch,
	''' so the array needs at least nLastEpoch + 1 entries.
	''' </summary>
	Public Sub SetCertainty(ByVal nLastEpoch As Integer, ByVal afCertainty() As Single)
		Dim sResult As String = ""

		Try
			mnLastEpoch = nLastEpoch
			mafCertainty = afCertainty
		Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sResult)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sResult, False)
		End Try
	End Sub
End Class
