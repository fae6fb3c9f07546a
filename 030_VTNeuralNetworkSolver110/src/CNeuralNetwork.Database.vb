' Creates, fills, removes and reports on the tables that store a trained network in a Jet
' database, one set per unique ID and per long or short side. Every table name is the unique ID
' plus a long or short suffix, and the per-input statistics tables are numbered from 1 with an
' "-L" or "-S" ending. SaveNetworkData writes the instance's weight arrays, grid, per-epoch
' certainties and, in data-mining mode, the bin statistics, into tables that must already exist.
' CreateInfoTable and CreateStatTables make the info and statistics tables. PrepareTableForUpdate
' clears one symbol and individual before a rewrite. DeleteNetwork drops tables, and
' CheckNetworkExistance and GetNetworkInfo report which tables exist and turn them into readable
' summaries.
Option Strict Off
Option Explicit On

Imports VelnoMex
Imports ZenveLor
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices

Partial Public Class CNeuralNetwork
    Implements ISerializable

#Region "Database"
    ''' <summary>
    ''' Create network data table to be stored in the database.
    ''' </summary>
    ''' <param name="oConn"></param>
    ''' <param name="bLong"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub CreateInfoTable(ByVal oConn As CADOConnection, _
                                ByVal bLong As Boolean, ByVal sUniqueID As String)
        Dim sSql As String
        Dim sTable As String

        ' The same ID-plus-suffix name is rebuilt in SaveNetworkData, DeleteNetwork and
        ' CheckNetworkExistance, so the bLong flag must match across these calls.
        sTable = sUniqueID + IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
        ' An existing table keeps the columns it was first created with. Inserts from
        ' SaveNetworkData fit it only while mbValidation and mbGeneralization have the values they
        ' had at creation.
        If Not oConn.TableExists(sTable) Then
            'Create table where each individual contains a separate input layer
            sSql = "CREATE TABLE [" + sTable + "] ([Epoch] INT " + CreateNecessaryFields()
            sSql &= ", [Certainty] FLOAT NOT NULL"
            ' Validation comes before generalization both here and in the insert, so the
            ' positional VALUES list lines up.
            If mbValidation Then sSql &= ", [ValidationCertainty] FLOAT NOT NULL"
            If mbGeneralization Then sSql &= ", [GeneralizationCertainty] FLOAT NOT NULL"
            sSql &= ")"
            oConn.ExecuteNonQuery(sSql)
            
            ' Runs only when the table has just been created, so the constraint on Epoch is added
            ' once per table.
            CreateConstraint(oConn, sTable, "Epoch", "Info")
        End If
    End Sub
    
    ''' <summary>
    ''' Makes one statistics table per input, numbered from 1. With mnNumInputs = 3 and bLong True,
    ''' these are ID_Stats1-L, ID_Stats2-L and ID_Stats3-L, the same names SaveNetworkData fills and
    ''' DeleteNetwork drops.
    ''' </summary>
    Private Sub CreateStatTables(ByVal oConn As CADOConnection, _
                                 ByVal bLong As Boolean, ByVal sUniqueID As String)
        Dim nCount As Integer
        Dim sSql As String
        Dim sTable As String
        
        For nCount = 0 To mnNumInputs - 1
            'Stats Table
            sTable = sUniqueID & "_Stats" & nCount + 1 & IIf(bLong, "-L", "-S")
            If Not oConn.TableExists(sTable) Then
                ' Column order matches the stats insert in SaveNetworkData: bin number, the
                ' necessary fields, average, max, min, bin high, bin low, median, lower and upper
                ' quartile, standard deviation and sample count.
                sSql = "CREATE TABLE [" & sTable & "] ([Bin] INT " & CreateNecessaryFields()
                sSql &= ", [AvgTarget] FLOAT NOT NULL, [Max] FLOAT NOT NULL, [Min] FLOAT NOT NULL"
                sSql &= ", [BinHigh] FLOAT NOT NULL, [BinLow] FLOAT NOT NULL"
                sSql &= ", [Median] FLOAT NOT NULL, [LowerQuartile] FLOAT NOT NULL"
                sSql &= ", [UpperQuartile] FLOAT NOT NULL, [StDeviation] FLOAT NOT NULL"
                sSql &= ", [Samples] INT NOT NULL)"
                
                oConn.ExecuteNonQuery(sSql)
                
                ' Only a newly made table gets the constraint on Bin; existing tables are skipped
                ' entirely.
                CreateConstraint(oConn, sTable, "Bin", "Stats")
            End If
        Next
    End Sub
    
    ''' <summary>
    ''' Saves parameters associated with the network.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub SaveNetworkData(ByVal oConn As CADOConnection, _
                                ByVal bLong As Boolean, _
                                ByVal sUniqueID As String, _
                                ByVal sSymbol As String, ByVal dEndDate As Date, _
                                ByVal nIndividual As Integer, _
                                ByVal bUpdate As Boolean, _
                                Optional ByVal nEpoch As Integer = 0)
        ' Any error ends the save and is logged and passed on to SaveNetwork. Rows already
        ' inserted stay in the tables, because nothing here wraps them in a transaction.
        Dim sNativeInfo As String = ""
        Try
            Dim nLayerNeurons As Short
            Dim nNeuron As Integer, nInput As Integer
            Dim sValues As String, sSql As String, sTable As String
            
            Dim nOutput As Integer, nEp As Integer
            Dim nEpoch1 As Integer, nEpoch2 As Integer

            ' In data-mining mode no weights, grid or epoch certainties are written; only the
            ' statistics block further down can run.
            If Not mbDataMining Then
                'Save variable data
                sTable = sUniqueID & IIf(bLong, LONG_INPUTLAYER_TABLE, SHORT_INPUTLAYER_TABLE)
                ' In update mode this symbol's, date's and individual's old rows are deleted
                ' first, so the inserts below replace them instead of adding duplicates.
                If bUpdate Then PrepareTableForUpdate(oConn, sTable, sSymbol, dEndDate, nIndividual)
                
                ' The loop is inclusive of mnNumInputs, so one row more than there are inputs is
                ' written. With 4 inputs, rows 0 to 4 each carry the index, the necessary fields
                ' and one weight per hidden neuron.
                For nInput = 0 To mnNumInputs
                    ' The text from AddNecessaryFields is followed directly by the first weight,
                    ' so that text is the separator between those fields and the weights.
                    sValues = NumericToUS(nInput) & ", " & AddNecessaryFields(sSymbol, dEndDate, nIndividual)
                    For nNeuron = 0 To mnNumHiddenNeurons - 1
                        sValues &= NumericToUS(mafWih(nInput, nNeuron)) & ", "
                    Next
                    ' Drops the trailing ", " left by the last loop pass. For example, "..., 0.5,
                    ' 0.25, " becomes "..., 0.5, 0.25".
                    sValues = sValues.Substring(0, sValues.Length - 2)
                        
                    sSql = "INSERT INTO [" & sTable & "] VALUES(" & sValues & ")"
                    oConn.ExecuteNonQuery(sSql)
                Next
            
                ' The second hidden layer's matrix has mnNumHiddenNeurons + 1 rows, indices 0 to
                ' mnNumHiddenNeurons. Each row holds mnNumHiddenNeuronsTwo weights.
                If mbExtraLayer Then
                    'Save neurons data for the 2nd hidden layer
                    sTable = sUniqueID & IIf(bLong, LONG_HIDDENLAYER_TABLE, SHORT_HIDDENLAYER_TABLE)
                    If bUpdate Then PrepareTableForUpdate(oConn, sTable, sSymbol, dEndDate, nIndividual)
                    
                    For nNeuron = 0 To mnNumHiddenNeurons
                        sValues = NumericToUS(nNeuron) & ", " & AddNecessaryFields(sSymbol, dEndDate, nIndividual)
                        For nLayerNeurons = 0 To mnNumHiddenNeuronsTwo - 1
                            sValues &= NumericToUS(mafWhh(nNeuron, nLayerNeurons)) & ", "
                        Next
                        sValues = sValues.Substring(0, sValues.Length - 2)
                            
                        sSql = "INSERT INTO [" & sTable & "] VALUES(" & sValues & ")"
                        oConn.ExecuteNonQuery(sSql)
                    Next
                    
                    ' nLayerNeurons becomes the size of whichever layer feeds the output. The
                    ' output loop then writes that many plus one rows.
                    nLayerNeurons = mnNumHiddenNeuronsTwo
                Else
                    ' For example, with 8 hidden neurons and no extra layer, output rows 0 to 8
                    ' are written, nine in all.
                    nLayerNeurons = mnNumHiddenNeurons
                End If
                
                'Save neurons data for the output layer
                sTable = sUniqueID & IIf(bLong, LONG_OUTPUTLAYER_TABLE, SHORT_OUTPUTLAYER_TABLE)
                If bUpdate Then PrepareTableForUpdate(oConn, sTable, sSymbol, dEndDate, nIndividual)
                
                For nNeuron = 0 To nLayerNeurons
                    sValues = NumericToUS(nNeuron) & ", " & AddNecessaryFields(sSymbol, dEndDate, nIndividual)
                    ' The output table has a single weight column per row, so the trailing-comma
                    ' trimming used above is not needed here.
                    sValues &= NumericToUS(mafWho(nNeuron))
                    
                    sSql = "INSERT INTO [" & sTable & "] VALUES(" & sValues & ")"
                    oConn.ExecuteNonQuery(sSql)
                Next
            
                'Performance and Grid Table
                If Not bUpdate Then
                    For nInput = 0 To mnNumInputs
                        sValues = NumericToUS(nInput) & ", " & AddNecessaryFields(sSymbol, dEndDate, nIndividual)
                        sValues &= mabPerf(nInput) & ", "
                        
                        ' GRID_POINTS is inclusive, so each row carries GRID_POINTS + 1 grid
                        ' values after the performance value.
                        For nEp = 0 To GRID_POINTS
                            sValues &= NumericToUS(mafGrid(nInput, nEp)) & ", "
                        Next
                        
                        sValues = sValues.Substring(0, sValues.Length - 2)
                        
                        sSql = "INSERT INTO [" & sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
                        sSql &= "] VALUES(" & sValues & ")"
                        oConn.ExecuteNonQuery(sSql)
                    Next
                End If
            
                'Info Table
                sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
                If bUpdate Then PrepareTableForUpdate(oConn, sTable, sSymbol, dEndDate, nIndividual)
                
                ' Epochs are stored from 1, so index 0 of the certainty arrays is never saved.
                ' When mnLastEpoch is 0, the info table gets no rows.
                For nEp = 1 To mnLastEpoch
                    sValues = NumericToUS(nEp) & ", " & AddNecessaryFields(sSymbol, dEndDate, nIndividual)
                    sValues &= NumericToUS(mafCertainty(nEp))
                    If mbValidation Then sValues &= ", " & NumericToUS(mafCertaintyValidation(nEp))
                    If mbGeneralization Then sValues &= ", " & NumericToUS(mafCertaintyGeneralization(nEp))
                    
                    sSql = "INSERT INTO [" & sTable & "] VALUES(" & sValues & ")"
                    oConn.ExecuteNonQuery(sSql)
                Next nEp
            End If
            
            ' An update stops here, so statistics tables are written only on a first save. They
            ' are also skipped when no variable statistics were computed.
            If bUpdate Then Exit Sub
            If matVariableStats Is Nothing Then Exit Sub

            'Stats table
            If mbDataMining Then
                ' Bins are stored 1-based. If manBins(0) = 5, table ID_Stats1 receives Bin values
                ' 1 to 5, taken from array positions 0 to 4.
                For nInput = 0 To mnNumInputs - 1
                    sTable = sUniqueID & "_Stats" & nInput + 1 & IIf(bLong, "-L", "-S")

                    For nNeuron = 0 To manBins(nInput) - 1
                        sValues = NumericToUS(nNeuron + 1) & ", " & AddNecessaryFields(sSymbol, dEndDate, nIndividual)
                        With matVariableStats(nInput)
                            sValues &= NumericToUS(.afAvg(nNeuron)) & ", " & NumericToUS(.afMax(nNeuron)) & ", " & NumericToUS(.afMin(nNeuron)) & ", " & _
                            NumericToUS(.afBinHigh(nNeuron)) & ", " & NumericToUS(.afBinLow(nNeuron)) & ", " & NumericToUS(.afMedian(nNeuron)) & ", " & NumericToUS(.afQuartileDown(nNeuron)) & ", " & _
                            NumericToUS(.afQuartileUp(nNeuron)) & ", " & NumericToUS(.afStDev(nNeuron)) & ", " & NumericToUS(.anSamples(nNeuron))
                        End With

                        sSql = "INSERT INTO [" & sTable & "] VALUES(" & sValues & ")"
                        oConn.ExecuteNonQuery(sSql)
                    Next
                Next
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The log entry joins the managed stack trace with the native text gathered in
            ' sNativeInfo.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub
    
    ''' <summary>
    ''' Deletes this symbol's and individual's rows using a where clause from AddWhereStatement.
    ''' That clause gets a fixed early start date and dEndDate as its date bounds.
    ''' </summary>
    Private Sub PrepareTableForUpdate(ByVal oConn As CADOConnection, ByVal sTable As String, _
                                      ByVal sSymbol As String, ByVal dEndDate As Date, _
                                      ByVal nIndividual As Integer)
        Dim sSql As String
        
        sSql = "DELETE FROM [" & sTable & "]" & AddWhereStatement(sSymbol, New Date(1970, 1, 1), _
                                                                            dEndDate, nIndividual, False)
        oConn.ExecuteNonQuery(sSql)
    End Sub
    
    ''' <summary>
    ''' Removes both sides' tables, long before short. Each side opens and closes its own connection
    ''' inside DeleteNetwork.
    ''' </summary>
    Public Shared Sub DeleteResults(ByVal sPath As String, ByVal sUniqueID As String, ByVal bResume As Boolean)
        Dim sNativeInfo As String = ""

        Try
            DeleteNetwork(sPath, sUniqueID, True, bResume)
            DeleteNetwork(sPath, sUniqueID, False, bResume)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub
    
    ''' <summary>
    ''' The data table is always dropped. The grid, layer, info and statistics tables are dropped
    ''' only when bResume is False, so resuming keeps the trained state.
    ''' </summary>
    Public Shared Sub DeleteNetwork(ByVal sPath As String, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal bResume As Boolean)
        Dim sNativeInfo As String = ""
        Dim oConn As CADOConnection = Nothing
        
        Try
            ' Only Data Source varies. Share Deny None lets other connections have the same
            ' database file open at the same time.
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            Dim sTable As String, nStat As Integer
            
            oConn.Open()
            
            sTable = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)
            If oConn.TableExists(sTable) Then oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
            
            If Not bResume Then
                sTable = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
                If oConn.TableExists(sTable) Then oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
                
                sTable = sUniqueID & IIf(bLong, LONG_INPUTLAYER_TABLE, SHORT_INPUTLAYER_TABLE)
                If oConn.TableExists(sTable) Then oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")

                sTable = sUniqueID & IIf(bLong, LONG_HIDDENLAYER_TABLE, SHORT_HIDDENLAYER_TABLE)
                If oConn.TableExists(sTable) Then oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")

                sTable = sUniqueID & IIf(bLong, LONG_OUTPUTLAYER_TABLE, SHORT_OUTPUTLAYER_TABLE)
                If oConn.TableExists(sTable) Then oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
                
                sTable = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
                If oConn.TableExists(sTable) Then oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")

                ' Statistics tables are dropped in number order until the first missing number.
                ' With _Stats1 to _Stats3 present, three are dropped and the check for _Stats4
                ' ends the loop.
                While oConn.TableExists(sUniqueID & "_Stats" & nStat + 1 & IIf(bLong, "-L", "-S"))
                    oConn.ExecuteNonQuery("DROP TABLE [" & sUniqueID & "_Stats" & nStat + 1 & IIf(bLong, "-L", "-S") & "]")
                    nStat += 1
                End While
            End If
            
            oConn.Close()
            oConn.Dispose()
            ' Setting the reference to Nothing after the normal close keeps the Finally block from
            ' disposing it a second time.
            oConn = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        Finally
            ' The connection is still set here only when an exception left the normal close
            ' unreached.
            If oConn IsNot Nothing Then oConn.Dispose()
        End Try
    End Sub
    
    ''' <summary>
    ''' Works on the caller's already open connection and neither opens nor closes it. A network
    ''' counts as present when its info table exists, and statistics count as present when the table
    ''' numbered 1 exists.
    ''' </summary>
    Public Sub CheckNetworkExistance(ByVal oConn As CADOConnection, ByVal sUniqueID As String, _
                                     ByRef bLongNet As Boolean, ByRef bShortNet As Boolean, _
                                     ByRef bLongStat As Boolean, ByRef bShortStat As Boolean, _
                                     ByRef bLongData As Boolean, ByRef bShortData As Boolean)
        Dim sNativeInfo As String = ""
        
        Try
            bLongNet = oConn.TableExists(sUniqueID + LONG_INFO_TABLE)
            bShortNet = oConn.TableExists(sUniqueID + SHORT_INFO_TABLE)
            bLongStat = oConn.TableExists(sUniqueID + "_Stats1-L")
            bShortStat = oConn.TableExists(sUniqueID + "_Stats1-S")
            bLongData = oConn.TableExists(sUniqueID + LONG_DATA_TABLE)
            bShortData = oConn.TableExists(sUniqueID + SHORT_DATA_TABLE)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    Public Sub GetNetworkInfo(ByVal sPath As String, ByVal sUniqueID As String, ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer, _
                              ByRef bLong As Boolean, ByRef bShort As Boolean, ByRef sResultLong As String, ByRef sResultShort As String, _
                              ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork)
        Dim sNativeInfo As String = ""
        Dim oIni As CIni = Nothing
        Dim oADOXDB As dao.Database = Nothing
        Try
            ' This connection serves only the existence checks. It is closed and disposed before
            ' the certainty lookups and the DAO database open the file again.
            Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" + _
                                            "Jet OLEDB:Compact Without Replica Repair=False;" + _
                                            "Jet OLEDB:Create System Database=False;" + _
                                            "Jet OLEDB:Database Locking Mode=1;" + _
                                            "Jet OLEDB:Don't Copy Locale on Compact=False;" + _
                                            "Jet OLEDB:Encrypt Database=False;" + _
                                            "Jet OLEDB:Global Bulk Transactions=1;" + _
                                            "Jet OLEDB:Global Partial Bulk Ops=2;" + _
                                            "Jet OLEDB:Registry Path=;" + _
                                            "Jet OLEDB:SFP=False;" + _
                                            "Jet OLEDB:System database=;" + _
                                            "Extended Properties=;" + _
                                            "Mode=Share Deny None;" + _
                                            "Persist Security Info=False;" + _
                                            "Data Source=" & sPath)
            Dim sTable As String
            Dim bLongStat As Boolean, bShortStat As Boolean
            Dim bLongData As Boolean, bShortData As Boolean
            Dim bComputedLongVarStats As Boolean, bComputedShortVarStats As Boolean
            Dim bLongInputColumn As Boolean, bShortInputColumn As Boolean
            Dim nLayerNeurons As Integer, nNeuron As Integer
            Dim nLongFinalEpoch As Integer, nShortFinalEpoch As Integer
            Dim nLongSamples As Integer, nShortSamples As Integer, nThresh As Integer
            Dim sSql As String

            Dim nLongOutliers As Integer, nShortOutliers As Integer
            Dim nInput As Integer
            Dim nBin As Integer
            Dim varTemp As Object
            
            Dim nOutput As Integer, nEp As Integer
            Dim nEpoch1 As Integer, nEpoch2 As Integer
            Dim sFilter As String
            
            Dim fLongFinalEpochCertainty As Single
            Dim fShortFinalEpochCertainty As Single
            Dim fLongFinalGeneralizationCertainty As Single
            Dim fShortFinalGeneralizationCertainty As Single
            Dim fLongFinalValidationCertainty As Single
            Dim fShortFinalValidationCertainty As Single
            
            Dim nNewSamples As Integer = 0

            oConn.Open()

            'Check for existance of long/short network data
            bLongData = oConn.TableExists(sUniqueID + LONG_DATA_TABLE)
            bShortData = oConn.TableExists(sUniqueID + SHORT_DATA_TABLE)

            bLong = oConn.TableExists(sUniqueID + LONG_INFO_TABLE)
            bShort = oConn.TableExists(sUniqueID + SHORT_INFO_TABLE)
            oConn.Close()
            oConn.Dispose()
            
            ' When neither side has an info table, only sResultLong receives the message and
            ' sResultShort is left as the caller passed it.
            If Not bLong And Not bShort Then
                sResultLong = ZenveLor.TL("No networks for this NN Score block were trained yet.")
                Exit Sub
            End If
            
            If bLong Then
                'Get the certainty values of the epoch
                GetFinalCertainty(sPath, sUniqueID, True, sSymbol, dDate, nIndividual, nLongFinalEpoch, _
                                  fLongFinalEpochCertainty, fLongFinalValidationCertainty, fLongFinalGeneralizationCertainty)
            End If

            If bShort Then
                'Get the certainty values of the epoch
                GetFinalCertainty(sPath, sUniqueID, False, sSymbol, dDate, nIndividual, nShortFinalEpoch, _
                                  fShortFinalEpochCertainty, fShortFinalValidationCertainty, fShortFinalGeneralizationCertainty)
            End If

            ' The ini object, keyed by path and unique ID, supplies sample counts and the
            ' collection date range. The DAO database is opened read-only for table metadata.
            oIni = New CIni(sPath, sUniqueID)
            oADOXDB = goDBEngine.OpenDatabase(sPath, False, True)
            
            If bLong Then
                ' The reported training date is the DAO LastUpdated value of the long input-layer
                ' table.
                sResultLong = ZenveLor.TL("A neural network for longs was trained on " + CStr(oADOXDB.TableDefs(sUniqueID & LONG_INPUTLAYER_TABLE).LastUpdated)) + ". " & vbNewLine

                ' A final certainty of -1 marks a run that did not converge, and then no further
                ' figures are added.
                If fLongFinalEpochCertainty = -1 Then
                    sResultLong &= ZenveLor.TL("The training process did not converge. " + vbNewLine + vbNewLine)
                Else
                    ' Detailed figures are shown in global mode, or when a non-empty symbol is
                    ' given.
                    If mbGlobal OrElse (Not mbGlobal AndAlso Not sSymbol Is Nothing AndAlso sSymbol.Length > 0) Then
                        'Long results
                        sResultLong &= ZenveLor.TL("Number of epochs: ") + CStr(nLongFinalEpoch) + ". " + vbNewLine
                        sResultLong &= ZenveLor.TL("Final certainty: ") + CStr(fLongFinalEpochCertainty) + " %. " + vbNewLine
                        If mbValidation Then sResultLong &= ZenveLor.TL("Validation Certainty: ") + CStr(fLongFinalValidationCertainty) + "%. " + vbNewLine
                        If mbGeneralization Then sResultLong &= ZenveLor.TL("Generalization Certainty: ") + CStr(fLongFinalGeneralizationCertainty) + "%. " + vbNewLine
                        If mbGlobal Then
                            ' The sample count comes from the ini key NumLong in section Samples,
                            ' defaults to 0 and is only shown when positive.
                            nNewSamples = oIni.LoadData("Samples", "NumLong", 0)
                            If nNewSamples > 0 Then sResultLong &= ZenveLor.TL("Number of collected samples: ") & nNewSamples & ". " & vbNewLine
                        End If
                        
                        If Not oLongNN Is Nothing Then
                            With oLongNN
                                Dim nThresh1 As Boolean, nThresh2 As Boolean
                                
                                .Path = sPath
                                ' Loads the long network into the caller's instance. The breakeven
                                ' score is Rescale(0, Inputs) times 100 passed through CInt, so a
                                ' result of 0.437 shows as 44.
                                .LoadNetwork(True, sUniqueID, sSymbol, dDate, nIndividual, Nothing, nThresh1, nThresh2)
                                nThresh = CInt(.Rescale(0, .Inputs) * 100)
                            End With
                            sResultLong &= "Breakeven Score: " & CStr(nThresh) & ". " & vbNewLine
                        End If
                    End If
                End If
            End If

            ' Mirrors the long branch using the short tables, the NumShort ini key and oShortNN.
            If bShort Then
                sResultShort = ZenveLor.TL("A neural network for shorts was trained on " + CStr(oADOXDB.TableDefs(sUniqueID & SHORT_INPUTLAYER_TABLE).LastUpdated)) + ". " & vbNewLine

                If fShortFinalEpochCertainty = -1 Then
                    sResultShort &= ZenveLor.TL("The training process did not converge. " + vbNewLine + vbNewLine)
                Else
                    If mbGlobal OrElse (Not mbGlobal AndAlso (Not sSymbol Is Nothing AndAlso sSymbol.Length > 0)) Then
                        'Short results
                        sResultShort &= ZenveLor.TL("Number of epochs: ") + CStr(nShortFinalEpoch) + ". " + vbNewLine
                        sResultShort &= ZenveLor.TL("Final certainty: ") + CStr(fShortFinalEpochCertainty) + " %. " + vbNewLine
                        If mbValidation Then sResultShort &= ZenveLor.TL("Validation Certainty: ") + CStr(fShortFinalValidationCertainty) + "%. " + vbNewLine
                        If mbGeneralization Then sResultShort &= ZenveLor.TL("Generalization Certainty: ") + CStr(fShortFinalGeneralizationCertainty) + "%. " + vbNewLine
                        If mbGlobal Then
                            nNewSamples = oIni.LoadData("Samples", "NumShort", 0)
                            If nNewSamples > 0 Then sResultShort &= ZenveLor.TL("Number of collected samples: ") & nNewSamples & ". " & vbNewLine
                        End If
                        
                        If Not oShortNN Is Nothing Then
                            With oShortNN
                                Dim nThresh1 As Boolean, nThresh2 As Boolean

                                .Path = sPath
                                .LoadNetwork(False, sUniqueID, sSymbol, dDate, nIndividual, Nothing, nThresh1, nThresh2)
                                nThresh = CInt(.Rescale(0, .Inputs) * 100)
                            End With
                            sResultShort &= "Breakeven Score: " & CStr(nThresh) & ". " & vbNewLine
                        End If
                    End If
                End If
            End If
            
            oADOXDB.Close()
            ' Clearing the reference keeps the Finally block from closing the DAO database again.
            oADOXDB = Nothing

            If Not bLong And Not bShort Then
                sResultLong = ZenveLor.TL("No networks for this NN Score block were trained yet.")
            Else
                Dim dStart As Date, dToday As Date = Today, dEnd As Date

                ' Missing ini keys fall back to today and to the same fixed early date the
                ' condition checks against. Either default makes the condition false, so no range
                ' is shown.
                dStart = oIni.LoadData("Samples", "StartDate", Today)
                dEnd = oIni.LoadData("Samples", "EndDate", #1/1/1970#)
                If Not mbDynamic AndAlso dStart < dToday AndAlso dEnd > #1/1/1970# Then
                    ' The date range is always appended to sResultLong, even when only a short
                    ' network exists.
                    sResultLong &= vbNewLine & _
                                   "Data Collection Date Range: " & CStr(dStart) & " to " & CStr(dEnd) & "." & vbNewLine & vbNewLine
                    If Not bLong Then
                        ' When there is no long network, sResultLong holds only the range text,
                        ' and five line breaks are put in front of it.
                        sResultLong = vbNewLine & vbNewLine & vbNewLine & vbNewLine & vbNewLine & sResultLong
                    End If
                End If
            End If
            
            oIni.Dispose()
            ' Clearing the reference keeps the Finally block from disposing the ini object twice.
            oIni = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        Finally
            ' These run only for resources still set after an exception skipped the normal cleanup
            ' above.
            If oADOXDB IsNot Nothing Then oADOXDB.Close()
            If oIni IsNot Nothing Then oIni.Dispose()
        End Try
    End Sub
#End Region

End Class
