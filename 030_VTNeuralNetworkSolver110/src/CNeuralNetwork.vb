' Holds a multilayer network's settings, weights, per-input grid bounds and input statistics, and
' saves and restores them in two ways: through .NET custom serialization and through database
' tables. For serialization, the deserializing constructor and GetObjectData must use the same key
' names. For database loading, LoadDataTables fetches the tables named from a unique ID plus a
' long or short suffix and hands them back by reference. LoadNetwork then filters their rows by
' symbol, date and individual into arrays sized from the layer counts. Those counts and the flags
' must be set before LoadNetwork runs, and ResetNetwork drops the weight and grid arrays.
#Region "Imports directives"

Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports VTNeuralNetworkSolver110.CNeuralNetwork
Imports VelnoMex
Imports VelnoMex.modMiningUtils
Imports ZenveLor.modOTError
Imports VelnoMex.modDBUtils
Imports VelnoMex.clsRegression

#End Region

<Serializable()> Partial Public Class CNeuralNetwork
    Implements ISerializable

#Region "Events"

    Public Event OTRun As OTRunEventHandler
    Public Event BTRun As BTRunEventHandler
    Public Event Message As MessageEventHandler

#End Region

#Region "Table Name Contstants"

    ''' <summary>
    ''' Each suffix is appended to the unique ID in LoadDataTables, and bLong picks the -L or -S
    ''' form; for example, ID "N1" with bLong True gives the input-layer table "N1_Winputhidden-L".
    ''' </summary>
    Public Const LONG_DATA_TABLE As String = "_Data-L"
    Public Const SHORT_DATA_TABLE As String = "_Data-S"
    Public Const LONG_INPUTLAYER_TABLE As String = "_Winputhidden-L"
    Public Const SHORT_INPUTLAYER_TABLE As String = "_Winputhidden-S"
    Public Const LONG_HIDDENLAYER_TABLE As String = "_Whiddenhidden-L"
    Public Const SHORT_HIDDENLAYER_TABLE As String = "_Whiddenhidden-S"
    Public Const LONG_OUTPUTLAYER_TABLE As String = "_Whiddenoutput-L"
    Public Const SHORT_OUTPUTLAYER_TABLE As String = "_Whiddenoutput-S"
    Public Const LONG_GRID_TABLE As String = "_Grid-L"
    Public Const SHORT_GRID_TABLE As String = "_Grid-S"
    ''' <summary>
    ''' The certainty tables are fetched keyed on "Epoch" rather than "ID", and a failure to load
    ''' them does not stop LoadDataTables.
    ''' </summary>
    Public Const LONG_INFO_TABLE As String = "_Certainty-L"
    Public Const SHORT_INFO_TABLE As String = "_Certainty-S"

#End Region

#Region "Public Constants"

    Public Const ONLINE_TRAINING_ITERS As Integer = 10
    ''' <summary>
    ''' LoadNetwork reads grid columns Bound0 through Bound100, which is GRID_POINTS + 1 values per
    ''' input.
    ''' </summary>
    Public Const GRID_POINTS As Integer = 100

#End Region

#Region "Private Member Variables"

    ''' <summary>
    ''' When True, LoadDataTables also fetches the hidden-to-hidden table, and LoadNetwork sizes
    ''' mafWho from the second hidden layer instead of the first.
    ''' </summary>
    Private mbExtraLayer As Boolean
    Private mnTransferFunction As enuTransferFunction

    ''' <summary>
    ''' ReDim takes upper bounds, so mafWih, mafGrid, mabPerf and matVariableStats get mnNumInputs +
    ''' 1 rows; for example, 5 inputs give rows 0 to 5.
    ''' </summary>
    Private mnNumInputs As Short
    Private mlNumShorts As Integer
    Private mlNumLongs As Integer
    Private mnSamplesOutOfRange As Integer
    ''' <summary>
    ''' Sets how many H1..Hn columns LoadNetwork reads from each input-to-hidden row;
    ''' mnNumHiddenNeuronsTwo does the same for the hidden-to-hidden rows.
    ''' </summary>
    Private mnNumHiddenNeurons As Short
    Private mnNumHiddenNeuronsTwo As Short
    Private mnNumEpochs As Integer
    Private mnMaxSamples As Integer
    Private mnWarmUp As Integer
    ''' <summary>
    ''' LoadNetwork reads per-input Average and StandardDev from the regression table only when this
    ''' is True.
    ''' </summary>
    Private mbDiscretize As Boolean
    Private mnNumBins As Short
    ''' <summary>
    ''' When True, both loaders skip every weight, grid and certainty table, and only the statistics
    ''' are handled.
    ''' </summary>
    Private mbDataMining As Boolean
    Private mfLearningRate As Single
    Private mbAdaptive As Boolean
    Private mfMomentum As Single
    Private mfMaxError As Single
    Private mfOutlierStDev As Single

    'These variables are temporarily saved between SP-1 and the other SPs for ON-LINE training
    Private mafWih As Double(,)
    Private mafWhh As Double(,)
    Private mafWho As Double()
    ''' <summary>
    ''' The _1 and _2 copies, averaged gradients and per-weight rates are not serialized, so they
    ''' are Nothing after deserialization; ResetNetwork clears the weight copies but leaves the
    ''' gradient and rate arrays as they are.
    ''' </summary>
    Private mafWih_1 As Double(,)
    Private mafAvgGradWih As Double(,)
    Private mafLRateih As Single(,)
    Private mafWhh_1 As Double(,)
    Private mafAvgGradWhh As Double(,)
    Private mafLRatehh As Single(,)
    Private mafWho_1 As Double()
    Private mafAvgGradWho As Double()
    Private mafLRateho As Single()
    Private mafWih_2 As Double(,)
    Private mafWhh_2 As Double(,)
    Private mafWho_2 As Double()
    ''' <summary>
    ''' mafNet gets one slot per first-layer hidden neuron (0 to n-1), and mafNet2 gets one per
    ''' second-layer neuron when the extra layer is on.
    ''' </summary>
    Private mafNet As Double()
    Private mafNet2 As Double()

    ''' <summary>
    ''' mafGrid has one row per input and one column per grid bound; mabPerf has one flag per input,
    ''' set True when the row's Perf value is nonzero.
    ''' </summary>
    Private mafGrid As Double(,)
    Private mabPerf As Boolean()
    ''' <summary>
    ''' These certainty arrays are written and read by serialization, but the loaders shown here
    ''' never fill them.
    ''' </summary>
    Private mafCertainty As Single()
    Private mafCertaintyValidation As Single()
    Private mafCertaintyGeneralization As Single()
    Private mnLastEpoch As Integer
    Private msPath As String
    Private mbQuit As Boolean
    Private mnTrainFor As CNeuralNetwork.enuTrainFor
    Private mnPrecision As Integer
    Private mbValidation As Boolean
    Private mfValidationSamples As Single
    Private mbGeneralization As Boolean
    Private mfGeneralizationSamples As Single
    Private mbAutomatic As Boolean    'Flag for Genetic Optimization adding neurons and threshold
    Private mbBackTest As Boolean
    Private mnBarsPriorTo As Integer
    Private mdLastDate As Date
    ''' <summary>
    ''' In LoadNetwork, mbGlobal False makes rows match sSymbol, mbDynamic makes rows match dDate,
    ''' and mbCluster makes rows match nIndividual; the filters combine with And.
    ''' </summary>
    Private mbGlobal As Boolean
    Private mbDynamic As Boolean
    Private mnDynamicStep As enuDynamicStepType
    Private mbCluster As Boolean
    Private mnNumIndividuals As Integer
    Private mbManual As Boolean

    ''' <summary>
    ''' Sized to mnNumInputs + 1 entries by LoadNetwork on every call, but only filled when
    ''' mbDiscretize is set.
    ''' </summary>
    Public matVariableStats() As tVariableStatistics
    Private manBins() As Short
    Private mnMaxBins As Short
    Private mnGridPoints As Short

    Private mnRescaleMethod As enuRescaleMethod

#End Region

#Region "Constructor/Destructor"

    ''' <summary>
    ''' Leaves every field at its default, so the counts and flags must be assigned before
    ''' LoadNetwork can size its arrays.
    ''' </summary>
    Public Sub New()
    End Sub

    ' This constructor is used to deserialize values. 
    Protected Sub New(ByVal oData As SerializationInfo, _
      ByVal oContext As StreamingContext)
        ' Reset the property value using the GetValue method.
        mafWih = oData.GetValue("mafWih", GetType(Double(,)))
        ' Only the fields named here survive a round trip, and each key must match GetObjectData
        ' exactly; SerializationInfo.GetValue throws if a name is absent. mafNet, matVariableStats
        ' and the online-training arrays come back as Nothing.
        mafWhh = oData.GetValue("mafWhh", GetType(Double(,)))
        mafWho = oData.GetValue("mafWho", GetType(Double()))

        mbExtraLayer = oData.GetValue("mbExtraLayer", GetType(Boolean))

        mnNumInputs = oData.GetValue("mnNumInputs", GetType(Short))
        mnNumHiddenNeurons = oData.GetValue("mnNumHiddenNeurons", GetType(Short))
        mnNumHiddenNeuronsTwo = oData.GetValue("mnNumHiddenNeuronsTwo", GetType(Short))
        mnMaxSamples = oData.GetValue("mnMaxSamples", GetType(Integer))
        mfLearningRate = oData.GetValue("mfLearningRate", GetType(Single))
        mbAdaptive = oData.GetValue("mbAdaptive", GetType(Boolean))
        mfMomentum = oData.GetValue("mfMomentum", GetType(Single))
        mfMaxError = oData.GetValue("mfMaxError", GetType(Single))
        mfOutlierStDev = oData.GetValue("mfOutlierStDev", GetType(Single))

        mabPerf = oData.GetValue("mabPerf", GetType(Boolean()))
        mafGrid = oData.GetValue("mafGrid", GetType(Double(,)))
        mafCertainty = oData.GetValue("mafCertainty", GetType(Single()))
        mafCertaintyValidation = oData.GetValue("mafCertaintyValidation", GetType(Single()))
        mafCertaintyGeneralization = oData.GetValue("mafCertaintyGeneralization", GetType(Single()))

        mnLastEpoch = oData.GetValue("mnLastEpoch", GetType(Integer))

        mbGlobal = oData.GetValue("mbGlobal", GetType(Boolean))
        mbDynamic = oData.GetValue("mbDynamic", GetType(Boolean))
        ' The enum fields are read back as Integer and converted on assignment to the enum field.
        mnDynamicStep = oData.GetValue("mnDynamicStep", GetType(Integer))
        mbCluster = oData.GetValue("mbCluster", GetType(Boolean))
        mnNumIndividuals = oData.GetValue("mnNumIndividuals", GetType(Integer))

        mnPrecision = oData.GetValue("mnPrecision", GetType(Integer))
        mbValidation = oData.GetValue("mbValidation", GetType(Boolean))
        mfValidationSamples = oData.GetValue("mfValidationSamples", GetType(Single))

        mbGeneralization = oData.GetValue("mbGeneralization", GetType(Boolean))
        mfGeneralizationSamples = oData.GetValue("mfGeneralizationSamples", GetType(Single))

        mdLastDate = oData.GetValue("mdLastDate", GetType(Date))
        mnBarsPriorTo = oData.GetValue("mnBarsPriorTo", GetType(Integer))
        mbBackTest = oData.GetValue("mbBackTest", GetType(Boolean))
        mbAutomatic = oData.GetValue("mbAutomatic", GetType(Boolean))

        mnTrainFor = oData.GetValue("mnTrainFor", GetType(Integer))
        mnNumEpochs = oData.GetValue("mnNumEpochs", GetType(Integer))
        mnTransferFunction = oData.GetValue("mnTransferFunction", GetType(Integer))
        mnWarmUp = oData.GetValue("mnWarmUp", GetType(Integer))
        mbDiscretize = oData.GetValue("mbDiscretize", GetType(Boolean))
        ' mnNumBins is stored and read as Integer even though the field is Short, so the value
        ' narrows on assignment.
        mnNumBins = oData.GetValue("mnNumBins", GetType(Integer))
        mbDataMining = oData.GetValue("mbDataMining", GetType(Boolean))
        mnRescaleMethod = oData.GetValue("mnRescaleMethod", GetType(Integer))
        mnSamplesOutOfRange = oData.GetValue("mnSamplesOutOfRange", GetType(Integer))
    End Sub

    ' This method is called when serializing this class.
    <System.Security.Permissions.SecurityPermission( _
      System.Security.Permissions.SecurityAction.Demand, _
      SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As SerializationInfo, _
      ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        ' Add the properties to serialize.
        oData.AddValue("mafWih", mafWih, GetType(Double(,)))
        ' SerializationInfo looks values up by name, so the order of these calls does not matter;
        ' renaming a key here without renaming it in the constructor breaks deserialization.
        oData.AddValue("mafWhh", mafWhh, GetType(Double(,)))
        oData.AddValue("mafWho", mafWho, GetType(Double()))
        oData.AddValue("mbExtraLayer", mbExtraLayer, GetType(Boolean))
        
        oData.AddValue("mnNumInputs", mnNumInputs, GetType(Short))
        oData.AddValue("mnNumHiddenNeurons", mnNumHiddenNeurons, GetType(Short))
        oData.AddValue("mnNumHiddenNeuronsTwo", mnNumHiddenNeuronsTwo, GetType(Short))
        oData.AddValue("mnMaxSamples", mnMaxSamples, GetType(Integer))
        oData.AddValue("mfLearningRate", mfLearningRate, GetType(Single))
        oData.AddValue("mbAdaptive", mbAdaptive, GetType(Boolean))
        oData.AddValue("mfMomentum", mfMomentum, GetType(Single))
        oData.AddValue("mfMaxError", mfMaxError, GetType(Single))
        oData.AddValue("mfOutlierStDev", mfOutlierStDev, GetType(Single))

        oData.AddValue("mabPerf", mabPerf, GetType(Boolean()))
        oData.AddValue("mafGrid", mafGrid, GetType(Double(,)))
        oData.AddValue("mafCertainty", mafCertainty, GetType(Single()))
        oData.AddValue("mafCertaintyValidation", mafCertaintyValidation, GetType(Single()))
        oData.AddValue("mafCertaintyGeneralization", mafCertaintyGeneralization, GetType(Single()))

        oData.AddValue("mnLastEpoch", mnLastEpoch, GetType(Integer))

        oData.AddValue("mbGlobal", mbGlobal, GetType(Boolean))
        oData.AddValue("mbDynamic", mbDynamic, GetType(Boolean))
        oData.AddValue("mnDynamicStep", mnDynamicStep, GetType(Integer))
        oData.AddValue("mbCluster", mbCluster, GetType(Boolean))
        oData.AddValue("mnNumIndividuals", mnNumIndividuals, GetType(Integer))

        oData.AddValue("mnPrecision", mnPrecision, GetType(Integer))
        oData.AddValue("mbValidation", mbValidation, GetType(Boolean))
        oData.AddValue("mfValidationSamples", mfValidationSamples, GetType(Single))

        oData.AddValue("mbGeneralization", mbGeneralization, GetType(Boolean))
        oData.AddValue("mfGeneralizationSamples", mfGeneralizationSamples, GetType(Single))

        oData.AddValue("mdLastDate", mdLastDate, GetType(Date))
        oData.AddValue("mnBarsPriorTo", mnBarsPriorTo, GetType(Integer))
        oData.AddValue("mbBackTest", mbBackTest, GetType(Boolean))
        oData.AddValue("mbAutomatic", mbAutomatic, GetType(Boolean))

        oData.AddValue("mnTrainFor", mnTrainFor, GetType(Integer))
        oData.AddValue("mnNumEpochs", mnNumEpochs, GetType(Integer))
        oData.AddValue("mnTransferFunction", mnTransferFunction, GetType(Integer))
        oData.AddValue("mnWarmUp", mnWarmUp, GetType(Integer))
        oData.AddValue("mbDiscretize", mbDiscretize, GetType(Boolean))
        oData.AddValue("mnNumBins", mnNumBins, GetType(Integer))
        oData.AddValue("mbDataMining", mbDataMining, GetType(Boolean))
        ' This value is recorded under its enum type while the other enum fields are recorded as
        ' Integer; the constructor reads all of them as Integer.
        oData.AddValue("mnRescaleMethod", mnRescaleMethod, GetType(enuRescaleMethod))
        oData.AddValue("mnSamplesOutOfRange", mnSamplesOutOfRange, GetType(Integer))
    End Sub


#End Region

#Region "Network Serialization"

    ''' <summary>
    ''' Drops only the grid and weight arrays and their _1/_2 copies; settings, statistics and
    ''' certainty arrays are kept, so LoadNetwork can rebuild the network afterwards because it
    ''' re-creates these arrays with ReDim.
    ''' </summary>
    Public Sub ResetNetwork()
        Dim sSource As String = String.Empty

        Try
            'Setting these variables to Nothing is what is truly necessary
            'to free up the references and allow garbage collection to occur
            mafGrid = Nothing
            mafWih = Nothing
            mafWih_1 = Nothing
            mafWih_2 = Nothing
            mafWhh = Nothing
            mafWhh_1 = Nothing
            mafWhh_2 = Nothing
            mafWho = Nothing
            mafWho_1 = Nothing
            mafWho_2 = Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ' Only exceptions that FilterNativeException accepts are caught here; any others
            ' propagate to the caller. sSource is appended to the stack trace in the log entry.
            Call LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & _
                            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                            sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the ByRef tables and returns False as soon as a required weight or grid table fails to
    ''' load. If an exception is caught, the function ends with its default value of False.
    ''' </summary>
    Public Function LoadDataTables(ByVal oConn As CADOConnection, _
                                    ByVal bLong As Boolean, _
                                    ByVal sUniqueID As String, _
                                    ByRef dtDataWih As DataTable, _
                                    ByRef dtDataWhh As DataTable, _
                                    ByRef dtDataWho As DataTable, _
                                    ByRef dtDataGrid As DataTable, _
                                    ByRef dtInfo As DataTable, _
                                    ByRef adtStats As DataTable(), _
                                    ByRef dtRegression As DataTable) As Boolean
        Dim sTableName As String
        Dim nCount As Integer
        Dim sSource As String = String.Empty

        Try
            'MLP Weights
            If mbDataMining = False Then
                sTableName = sUniqueID & IIf(bLong, LONG_INPUTLAYER_TABLE, SHORT_INPUTLAYER_TABLE)
                ' The input-to-hidden, output and grid tables are required; the hidden-to-hidden
                ' table is fetched only for the extra layer.
                If Not Me.GetDataTable(oConn, sTableName, "ID", dtDataWih) Then Return False

                If mbExtraLayer Then
                    sTableName = sUniqueID & IIf(bLong, LONG_HIDDENLAYER_TABLE, SHORT_HIDDENLAYER_TABLE)
                    If Not Me.GetDataTable(oConn, sTableName, "ID", dtDataWhh) Then Return False
                End If

                sTableName = sUniqueID & IIf(bLong, LONG_OUTPUTLAYER_TABLE, SHORT_OUTPUTLAYER_TABLE)
                If Not Me.GetDataTable(oConn, sTableName, "ID", dtDataWho) Then Return False

                sTableName = sUniqueID & IIf(bLong, LONG_GRID_TABLE, SHORT_GRID_TABLE)
                If Not Me.GetDataTable(oConn, sTableName, "ID", dtDataGrid) Then Return False

                sTableName = sUniqueID & IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE)
                ' The return value is ignored here, so a missing certainty table still lets
                ' loading succeed.
                Call Me.GetDataTable(oConn, sTableName, "Epoch", dtInfo)
            End If

            'Statistics/Bins Information
            Do
                ' The + binds tighter than &, so nCount + 1 is computed before the concatenation;
                ' with nCount = 0 and bLong True, the name is ID & "_Stats1-L".
                sTableName = sUniqueID & "_Stats" & nCount + 1 & _
                                IIf(bLong, "-L", "-S")
                ' Numbering stops at the first missing table. If _Stats1 and _Stats2 exist,
                ' adtStats ends with two elements and the loop exits at _Stats3; if none exist,
                ' adtStats is left unchanged.
                If Not oConn.TableExists(sTableName) Then Exit Do
                ' ReDim Preserve grows the array by one slot while keeping the tables already
                ' loaded.
                ReDim Preserve adtStats(nCount)
                ' The load result is not checked, so a table that exists but fails to load leaves
                ' its slot Nothing.
                Me.GetDataTable(oConn, sTableName, "Bin", adtStats(nCount))
                nCount = nCount + 1
            Loop

            LoadDataTables = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            Call LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & _
                            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                            sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the arrays from the layer counts, then copies matching rows from each table into
    ''' consecutive array rows. The result is True only if each table that was read yielded at least
    ''' one matching row, judged by the final nCol check.
    ''' </summary>
    Public Function LoadNetwork(ByVal dtDataWih As DataTable, ByVal dtDataWhh As DataTable, ByVal dtDataWho As DataTable, _
                                ByVal dtDataGrid As DataTable, ByVal adtStats() As DataTable, ByVal dtRegression As DataTable, _
                                ByVal sSymbol As String, ByVal dDate As Date, ByVal nIndividual As Integer) As Boolean
        Dim bOK As Boolean
        Dim i As Integer, nCol As Integer, n As Integer
        Dim bUseRecord As Boolean
        Dim sSource As String = String.Empty

        Try
            If mbDataMining = False Then
                ' ReDim discards earlier contents. For example, 5 inputs and 8 hidden neurons give
                ' a 6 by 8 mafWih and a mafWho of 9 entries.
                ReDim mafWih(mnNumInputs, mnNumHiddenNeurons - 1)
                ReDim mafWho(mnNumHiddenNeurons)
                ReDim mafNet(mnNumHiddenNeurons - 1)
                ReDim mafGrid(mnNumInputs, GRID_POINTS + 1)
                ReDim mabPerf(mnNumInputs)

                If mbExtraLayer Then
                    ReDim mafWhh(mnNumHiddenNeurons, mnNumHiddenNeuronsTwo - 1)
                    ' This replaces the mafWho allocated just above, because with two hidden
                    ' layers the output weights follow the second layer.
                    ReDim mafWho(mnNumHiddenNeuronsTwo)
                    ReDim mafNet2(mnNumHiddenNeuronsTwo - 1)
                End If

                'Extract Weights from Tables -------------------------------------
                'This section will extract the weights from the datatables
                'Retrieving only the appropriate weight for the specific
                'dynamic step which is being processed now.

                'FIRST GET "I to H" WEIGHTS-------------------------------------
                'Cycle through the datatable and extract our individual
                'weights for the 1st hidden layer -- these values will
                'always remain constant and were stored to our database
                'before the first epoch was run.

                For i = 0 To dtDataWih.Rows.Count - 1
                    ' Each row starts accepted, and each enabled filter can only reject it.
                    bUseRecord = True

                    If Not mbGlobal Then
                        ' The stored symbol passes through SQLFixup before the comparison with
                        ' sSymbol.
                        bUseRecord = sSymbol = SQLFixup(dtDataWih.Rows(i).Item("Symbol"))
                    End If

                    If mbDynamic Then
                        bUseRecord = bUseRecord And (dDate = CDate(dtDataWih.Rows(i).Item("Date")))
                    End If

                    If mbCluster Then
                        bUseRecord = bUseRecord And (nIndividual = CInt(dtDataWih.Rows(i).Item("Individual")))
                    End If

                    ' Accepted rows fill array rows in table order. For example, with sSymbol "A"
                    ' and rows for A, B, A, rows 0 and 2 become mafWih rows 0 and 1.
                    If bUseRecord Then
                        'For each node in the 1st hidden layer -------------------------
                        For n = 1 To mnNumHiddenNeurons
                            ' Values pass through CSng, so they keep only single precision even
                            ' though the arrays hold Double.
                            mafWih(nCol, n - 1) = CSng(dtDataWih.Rows(i).Item("H" & n))
                        Next n
                        nCol = nCol + 1
                    End If
                Next i

                ' nCol now counts the accepted input-to-hidden rows; zero matches makes the load
                ' fail.
                bOK = (nCol > 0)

                'NEXT GET "H to H" WEIGHTS (for an additional layer)-----------
                If mbExtraLayer Then
                    '   Cycle through the datatable and extract our individual
                    '   weights for the 2nd hidden layer -- these values will
                    '   always remain constant and were stored to our database
                    '   before the first epoch was run.
                    nCol = 0
                    ' nCol was reset to 0 above so that this table fills mafWhh from its first
                    ' row.
                    For i = 0 To dtDataWhh.Rows.Count - 1
                        bUseRecord = True

                        If Not mbGlobal Then
                            bUseRecord = sSymbol = SQLFixup(dtDataWhh.Rows(i).Item("Symbol"))
                        End If

                        If mbDynamic Then
                            bUseRecord = bUseRecord And (dDate = CDate(dtDataWhh.Rows(i).Item("Date")))
                        End If

                        If mbCluster Then
                            bUseRecord = bUseRecord And (nIndividual = CInt(dtDataWhh.Rows(i).Item("Individual")))
                        End If

                        If bUseRecord Then
                            '   For each node in the 2nd hidden layer -------------------------
                            For n = 1 To mnNumHiddenNeuronsTwo
                                mafWhh(nCol, n - 1) = CSng(dtDataWhh.Rows(i).Item("H" & n))
                            Next n
                            nCol = nCol + 1
                        End If
                    Next i

                    bOK = bOK And (nCol > 0)
                End If

                'FINALLY GET "H to O" WEIGHTS-----------------------------------

                '   Cycle through the datatable and extract our individual
                '   weights for the output layer -- these values will
                '   always remain constant and were stored to our database
                '   before the first epoch was run.
                nCol = 0
                For i = 0 To dtDataWho.Rows.Count - 1
                    bUseRecord = True

                    If Not mbGlobal Then
                        bUseRecord = sSymbol = SQLFixup(dtDataWho.Rows(i).Item("Symbol"))
                    End If

                    If mbDynamic Then
                        bUseRecord = bUseRecord And (dDate = CDate(dtDataWho.Rows(i).Item("Date")))
                    End If

                    If mbCluster Then
                        bUseRecord = bUseRecord And (nIndividual = CInt(dtDataWho.Rows(i).Item("Individual")))
                    End If

                    If bUseRecord Then
                        '   For each node in the output layer
                        mafWho(nCol) = CSng(dtDataWho.Rows(i).Item("OUT"))
                        nCol = nCol + 1
                    End If
                Next i

                bOK = bOK And (nCol > 0)

                'AND THE GRID------------------------------------------------------

                '   Cycle through the datatable and extract our individual
                '   grid for each input -- these values will
                '   always remain constant and were stored to our database
                '   before the first epoch was run.
                nCol = 0
                For i = 0 To dtDataGrid.Rows.Count - 1
                    bUseRecord = True

                    If Not mbGlobal Then
                        bUseRecord = sSymbol = SQLFixup(dtDataGrid.Rows(i).Item("Symbol"))
                    End If

                    If mbDynamic Then
                        bUseRecord = bUseRecord And (dDate = CDate(dtDataGrid.Rows(i).Item("Date")))
                    End If

                    If mbCluster Then
                        bUseRecord = bUseRecord And (nIndividual = CInt(dtDataGrid.Rows(i).Item("Individual")))
                    End If

                    If bUseRecord Then
                        '   for each input
                        mabPerf(nCol) = (CInt(dtDataGrid.Rows(i).Item("Perf")) <> 0)

                        ' The loop is inclusive, so it reads 101 columns, Bound0 to Bound100, into
                        ' indices 0 to 100.
                        For n = 0 To GRID_POINTS
                            mafGrid(nCol, n) = CSng(dtDataGrid.Rows(i).Item("Bound" & n))
                        Next n
                        nCol = nCol + 1
                    End If
                Next i

                bOK = bOK And (nCol > 0)
            Else
                ' In data-mining mode no weights are loaded, so the weight part counts as
                ' successful.
                bOK = True
            End If

            'Handle Stats now
            ReDim matVariableStats(mnNumInputs)
            If mbDiscretize Then
                nCol = 0
                ' The stats reuse the same row filters as the weights, and nCol restarts so that
                ' entries fill from index 0.
                For i = 0 To dtRegression.Rows.Count - 1
                    bUseRecord = True

                    If Not mbGlobal Then
                        bUseRecord = sSymbol = SQLFixup(dtRegression.Rows(i).Item("Symbol"))
                    End If

                    If mbDynamic Then
                        bUseRecord = bUseRecord And (dDate = CDate(dtRegression.Rows(i).Item("Date")))
                    End If

                    If mbCluster Then
                        bUseRecord = bUseRecord And (nIndividual = CInt(dtRegression.Rows(i).Item("Individual")))
                    End If

                    If bUseRecord Then
                        '   for each input
                        matVariableStats(nCol).dAverage = dtRegression.Rows(i).Item("Average")
                        matVariableStats(nCol).dStandardDeviation = dtRegression.Rows(i).Item("StandardDev")
                        nCol = nCol + 1
                    End If
                Next i
            End If

            ' When mbDiscretize is False, this checks the nCol left by the grid loop, or 0 in
            ' data-mining mode; so data mining without discretization makes LoadNetwork return
            ' False.
            bOK = bOK And (nCol > 0)

            LoadNetwork = bOK

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            Call LogError(ex, Err.Number, Err.Description, _
                            ex.StackTrace & vbCrLf & vbCrLf & _
                            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                            sSource, False)
        End Try
    End Function

#End Region

End Class
