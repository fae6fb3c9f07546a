' Upgrades a scoring block's stored tables and settings from older layouts, one release step per
' Convert method; every table name is msUniqueID plus a suffix, and all changes go through
' CADOConnection as SQL built from strings with text escaped by SQLFixup. The first two steps move
' moving-average measurements between four separate names and a single "Moving Average" name that
' carries a Type parameter. The 2006 step turns the _Settings row into ini values and builds long
' and short networks from them. The later steps replace bounds tables with grid tables and add a
' TargetDate column to the data tables.
Option Strict Off
Option Explicit On

Imports VelnoMex
Imports Symbology
Imports VT_Regression
Imports VTStops110
Imports ZenveLor
Imports VTVBA110
Imports VTNeuralNetworkSolver110
Imports VTEditor110
Imports VTVotingEngineResource110
Imports C1.Win.C1TrueDBGrid.Design


'************************************************************************************
'CBlockScoring
'************************************************************************************
Partial Public Class CBlockScoring
  Inherits CStrategyBlockBase
  Implements Runtime.Serialization.ISerializable

#Region " Private methods "

  ''' <summary>
  ''' Folds the four moving-average measurement names into "Moving Average" with a Type parameter
  ''' row, then renames three indicator measurements to their shorter names.
  ''' </summary>
  Private Sub ConvertFrom2004R3to2005R1(ByVal oConn As CADOConnection)

    Dim saMATypes() As String = {"Moving Average (Exponential)", "Moving Average (Simple)", _
                                 "Moving Average (Triangular)", "Moving Average (Weighted)"}
    Dim saInds() As String = {"Highest High Price Indicator", "Highest Volume Indicator", "Lowest Low Price Indicator"}
    ' Matches saInds by index, so "Highest Volume Indicator" at index 1 becomes "Highest Volume".
    Dim saNewMeas() As String = {"Highest High Price", "Highest Volume", "Lowest Low Price"}
    ' Matches saMATypes by index, so the enum value stored for a row is the index of its old name;
    ' "Moving Average (Triangular)" at index 2 gets Type 2.
    Dim enuMATypes() As enuMAType = {enuMAType.enuExponential, enuMAType.enuSimple, enuMAType.enuTriangular, _
                                  enuMAType.enuWeighted}
    Dim sSQL As String
    Dim oData As DataTable
    Dim i, j As Integer
    Dim sMeasTable As String
    Dim sParamTable As String
    Dim sOrigName As String
    Dim sInd As String
    Dim sNewMeas As String

    'Change inds and meas names
    'Get all of the moving average and convert it to Parameters
    sMeasTable = msUniqueID & "_Measurements"
    sParamTable = msUniqueID & "_Parameters"
    For i = 0 To saMATypes.Length - 1
      'Get all of this type of MA
      sSQL = "SELECT * FROM [" & sMeasTable & "] WHERE Measurement='" & modDBUtils.SQLFixup(saMATypes(i)) & "'"
      oData = oConn.GetDataTable(sSQL, sMeasTable)
      If oData.Rows.Count > 0 Then
        For j = 0 To oData.Rows.Count - 1
          sOrigName = CStr(oData.Rows(j)("Name"))

          'Indidcate that this is a variable period measure
          sSQL = "UPDATE [" & sParamTable & "] SET Parameter = 1 WHERE Name='" & SQLFixup(sOrigName) & "' AND ParameterName='Periods'"
          oConn.ExecuteNonQuery(sSQL)
          ' Each moving average gains a Type row whose Value is the enum as an integer and whose
          ' Parameter flag is 0.
          sSQL = "INSERT INTO [" & sParamTable & "] ([Name], [Parameter], [ParameterName], [Value]) " & _
                  "VALUES ('" & SQLFixup(sOrigName) & "', 0, '" & SQLFixup("Type") & "', " & _
                    NumericToUS(CInt(enuMATypes(i))) & ")"
          oConn.ExecuteNonQuery(sSQL)

        Next
        'Change the measurement to Moving Average
        sSQL = "UPDATE [" & sMeasTable & "] SET Measurement = 'Moving Average' WHERE Measurement='" & modDBUtils.SQLFixup(saMATypes(i)) & "'"
        oConn.ExecuteNonQuery(sSQL)
      End If
      oData.Dispose()
    Next

    For i = 0 To saInds.Length - 1
      oData = oConn.GetDataTable("SELECT * FROM [" & sMeasTable & "] WHERE Measurement='" & modDBUtils.SQLFixup(saInds(i)) & "'", sMeasTable)
      If oData.Rows.Count > 0 Then
        ' The UPDATE renames every matching row at once, so only the first pass changes data.
        For j = 0 To oData.Rows.Count - 1
          sInd = modDBUtils.SQLFixup(saInds(i))
          sNewMeas = modDBUtils.SQLFixup(saNewMeas(i))
          sSQL = "UPDATE [" & sMeasTable & "] SET [" & sMeasTable & _
                 "].[Measurement] = '" & sNewMeas & "' WHERE ((([" & _
                 sMeasTable & "].[Measurement])='" & sInd & "'));"
          oConn.ExecuteNonQuery(sSQL)
        Next
      End If
      oData.Dispose()
    Next
  End Sub


  '2005 R1 => 2005 R2 E
  Private Sub ConvertFrom2005R1to2005R2E(ByVal oConn As CADOConnection)

    ' Indexes match enuMAType values, so a stored Type of 3 selects "Moving Average (Weighted)".
    Dim saMATypes(3) As String

    saMATypes(0) = "Moving Average (Exponential)"
    saMATypes(1) = "Moving Average (Simple)"
    saMATypes(2) = "Moving Average (Triangular)"
    saMATypes(3) = "Moving Average (Weighted)"


    Dim i As Integer
    Dim sMeasTable As String
    Dim sParamTable As String
    Dim sName As String
    Dim oData As DataTable
    Dim oParam As DataTable
    Dim sSQL As String
    Dim iType As Integer

    sMeasTable = msUniqueID & "_Measurements"
    sParamTable = msUniqueID & "_Parameters"
    ' With no measurements table there is nothing to convert, and the step does nothing.
    If oConn.TableExists(sMeasTable) Then
      sSQL = "SELECT * FROM [" & sMeasTable & "] WHERE [Measurement]='" & _
             "Moving Average" & "'"
      oData = oConn.GetDataTable(sSQL, sMeasTable)
      If oData.Rows.Count > 0 Then
        For i = 0 To oData.Rows.Count - 1
          sName = CStr(oData.Rows(i)("Name"))
          sSQL = "SELECT * FROM [" & sParamTable & "] WHERE [Name] = '" & SQLFixup(sName) & "' AND ParameterName = 'Type'"
          oParam = oConn.GetDataTable(sSQL, sParamTable)
          ' Measurements without a Type row keep the name "Moving Average".
          If oParam.Rows.Count > 0 Then
            ' Type must be 0 to 3; any other value makes the lookup into saMATypes throw.
            iType = CInt(oParam.Rows(0)("Value"))
            sSQL = "DELETE * FROM [" & sParamTable & "] WHERE [Name] = '" & SQLFixup(sName) & "' AND [ParameterName] = 'Type'"
            oConn.ExecuteNonQuery(sSQL)
            ' Periods goes back to a fixed period (Parameter 0), the reverse of the 2005 R1 step.
            sSQL = "UPDATE [" & sParamTable & "] SET Parameter = 0 WHERE Name='" & SQLFixup(sName) & "' AND ParameterName='Periods'"
            oConn.ExecuteNonQuery(sSQL)
            sSQL = "UPDATE [" & sMeasTable & "] SET [Measurement] = '" & SQLFixup(saMATypes(iType)) & "' WHERE Name='" & SQLFixup(sName) & "'"
            oConn.ExecuteNonQuery(sSQL)
          End If
          oParam.Dispose()
        Next
      End If
      oData.Dispose()
    End If
  End Sub

  ''' <summary>
  ''' Creates the 2006 tables if absent, runs ConvertToOT2006, then moves the single _Settings row
  ''' into the ini and rebuilds both networks from it.
  ''' </summary>
  Private Sub ConvertFrom2005R2Eto2006R1(ByVal oConn As CADOConnection, ByVal oIni As CIni)


    If (Not oConn.TableExists(msUniqueID & "_NNInputs")) Then
      CreateNNInputsTable2006(oConn)
    End If
    If (Not oConn.TableExists(msUniqueID & "_SystemParams")) Then
      CreateSystemParamsTable(oConn)
    End If

    'Convert from a Neural Network 2005 R2 E to a 2006 R1 model

    ConvertToOT2006(oConn, msUniqueID, False, msStrategyPath)

    Dim oData As DataTable

    'Fill in values from the _Settings table
    If (oConn.TableExists(msUniqueID & "_Settings")) Then
      ' Only the first row in Automatic order is read; any other rows are discarded when the table
      ' is dropped.
      oData = oConn.GetDataTable("SELECT * FROM [" & msUniqueID & "_Settings] ORDER BY Automatic ASC", msUniqueID & "_Settings")
      If oData.Rows.Count > 0 Then
        ' The old layout had one value per setting, so each one is written to both its Long and
        ' Short keys.
        oIni.SaveData("Settings", "AutomaticLong", CBool(oData.Rows(0)("Automatic")))
        oIni.SaveData("Settings", "AutomaticShort", CBool(oData.Rows(0)("Automatic")))
        oIni.SaveData("Settings", "TrainFor", CInt(oData.Rows(0)("TrainFor")))
        oIni.SaveData("Settings", "InputsLong", CInt(oData.Rows(0)("NoOfInputs")))
        oIni.SaveData("Settings", "InputsShort", CInt(oData.Rows(0)("NoOfInputs")))
        oIni.SaveData("Settings", "ExtraLayerLong", CBool(oData.Rows(0)("ExtraLayer")))
        oIni.SaveData("Settings", "ExtraLayerShort", CBool(oData.Rows(0)("ExtraLayer")))
        oIni.SaveData("Settings", "HiddenNeuronsLong", CInt(oData.Rows(0)("NoOfHidNeu")))
        oIni.SaveData("Settings", "HiddenNeuronsShort", CInt(oData.Rows(0)("NoOfHidNeu")))
        oIni.SaveData("Settings", "HiddenNeuronsExtraLong", CInt(oData.Rows(0)("NoOfHidNeu2")))
        oIni.SaveData("Settings", "HiddenNeuronsExtraShort", CInt(oData.Rows(0)("NoOfHidNeu2")))
        oIni.SaveData("Settings", "MaxSamplesLong", CInt(oData.Rows(0)("MaxSamples")))
        oIni.SaveData("Settings", "MaxSamplesShort", CInt(oData.Rows(0)("MaxSamples")))

        oIni.SaveData("Convergence", "Epochs", CInt(oData.Rows(0)("NumEpochs")))
        oIni.SaveData("Convergence", "Precision", CInt(oData.Rows(0)("Precision")))

        ' BackTest is stored as the inverse of the old TrainPeriod flag.
        oIni.SaveData("TrainPeriod", "BackTest", Not CBool(oData.Rows(0)("TrainPeriod")))
        oIni.SaveData("TrainPeriod", "NumBars", CInt(oData.Rows(0)("BarsPriorTo")))
        oIni.SaveData("TrainPeriod", "LastDate", CDate(oData.Rows(0)("LastDate")))

        oIni.SaveData("Settings", "Global", CBool(oData.Rows(0)("Global")))

      End If
      oData.Dispose()
      oData = Nothing

      ' Both networks are built only after the ini holds the new values, so LoadINISettings reads
      ' what was just saved; True selects the long settings and False the short ones.
      moLongNN = New CNeuralNetwork
      moLongNN.Path = msStrategyPath
      LoadINISettings(moLongNN, oIni, True)

      moShortNN = New CNeuralNetwork
      moShortNN.Path = msStrategyPath

      LoadINISettings(moShortNN, oIni, False)
      ' The table is dropped only after its values reach the ini.
      oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Settings]")
    End If
    
  End Sub
  ''' <summary>
  ''' Converts the long bounds table and then the short one.
  ''' </summary>
  Private Sub ConvertFrom2006R1to2007R3A(ByVal oConn As CADOConnection)
    ' Convert to grid-based bounds management (new table structure)
    ConvertBoundsToGrid(oConn, True)
    ConvertBoundsToGrid(oConn, False)

  End Sub
  ''' <summary>
  ''' Reads a long or short bounds table into arrays, creates the grid table, writes one row per
  ''' bound and drops the old table.
  ''' </summary>
  Private Sub ConvertBoundsToGrid(ByVal oConn As CADOConnection, ByVal bLong As Boolean)
    Dim losSymbol() As String = Nothing
    Dim lExcludeID() As Integer = Nothing
    Dim lPerf() As Boolean = Nothing
    Dim cReturns() As Single = Nothing
    Dim cVolume() As Single = Nothing
    Dim sSQL As String
    Dim oData As DataTable
    Dim i, j As Integer

    Dim oNN As New CNeuralNetwork
    Dim sTable As String

    sTable = msUniqueID & "_Bounds-" & IIf(bLong, "L", "S")

    If oConn.TableExists(sTable) Then
      ' A bounds table without a SYMBOL column holds global bounds, so no symbol is written.
      oNN.Global = Not oConn.FieldExists(sTable, "SYMBOL")
      'The bounds may be in a random order
      sSQL = "SELECT * FROM [" & sTable & "]"
      ' Sorting by ID fixes the order in which rows are inserted into the grid table.
      sSQL &= " ORDER BY ID ASC"

      oData = oConn.GetDataTable(sSQL, sTable)
      ' An empty or missing result leaves the old bounds table in place.
      If oData Is Nothing Then Return
      If oData.Rows.Count = 0 Then Return

      ReDim lExcludeID(oData.Rows.Count - 1)
      ' ReDim Preserve on an array that is still Nothing just allocates it.
      ReDim Preserve lPerf(oData.Rows.Count - 1)
      ReDim Preserve cReturns(oData.Rows.Count - 1)
      ReDim Preserve cVolume(oData.Rows.Count - 1)
      If Not oNN.Global Then ReDim losSymbol(oData.Rows.Count - 1)

      For i = 0 To oData.Rows.Count - 1
        lExcludeID(i) = CInt(oData.Rows(i)("ID"))
        ' Any nonzero Perf becomes True.
        lPerf(i) = CInt(oData.Rows(i)("Perf")) <> 0
        ' LoBound fills cReturns and UpBound fills cVolume; these values seed the grid columns
        ' below.
        cReturns(i) = CSng(oData.Rows(i)("LoBound"))
        cVolume(i) = CSng(oData.Rows(i)("UpBound"))

        If oNN.Global = False Then
          losSymbol(i) = CStr(oData.Rows(i)("Symbol"))
        End If
      Next

      oData.Dispose()
      oData = Nothing

      'Create new tables
      oNN.CreateGridTable(oConn, bLong, msUniqueID)

      ' Each row is ID, then the symbol if bounds are not global, then Perf, then 101 grid values.
      For i = 0 To lPerf.Length - 1
        sSQL = modDBUtils.NumericToUS(lExcludeID(i)) & ", "
        If oNN.Global = False Then
          sSQL &= "'" & SQLFixup(losSymbol(i)) & "', "
        End If
        ' CStr of a Boolean writes the literal True or False into the VALUES list.
        sSQL &= CStr(lPerf(i)) & ", "
        ' Columns 0 to 49 take the lower bound (50 values) and columns 50 to 100 take the upper
        ' bound (51 values).
        For j = 0 To 100
          If j < 50 Then
            sSQL &= NumericToUS(cReturns(i)) & ", "
          Else
            sSQL &= NumericToUS(cVolume(i)) & ", "
          End If
        Next
        ' Removes the trailing ", " left by the loop.
        sSQL = sSQL.Substring(0, sSQL.Length - 2)

        'Neural Network
        sSQL = "INSERT INTO [" & msUniqueID & IIf(bLong, "_Grid-L", "_Grid-S") & "] VALUES(" & sSQL & ")"
        ' INSERT gives no column list, so the value order must match the column order of the table
        ' CreateGridTable made.
        oConn.ExecuteNonQuery(sSQL)
      Next

      ' The bounds table is dropped only after all grid rows are written.
      oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
    End If

  End Sub
  ''' <summary>
  ''' Adds TargetDate to both data tables and starts it equal to each row's Date, so existing rows
  ''' look ahead zero days.
  ''' </summary>
  Private Sub ConvertFrom2007R3Ato2007R4O(ByVal oConn As CADOConnection)
    Dim sTable As String

    'Lookahead Dates
    sTable = msUniqueID & "_Data-L"
    If oConn.TableExists(sTable) Then
      oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [TargetDate] DATE NOT NULL")
      oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [TargetDate] = [Date]")
    End If
    sTable = msUniqueID & "_Data-S"
    If oConn.TableExists(sTable) Then
      oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [TargetDate] DATE NOT NULL")
      oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [TargetDate] = [Date]")
    End If

  End Sub


  ''' <summary>
  ''' Creates the 2006 neural network inputs table with Number as its primary key, so input numbers
  ''' must be unique.
  ''' </summary>
  Private Sub CreateNNInputsTable2006(ByVal oConn As CADOConnection)

    Dim sSQL As String

    'IOs
    sSQL = "CREATE TABLE [" & msUniqueID & "_NNInputs] (" & _
          "[Number]             INT NOT NULL, " & _
          "[Measurement]         TEXT(255) NOT NULL, " & _
            "[Symbol]              TEXT(255) NOT NULL, " & _
            "[Tolerance]           INT NOT NULL, " & _
          "[Signal]              INT NOT NULL, " & _
          "[Type]                INT NOT NULL, " & _
            "Primary Key ([Number]))"
    oConn.ExecuteNonQuery(sSQL)

  End Sub

#End Region

#Region " Enums "
  ''' <summary>
  ''' Stored as integers 0 to 2.
  ''' </summary>
  Public Enum enuClusterMethod As Integer
    enuAverage = 0
    enuMinimum = 1
    enuMaximum = 2
  End Enum

  ''' <summary>
  ''' Implicit values 0 to 3 in this order, which the moving-average name arrays above rely on.
  ''' </summary>
  Private Enum enuMAType As Integer
    enuExponential
    enuSimple
    enuTriangular
    enuWeighted

  End Enum
#End Region

End Class
