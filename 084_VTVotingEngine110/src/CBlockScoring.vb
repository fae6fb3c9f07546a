Imports ZenveLor
Imports VTVotingEngineResource110
Imports VelnoMex
Imports VTReportingEngine110
Imports VTGraphs110
Imports VTVBA110
Imports VTDataStoreAPI110
Imports QuareRo
Imports VTLanguage110
Imports VTEditor110
Imports VTNeuralNetworkSolver110
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports OleDb


Partial Public Class CBlockScoring
    Inherits ZenveLor.CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable, IDisposable


#Region "Serialization"

  Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)

    ' <comment>
    ' This is the first code executed by the Strategy Maker when the user expands
    ' this Block in the Strategy Maker treeview.  Database and Ini object models are
    ' configured by the Block to store Strategy Maker settings in the strategy file
    ' on disk in Jet database format (*.ots).  The strategy file is opened and all of the
    ' settings are loaded by the Block on this call.
    ' </comment>

    ' <param name="sStrategyPath">Strategy path</param>
    ' <param name="sProfilePath">Unidentified at this time as to its use</param>
    ' <param name="sResultsPath">Path for storing simulation reports and results</param>
    ' <param name="sStrategyPassWord">Strategy password or Empty string</param>
    ' <param name="oDB">DAO database of this strategy</param>
    ' <param name="oADOConn">ADO connection to this strategy</param>
    '
    Dim e As String = String.Empty
    Dim oADOConn2 As CADOConnection = Nothing
    Dim oIni As CIni = Nothing
    Try


      ' When either handle is missing, the caller's path is used. Otherwise the path comes from
      ' the open DAO database itself, so the block follows the file that is actually open.
      If (oDB Is Nothing) Or (oADOConn Is Nothing) Then
        msStrategyPath = sStrategyPath
      Else
        msStrategyPath = oDB.Name
      End If

      ' The score caches are rebuilt on every load, so no scores from a previously loaded strategy
      ' or block survive.
      mcolLongNNScoreValues = New Dictionary(Of String, Int16())
      mcolShortNNScoreValues = New Dictionary(Of String, Int16())
      mcolNNScoreLastDate = New Dictionary(Of String, DateTime)

      Dim sStrategyName As String = IO.Path.GetFileNameWithoutExtension(msStrategyPath)
      ' The script root joins the strategy file name and block ID. For example, "Trend.ots" with
      ' ID "B7" passes "Trend_B7_" to ScriptNameFix, and the input script name adds "Input".
      msVBARootName = CIDE.ScriptNameFix(sStrategyName & "_" & msUniqueID & "_")
      Dim sVBAInputName = msVBARootName & "Input"

      goProcess.ProcessMajor = TL("Loading: %1: %2", IO.Path.GetFileNameWithoutExtension(msStrategyPath), msUniqueID)

      oIni = New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)



      ' The same test as above decides the connection. Without both handles, the block opens its
      ' own Jet 4.0 connection from the path and password. With them, it wraps the caller's OLE DB
      ' connection.
      If (oDB Is Nothing) Or (oADOConn Is Nothing) Then
        oADOConn2 = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                       "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                       "Jet OLEDB:Create System Database=False;" & _
                                       "Jet OLEDB:Database Locking Mode=1;" & _
                                       "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                       "Jet OLEDB:Encrypt Database=False;" & _
                                       "Jet OLEDB:Global Bulk Transactions=1;" & _
                                       "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                       "Jet OLEDB:Registry Path=;" & _
                                       "Jet OLEDB:SFP=False;" & _
                                       "Jet OLEDB:System database=;" & _
                                       "Extended Properties=;" & _
                                       "Mode=Share Deny None;" & _
                                       "Persist Security Info=False;" & _
                                       "Data Source=" & msStrategyPath, sStrategyPassWord)
      Else
        oADOConn2 = New CADOConnection(oADOConn)

      End If

      ' A wrapped caller connection may already be open, so it is opened only when closed.
      If oADOConn2.State = ConnectionState.Closed Then oADOConn2.Open()

      CheckVersion(oIni, oADOConn2)

      CreateAllTables(oADOConn2, oIni)
      ValidateTables(oADOConn2)
      UpdateMeasurements(oADOConn2, msUniqueID, modAITypes.enuAIType.enuNeuralNetwork, False)

      ' The inputs must be loaded before SaveInputScripts further down, which builds the scripts
      ' from mdtNNInputs.
      LoadInputs(oADOConn2)
      ' Old scripts of this block are deleted here and regenerated from the freshly loaded inputs
      ' further down.
      CStrategyManager.DeleteScriptsOfThisBlock(sStrategyName, msVBARootName)
      InitNetworks(msStrategyPath, oIni)

      ApplySettings(oIni, True)

      InitializeNetworksFromDB(oIni)

      SaveInputScripts(mdtNNInputs, msVBATargetLong, msVBATargetshort, msVBARootName, sVBAInputName, sStrategyName, modAITypes.enuAIType.enuNeuralNetwork, True, True)

      ' #1/1/1970# is the default returned when no date is stored. On the first load it is
      ' replaced by the current time and written back, so later loads keep that stamp.
      mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
      If mdSettingsDate = #1/1/1970# Then
        mdSettingsDate = Now
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
      End If

      ' What is in memory now matches the strategy file.
      mbDirty = False

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      ' Errors are logged and not rethrown, so the caller sees a normal return. The filter
      ' collects native exception details into e for the log.
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    Finally
      If oADOConn2 IsNot Nothing Then
        oADOConn2.Close()
        oADOConn2.Dispose()
      End If
      If oIni IsNot Nothing Then oIni.Dispose()
    End Try
  End Sub

  Public Overloads Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
    '
    ' <comment>
    ' Saves the settings of this Block to the strategy file at sPath.
    ' </comment>

    ' <param name="sPath">Path to save to</param>
    ' <param name="bReSave">True to create the tables and copy the networks to sPath, False to delete and resave the input and parameter rows.</param>
    '
    Dim e As String = String.Empty
    Try

      Dim oIni As CIni
      oIni = New CIni(sPath, msUniqueID)

      Dim oADOConn As CADOConnection
      oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                     "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                     "Jet OLEDB:Create System Database=False;" & _
                                     "Jet OLEDB:Database Locking Mode=1;" & _
                                     "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                     "Jet OLEDB:Encrypt Database=False;" & _
                                     "Jet OLEDB:Global Bulk Transactions=1;" & _
                                     "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                     "Jet OLEDB:Registry Path=;" & _
                                     "Jet OLEDB:SFP=False;" & _
                                     "Jet OLEDB:System database=;" & _
                                     "Extended Properties=;" & _
                                     "Mode=Share Deny None;" & _
                                     "Persist Security Info=False;" & _
                                     "Data Source=" & sPath)

      Dim sSQL As String
      Dim oData As DataTable

      goProcess.ProcessMajor = TL("Saving: %1: %2", IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

      ' The settings date changes only when something was edited since the last load or save.
      If mbDirty Then mdSettingsDate = Now

      ' With bReSave, the tables are created at sPath and the inputs, parameters and networks are
      ' copied there. Without it, the existing rows at sPath are replaced.
      If bReSave Then
        oADOConn.Open()
        CreateAllTables(oADOConn, oIni)
        oIni.SaveData("General", "StrategyVersion", "2006 R1")
        oADOConn.Close()

        sSQL = "SELECT * FROM [" & msUniqueID & INPUTS_TABLE & "] ORDER BY Number ASC"
        oData = CADOConnection.CopyAdd(mdtNNInputs)
        oADOConn.Update(oData, sSQL)
        oData.Dispose()
        oData = Nothing

        sSQL = "SELECT * FROM [" & msUniqueID & SYSTEMPARAMS_TABLE & "] ORDER BY Number ASC, Parameter ASC"
        oData = CADOConnection.CopyAdd(mdtSystemParams)
        oADOConn.Update(oData, sSQL)
        oData.Dispose()
        oData = Nothing
        oADOConn.Dispose()

        ' The network tables are read from the current strategy only when neither certainty table
        ' is in memory yet. This happens before the networks are pointed at sPath, because
        ' CopyNetworks needs the tables loaded.
        If msStrategyPath IsNot Nothing Then
          If msStrategyPath.Length > 0 Then
            If (mdtCertaintyL Is Nothing) And (mdtCertaintyS Is Nothing) Then
              oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                             "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                             "Jet OLEDB:Create System Database=False;" & _
                                             "Jet OLEDB:Database Locking Mode=1;" & _
                                             "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                             "Jet OLEDB:Encrypt Database=False;" & _
                                             "Jet OLEDB:Global Bulk Transactions=1;" & _
                                             "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                             "Jet OLEDB:Registry Path=;" & _
                                             "Jet OLEDB:SFP=False;" & _
                                             "Jet OLEDB:System database=;" & _
                                             "Extended Properties=;" & _
                                             "Mode=Share Deny None;" & _
                                             "Persist Security Info=False;" & _
                                             "Data Source=" & msStrategyPath)
              Dim bLongExists As Boolean
              Dim bShortExists As Boolean
              Dim bVersionOK As Boolean
              Dim bLogging As Boolean
              Dim bOLECreated As Boolean
              Dim bOLEUpdated As Boolean


              oADOConn.Open()
              ' A single call on the long network reports whether both the long and the short
              ' network tables exist.
              moLongNN.CheckNetworkExistance(oADOConn, msUniqueID, bLongExists, bShortExists, bVersionOK, bLogging, bOLECreated, bOLEUpdated)
              If bLongExists Then moLongNN.LoadDataTables(oADOConn, True, msUniqueID, mdtWihL, mdtWhhL, mdtWhoL, _
                                                                                      mdtGridL, mdtCertaintyL, _
                                                                                      madtStatsL, mdtRegressionL)
              If bShortExists Then moShortNN.LoadDataTables(oADOConn, False, msUniqueID, mdtWihS, mdtWhhS, mdtWhoS, _
                                                                                         mdtGridS, mdtCertaintyS, _
                                                                                         madtStatsS, mdtRegressionS)
              oADOConn.Close()
              oADOConn.Dispose()
            End If
          End If
        End If

        ' Both networks are retargeted only after any loading from the old path is done, since
        ' loading reads from msStrategyPath.
        moLongNN.Path = sPath
        moShortNN.Path = sPath
        oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                      "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                      "Jet OLEDB:Create System Database=False;" & _
                                      "Jet OLEDB:Database Locking Mode=1;" & _
                                      "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                      "Jet OLEDB:Encrypt Database=False;" & _
                                      "Jet OLEDB:Global Bulk Transactions=1;" & _
                                      "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                      "Jet OLEDB:Registry Path=;" & _
                                      "Jet OLEDB:SFP=False;" & _
                                      "Jet OLEDB:System database=;" & _
                                      "Extended Properties=;" & _
                                      "Mode=Share Deny None;" & _
                                      "Persist Security Info=False;" & _
                                      "Data Source=" & sPath)

        CopyNetworks(oADOConn)
        oADOConn.Dispose()

        SaveINISettings(oIni)

      Else
        ' All rows are deleted before the update. Afterwards the table holds exactly the in-memory
        ' rows, with none left over from the previous save.
        sSQL = "DELETE * FROM [" & msUniqueID & INPUTS_TABLE & "]"
        oADOConn.Open()
        oADOConn.ExecuteNonQuery(sSQL)
        oADOConn.Close()

        sSQL = "SELECT * FROM [" & msUniqueID & INPUTS_TABLE & "] ORDER BY Number ASC"
        oData = CADOConnection.CopyAdd(mdtNNInputs)
        oADOConn.Update(oData, sSQL)
        oData.Dispose()
        oData = Nothing

        sSQL = "DELETE * FROM [" & msUniqueID & SYSTEMPARAMS_TABLE & "]"
        oADOConn.Open()
        oADOConn.ExecuteNonQuery(sSQL)
        oADOConn.Close()

        sSQL = "SELECT * FROM [" & msUniqueID & SYSTEMPARAMS_TABLE & "] ORDER BY Number ASC, Parameter ASC"
        oData = CADOConnection.CopyAdd(mdtSystemParams)
        oADOConn.Update(oData, sSQL)
        oData.Dispose()
        oData = Nothing

        SaveINISettings(oIni)

        ' The saved settings are reapplied so the block runs with what was just written.
        ApplySettings(oIni, True)

      End If

      oADOConn.Dispose()
      oADOConn = Nothing
      oIni.Dispose()

      oIni = Nothing

      mbDirty = False


    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Sub

#End Region


#Region " Settings "
  Public Overloads Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
    '
    ' <comment>
    ' This interface is called when the user selects to Edit this Block
    ' settings from the toolbar or the printer friendly menu.
    ' </comment>

    ' <returns>True if the user accepted the settings dialog.</returns>
    '
    Dim e As String = String.Empty
    Try

      ' Editing without a finder-parameter delegate; on an error the function returns False.
      Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, delAddBlock)

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Function

  Public Overloads Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, _
                                                                                                         ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
    Dim e As String = String.Empty
    Try
      Dim bRet As Boolean
      Dim f As New frmBlockScore
      Dim oIni As CIni
      Dim oIni2 As CIni
      oIni = New CIni
      oIni2 = New CIni

      ' Any one of the three authorizations is enough to open the editor.
      If (Not goSecurity.AuthorizedARM2Stocks) And (Not goSecurity.AuthorizedARM2Futures) _
                And (Not goSecurity.AuthorizedARM2Funds) Then
        MsgBox(TL("You're not authorized to use NN Score."), MsgBoxStyle.Exclamation, TL("Not Authorized"))
        Return False
      End If

      mdelAddParam = delAddParam
      f.BlockReadOnly = BlockReadOnly
      ' This snapshot of the settings before the dialog is compared with the one taken after it to
      ' decide whether the block changed.
      SaveINISettings(oIni)
      InitNetworks(sPath, oIni)

      Dim sStrategyName As String = IO.Path.GetFileNameWithoutExtension(sPath)
      ' The block's scripts are deleted before the dialog and always regenerated after it, whether
      ' the user pressed OK or Cancel.
      CStrategyManager.DeleteScriptsOfThisBlock(sStrategyName, msVBARootName)

      Dim delAddParam2 As DelegateAddStrategyFinderParameter
      ' The dialog gets an add-parameter callback only when the caller supplied one; otherwise it
      ' receives Nothing.
      If mdelAddParam IsNot Nothing Then delAddParam2 = AddressOf AddStrategyFinderParameters

      f.Initialize(sPath, msUniqueID, mcolInputs, moStopNBar, moStopNPP, mnTargetType, mbRetrain, _
                  mfLongCutoff, mfShortCutoff, mbShowLongSettings, moLongNN, moShortNN, msVBARootName, msSelectedSymbol, mdSelectedDate, mnSelectedIndividual, mnIgnoreSamples, mbLogScore, goSecurity.AuthorizedDalrizaInternal(), mfTargetParameter, msVBATargetLong, msVBATargetshort, mbCollect, mbTargetCutoff, mfTickMultiplier, mnClusterMethod, delAddParam2)

      bRet = (f.ShowDialog() = Windows.Forms.DialogResult.OK)
      ' Network resets take effect even when the dialog is cancelled. Any reset also clears matNN.
      If f.NNResetLong Then moLongNN.ResetNetwork()
      If f.NNResetShort Then moShortNN.ResetNetwork()
      If f.NNResetLong Or f.NNResetShort Then matNN = Nothing

      ' Values are copied back from the dialog only on OK.
      If bRet Then
        f.GetValues(mcolInputs, moStopNBar, moStopNPP, mnTargetType, mbRetrain, mfLongCutoff, mfShortCutoff, mbShowLongSettings, moLongNN, moShortNN, msSelectedSymbol, mnIgnoreSamples, msVBATargetLong, msVBATargetshort, mbCollect, mbTargetCutoff, mfTickMultiplier, mdSelectedDate, mnSelectedIndividual, mnClusterMethod)

        'Write out data tables for ini and turn INI into table data.
        UpdateAIDataTables(mcolInputs, modAITypes.enuAIType.enuNeuralNetwork, False, mdtNNInputs, mdtSystemParams)

        ' <Retain this code in all Option Blocks>
        If Not mbDirty Then
          SaveINISettings(oIni2)
          mbDirty = oIni.CompareTo(oIni2) <> 0
        End If
        If Not mbDirty Then mbDirty = mdtNNInputs.GetChanges IsNot Nothing
        If Not mbDirty Then mbDirty = mdtSystemParams.GetChanges IsNot Nothing
        If Not mbDirty Then mbDirty = mdsData.GetChanges IsNot Nothing
      End If

      ' This always runs, because the scripts were deleted before the dialog opened.
      SaveInputScripts(mdtNNInputs, msVBATargetLong, msVBATargetshort, msVBARootName, msVBARootName & "Input", sStrategyName, modAITypes.enuAIType.enuNeuralNetwork, True, True)

      oIni.Dispose()
      oIni = Nothing
      oIni2.Dispose()
      oIni2 = Nothing
      f.Dispose()

      ' On an error the function falls through and returns False.
      Return bRet

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Function


  Public Overloads Overrides Sub DeleteSettings(ByVal sPath As String)
    '
    ' <comment>
    ' Control arrives when the user asks for settings to be deleted.
    ' </comment>

    ' <param name="sPath">Path of user settings location in strategy file.</param>
    '
    Dim e As String = String.Empty
    Try

      Dim oADOConn As CADOConnection
      oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                     "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                     "Jet OLEDB:Create System Database=False;" & _
                                     "Jet OLEDB:Database Locking Mode=1;" & _
                                     "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                     "Jet OLEDB:Encrypt Database=False;" & _
                                     "Jet OLEDB:Global Bulk Transactions=1;" & _
                                     "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                     "Jet OLEDB:Registry Path=;" & _
                                     "Jet OLEDB:SFP=False;" & _
                                     "Jet OLEDB:System database=;" & _
                                     "Extended Properties=;" & _
                                     "Mode=Share Deny None;" & _
                                     "Persist Security Info=False;" & _
                                     "Data Source=" & sPath)

      oADOConn.Open()
      Try
        ' Each drop is guarded, so a block whose tables were never fully created can still be
        ' deleted.
        If oADOConn.TableExists(msUniqueID & INPUTS_TABLE) Then oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & INPUTS_TABLE & "]")
        If oADOConn.TableExists(msUniqueID & SYSTEMPARAMS_TABLE) Then oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & SYSTEMPARAMS_TABLE & "]")
        If oADOConn.TableExists(msUniqueID) Then oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]")
      Finally
        oADOConn.Close()
        oADOConn.Dispose()
      End Try
      oADOConn = Nothing

      CNeuralNetwork.DeleteResults(sPath, msUniqueID, False)

      ' Compacting after the drops reclaims the space the dropped tables held in the Jet file.
      DBCompact(sPath)

      Dim sStrategyName As String = IO.Path.GetFileNameWithoutExtension(sPath)
      ' The script root is rebuilt from sPath, so the scripts removed are the ones named for that
      ' file.
      msVBARootName = CIDE.ScriptNameFix(sStrategyName & "_" & msUniqueID & "_")

      CStrategyManager.DeleteScriptsOfThisBlock(sStrategyName, msVBARootName)

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Sub

  Public Overloads Overrides Sub SetTimeFrames(ByVal nNumPCs As Int16, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Int16)
    '
    ' <comment>
    ' Control arrives from the Eod.SetTimeFrames() interface and from the 
    ' CEODInitialize.InitialieBlock() the time frames of the Prediction
    ' Centers PC1..PCn in the strategy file setup for the system.
    ' </comment>

    ' <param name="nNumPCs">Number of PCs in the strategy</param>
    ' <param name="anPeriodicity">Periodicity of each PC1..nNumPCs</param>
    ' <param name="anCompression">Compression of each PC1..nNumPCs</param>
    '
    Dim e As String = String.Empty
    Try
      Dim nPC As Int32
      ' Periods are keyed by themselves and sorted by CPeriod. Two PCs with the same periodicity
      ' and compression make Add throw, which is logged. When nNumPCs is 0 the list is left empty.
      mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
      Dim oPeriod As CPeriod
      ' Both arrays must hold at least nNumPCs entries.
      For nPC = 0 To nNumPCs - 1
        oPeriod = New CPeriod(anPeriodicity.GetValue(nPC), anCompression.GetValue(nPC))
        mcolTimeframes.Add(oPeriod, oPeriod)
      Next

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Sub

  Public Overloads Overrides Sub GetParameterList(ByVal colList As System.Collections.SortedList)
    '
    ' <comment>
    ' Control arrives here from CPerformanceReport.Initialize() when a VTStops
    ' finder system is simulating and control arrives from CEODInitialize.InitializeBlock()
    ' in the Load.  These objects use this method to list into colList the parameters 
    ' supported by this Block.
    ' </comment>

    ' <param name="colList">List of names to be populated by the Block to describe the parameters of the Block.</param>
    '
    Dim e As String = String.Empty
    Try

      ' These names are the keys SetParameters reads and must match them character for character,
      ' including "Ingore Samples".
      colList.Add("Long Cutoff", enuFieldType.enuFieldTypeSingle)
      colList.Add("Short Cutoff", enuFieldType.enuFieldTypeSingle)
      colList.Add("Ingore Samples", enuFieldType.enuFieldTypeLong)
      colList.Add("Cluster Method", enuFieldType.enuFieldTypeLong)
      colList.Add("Filter Type", enuFieldType.enuFieldTypeBoolean)

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Sub

  Public Overloads Overrides Sub SetParameters(ByVal colList As System.Collections.SortedList)
    '
    ' <comment>
    ' Control arrives here when the Strategy Maker is setup for a VTStops finder system
    ' and the user toggles between PrimeCycle database (PC) levels for a FastCalc of
    ' the Setup or Finder system.  This code evaluates the settings loaded into colList and
    ' updates the Block to recalculate based upon these settings.
    ' </comment>
    '
    Dim e As String = String.Empty
    Try

      ' A key that is absent leaves its value unchanged.
      If colList.Contains("Long Cutoff") Then mfLongCutoff = CSng(colList.Item("Long Cutoff"))
      If colList.Contains("Short Cutoff") Then mfShortCutoff = CSng(colList.Item("Short Cutoff"))
      If colList.Contains("Ingore Samples") Then mnIgnoreSamples = CInt(colList.Item("Ingore Samples"))
      If colList.Contains("Cluster Method") Then mnClusterMethod = CType(colList.Item("Cluster Method"), enuClusterMethod)
      If colList.Contains("Filter Type") Then mbTargetCutoff = CBool(colList.Item("Filter Type"))
      ' The settings date is refreshed even when no key matched.
      mdSettingsDate = Now

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Sub

#End Region

#Region " FastCalc Simulation "

  Public Overloads Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
    '
    ' <comment>
    ' Called by the Eod.SetBlocks() interface when VTStops is finding combinations of two
    ' or more blocks. SetBlocks is called for each combination of strategies
    ' (asStrategy array) and blocks (asUniqueID array) that must be simulated at each valid 
    ' stop. The current strategy being simulated is given by nIndex ranging from
    ' 0 to number of combinations less 1.
    ' </comment>
    '
    ' <param name="sBaseStrategy">First strategy to be simulated with a list of PCs in the generic control, which will be simulated</param>
    ' <param name="asBaseUniqueID">First block to be simulated a given PC in a given strategy</param>
    ' <param name="asStrategy">Array of second strategy to be simulated with a list of PCs in the generic control, which will be simulated</param>
    ' <param name="asUniqueID">Array of second block to be simulated a given PC in a given strategy</param>
    ' <param name="nIndex">Index to the strategy and block being simulated</param>
    ' <param name="bSaveSettings">True when settings have been restored to the desired state for Saving to the Strategy</param>
    '
    Dim e As String = String.Empty
    Dim sStrategyPathBak As String = msStrategyPath
    Dim sUniqueIDBak As String = msUniqueID
    Try
      Dim sStrategy As String
      Dim sStrategyPath As String
      Dim sUniqueID As String

      ' Without a second-strategy array, the base strategy is used together with its block ID at
      ' nIndex.
      If asStrategy Is Nothing Then
        sStrategy = sBaseStrategy
        sUniqueID = asBaseUniqueID(nIndex)
      Else
        sStrategy = asStrategy(nIndex)
        sUniqueID = asUniqueID(nIndex)
      End If

      ' ".ots" is appended unless the name already ends with it, in any case. For example, "Alpha"
      ' becomes AppPath\Strategies\Alpha.ots, while "Beta.OTS" is kept as is.
      sStrategyPath = AppPath() & "\Strategies\" & sStrategy & CStr(IIf(Right(LCase(sStrategy), 4) = ".ots", "", ".ots"))

      Dim oADOConn As CADOConnection
      ' The block temporarily takes on the other strategy's path and ID, so the loads below read
      ' that block's tables. Both values are restored further down.
      msUniqueID = sUniqueID : msStrategyPath = sStrategyPath
      oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                     "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                     "Jet OLEDB:Create System Database=False;" & _
                                     "Jet OLEDB:Database Locking Mode=1;" & _
                                     "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                     "Jet OLEDB:Encrypt Database=False;" & _
                                     "Jet OLEDB:Global Bulk Transactions=1;" & _
                                     "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                     "Jet OLEDB:Registry Path=;" & _
                                     "Jet OLEDB:SFP=False;" & _
                                     "Jet OLEDB:System database=;" & _
                                     "Extended Properties=;" & _
                                     "Mode=Share Deny None;" & _
                                     "Persist Security Info=False;" & _
                                     "Data Source=" & sStrategyPath, "")
      oADOConn.Open()

      LoadInputs(oADOConn)
      oADOConn.Close()
      oADOConn.Dispose()

      CStrategyManager.DeleteScriptsOfThisBlock(sBaseStrategy, msVBARootName)

      Dim oIni As CIni = New CIni(sStrategyPath, msUniqueID, "", Nothing)
      InitNetworks(sStrategyPath, oIni)

      ApplySettings(oIni, False)

      InitializeNetworksFromDB(oIni)
      oIni.Dispose()
      Dim sVBAInputName = msVBARootName & "Input"
      ' The scripts are written under the base strategy's name, with no long or short target
      ' script.
      SaveInputScripts(mdtNNInputs, Nothing, Nothing, msVBARootName, sVBAInputName, sBaseStrategy, modAITypes.enuAIType.enuNeuralNetwork, True, True)

      ' The network tables are loaded here so that SaveSettings can copy them into the base
      ' strategy.
      If bSaveSettings Then
        oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;" & _
                                      "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                      "Jet OLEDB:Create System Database=False;" & _
                                      "Jet OLEDB:Database Locking Mode=1;" & _
                                      "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                      "Jet OLEDB:Encrypt Database=False;" & _
                                      "Jet OLEDB:Global Bulk Transactions=1;" & _
                                      "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                      "Jet OLEDB:Registry Path=;" & _
                                      "Jet OLEDB:SFP=False;" & _
                                      "Jet OLEDB:System database=;" & _
                                      "Extended Properties=;" & _
                                      "Mode=Share Deny None;" & _
                                      "Persist Security Info=False;" & _
                                      "Data Source=" & msStrategyPath)
        Dim bLongExists As Boolean
        Dim bShortExists As Boolean
        Dim bVersionOK As Boolean
        Dim bLogging As Boolean
        Dim bOLECreated As Boolean
        Dim bOLEUpdated As Boolean

        oADOConn.Open()
        moLongNN.CheckNetworkExistance(oADOConn, msUniqueID, bLongExists, bShortExists, bVersionOK, bLogging, bOLECreated, bOLEUpdated)
        If bLongExists Then moLongNN.LoadDataTables(oADOConn, True, msUniqueID, mdtWihL, mdtWhhL, mdtWhoL, _
                                                                                mdtGridL, mdtCertaintyL, _
                                                                                madtStatsL, mdtRegressionL)
        If bShortExists Then moShortNN.LoadDataTables(oADOConn, False, msUniqueID, mdtWihS, mdtWhhS, mdtWhoS, _
                                                                                   mdtGridS, mdtCertaintyS, _
                                                                                   madtStatsS, mdtRegressionS)
        oADOConn.Close()
        oADOConn.Dispose()
      End If

      msUniqueID = sUniqueIDBak
      msStrategyPath = sStrategyPathBak


      ' The identity is restored first, so the delete and resave target this block's own ID in the
      ' base strategy file. Deleting first lets the resave create the tables fresh.
      If bSaveSettings Then
        ' When the 2nd+ strategy/block is loaded the desired settings must be saved.
        sStrategyPath = AppPath() & "\Strategies\" & sBaseStrategy & CStr(IIf(Right(LCase(sBaseStrategy), 4) = ".ots", "", ".ots"))
        DeleteSettings(sStrategyPath)
        SaveSettings(sStrategyPath, True)
      End If
    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    Finally
      msUniqueID = sUniqueIDBak
      msStrategyPath = sStrategyPathBak
    End Try
  End Sub

#End Region


#Region " Simulation Startup "

#Region " Plot "

  Public Overloads Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, _
          ByVal oDP As CNSDPBase, _
          ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Int16, _
          ByVal nStartRec As Int32, ByVal nNumRec As Int32, _
          ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, _
          ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, _
          ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)

    ' <comment>
    ' Called by the Eod.Plot interface when VTStops or Time Profit Probability is plotting
    ' this Block and fetching the plot and text arrays for displays.
    ' </comment>

    Dim e As String = String.Empty
    Try

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Sub

#End Region

#Region " Vote / Decision "

  Public Overloads Overrides Sub ClickVote(ByVal nButton As Int16, ByVal nShift As Int16, ByVal sStrategyID As String, ByVal sBlockID As String, _
          ByVal oDP As ZenveLor.CNSDPBase, ByVal oResult As ZenveLor.CVotingResultBase, _
          ByVal oSignals As ZenveLor.CVotingSignalsBase, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, _
          ByVal oSymbol As ZenveLor.INSSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
          ByVal nCompression As Int16, ByVal lRec As Int32, ByVal sStrategyPath As String)
    '
    ' <comment>
    ' Called by the Eod.ClickVote interface when Prediction Center Assistants are being used. 
    ' </comment>

    ' <param name="nButton">Button 0=No button, 1=Left button, 2=Right button, 3=Middle button</param>
    ' <param name="nShift">Shift-Alt-Ctrl Keys Pressed: 0=None, 1=Shift, 2=Ctrl, 4=Alt</param>
    ' <param name="sStrategyID">PrimeCycle Strategy</param>
    ' <param name="sBlockID">PrimeCycle Block</param>
    ' <param name="oDP">Data Provider for Prediction</param>
    ' <param name="oResult">Prediction database for this block</param>
    ' <param name="tSettings">Analyzer Settings the user is inspecting/setting</param>
    ' <param name="oSymbol">Symbol being examined by the Analyzer</param>
    ' <param name="nPeriodicity">Periodicity being examined</param>
    ' <param name="nCompression">Compression of the Periodicity</param>
    ' <param name="lRec">Record to probe/display for the user</param>
    ' <param name="sStrategyPath">PowerTrader strategy path</param>     
    '
    Dim e As String = String.Empty
    Try

      ' Only an exact left click runs the assistant, and only left with Shift alone runs the vote
      ' probe. Shift combined with Ctrl or Alt, and any other button, does nothing.
      If nButton = 1 And nShift = 0 Then
        ' Do Assistant
        DoAssistant(oDP, oResult)
      ElseIf nButton = 1 And nShift = 1 Then
        DoVoteProbe(oDP, oSignals, lRec, oSymbol, oResult)
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), e)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf & e, False)
    End Try
  End Sub

#End Region

#End Region

End Class
