' Loads and saves a neural network's weights, input grid, training history and per-input
' statistics in a Jet database at msPath, with one set of tables per network for the long side and
' one for the short side. LoadNetwork opens its own connection, checks through the helper queries
' that the stored network fits the requested symbol and date, then fills the weight, grid and
' certainty arrays one table at a time. It calls LoadNetworkStatistics on the same connection when
' data mining is on. SaveNetwork creates the tables first when no training iterations are stored
' yet. The table schemas follow the mbGlobal, mbDynamic and mbCluster flags, and the same flags
' must hold when loading.
Imports VelnoMex
Imports VelnoMex.modDBUtils
Imports VelnoMex.modFileUtils
Imports VelnoMex.modStringUtils
Imports VelnoMex.modMiningUtils
Imports VelnoMex.modDataTableUtils
Imports ZenveLor.modOTError
Imports VelnoMex.CADOConnection
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

Partial Public Class CNeuralNetwork
  Implements Runtime.Serialization.ISerializable

#Region "Constants"
#End Region


#Region "Code"
#Region "Older"
#Region "Private Variables"
#End Region

#Region "LoadNetwork"
  ''' <summary>
  ''' Fills matVariableStats with one binned row set per input, reading the tables named
  ''' sUniqueID_Stats1 up to sUniqueID_StatsN with a -L or -S suffix. For example, with ID "NN1" and
  ''' bLong True, the first input reads "NN1_Stats1-L". It returns False if any table it reads comes
  ''' back empty or throws. Reading stops silently at the first missing table, so inputs after that
  ''' one keep their previous contents and the result can still be True.
  ''' </summary>
  Public Function LoadNetworkStatistics(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dEndDate As Date, ByVal nIndividual As Integer) As Boolean
    Dim sSQL As String
    Dim sTable As String
    Dim nInput As Integer
    Dim nBins As Integer
    Dim bSuccess As Boolean
    Dim nBin As Integer
    Dim dtTable As DataTable
    Dim sNativeInfo As String = String.Empty

    Try
      Try
        ReDim matVariableStats(mnNumInputs)
        bSuccess = True
        For nInput = 0 To mnNumInputs - 1
          If Not bSuccess Then
            Exit For
          End If
          ' Addition binds tighter than &, so nInput + 1 is worked out before it is joined to the
          ' name, giving 1-based table numbers.
          sTable = sUniqueID & "_Stats" & nInput + 1 & IIf(bLong, "-L", "-S")
          If Not oConn.TableExists(sTable) Then
            Exit For
          End If
          sSQL = "SELECT * FROM [" & sTable & "]"
          sSQL &= AddWhereStatement(sSymbol, #1/1/1970#, dEndDate, nIndividual, False)
          sSQL &= " ORDER BY BIN ASC"
          dtTable = oConn.GetDataTable(sSQL, sTable)

          If dtTable Is Nothing OrElse dtTable.Rows.Count = 0 Then
            bSuccess = False
            Exit For
          End If

          ' The bin count comes from the row count, so each input can have a different number of
          ' bins.
          nBins = dtTable.Rows.Count
          With matVariableStats(nInput)
            ReDim .afAvg(nBins - 1)
            ReDim .afBinHigh(nBins - 1)
            ReDim .afBinLow(nBins - 1)
            ReDim .afMax(nBins - 1)
            ReDim .afMin(nBins - 1)
            ReDim .afMedian(nBins - 1)
            ReDim .afQuartileDown(nBins - 1)
            ReDim .afQuartileUp(nBins - 1)
            ReDim .afStDev(nBins - 1)
            ReDim .anSamples(nBins - 1)

            For nBin = 0 To nBins - 1
              .anSamples(nBin) = CInt(dtTable.Rows(nBin)("Samples"))

              ' Bins with no samples keep the zero values that ReDim gives the new arrays.
              If .anSamples(nBin) > 0 Then
                .afAvg(nBin) = CSng(dtTable.Rows(nBin)("AvgTarget"))
                .afBinHigh(nBin) = CSng(dtTable.Rows(nBin)("BinHigh"))
                .afBinLow(nBin) = CSng(dtTable.Rows(nBin)("BinLow"))
                .afMax(nBin) = CSng(dtTable.Rows(nBin)("Max"))
                .afMin(nBin) = CSng(dtTable.Rows(nBin)("Min"))
                .afMedian(nBin) = CSng(dtTable.Rows(nBin)("Median"))
                .afQuartileDown(nBin) = CSng(dtTable.Rows(nBin)("LowerQuartile"))
                .afQuartileUp(nBin) = CSng(dtTable.Rows(nBin)("UpperQuartile"))
                .afStDev(nBin) = CSng(dtTable.Rows(nBin)("StDeviation"))
              End If
            Next
          End With
        Next
        If dtTable IsNot Nothing Then
          dtTable.Dispose()
          dtTable = Nothing
        End If
      Catch
        bSuccess = False
      End Try

      LoadNetworkStatistics = bSuccess
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Returns True only when a stored network matches the request and every table it reads loads. A
  ''' network counts as out of date when neither its info table nor its grid table exists for the
  ''' chosen side, when a non-global network was not trained on sSymbol, or when a dynamic network
  ''' was not trained for dDate. In that case the network is reset and the function returns False.
  ''' bData reports whether stored data exists for the chosen side. bRegression is set only in
  ''' data-mining mode.
  ''' </summary>
  Public Function LoadNetwork(ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer, ByVal anInputTypes() As Integer, ByRef bData As Boolean, ByRef bRegression As Boolean) As Boolean
    Dim oConn As CADOConnection
    Dim bNetworkOutOfDate As Boolean
    Dim dtTable As DataTable
    Dim sTable As String
    Dim sSQL As String
    Dim nRow, nCol As Integer
    Dim bLongInfo, bShortInfo, bLongGrid, bShortGrid, bLongData, bShortData As Boolean
    Dim dStartDate, dEndDate As Date
    Dim bLoaded As Boolean = True
    Dim sNativeInfo As String = String.Empty

    Try
      ' Opens the Jet 4.0 OLE DB database file at msPath in shared mode. The connection is closed
      ' on each early return below.
      oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
      oConn.Open()

      Call CheckNetworkExistance(oConn, sUniqueID, bLongInfo, bShortInfo, bLongGrid, bShortGrid, bLongData, bShortData)

      ' IIf returns Object, so CBool converts the chosen side's flag back to a Boolean.
      If Not CBool(IIf(bLong, bLongInfo Or bLongGrid, bShortInfo Or bShortGrid)) Then
        bNetworkOutOfDate = True
      End If

      If Not mbGlobal AndAlso Not IsTrainedSymbol(oConn, sUniqueID, sSymbol) Then
        bNetworkOutOfDate = True
      End If

      If mbDynamic AndAlso Not IsTrainedDate(oConn, sUniqueID, dDate) Then
        bNetworkOutOfDate = True
      End If

      If bNetworkOutOfDate Then
        ResetNetwork()
        oConn.Close()
        oConn.Dispose()

        LoadNetwork = False
        Exit Function
      End If

      bData = CBool(IIf(bLong, bLongData, bShortData))

      dStartDate = #1/1/1970#
      dEndDate = dDate

      Try
        ' mabPerf gets mnNumInputs + 1 elements, one per row of the grid table or per entry of
        ' anInputTypes.
        ReDim mabPerf(mnNumInputs)

        If Not mbDataMining Then
          If Not bNetworkOutOfDate Then
            sTable = sUniqueID & IIf(bLong, LONG_INPUTLAYER_TABLE, SHORT_INPUTLAYER_TABLE)

            sSQL = "SELECT * FROM [" & sTable & "]"
            sSQL &= AddWhereStatement(sSymbol, dStartDate, dEndDate, nIndividual, False)
            sSQL &= " ORDER BY ID ASC"
            dtTable = oConn.GetDataTable(sSQL, sTable)
            If dtTable Is Nothing OrElse dtTable.Rows.Count = 0 Then
              ResetNetwork()
              If dtTable IsNot Nothing Then
                dtTable.Dispose()
              End If
              dtTable = Nothing
              oConn.Close()
              oConn.Dispose()
              LoadNetwork = False
              Exit Function
            End If

            ' Each input-layer row fills one row of mafWih, in ID order. Columns H1 to Hn go to
            ' indices 0 to n-1. With 4 inputs and 3 hidden neurons the array is 5 by 3, so a table
            ' with more than 5 rows throws and the Catch below resets the network.
            ReDim mafWih(mnNumInputs, mnNumHiddenNeurons - 1)
            ReDim mafWho(mnNumHiddenNeurons)
            ReDim mafNet(mnNumHiddenNeurons - 1)
            ReDim mafGrid(mnNumInputs, GRID_POINTS + 1)

            If mbExtraLayer Then
              ReDim mafWhh(mnNumHiddenNeurons, mnNumHiddenNeuronsTwo - 1)
              ' With a second hidden layer, mafWho is sized again to hold the output weights of
              ' that layer instead of the first.
              ReDim mafWho(mnNumHiddenNeuronsTwo)
              ReDim mafNet2(mnNumHiddenNeuronsTwo - 1)
            End If

            For nRow = 0 To dtTable.Rows.Count - 1
              'ReadIn Arrays from Database, so we don't have to recalculate them each time;
              For nCol = 1 To mnNumHiddenNeurons
                mafWih(nRow, nCol - 1) = CSng(dtTable.Rows(nRow)("H" & nCol))
              Next
            Next
            dtTable.Dispose()
            dtTable = Nothing

            If mbExtraLayer Then
              sTable = sUniqueID & IIf(bLong, LONG_HIDDENLAYER_TABLE, SHORT_HIDDENLAYER_TABLE)

              sSQL = "SELECT * FROM [" & sTable & "]"
              sSQL &= AddWhereStatement(sSymbol, dStartDate, dEndDate, nIndividual, False)
              sSQL &= " ORDER BY ID ASC"

              dtTable = oConn.GetDataTable(sSQL, sTable)
              ' Unlike the empty input-layer case, these early returns do not call ResetNetwork,
              ' so the arrays already filled keep their loaded values.
              If dtTable Is Nothing Then
                oConn.Close()
                oConn.Dispose()
                LoadNetwork = False
                Exit Function
              End If

              For nRow = 0 To dtTable.Rows.Count - 1
                'ReadIn Arrays from Database, so we don't have to recalculate them each time;
                For nCol = 1 To mnNumHiddenNeuronsTwo
                  mafWhh(nRow, nCol - 1) = CSng(dtTable.Rows(nRow)("H" & nCol))
                Next
              Next

              dtTable.Dispose()
              dtTable = Nothing
            End If

            sTable = sUniqueID & IIf(bLong, LONG_OUTPUTLAYER_TABLE, SHORT_OUTPUTLAYER_TABLE)

            sSQL = "SELECT * FROM [" & sTable & "]"
            sSQL &= AddWhereStatement(sSymbol, dStartDate, dEndDate, nIndividual, False)
            sSQL &= " ORDER BY ID ASC"

            dtTable = oConn.GetDataTable(sSQL, sTable)
            If dtTable Is Nothing Then
              oConn.Close()
              oConn.Dispose()
              LoadNetwork = False
              Exit Function
            End If

            For nRow = 0 To dtTable.Rows.Count - 1
              mafWho(nRow) = CSng(dtTable.Rows(nRow)("OUT"))
            Next
            dtTable.Dispose()
            dtTable = Nothing

            sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)

            sSQL = "SELECT * FROM [" & sTable & "]"
            sSQL &= AddWhereStatement(sSymbol, dStartDate, dEndDate, nIndividual, False)
            ' Sorting by Epoch in descending order puts the highest epoch in row 0, and that value
            ' sizes the certainty arrays.
            sSQL &= " ORDER BY Epoch DESC"
            mnLastEpoch = -1

            dtTable = oConn.GetDataTable(sSQL, sTable)
            If dtTable Is Nothing Then
              oConn.Close()
              oConn.Dispose()
              LoadNetwork = False
              Exit Function
            End If
            If dtTable.Rows.Count > 0 Then
              mnLastEpoch = CInt(dtTable.Rows(0)("Epoch"))
            End If

            ' When the info table has no rows, mnLastEpoch stays -1, and ReDim to -1 gives empty
            ' arrays.
            ReDim mafCertainty(mnLastEpoch)
            If mbValidation Then
              ReDim mafCertaintyValidation(mnLastEpoch)
            End If
            If mbGeneralization Then
              ReDim mafCertaintyGeneralization(mnLastEpoch)
            End If

            For nRow = 0 To dtTable.Rows.Count - 1
              ' Certainties are stored by epoch number rather than by row position, so any epoch
              ' with no row keeps 0.
              mafCertainty(CInt(dtTable.Rows(nRow)("Epoch"))) = CSng(dtTable.Rows(nRow)("Certainty"))
              If mbValidation Then
                mafCertaintyValidation(CInt(dtTable.Rows(nRow)("Epoch"))) = CSng(dtTable.Rows(nRow)("ValidationCertainty"))
              End If
              If mbGeneralization Then
                mafCertaintyGeneralization(CInt(dtTable.Rows(nRow)("Epoch"))) = CSng(dtTable.Rows(nRow)("GeneralizationCertainty"))
              End If
            Next
            dtTable.Dispose()
            dtTable = Nothing

          End If


          ' The grid table is optional. Without it, mabPerf is derived from the input types as in
          ' the data-mining branch.
          sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)

          If oConn.TableExists(sTable) Then


            sSQL = "SELECT * FROM [" & sTable & "]"
            sSQL &= AddWhereStatement(sSymbol, dStartDate, dEndDate, nIndividual, False)
            sSQL &= " ORDER BY ID ASC"

            dtTable = oConn.GetDataTable(sSQL, sTable)
            If dtTable Is Nothing Then
              oConn.Close()
              oConn.Dispose()
              LoadNetwork = False
              Exit Function
            End If

            For nRow = 0 To dtTable.Rows.Count - 1
              ' Jet stores a true BIT as -1, so any nonzero Perf value loads as True.
              mabPerf(nRow) = (CInt(dtTable.Rows(nRow)("Perf")) <> 0)
              For nCol = 0 To GRID_POINTS
                mafGrid(nRow, nCol) = CSng(dtTable.Rows(nRow)("Bound" & nCol))
              Next nCol

            Next
            dtTable.Dispose()
            dtTable = Nothing
          Else
            For nRow = 0 To anInputTypes.Length - 1
              ' An input is flagged unless its type is 1 or 2. For example, types {0, 1, 2, 3}
              ' give {True, False, False, True}.
              mabPerf(nRow) = (anInputTypes(nRow) <> 1) And (anInputTypes(nRow) <> 2)
            Next
          End If
        Else ' Data Mining
          For nRow = 0 To anInputTypes.Length - 1
            mabPerf(nRow) = (anInputTypes(nRow) <> 1) And (anInputTypes(nRow) <> 2)
          Next

        End If

        If mbDataMining Then
          ' Statistics use the same open connection, so this call has to come before the
          ' connection is closed below.
          bRegression = LoadNetworkStatistics(oConn, bLong, sUniqueID, sSymbol, dEndDate, nIndividual)
        End If

      Catch
        ResetNetwork()
        bLoaded = False
      End Try

      oConn.Close()
      oConn.Dispose()

      ' Errors inside the inner Try reset the network and return False.
      LoadNetwork = bLoaded
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
#End Region

  ' sTable = The table name WITHOUT the uniqueID extension
  Private Function GetDataTable(ByVal oConn As CADOConnection, ByVal sTable As String, ByVal sOrderField As String, ByRef dtData As DataTable) As Boolean
    ' Returns False and sets dtData to Nothing when the query yields nothing or no rows. On True,
    ' the caller owns dtData and must dispose of it. sTable is used exactly as passed, and no ID
    ' is prefixed.
    Dim sSQL As String

    sSQL = "SELECT * FROM [" & sTable & "]"
    sSQL &= " ORDER BY " & sOrderField & " ASC"

    dtData = oConn.GetDataTable(sSQL, sTable)
    If dtData Is Nothing OrElse dtData.Rows.Count = 0 Then
      If dtData IsNot Nothing Then
        dtData.Dispose()
      End If
      dtData = Nothing

      Return False
    End If

    Return True
  End Function

#Region "SaveNetwork"

  ''' <summary>
  ''' Saves the current network for one side. The number of stored iterations decides whether the
  ''' tables exist yet. If none are found, all tables are created before SaveNetworkData writes to
  ''' them.
  ''' </summary>
  Public Sub SaveNetwork(ByVal bLong As Boolean, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dEndDate As Date, ByVal nIndividual As Integer)
    Dim oConn As CADOConnection
    Dim sInfoTable As String
    Dim nNoOfIterations As Integer
    Dim bHasInfoTable As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      sInfoTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)

      ' The iteration count is read from the file at msPath before this method opens its own
      ' connection.
      nNoOfIterations = GetNoOfIterations(msPath, sUniqueID, bLong, sSymbol, dEndDate, nIndividual)
      bHasInfoTable = nNoOfIterations > 0

      oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
      oConn.Open()

      Try
        If Not bHasInfoTable Then
          Call CreateAllTables(oConn, bLong, sUniqueID)
        End If
        Call SaveNetworkData(oConn, bLong, sUniqueID, sSymbol, dEndDate, nIndividual, bHasInfoTable, nNoOfIterations)
      Finally
        oConn.Close()
        oConn.Dispose()
      End Try
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Drops the input, hidden, output, grid and info tables of one side, in that order, skipping any
  ''' table that does not exist. The statistics tables are not touched here.
  ''' </summary>
  Private Sub DeleteAllTables(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
    Dim sTable As String

    sTable = sUniqueID & IIf(bLong, LONG_INPUTLAYER_TABLE, SHORT_INPUTLAYER_TABLE)
    If oConn.TableExists(sTable) Then
      oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
    End If

    sTable = sUniqueID & IIf(bLong, LONG_HIDDENLAYER_TABLE, SHORT_HIDDENLAYER_TABLE)
    If oConn.TableExists(sTable) Then
      oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
    End If

    sTable = sUniqueID & IIf(bLong, LONG_OUTPUTLAYER_TABLE, SHORT_OUTPUTLAYER_TABLE)
    If oConn.TableExists(sTable) Then
      oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
    End If

    sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
    If oConn.TableExists(sTable) Then
      oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
    End If

    sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
    If oConn.TableExists(sTable) Then
      oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
    End If
  End Sub

#Region "Create Tables"

  ''' <summary>
  ''' Data mining uses only the statistics tables. Otherwise all five network tables are created,
  ''' and each creator skips a table that already exists.
  ''' </summary>
  Public Sub CreateAllTables(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
    Dim sNativeInfo As String = String.Empty

    Try
      If Not mbDataMining Then
        Call CreateInputLayerTable(oConn, bLong, sUniqueID)
        Call CreateHiddenLayerTable(oConn, bLong, sUniqueID)
        Call CreateOutputLayerTable(oConn, bLong, sUniqueID)
        Call CreateGridTable(oConn, bLong, sUniqueID)
        Call CreateInfoTable(oConn, bLong, sUniqueID)
      Else
        Call CreateStatTables(oConn, bLong, sUniqueID)
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

#Region "Sub-Routines"
  ''' <summary>
  ''' Builds the part of the ID column definition that follows "[ID] INT", plus the key columns that
  ''' the flags require. If global, not dynamic and not clustered, the result is "PRIMARY KEY NOT
  ''' NULL", so ID alone is the key. If not global and dynamic, the result is " NOT NULL, [SYMBOL]
  ''' TEXT(255) NOT NULL, [DATE] DATE NOT NULL".
  ''' </summary>
  Private Function CreateNecessaryFields() As String
    Dim sFields As String

    If mbGlobal And Not mbDynamic And Not mbCluster Then
      sFields = "PRIMARY KEY"
    End If

    ' sFields may still be Nothing here, and concatenating with Nothing gives just the right-hand
    ' text.
    sFields &= " NOT NULL"
    If Not mbGlobal Then
      sFields &= ", [SYMBOL] TEXT(255) NOT NULL"
    End If
    If mbDynamic Then
      sFields &= ", [DATE] DATE NOT NULL"
    End If
    If mbCluster Then
      sFields &= ", [INDIVIDUAL] INT NOT NULL"
    End If
    Return sFields
  End Function

  ''' <summary>
  ''' Builds the leading INSERT values for the same optional columns, in the same SYMBOL, DATE,
  ''' INDIVIDUAL order as CreateNecessaryFields. Each value ends in ", " so the caller can append
  ''' more. For example, non-global symbol AB in cluster 3 gives "'AB', 3, ".
  ''' </summary>
  Private Function AddNecessaryFields(ByVal sSymbol As String, ByVal dEndDate As Date, ByVal nIndividual As Integer) As String
    Dim sFields As String

    sFields = ""
    If Not mbGlobal Then
      sFields &= "'" & SQLFixup(sSymbol) & "', "
    End If
    If mbDynamic Then
      ' The date is written as a #...# Jet date literal in US format, whatever the machine's
      ' locale.
      sFields &= "#" & DateFormatToUS(dEndDate) & "#, "
    End If
    If mbCluster Then
      sFields &= nIndividual & ", "
    End If
    Return sFields
  End Function

  ''' <summary>
  ''' Adds a composite primary key of sFirstField plus whichever SYMBOL, DATE and INDIVIDUAL columns
  ''' the flags added. It skips exactly the case where CreateNecessaryFields already made ID the
  ''' primary key.
  ''' </summary>
  Private Sub CreateConstraint(ByVal oConn As CADOConnection, ByVal sTable As String, ByVal sFirstField As String, ByVal sConstraint As String)
    Dim sSQL As String

    If mbGlobal And Not mbDynamic And Not mbCluster Then
      Exit Sub
    End If
    sSQL = "ALTER TABLE [" & sTable & "] ADD CONSTRAINT " & sConstraint & " PRIMARY KEY ([" & sFirstField & "]"
    If Not mbGlobal Then
      sSQL &= ", [SYMBOL]"
    End If
    If mbDynamic Then
      sSQL &= ", [DATE]"
    End If
    If mbCluster Then
      sSQL &= ", [INDIVIDUAL]"
    End If
    sSQL &= ")"
    oConn.ExecuteNonQuery(sSQL)
  End Sub

  ''' <summary>
  ''' The H1 to Hn columns, with n equal to mnNumHiddenNeurons, match the names LoadNetwork reads
  ''' into mafWih. An existing table is kept as it is, even if its neuron count differs.
  ''' </summary>
  Private Sub CreateInputLayerTable(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
    Dim nNeuron As Short
    Dim sSQL, sTable As String

    sTable = sUniqueID & IIf(bLong, LONG_INPUTLAYER_TABLE, SHORT_INPUTLAYER_TABLE)
    If oConn.TableExists(sTable) Then
      Exit Sub
    End If

    sSQL = "CREATE TABLE [" & sTable & "] ([ID] INT " & CreateNecessaryFields()

    For nNeuron = 1 To mnNumHiddenNeurons
      sSQL &= ", [H" & nNeuron & "] FLOAT NOT NULL"
    Next
    sSQL &= ")"
    oConn.ExecuteNonQuery(sSQL)

    CreateConstraint(oConn, sTable, "ID", "Network")
  End Sub

  ''' <summary>
  ''' Only exists when there is a second hidden layer. Its H columns run to mnNumHiddenNeuronsTwo,
  ''' matching what LoadNetwork reads into mafWhh.
  ''' </summary>
  Private Sub CreateHiddenLayerTable(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
    Dim nNeuron As Short
    Dim sSQL, sTable As String

    If Not mbExtraLayer Then
      Exit Sub
    End If

    sTable = sUniqueID & IIf(bLong, LONG_HIDDENLAYER_TABLE, SHORT_HIDDENLAYER_TABLE)
    If oConn.TableExists(sTable) Then
      Exit Sub
    End If

    sSQL = "CREATE TABLE [" & sTable & "] ([ID] INT " & CreateNecessaryFields()

    For nNeuron = 1 To mnNumHiddenNeuronsTwo
      sSQL &= ", [H" & nNeuron & "] FLOAT NOT NULL"
    Next
    sSQL &= ")"
    oConn.ExecuteNonQuery(sSQL)

    CreateConstraint(oConn, sTable, "ID", "Network")
  End Sub

  ''' <summary>
  ''' Holds one OUT weight per ID row, which LoadNetwork reads into mafWho in ID order.
  ''' </summary>
  Private Sub CreateOutputLayerTable(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
    Dim sSQL, sTable As String

    sTable = sUniqueID & IIf(bLong, LONG_OUTPUTLAYER_TABLE, SHORT_OUTPUTLAYER_TABLE)
    If oConn.TableExists(sTable) Then
      Exit Sub
    End If

    sSQL = "CREATE TABLE [" & sTable & "] ([ID] INT " & CreateNecessaryFields()
    sSQL &= ", [OUT] FLOAT NOT NULL)"
    oConn.ExecuteNonQuery(sSQL)

    CreateConstraint(oConn, sTable, "ID", "Network")
  End Sub

  ''' <summary>
  ''' Creates a Perf bit column and GRID_POINTS + 1 bound columns, Bound0 to BoundGRID_POINTS, which
  ''' are the columns LoadNetwork reads into mafGrid.
  ''' </summary>
  Public Sub CreateGridTable(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal sUniqueID As String)
    Dim n As Short
    Dim sSQL, sTable As String
    Dim sNativeInfo As String = String.Empty

    Try
      sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
      If oConn.TableExists(sTable) Then
        Exit Sub
      End If

      sSQL = "CREATE TABLE [" & sTable & "] ([ID] INT " & CreateNecessaryFields()
      sSQL &= ", [Perf] BIT NOT NULL, "
      For n = 0 To GRID_POINTS
        sSQL &= "[Bound" & n & "] FLOAT NOT NULL, "
      Next
      ' Each column was appended with a trailing ", ", so the last two characters are cut before
      ' the closing parenthesis.
      sSQL = sSQL.Substring(0, sSQL.Length - 2) & ")"

      oConn.ExecuteNonQuery(sSQL)

      CreateConstraint(oConn, sTable, "ID", "Bounds")
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub
#End Region
#End Region
#End Region
#End Region


#End Region
End Class
