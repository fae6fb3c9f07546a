' Loads per-symbol level rows from a database into parallel arrays, keeps them in a symbol-keyed
' sorted cache, and provides a Time Series Forecast indicator over closing prices. CSWLevels.Add
' opens the shared connection and calls CSWLevelData.CreateSWLevelData, which first checks the
' Symbols table and then has LoadData read the table named after the symbol in Date order. Reload
' re-runs LoadData on every cached entry using the same open-or-reuse connection rule.
' CTimeSeriesForecast passes the Periods parameter and the close array to indTimeSeriesForecast,
' then plots the result or returns it as entry-filter data. Most members wrap their body in a Try
' whose catch runs only when FilterNativeException returns True; it then logs and returns the
' type's default value.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' One symbol's records held as five parallel arrays, where position i in each array describes the
''' same database row. Instances come only from CreateSWLevelData because the constructor is
''' private.
''' </summary>
Public Class CSWLevelData
	Private msSymbol As String
	''' <summary>
	''' Number of rows loaded by the last LoadData; valid indexes into every array run from 0 to
	''' mnRecs - 1.
	''' </summary>
	Private mnRecs As Integer
	Private madDate() As Date
	Private mabUsesUpperLvl() As Boolean
	Private mafUpperLvl() As Single
	Private mabUsesLowerLvl() As Boolean
	Private mafLowerLvl() As Single

	''' <summary>
	''' Private so that a CSWLevelData exists only after its symbol has been found and its rows
	''' loaded.
	''' </summary>
	Private Sub New()
	End Sub

       ''' <summary>
       ''' Returns Nothing when the symbol has no row in Symbols, or when an exception is caught and
       ''' logged. The connection must already be open; Add and Reload open it.
       ''' </summary>
       Public Shared Function CreateSWLevelData(ByVal oConn As CADOConnection, ByVal sSymbol As String) As CSWLevelData

           Dim sMsg As String = String.Empty

           Try

               Dim sSQL As String
               Dim oReader As OleDb.OleDbDataReader
               Dim oData As CSWLevelData = Nothing

               ' Embedded double quotes are doubled so the symbol stays inside the SQL literal,
               ' e.g. AB"C becomes "AB""C".
               sSQL = "SELECT [Symbols].[Symbol] FROM [Symbols] " & _
                   "WHERE ((([Symbols].[Symbol])=""" & Replace(sSymbol, """", """""") & """));"

               oReader = oConn.GetDataReader(sSQL)

               If oReader.Read Then

                   oData = New CSWLevelData

                   ' The stored symbol is the value read back from the row, not the argument, and
                   ' LoadData uses it as a table name.
                   oData.msSymbol = oReader.GetString(oReader.GetOrdinal("Symbol"))

                   ' The lookup reader is closed before LoadData opens a second reader on the same
                   ' connection.
                   oReader.Close()

                   oData.LoadData(oConn)

               Else

                   oReader.Close()

               End If

               Return oData

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Function
           End Try

       End Function

	''' <summary>
	''' Replaces any earlier contents with every row of the table named by Symbol, ordered by Date
	''' so index order is date order. The name is placed inside square brackets unescaped. Reload
	''' calls this again on existing instances.
	''' </summary>
	Public Sub LoadData(ByVal oConn As CADOConnection)

           Dim sMsg As String = String.Empty

           Try

               Dim nArrSize As Integer
               Dim oReader As OleDb.OleDbDataReader
               Dim sSQL As String

               sSQL = "SELECT [" & Me.Symbol & "].* FROM [" & Me.Symbol & "] ORDER BY [" & Me.Symbol & "].[Date];"
               oReader = oConn.GetDataReader(sSQL)
               Try

               ' Arrays start with 100 slots and grow by 100 whenever they fill; mnRecs restarts
               ' at 0 so a reload overwrites from the start.
               nArrSize = 100
               mnRecs = 0

               ReDim madDate(nArrSize - 1)
               ReDim mabUsesUpperLvl(nArrSize - 1)
               ReDim mafUpperLvl(nArrSize - 1)
               ReDim mabUsesLowerLvl(nArrSize - 1)
               ReDim mafLowerLvl(nArrSize - 1)

               Do While oReader.Read
                   With oReader
                       madDate(mnRecs) = .GetDateTime(.GetOrdinal("Date"))
                       mabUsesUpperLvl(mnRecs) = .GetBoolean(.GetOrdinal("UpLevelIsNumeric"))
                       ' UpLevel is read as a 32-bit integer and widened to Single; Downlevel on
                       ' the next lines is handled the same way.
                       mafUpperLvl(mnRecs) = .GetInt32(.GetOrdinal("UpLevel"))
                       mabUsesLowerLvl(mnRecs) = .GetBoolean(.GetOrdinal("DownlevelIsNumeric"))
                       mafLowerLvl(mnRecs) = .GetInt32(.GetOrdinal("Downlevel"))
                   End With
                   mnRecs += 1

                   ' Growth happens right after a row fills the last slot, e.g. the 100th row
                   ' makes mnRecs 100, so all five arrays are resized to 200 before the next read.
                   If mnRecs = nArrSize Then
                       nArrSize += 100
                       ReDim Preserve madDate(nArrSize - 1)
                       ReDim Preserve mabUsesUpperLvl(nArrSize - 1)
                       ReDim Preserve mafUpperLvl(nArrSize - 1)
                       ReDim Preserve mabUsesLowerLvl(nArrSize - 1)
                       ReDim Preserve mafLowerLvl(nArrSize - 1)
                   End If
               Loop

               ' Trims each array to exactly mnRecs elements. With no rows, ReDim to -1 leaves
               ' zero-length arrays rather than Nothing.
               ReDim Preserve madDate(mnRecs - 1)
               ReDim Preserve mabUsesUpperLvl(mnRecs - 1)
               ReDim Preserve mafUpperLvl(mnRecs - 1)
               ReDim Preserve mabUsesLowerLvl(mnRecs - 1)
               ReDim Preserve mafLowerLvl(mnRecs - 1)

               Finally
               ' The Finally closes the reader even when a column read fails part-way through the
               ' loop.
               oReader.Close()
               End Try

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Sub
           End Try

       End Sub

	ReadOnly Property Symbol() As String
		Get

               Dim sMsg As String = String.Empty

               Try

                   Symbol = msSymbol

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

           End Get

	End Property

	''' <summary>
	''' Count of rows from the last load, which is also the length of each array after trimming.
	''' </summary>
	ReadOnly Property NumRecs() As Integer
		Get

               Dim sMsg As String = String.Empty

               Try

                   NumRecs = mnRecs

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

		End Get

	End Property

	''' <summary>
	''' Default indexed property, so oData(i) returns the date of row i. An index outside 0 to
	''' NumRecs - 1 throws inside the Try; if that is logged, the default Date is returned.
	''' </summary>
	Default ReadOnly Property [Date](ByVal nIndex As Integer) As Date
		Get

               Dim sMsg As String = String.Empty

               Try

                   [Date] = madDate(nIndex)

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

		End Get

	End Property

	''' <summary>
	''' Per-row flag read from UpLevelIsNumeric, indexed like Date.
	''' </summary>
	ReadOnly Property UsesUpperLvl(ByVal nIndex As Integer) As Boolean
		Get

               Dim sMsg As String = String.Empty

               Try

                   UsesUpperLvl = mabUsesUpperLvl(nIndex)

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

		End Get

	End Property

	''' <summary>
	''' Returns a copy of the whole upper-level array, so a caller editing the result leaves the
	''' stored values unchanged.
	''' </summary>
	ReadOnly Property ArrUpperLvl() As Single()
		Get

               Dim sMsg As String = String.Empty

               Try

                   ' Clone returns Object; Option Strict Off allows the implicit conversion back
                   ' to Single().
                   ArrUpperLvl = mafUpperLvl.Clone

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

		End Get

	End Property

	''' <summary>
	''' Upper level of one row, indexed like Date.
	''' </summary>
	ReadOnly Property UpperLvl(ByVal nIndex As Integer) As Single
		Get
               Dim sMsg As String = String.Empty

               Try

                   UpperLvl = mafUpperLvl(nIndex)

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

           End Get

	End Property

	''' <summary>
	''' Copy of the lower-level array, made the same way as ArrUpperLvl.
	''' </summary>
	ReadOnly Property ArrLowerLvl() As Single()
		Get

               Dim sMsg As String = String.Empty

               Try

                   ArrLowerLvl = mafLowerLvl.Clone

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

           End Get

	End Property

	''' <summary>
	''' Lower level of one row, indexed like Date.
	''' </summary>
	ReadOnly Property LowerLvl(ByVal nIndex As Integer) As Single
		Get

               Dim sMsg As String = String.Empty

               Try

                   LowerLvl = mafLowerLvl(nIndex)

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

           End Get

	End Property

	''' <summary>
	''' Per-row flag read from DownlevelIsNumeric.
	''' </summary>
	ReadOnly Property UsesLowerLvl(ByVal nIndex As Integer) As Boolean
		Get

               Dim sMsg As String = String.Empty

               Try

                   UsesLowerLvl = mabUsesLowerLvl(nIndex)

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

           End Get

	End Property

End Class

''' <summary>
''' Cache of CSWLevelData keyed by symbol in a SortedList. Integer positions follow sorted key
''' order, so they can shift whenever a symbol is added or removed.
''' </summary>
Public Class CSWLevels : Implements IDisposable

       Private moSWLevelData As System.Collections.SortedList
	Private moSWLevelsConn As CADOConnection
	''' <summary>
	''' When False, Add and Reload open the connection and close it again. When True, they open it
	''' only if it is closed and leave it open.
	''' </summary>
	Private mbLeaveDBOpen As Boolean

	Public Sub Dispose() Implements IDisposable.Dispose

           Dim sMsg As String = String.Empty

           Try

               ' Close is called here only when mbLeaveDBOpen is True; Dispose on the next line
               ' runs either way. The fields are then cleared.
               If mbLeaveDBOpen Then moSWLevelsConn.Close()

               moSWLevelsConn.Dispose()

               moSWLevelsConn = Nothing

               moSWLevelData = Nothing

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Sub
           End Try

       End Sub

	''' <summary>
	''' Re-reads the rows of every cached symbol in index order over one connection. Cached
	''' CSWLevelData references held elsewhere see the new data because they are updated in place.
	''' </summary>
	Public Sub Reload()

           Dim sMsg As String = String.Empty

           Try

               Dim nIndex As Integer

               ' With mbLeaveDBOpen False the connection is always opened. With it True, it is
               ' opened only when its State is Closed.
               If Not mbLeaveDBOpen Then
                   moSWLevelsConn.Open()
               ElseIf moSWLevelsConn.State = ConnectionState.Closed Then
                   moSWLevelsConn.Open()
               End If

               For nIndex = 0 To moSWLevelData.Count - 1
                   CType(moSWLevelData.GetByIndex(nIndex), CSWLevelData).LoadData(moSWLevelsConn)
               Next

               ' Closed again only in the open-per-call mode, matching the open step above.
               If Not mbLeaveDBOpen Then moSWLevelsConn.Close()

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Sub
           End Try

       End Sub

	''' <summary>
	''' Entry at a sorted position, e.g. with symbols B and A loaded, index 0 is A.
	''' </summary>
	Default ReadOnly Property Item(ByVal nIndex As Integer) As CSWLevelData
		Get
               Dim sMsg As String = String.Empty

               Try
                   Item = CType(moSWLevelData.GetByIndex(nIndex), CSWLevelData)
               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

           End Get

	End Property

	Default ReadOnly Property Item(ByVal sSymbol As String) As CSWLevelData
		Get

               Dim sMsg As String = String.Empty

               Try

                   ' SortedList returns Nothing for a key it does not hold, so a missing symbol
                   ' gives Nothing without raising an exception.
                   Item = CType(moSWLevelData.Item(sSymbol), CSWLevelData)

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

		End Get

	End Property

	''' <summary>
	''' Looks up a symbol and loads it first when it is absent and bAdd is True. When bAdd is False
	''' the result is Nothing. When Add returns -1 the lookup after it also yields Nothing.
	''' </summary>
	Default ReadOnly Property Item(ByVal sSymbol As String, ByVal bAdd As Boolean) As CSWLevelData
		Get

               Dim sMsg As String = String.Empty

               Try

                   If Not moSWLevelData.Contains(sSymbol) Then

                       If bAdd Then
                           Add(sSymbol)
                       Else
                           Return Nothing
                       End If

                   End If

                   Item = CType(moSWLevelData.Item(sSymbol), CSWLevelData)

               Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                           "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
                   Exit Property
               End Try

           End Get

	End Property

       ''' <summary>
       ''' Loads one symbol into the cache and returns its sorted position, or -1 when Symbols has
       ''' no such row. Adding a symbol already loaded throws inside the Try; if the catch logs it,
       ''' Add returns 0.
       ''' </summary>
       Public Function Add(ByVal sSymbol As String) As Integer

           Dim sMsg As String = String.Empty

           Try

               If moSWLevelData.Contains(sSymbol) Then
                   ' The message is passed through TL before it is raised.
                   Throw New System.Exception(TL("Unable to add symbol " & sSymbol & ". Symbol is already loaded."))
               End If

               If Not mbLeaveDBOpen Then
                   moSWLevelsConn.Open()
               ElseIf moSWLevelsConn.State = ConnectionState.Closed Then
                   moSWLevelsConn.Open()

               End If

               Dim oData As CSWLevelData
               oData = CSWLevelData.CreateSWLevelData(moSWLevelsConn, sSymbol)

               ' The failure path closes the connection under the same rule as success, so
               ' open-per-call mode does not leave it open.
               If oData Is Nothing Then

                   If mbLeaveDBOpen = False Then
                       moSWLevelsConn.Close()
                   End If
                   Return -1

               End If

               ' The cache key is the argument as given, while the object's Symbol is the value
               ' read from the database.
               moSWLevelData.Add(sSymbol, oData)

               If Not mbLeaveDBOpen Then moSWLevelsConn.Close()

               ' The position is read after insertion because it depends on the other keys, e.g.
               ' with A and C loaded, adding B returns 1.
               Return IndexOf(sSymbol)

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Function
           End Try

       End Function

	''' <summary>
	''' IndexOfKey gives -1 for a symbol not in the cache.
	''' </summary>
	Public Function IndexOf(ByVal sSymbol As String) As Integer
		Dim sMsg As String = String.Empty

           Try

               IndexOf = moSWLevelData.IndexOfKey(sSymbol)

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Function
           End Try

	End Function

	Public Sub Remove(ByVal sSymbol As String)

           Dim sMsg As String = String.Empty

           Try

               ' SortedList.Remove does nothing when the key is absent, so removing an unknown
               ' symbol is not an error.
               moSWLevelData.Remove(sSymbol)

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Sub
           End Try

       End Sub

	Public Function Contains(ByVal sSymbol As String) As Boolean

           Dim sMsg As String = String.Empty

           Try

               Contains = moSWLevelData.Contains(sSymbol)

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Function
           End Try

	End Function

End Class

''' <summary>
''' Indicator that computes the Time Series Forecast on closing prices through the indicator library
''' and either plots it or returns it for entry filtering.
''' </summary>
Public Class CTimeSeriesForecast
	Inherits CIndicatorBase

	Public Sub New()
		InitializeDescription("Time Series Forecast", "TSF", "The least-squares line over the periods carried one bar forward.")
		InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
		' One parameter, Periods, typed as a period, with a default of 14.
		InitializeParameters(1, New String() {"Periods"}, _
		                     New enuParamType() {enuParamType.enuParamTypePeriod}, _
		                     New Single() {14})
		' One display line, labelled TSF.
		InitializeDisplaySettings(1, New String() {"TSF"})
	End Sub

	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

           Dim sMsg As String = String.Empty

           Try

               ' Rejects any Periods value under two, including fractions such as 1.5, and returns
               ' the message through the ByRef argument.
               If ParameterValue(0) < 2 Then
                   sErrorDescription = "Periods cannot be less than two."
                   Return False
               End If
               Return True

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Function
           End Try

       End Function

       ''' <summary>
       ''' Despite its name, nIndex holds the period count. Plotting starts at that bar, e.g. with
       ''' Periods 14 the line runs from bar 14 to NumRec - 1. Nothing is drawn when
       ''' indTimeSeriesForecast returns False.
       ''' </summary>
       Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

           Dim sMsg As String = String.Empty

           Try
               Dim nIndex As Integer
               Dim asyData() As Single
               Dim asyForecast() As Single

               ' CInt rounds to the nearest integer with ties to even, so 14.5 becomes 14.
               nIndex = CInt(MyBase.ParameterValue(0))
               asyData = oDP.ArrClose

               With oDP
                   ' The whole range from bar 0 to the last bar is passed, and the forecast is
                   ' returned through asyForecast.
                   If oIndicators.indTimeSeriesForecast(0, .NumRec - 1, nIndex, asyData, asyForecast) = True Then
                       oPlot.PlotFullIndicator(nIndex, .NumRec - 1, asyForecast, manLineColor(0), MyBase.LineStyle(0), MyBase.LineWidth(0), asyForecast, asyForecast)
                       ' The forecast is passed as both arguments, so the automatic scale is
                       ' fitted to the forecast values alone.
                       oPlot.PlotFullScaleAuto(asyForecast, asyForecast)
                   End If
               End With

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Sub
           End Try

       End Sub

	''' <summary>
	''' The long and short outputs get separate copies of the same forecast, and bSeperateArrays is
	''' set to False to say they are not distinct series. The return value is the library call's
	''' success flag.
	''' </summary>
	Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

           Dim sMsg As String = String.Empty

           Try
               Dim nIndex As Integer
               Dim asyData() As Single
               Dim bReturn As Boolean
               Dim asyForecast() As Single


               nIndex = CInt(ParameterValue(0))
               asyData = oDP.ArrClose

               With oDP
                   ' Uses the same call and range as Plot, so both paths see the same forecast for
                   ' a given parameter value.
                   bReturn = oIndicators.indTimeSeriesForecast(0, .NumRec - 1, nIndex, asyData, asyForecast)
                   afLongIndicator = asyForecast.Clone
                   afShortIndicator = asyForecast.Clone
                   bSeperateArrays = False

                   Return bReturn
               End With

           Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                       "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg)
               Exit Function
           End Try

       End Function

   End Class
