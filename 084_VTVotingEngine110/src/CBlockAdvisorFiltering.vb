' Implements a strategy block that gives each voted long or short signal an advisor score, built
' from the signal sources feeding it, and drops signals that score below a cutoff. The cutoff can
' be a fixed minimum, or a value found by optimizing over the backtest interval and cached in the
' voting result. For the AI score type it is only recorded in the vote statistics and no scores
' are recomputed here. Settings travel through CIni objects: ApplySettings reads them on load, on
' deserialization and in SetBlocks, and SaveINISettings writes them for saving, for serialization
' and for detecting changes after editing. Analyze hands each period to AnalyzePC, which gathers
' per-source signals and statistics, rates the sources, scores each record in CalcAdvisorRating
' and, for the optimized cutoff, runs OptimizeAdvisor with Optimizator as its callback.
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports VTIndicators110
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Windows.Forms

''' <summary>
''' Keeps the cutoff settings and the two stop choices between calls. mbDirty marks settings that
''' differ from storage, and mdSettingsDate is handed to NeedToOptimize when AnalyzePC decides
''' whether to re-optimize.
''' </summary>
<Serializable()> Public Class CBlockAdvisorFiltering

   Inherits CStrategyBlockBase
   Implements ISerializable

   ''' <summary>
   ''' Stored as its integer value under General/CutoffType, so the numbers must not change. When no
   ''' CutoffType is stored, ApplySettings maps the OptimizeAdvisor flag onto 0 or 1.
   ''' </summary>
   Friend Enum enuCutoffType As Integer
      enuOptimized = 0
      enuFixed = 1
      enuAIScore = 2
   End Enum

   ''' <summary>
   ''' One signal source's work record in AnalyzePC. It holds the source's signal array, its long
   ''' and short trade counts and APR (taken from stored statistics, or recomputed by CalcStatistics
   ''' when bCalcStats is set), and the rating FindBestRatings derives from them for
   ''' CalcAdvisorRating.
   ''' </summary>
   Private Structure TypeCalcData
      Public anSig() As Integer
      Public nNumLongs As Integer
      Public nNumShorts As Integer
      Public fAPR As Single
      Public fRating As Single
      Public bCalcStats As Boolean
   End Structure

   ''' <summary>
   ''' Only enuBestScore is tested. With it, AnalyzePC skips rating the sources and reuses the
   ''' scores already in the voted score arrays.
   ''' </summary>
   Private mnVoteMethod As CBlockVoting.enuVoteMethod
   ''' <summary>
   ''' With the fixed cutoff type, voted signals scoring below this value are removed. It is also
   ''' the cutoff recorded in the vote statistics for the non-optimized types. It defaults to 60
   ''' when nothing is stored.
   ''' </summary>
   Private mnMinAdvisor As Integer
   ''' <summary>
   ''' Cutoff found by OptimizeAdvisor, or 100 when no optimization interval exists. It is cached in
   ''' the voting result under an OptAdvisor key, so later runs can load it instead of optimizing
   ''' again.
   ''' </summary>
   Private mfMinOptAdvisor As Single
   ''' <summary>
   ''' Passed to GetSignal when each source's signal is read, and to the score adjustments in
   ''' CalcAdvisorRating, where larger values lower the score.
   ''' </summary>
   Private mnTolerance As Integer
   Private mnCutoffType As enuCutoffType
   ''' <summary>
   ''' Metric OptimizeAdvisor uses to judge each candidate cutoff. It is read and written through
   ''' ctlOptimizationMetrics together with the stops.
   ''' </summary>
   Private mnOptimizeBy As enuCalculationType
   ''' <summary>
   ''' The two stop choices. SetParameters puts one of them, picked by the Performance parameter,
   ''' into moStops.
   ''' </summary>
   Private moStopNBar As CStopBase
   Private moStopNPP As CStopBase
   Private mbReversingSignals As Boolean
   ''' <summary>
   ''' Stop set that CalcStatistics and OptimizeAdvisor apply before measuring performance. It is
   ''' passed to ctlOptimizationMetrics.LoadSettings and rebuilt with a single stop by
   ''' SetParameters.
   ''' </summary>
   Private moStops As CBlockStops

#Region " ISerializable Implementation "
   ''' <summary>
   ''' A new block with its default settings (the strategy editor creates blocks so, by name).
   ''' </summary>
   Public Sub New()
   End Sub

   ''' <summary>
   ''' Rebuilds the block from the CIni that GetObjectData stored under the same "oIni" key, so the
   ''' two key strings must match. The stored date read by ApplySettings is then replaced by the
   ''' current time, and the block is marked dirty.
   ''' </summary>
   Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
      Dim oIni As CIni

      oIni = oData.GetValue("oIni", GetType(CIni))

      Me.ApplySettings(oIni)
      mbDirty = True
      mdSettingsDate = Now()
   End Sub

''' <summary>
''' Serializes the settings only, as one CIni filled by SaveINISettings. Fields that SaveINISettings
''' does not write, such as mfMinOptAdvisor, mnTolerance and mnVoteMethod, are not carried across
''' serialization.
''' </summary>
<Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, _
                                         SerializationFormatter:=True)> _
   Protected Sub GetObjectData(ByVal oData As SerializationInfo, _
                              ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
      Dim oIni As CIni

      oIni = New CIni()

      SaveINISettings(oIni)

      oData.AddValue("oIni", oIni, GetType(CIni))
   End Sub
#End Region

#Region " Properties "
   ''' <summary>
   ''' Reaches CalcAdvisorRating as nTolerance. There it is passed to GetSignal and also lowers
   ''' scores: in the middle band it subtracts ln(tolerance+1)/1.1 points, about 1 point at
   ''' tolerance 2. In the top band it changes the ceiling's exponent.
   ''' </summary>
   Friend Property Tolerance() As Integer
      Get
         Tolerance = mnTolerance
      End Get

      Set(ByVal nTolerance As Integer)
         mnTolerance = nTolerance
      End Set
   End Property

   ''' <summary>
   ''' Setting enuBestScore makes AnalyzePC trust the scores already stored with the voted signals
   ''' instead of recomputing them from source ratings.
   ''' </summary>
   Friend Property VoteMethod() As CBlockVoting.enuVoteMethod
      Get
         VoteMethod = mnVoteMethod
      End Get

      Set(ByVal nVoteMethod As CBlockVoting.enuVoteMethod)
         mnVoteMethod = nVoteMethod
      End Set
   End Property
#End Region

#Region " Overrides "
   ''' <summary>
   ''' The names, descriptions and capability flags below are constants. Each getter only adds the
   ''' standard native-exception filter and logging.
   ''' </summary>
   Public Overrides Function Name() As String
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         Name = "Advisor Filtering"
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Function

   Public Overrides Function Description() As String
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         Description = "Filter the signals using advisor ratings"
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Function

   Public Overrides Function LongDescription() As String
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         LongDescription = "Filter the signals using the advisor ratings and specific cutoff values"
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Function

   Public Overrides ReadOnly Property Symbol() As String
      Get
         Dim sERROR_LOCATION As String = ""

         Try
            'OVERRIDE
            Symbol = ""
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property Timeframe() As Integer
      Get
         Dim sERROR_LOCATION As String = ""

         Try
            'OVERRIDE
            Timeframe = 0
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
      Get
         Dim sERROR_LOCATION As String = ""

         Try
            'OVERRIDE
            AcceptsMultipleConnections = False
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property HasTracks() As Boolean
      Get
         Dim sERROR_LOCATION As String = ""

         Try
            'OVERRIDE
            HasTracks = False
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property HasVote() As Boolean
      Get
         Dim sERROR_LOCATION As String = ""

         Try
            'OVERRIDE
            HasVote = True
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property HasFilters() As Boolean
      Get
         Dim sERROR_LOCATION As String = ""

         Try
            'OVERRIDE
            HasFilters = False
         Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Convenience overload that loads from the strategy file without an open DAO database or OLE DB
   ''' connection.
   ''' </summary>
   Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, _
                                               ByVal sProfilePath As String, _
                                               ByVal sResultsPath As String, _
                                               ByVal sStrategyPassWord As String)
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         LoadSettings(sStrategyPath, _
                      sProfilePath, _
                      sResultsPath, _
                      sStrategyPassWord, _
                      Nothing, _
                      Nothing)
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Opens this block's section, keyed by msUniqueID, in the strategy file, or in the open DAO
   ''' database when one is given. It then validates the stored OptimizeBy, applies all settings,
   ''' stamps a first-time settings date, and clears the dirty flag because memory now matches
   ''' storage.
   ''' </summary>
   Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, _
                                               ByVal sProfilePath As String, _
                                               ByVal sResultsPath As String, _
                                               ByVal sStrategyPassWord As String, _
                                               ByVal oDB As dao.Database, _
                                               ByVal oADOConn As OleDb.OleDbConnection)
      Dim sERROR_LOCATION As String = ""
      Dim sPath As String
      Dim nOptimizeBy As enuCalculationType
      Dim oIni As CIni

      Try

         ' With a DAO database, its name stands in as the path for both the progress text and the
         ' CIni.
         If oDB Is Nothing Then
            sPath = sStrategyPath
         Else
            sPath = oDB.Name
         End If

         goProcess.ProcessMajor = TL("Loading: %1: %2", Path.GetFileNameWithoutExtension(sPath), msUniqueID)

         oIni = New CIni(sPath, msUniqueID, sStrategyPassWord, oDB)

         nOptimizeBy = oIni.LoadData("General", "OptimizeBy", enuCalculationType.enuCalculationTypeNetProfit)

         ' This block accepts only four metrics. Any other stored value is overwritten with
         ' NetProfit in storage before ApplySettings reads the settings.
         Select Case nOptimizeBy
            Case enuCalculationType.enuCalculationTypeAPR, _
                 enuCalculationType.enuCalculationTypeAvgPerTrade, _
                 enuCalculationType.enuCalculationTypeNetProfit, _
                 enuCalculationType.enuCalculationTypeHitRate
            Case Else
               oIni.SaveData("General", "OptimizeBy", enuCalculationType.enuCalculationTypeNetProfit)
         End Select

         Call ApplySettings(oIni)

         ' 1/1/1970 is the default ApplySettings returns when no date is stored. A block loaded
         ' for the first time therefore gets the current time, and that time is saved back.
         If mdSettingsDate = #1/1/1970# Then
            mdSettingsDate = Now
            oIni.SaveData("General", "SettingsDate", mdSettingsDate)
         End If

         oIni.Dispose()
         mbDirty = False

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Writes all settings through SaveINISettings into this block's section of sPath. The settings
   ''' date moves to now only when something changed since the last load or save, so an unchanged
   ''' block keeps its date.
   ''' </summary>
   Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
      Dim sERROR_LOCATION As String = ""
      Dim oIni As CIni

      Try
         oIni = New CIni(sPath, msUniqueID)

         goProcess.ProcessMajor = TL("Saving: %1: %2", Path.GetFileNameWithoutExtension(sPath), msUniqueID)

         If mbDirty Then
            mdSettingsDate = Now()
         End If

         Call Me.SaveINISettings(oIni)

         mbDirty = False

         oIni.Dispose()
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Opens the same dialog as EditSettingsEx, without a parameter callback.
   ''' </summary>
   Public Overrides Function EditSettings(ByVal sProfileName As String, _
                                          ByVal sStrategyPath As String, _
                                          ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         EditSettings = Me.EditSettingsEx(sProfileName, _
                                          sStrategyPath, _
                                           Nothing, _
                                           Nothing)
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Function

   ''' <summary>
   ''' Shows the modal setup form, seeded from the current fields. Values are copied back only when
   ''' the form closes with OK, so Cancel leaves both the settings and the dirty flag untouched.
   ''' Returns whether OK was pressed.
   ''' </summary>
   Public Overrides Function EditSettingsEx(ByVal sProfileName As String, _
                                            ByVal sPath As String, _
                                            ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, _
                                            ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         Dim oSetup As frmBlockAdvisorFiltering
         Dim bOK As Boolean

         oSetup = New frmBlockAdvisorFiltering()
         Me.InitUI(oSetup.ctlAdvisorFiltering1, delAddParam)

         bOK = (oSetup.ShowDialog() = Windows.Forms.DialogResult.OK)

         If bOK Then GetValuesFromUI(oSetup.ctlAdvisorFiltering1)

         oSetup.Dispose()

         EditSettingsEx = bOK
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Function

   ''' <summary>
   ''' Removes this block's stored settings from a strategy file by dropping the table named after
   ''' msUniqueID, through a Jet OLE DB connection. A missing table is simply skipped, and the
   ''' Finally block disposes the connection on every path.
   ''' </summary>
   Public Overrides Sub DeleteSettings(ByVal sPath As String)
      Dim sERROR_LOCATION As String = ""
      Dim oADOConn As CADOConnection = Nothing

      Try
         'OVERRIDE
         oADOConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                                                           "Jet OLEDB:Engine Type=5;" & _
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

         If oADOConn.TableExists(msUniqueID) Then
            oADOConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]")
         End If

         oADOConn.Close()
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      Finally
         If oADOConn IsNot Nothing Then oADOConn.Dispose()
      End Try
   End Sub

   ''' <summary>
   ''' Rebuilds mcolTimeframes from the first nNumPCs entries of the parallel periodicity and
   ''' compression arrays. CPeriod serves as the comparer, and SortedList.Add throws on a key
   ''' already present, so a repeated periodicity and compression pair raises an exception.
   ''' </summary>
   Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
      Dim sERROR_LOCATION As String = ""
      Dim nPCIndex As Integer
      Dim oPeriod As CPeriod

      Try
         'OVERRIDE
         mcolTimeframes = New SortedList(New CPeriod(), nNumPCs)

         For nPCIndex = 0 To nNumPCs - 1
            oPeriod = New CPeriod(CType(anPeriodicity.GetValue(nPCIndex), enuPeriodicity), CShort(anCompression.GetValue(nPCIndex)))
            mcolTimeframes.Add(oPeriod, oPeriod)
         Next nPCIndex
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Publishes the seven optimizable parameters with their field types. Each name is one that
   ''' SetParameters reads, so the two lists must be changed together.
   ''' </summary>
   Public Overrides Sub GetParameterList(ByVal colList As SortedList)
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         colList.Add("MinAdvisor", enuFieldType.enuFieldTypeLong)
         colList.Add("CutoffType", enuFieldType.enuFieldTypeLong)
         colList.Add("Performance", enuFieldType.enuFieldTypeLong)
         colList.Add("OptimizeBy", enuFieldType.enuFieldTypeLong)
         colList.Add("Term", enuFieldType.enuFieldTypeLong)
         colList.Add("NumBars", enuFieldType.enuFieldTypeLong)
         colList.Add("ReversingSignal", enuFieldType.enuFieldTypeBoolean)
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Applies parameter values supplied by name, and absent names keep their current value. Term
   ''' and NumBars take effect only when the matching stop object exists.
   ''' </summary>
   Public Overrides Sub SetParameters(ByVal colList As SortedList)
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         If colList.Contains("MinAdvisor") Then mnMinAdvisor = colList("MinAdvisor")
         If colList.Contains("CutoffType") Then mnCutoffType = colList("CutoffType")
         If colList.Contains("OptimizeBy") Then mnOptimizeBy = colList("OptimizeBy")
         If colList.Contains("Term") AndAlso moStopNPP IsNot Nothing Then moStopNPP.Term = colList("Term")
         If colList.Contains("NumBars") AndAlso moStopNBar IsNot Nothing Then moStopNBar.Term = colList("NumBars")
         ' Performance 0 selects the NPP stop and any other value selects the NBar stop. A fresh
         ' CBlockStops holding just that stop replaces moStops, discarding the previous choice. If
         ' the chosen stop is Nothing, moStops stays as it was.
         If colList.Contains("Performance") Then
            If CInt(colList("Performance")) = 0 Then
               If moStopNPP IsNot Nothing Then
                  moStops = New CBlockStops
                  moStops.AddStop(moStopNPP)
               End If
            Else
               If moStopNBar IsNot Nothing Then
                  moStops = New CBlockStops
                  moStops.AddStop(moStopNBar)
               End If
            End If
         End If
         If colList.Contains("ReversingSignal") Then mbReversingSignals = colList("ReversingSignal")
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Loads the settings of another block into this one. The block is picked by nIndex from either
   ''' the base lists or the strategy lists, and its settings are read from that strategy's .ots
   ''' file in the application's Strategies folder.
   ''' </summary>
   Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, _
                                  ByVal asBaseUniqueID() As String, _
                                  ByVal asStrategy() As String, _
                                  ByVal asUniqueID() As String, _
                                  ByVal nIndex As Integer, _
                                  ByVal bSaveSettings As Boolean)
      Dim sERROR_LOCATION As String = ""
      Dim oIni As CIni
      Dim sStrategy As String
      Dim sStrategyPath As String
      Dim sUniqueID As String

      Try
         'OVERRIDE
         If asStrategy Is Nothing Then
            ' Without a strategy list, the base strategy is used together with the base unique ID
            ' at nIndex.
            sStrategy = sBaseStrategy
            sUniqueID = asBaseUniqueID(nIndex)
         Else
            sStrategy = asStrategy(nIndex)
            sUniqueID = asUniqueID(nIndex)
         End If

         sStrategyPath = AppPath() & "\Strategies\" & sStrategy & ".ots"

         oIni = New CIni(sStrategyPath, sUniqueID, "", Nothing)

         ' ApplySettings leaves mbDirty alone, so copying another block's settings in does not by
         ' itself mark this block changed.
         ApplySettings(oIni)

         Call oIni.Dispose()

         'Handle compiled strategy
         If bSaveSettings Then
            ' When saving, this block's table in the base strategy file is dropped and rewritten
            ' with the settings just loaded. It is keyed by msUniqueID, not sUniqueID, so the
            ' copied settings become this block's own.
            sStrategyPath = AppPath() & "\Strategies\" & sBaseStrategy & ".ots"

            Call DeleteSettings(sStrategyPath)
            Call SaveSettings(sStrategyPath, True)
         End If

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Entry point for one period: wraps periodicity and compression in a CPeriod and runs
   ''' AnalyzePC. The anScoreLong and anScoreShort arguments are not used here, because AnalyzePC
   ''' reads and writes the scores through oSignals.
   ''' </summary>
   Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, _
                                ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                ByVal nCompression As Short, _
                                ByVal lStartRec As Integer, _
                                ByVal lNumRec As Integer, _
                                ByVal bOptimize As Boolean, _
                                ByRef tSettings As TypeAnalyzeSettings, _
                                ByVal oSymbol As INSSymbol, _
                                ByVal oResult As CVotingResultBase, _
                                ByRef oSignals As ZenveLor.CVotingSignalsBase, _
                                ByRef anScoreLong() As Short, _
                                ByRef anScoreShort() As Short)
      Dim sERROR_LOCATION As String = ""
      Dim oPeriod As CPeriod

      Try
         'OVERRIDE
         oPeriod = New CPeriod(nPeriodicity, nCompression)

         Call AnalyzePC(oSignals, oPeriod, oDP, oSymbol, oResult, bOptimize, lStartRec, lNumRec, tSettings)

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' The block draws nothing. Plot, ClickTrack and ClickVote carry only the standard error
   ''' handler.
   ''' </summary>
   Public Overrides Sub Plot(ByVal sUniqueID As String, _
                             ByVal sName As String, _
                             ByVal oDP As CNSDPBase, _
                             ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                             ByVal nCompression As Short, _
                             ByVal nStartRec As Integer, _
                             ByVal nNumRec As Integer, _
                             ByVal oSymbol As INSSymbol, _
                             ByVal oResult As CVotingResultBase, _
                             ByVal oSignals As CVotingSignalsBase, _
                             ByVal oPlot As CSystemPlotExBase, _
                             ByVal oDisplaySettings As INSDisplaySettings, _
                             ByRef tSettings As TypeAnalyzeSettings)
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   Public Overrides Sub ClickTrack(ByVal nButton As Short, _
                                   ByVal nShift As Short, _
                                   ByVal sUniqueID As String, _
                                   ByVal oDP As CNSDPBase, _
                                   ByVal oResult As CVotingResultBase, _
                                   ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                                   ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                   ByVal nCompression As Short, _
                                   ByRef tSettings As TypeAnalyzeSettings, _
                                   ByVal sName As String, _
                                   ByVal nType As ZenveLor.enuTrackType)
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   Public Overrides Sub ClickVote(ByVal nButton As Short, _
                                  ByVal nShift As Short, _
                                  ByVal sStrategyID As String, _
                                  ByVal sBlockID As String, _
                                  ByVal oDP As CNSDPBase, _
                                  ByVal oResult As CVotingResultBase, _
                                  ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                                  ByRef tSettings As TypeAnalyzeSettings, _
                                  ByVal oSymbol As INSSymbol, _
                                  ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                  ByVal nCompression As Short, _
                                  ByVal lRec As Integer, _
                                  ByVal sStrategyPath As String)
      Dim sERROR_LOCATION As String = ""


      Try
         'OVERRIDE
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Sub

   ''' <summary>
   ''' Reports that there is nothing to optimize when the cutoff comes from the AI score, or when a
   ''' fixed cutoff of 0 is set. No score from CalcAdvisorRating, which range from 1 to 99, can fall
   ''' below 0.
   ''' </summary>
   Public Overloads Overrides Function NoOptimization() As Boolean
      Dim sERROR_LOCATION As String = ""

      Try
         'OVERRIDE
         NoOptimization = mnCutoffType = enuCutoffType.enuAIScore OrElse _
                          (mnCutoffType = enuCutoffType.enuFixed And mnMinAdvisor = 0)
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sERROR_LOCATION)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_LOCATION, False)
      End Try
   End Function
#End Region

#Region " Strategy Logic "
   ''' <summary>
   ''' Fills the editor control from the current fields and hands delAddparam on to it.
   ''' </summary>
   Friend Sub InitUI(ByVal oCtl As ctlAdvisorFiltering, _
                     ByVal delAddparam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
      oCtl.Initialize(mnMinAdvisor, mnCutoffType, moStopNBar, moStopNPP, mbReversingSignals, mnOptimizeBy, delAddparam)
   End Sub

   ''' <summary>
   ''' Copies the edited values back and raises the dirty flag only if the saved form of the
   ''' settings changed. SaveINISettings writes a snapshot into an in-memory CIni before and after
   ''' the copy, and the two are compared, so an OK with no real change leaves the block clean. A
   ''' block that was already dirty stays dirty.
   ''' </summary>
   Friend Sub GetValuesFromUI(ByVal oCtl As ctlAdvisorFiltering)
      Dim oIniOrig As CIni
      Dim oIniNew As CIni

      oIniOrig = New CIni()
      oIniNew = New CIni()

      Me.SaveINISettings(oIniOrig)

      ' GetValues overwrites the fields directly, which is why the first snapshot must be taken
      ' before this call.
      oCtl.GetValues(mnMinAdvisor, mnCutoffType, moStopNBar, moStopNPP, mbReversingSignals, mnOptimizeBy)

      Me.SaveINISettings(oIniNew)

      mbDirty = mbDirty Or (oIniNew.CompareTo(oIniOrig) <> 0)
   End Sub

   ''' <summary>
   ''' Writes the persistent settings to the General section. The stops, the reversing flag and
   ''' OptimizeBy go through ctlOptimizationMetrics.SaveSettings, the counterpart of the
   ''' LoadSettings call in ApplySettings, so reading and writing stay paired.
   ''' </summary>
   Friend Sub SaveINISettings(ByVal oIni As CIni)
      oIni.SaveData("General", "MinAdvisor", mnMinAdvisor)
      oIni.SaveData("General", "CutoffType", CInt(mnCutoffType))

      ctlOptimizationMetrics.SaveSettings(oIni, moStopNBar, moStopNPP, mbReversingSignals, mnOptimizeBy)

      oIni.SaveData("General", "SettingsDate", mdSettingsDate)
   End Sub

   ''' <summary>
   ''' Reads back what SaveINISettings writes, with defaults for anything missing: MinAdvisor 60, a
   ''' cutoff type derived from the OptimizeAdvisor flag, NetProfit for OptimizeBy, and 1/1/1970 for
   ''' the settings date. LoadSettings treats that date as never set.
   ''' </summary>
   Private Sub ApplySettings(ByVal oIni As CIni)
      Dim bOptimizeAdvisor As Boolean

      mnMinAdvisor = oIni.LoadData("General", "MinAdvisor", 60)

      bOptimizeAdvisor = oIni.LoadData("General", "OptimizeAdvisor", True)

      ' The OptimizeAdvisor flag only supplies the default: True (its own default) gives the
      ' optimized cutoff and False the fixed one. A stored CutoffType always wins.
      mnCutoffType = oIni.LoadData("General", "CutoffType", CInt(IIf(bOptimizeAdvisor, enuCutoffType.enuOptimized, enuCutoffType.enuFixed)))

      ctlOptimizationMetrics.LoadSettings(oIni, moStops, moStopNBar, moStopNPP, False, mbReversingSignals, True, mnOptimizeBy, enuCalculationType.enuCalculationTypeNetProfit)

      mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
   End Sub

   '*************************************************
   '* Do voting here.
   '*************************************************
   Private Sub AnalyzePC(ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                         ByVal oPeriod As CPeriod, _
                         ByVal oDP As CNSDPBase, _
                         ByVal oSymbol As INSSymbol, _
                         ByVal oResult As CVotingResultBase, _
                         ByVal bOptimize As Boolean, _
                         ByVal nStartRec As Integer, _
                         ByVal nNumRec As Integer, _
                         ByVal tSettings As TypeAnalyzeSettings)
      ' Scores and filters the voted signals of one period over records nStartRec to
      ' nStartRec+nNumRec-1. It fetches the voted signals and score arrays for all records and
      ' collects one TypeCalcData per contributing source. Unless the vote method is BestScore, it
      ' fills in missing statistics and rates each source. It then walks the window computing
      ' scores, applying the fixed cutoff and marking which score values occur, before settling
      ' the optimized cutoff and filtering by it.
      Dim anScoreLong() As Short
      Dim anScoreShort() As Short
      Dim bDirty As Boolean
      Dim bOptimizeAdvisor As Boolean
      Dim bAdvisorOptimized As Boolean
      Dim nBarsPerYear As Integer
      Dim abAdvRatings() As Boolean
      Dim anScore() As Short
      Dim anSig() As Integer
      Dim nNumSig As Integer
      Dim aData() As TypeCalcData
      Dim nNumData As Integer
      Dim bCalcStats As Boolean
      Dim afClose() As Single
      Dim alTBO() As Integer
      Dim nStartCalcRec As Integer
      Dim nNumRecCalc As Integer
      Dim nScore As Short
      Dim tStats As TSTATS
      Dim nSigSign As VelnoMex.modSignals.enuSigSign
      Dim oOTDP As COTDPBase
      Dim nIndex As Integer
      Dim nRec As Integer
      ' Checkpoint number that the error handler logs to show how far the method got.
      Dim nLabel As Integer

      ' Errors jump to ErrorHandler, which logs the state and leaves the method without passing
      ' the error on.
      On Error GoTo ErrorHandler

      nLabel = 1

      ' The arrays span every record of the data provider, so they are indexed directly by record
      ' number. nNumSig is what sizes anScore below.
      nNumSig = oSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, _
                                           0, oDP.NumRec, anSig, anScoreLong, anScoreShort)

      ' With no voted signals, nothing is scored, filtered or written back, and the vote
      ' statistics keep their cutoff.
      If nNumSig = 0 Then Exit Sub

      nLabel = 2

      '*****************************************
      '* Put signals and stats in a form
      '* to minimize the calculation.
      '*****************************************
      ReDim aData(32)
      ' aData starts with 33 slots, and AddSignalsToCalc adds 16 more whenever it is full. Without
      ' child signal sets, the block's own input supplies the sources; otherwise each child set
      ' contributes its own.
      If oSignals.NumChildSignals = 0 Then
         Call AddSignalsToCalc(oSignals, oPeriod, tSettings.dBTEndDate, _
                               nStartRec, nNumRec, aData, nNumData, bCalcStats)
         nLabel = 3
      Else
         For nIndex = 0 To oSignals.NumChildSignals - 1
            Call AddSignalsToCalc(oSignals.ChildSignals(nIndex), oPeriod, tSettings.dBTEndDate, _
                                  nStartRec, nNumRec, aData, nNumData, bCalcStats)
            nLabel = 4
         Next nIndex
      End If

      ' If no source qualified there is nothing to rate against, so the signals are left as they
      ' are.
      If nNumData = 0 Then Exit Sub

      '*****************************************
      '* If the stats changed calculate the new stats.
      '*****************************************
      If mnVoteMethod <> CBlockVoting.enuVoteMethod.enuBestScore Then
         ' Only sources without stored trade counts are recomputed, over the optimization
         ' interval. Close prices, alTBO and bars per year are fetched once and shared by all of
         ' them.
         If bCalcStats Then
            nLabel = 5

            oOTDP = CType(oDP, COTDPBase)
            afClose = CType(oOTDP, CNSDPBase).ArrClose()
            alTBO = oOTDP.ArrTBO
            nBarsPerYear = oOTDP.TradePeriodPC.NumBarsPerYear

            ' nStartCalcRec and nNumRecCalc stay set for the optimization step below, which asks
            ' for them again only when this step did not run.
            Call CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, nStartCalcRec, nNumRecCalc, Nothing, Nothing)

            For nIndex = 0 To nNumData - 1
               If aData(nIndex).bCalcStats Then
                  Call CalcStatistics(oDP, afClose, alTBO, nBarsPerYear, nStartCalcRec, nNumRecCalc, aData(nIndex))
                  nLabel = 6
               End If
            Next nIndex
         End If

         '*****************************************
         '* Find the best rating for each data item.
         '*****************************************
         Call FindBestRatings(oDP.SymbolType, aData, nNumData)
         nLabel = 7

      End If

      '*****************************************
      '* Mark the advisor ratings that are used by the voted signals.
      '*****************************************
      ReDim abAdvRatings(100)
      ' abAdvRatings has slots 0 to 100, so any score from 1 to 99 and any cutoff up to 100 can
      ' index it. anScore is indexed by record, like the signal array.
      ReDim anScore(nNumSig - 1)
      nLabel = 8

      ' Walks the window from its last record back to its first. Records without a long or short
      ' signal are skipped, so their scores and flags stay untouched.
      For nRec = nStartRec + nNumRec - 1 To nStartRec Step -1
         nSigSign = modSignals.SigSign(CInt(anSig.GetValue(nRec)))
         nLabel = 9

         If nSigSign = VelnoMex.modSignals.enuSigSign.enuNone Then Continue For

         nLabel = 10

         If mnVoteMethod <> CBlockVoting.enuVoteMethod.enuBestScore Then
            nLabel = 11
            '*****************************************
            '* Calculate the score at nRec.
            '*****************************************
            If mnCutoffType <> enuCutoffType.enuAIScore Then
               ' The score is rebuilt from the rated sources in aData, using mnTolerance.
               nScore = CalcAdvisorRating(nSigSign, nRec, aData, nNumData, mnTolerance)

               ' A recomputed score is written into the long or short score array only when it
               ' differs from the stored one. Any change sets bDirty, so the arrays are saved at
               ' the end.
               If nScore <> CShort(IIf(nSigSign = modSignals.enuSigSign.enuLong, anScoreLong.GetValue(nRec), anScoreShort.GetValue(nRec))) Then
                  nLabel = 12
                  If nSigSign = modSignals.enuSigSign.enuLong Then
                     anScoreLong.SetValue(nScore, nRec)
                  Else
                     anScoreShort.SetValue(nScore, nRec)
                  End If

                  bDirty = True
               End If
            End If
         Else
            ' With BestScore the sources were not rated, so the score already stored for the
            ' signal's direction is used.
            nLabel = 13
            '*****************************************
            '* Use the score at nRec.
            '*****************************************
            nScore = CShort(IIf(nSigSign = modSignals.enuSigSign.enuLong, anScoreLong.GetValue(nRec), anScoreShort.GetValue(nRec)))
         End If

         '*****************************************
         '* Test to see if the signal has an advisor rating of at least mnMinAdvisor.
         '*****************************************
         If mnCutoffType = enuCutoffType.enuFixed And nScore < mnMinAdvisor Then
            ' Example: with mnMinAdvisor 60, a signal scoring 55 is cleared here, yet its score is
            ' still recorded below in abAdvRatings and anScore.
            nLabel = 14
            anSig.SetValue(CShort(0), nRec)
            bDirty = True
         End If

         '*****************************************
         '* Indicate whether the nRec signals' advisor ratings are being used.
         '*****************************************
         abAdvRatings(nScore) = True
         ' anScore and abAdvRatings feed Optimizator, which acts only on candidate cutoffs equal
         ' to a score that actually occurs.
         anScore(nRec) = nScore
         nLabel = 15
      Next nRec

      '*****************************************
      '* Optimize the filter if needed
      '*****************************************
      bOptimizeAdvisor = CStrategyBlockUtils.NeedToOptimize(tSettings, _
                                                            mdSettingsDate, _
                                                            tSettings.bForceFullOptimization)

      ' NeedToOptimize decides from the settings and mdSettingsDate whether a fresh optimization
      ' is due. For the optimized type, a new cutoff is searched when the caller asks for
      ' optimization, when one is due, or when oResult holds no cached cutoff for this period,
      ' backtest end date and dynamic confirm ID.
      If mnCutoffType = enuCutoffType.enuOptimized Then
         nLabel = 16
         ' The cache key is OptAdvisor plus the dynamic confirm ID when that ID is non-zero, so
         ' each confirm ID keeps its own cutoff. SetupVoteProbe reads the same key.
         If bOptimize Or bOptimizeAdvisor Or Not (oResult.LoadFloat(oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "OptAdvisor" & modUtility.TIIf(tSettings.nDynamicConfirmId <> 0, tSettings.nDynamicConfirmId.ToString, ""), mfMinOptAdvisor)) Then
            ' nNumRecCalc is still 0 here when the statistics step did not run, so the interval is
            ' fetched now.
            If nNumRecCalc = 0 Then Call CStrategyBlockUtils.GetOptimizationIntervals(oDP, tSettings, nStartCalcRec, nNumRecCalc, Nothing, Nothing)

            If nNumRecCalc > 0 Then
               bAdvisorOptimized = Me.OptimizeAdvisor(oDP, oSymbol, anSig, anScore, abAdvRatings, nStartCalcRec, nNumRecCalc, mfMinOptAdvisor)
               oResult.SaveFloat(oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "OptAdvisor" & modUtility.TIIf(tSettings.nDynamicConfirmId <> 0, tSettings.nDynamicConfirmId.ToString, ""), mfMinOptAdvisor)
            Else
               ' Without an optimization interval the cutoff becomes 100 and is not cached. Every
               ' signal scoring 99 or less is then filtered out below, and that covers every score
               ' CalcAdvisorRating returns.
               mfMinOptAdvisor = 100
            End If
         End If

         nLabel = 17

         '*****************************************
         '* Be conservative when there isn't any data.
         '*****************************************
         Call oSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
         ' The cutoff stored in the voted statistics is rounded to the nearest whole number by
         ' CShort.
         tStats.nAdvCutoff = CShort(mfMinOptAdvisor)
         Call oSignals.SetVotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)

         '*****************************************
         '* Filter the signals by removing the ones with advisor ratings
         '* less than the cutoff.
         '*****************************************
         For nRec = nStartRec To nStartRec + nNumRec - 1
            ' This pass reads the scores back from the arrays updated above and clears every
            ' signal below the cutoff. For example, with a cutoff of 72, a long scoring 70 is
            ' removed and one scoring 72 is kept.
            nSigSign = modSignals.SigSign(CInt(anSig.GetValue(nRec)))
            If nSigSign <> modSignals.enuSigSign.enuNone _
               AndAlso CShort(IIf(nSigSign = modSignals.enuSigSign.enuLong, anScoreLong.GetValue(nRec), anScoreShort.GetValue(nRec))) _
                          < tStats.nAdvCutoff Then
               nLabel = 18
               anSig.SetValue(CShort(0), nRec)
               bDirty = True
            End If
         Next nRec
      Else
         ' For the fixed and AI score types, the recorded cutoff is simply mnMinAdvisor. Fixed
         ' filtering already happened in the scoring loop.
         Call oSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
         tStats.nAdvCutoff = CShort(mnMinAdvisor)
         Call oSignals.SetVotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tStats)
      End If

      nLabel = 19

      '*****************************************
      '* Set the track signals if needed
      '*****************************************
      If bDirty Then
         ' Writes back only when a score or signal changed, over the same record window.
         Call oSignals.SetVoteLineRange(oPeriod.Periodicity, oPeriod.Compression, nStartRec, nNumRec, anSig, anScoreLong, anScoreShort)
      End If

      ' The flag reported here is NeedToOptimize's answer, not whether a search actually ran.
      tSettings.bOptimized = bOptimizeAdvisor

      nLabel = 20

      Exit Sub

' Logs the checkpoint and key values. abAdvRatings and aData are checked first because the error
' may have happened before they were allocated.
ErrorHandler:
      Call modOTError.Log("CBlockAdvisorFiltering nLabel " & nLabel)

      Call modOTError.Log("CBlockAdvisorFiltering nStartRec" & nStartRec)
      Call modOTError.Log("CBlockAdvisorFiltering nNumRec" & nNumRec)

      Call modOTError.Log("CBlockAdvisorFiltering oDP Symbol" & oDP.Symbol)
      Call modOTError.Log("CBlockAdvisorFiltering oDP Periodicity" & CInt(oDP.Periodicity))
      Call modOTError.Log("CBlockAdvisorFiltering oDP Compression" & CInt(oDP.Compression))

      Call modOTError.Log("CBlockAdvisorFiltering nNumSig" & nNumSig)
      Call modOTError.Log("CBlockAdvisorFiltering nSigSign " & CInt(nSigSign))

      Call modOTError.Log("CBlockAdvisorFiltering mnVoteMethod" & CInt(mnVoteMethod))
      Call modOTError.Log("CBlockAdvisorFiltering nScore" & CInt(nScore))
      If abAdvRatings IsNot Nothing Then Call modOTError.Log("CBlockAdvisorFiltering abAdvRatings(nScore)" & abAdvRatings(nScore))
      Call modOTError.Log("CBlockAdvisorFiltering bForceOptimize" & bOptimizeAdvisor)
      Call modOTError.Log("CBlockAdvisorFiltering tStats.nAdvCutoff" & CInt(tStats.nAdvCutoff))
      Call modOTError.Log("CBlockAdvisorFiltering bDirty" & bDirty)
      Call modOTError.Log("CBlockAdvisorFiltering tSettings" & tSettings.bOptimized)
      If aData IsNot Nothing Then Call modOTError.Log("CBlockAdvisorFiltering atData" & aData.Length)
   End Sub

   ''' <summary>
   ''' Appends to atData the sources one signal set contributes, and raises bCalcStats when any
   ''' appended source lacks trade counts. A set with its own vote adds one entry, only if its vote
   ''' passed and it has signals in the window, using its voted statistics. Otherwise, each of its
   ''' tracks adds an entry when the track is at this exact period, bPerfect is set and it has
   ''' signals, using track statistics up to dBTEndDate.
   ''' </summary>
   Private Sub AddSignalsToCalc(ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                                ByVal oPeriod As CPeriod, _
                                ByVal dBTEndDate As Date, _
                                ByVal nStartRec As Integer, _
                                ByVal nNumRec As Integer, _
                                ByRef atData() As TypeCalcData, _
                                ByRef nNumData As Integer, _
                                ByRef bCalcStats As Boolean)
      Dim anSig() As Integer
      Dim bPerfect As Boolean
      Dim nIndex As Integer
      Dim nComp As Short
      Dim nNumSig As Integer
      Dim nNumTracks As Integer
      Dim nPer As enuPeriodicity
      Dim tStats As TypeSysStats
      Dim tVoteStats As TSTATS

      If oSignals.HasVote Then
         If oSignals.VotedPassed Then
            nNumSig = oSignals.VotedSignalsRange(oPeriod.Periodicity, oPeriod.Compression, _
                                                 nStartRec, nNumRec, anSig, Nothing, Nothing)

            If nNumSig > 0 Then

               ' Grows the array by 16 slots once nNumData passes its last index. ReDim Preserve
               ' keeps the entries already filled.
               If nNumData > atData.Length - 1 Then ReDim Preserve atData(nNumData + 16)

               Call oSignals.VotedStatistics(oPeriod.Periodicity, oPeriod.Compression, tVoteStats)

               atData(nNumData).nNumLongs = tVoteStats.btnl
               atData(nNumData).nNumShorts = tVoteStats.btns
               atData(nNumData).fAPR = tVoteStats.btapr
               atData(nNumData).anSig = anSig
               ' A voted set with zero backtest longs and shorts is marked for CalcStatistics to
               ' compute real figures. bCalcStats is OR-ed, so one such entry is enough to trigger
               ' the statistics step in AnalyzePC.
               atData(nNumData).bCalcStats = tVoteStats.btnl + tVoteStats.btns = 0

               bCalcStats = bCalcStats Or atData(nNumData).bCalcStats

               nNumData += 1
            End If
         End If
      Else
         nNumTracks = oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)

         For nIndex = 0 To nNumTracks - 1
            nNumSig = oSignals.TrackSignalsRange(oPeriod.Periodicity, oPeriod.Compression, _
                                                 nIndex, nStartRec, nNumRec, _
                                                 Nothing, bPerfect, False, nPer, nComp, anSig, 0)

            If nPer = oPeriod.Periodicity And nComp = oPeriod.Compression AndAlso bPerfect And nNumSig > 0 Then
               If nNumData > atData.Length - 1 Then ReDim Preserve atData(nNumData + 16)

               Call oSignals.TrackStatistics(oPeriod.Periodicity, oPeriod.Compression, nIndex, dBTEndDate, tStats)

               atData(nNumData).nNumLongs = tStats.nl
               atData(nNumData).nNumShorts = tStats.ns
               atData(nNumData).fAPR = tStats.fAPR
               atData(nNumData).anSig = anSig
               ' Track statistics are taken as given and never recomputed.
               atData(nNumData).bCalcStats = False

               nNumData += 1
            End If
         Next nIndex
      End If
   End Sub

   ''' <summary>
   ''' Replaces one source's APR and trade counts with figures computed from its signals after the
   ''' current stops are applied, over nNumRec records from nStartRec. Working on a copy means
   ''' ApplyStops changes only the copy, and the source keeps its original signals for
   ''' CalcAdvisorRating. When ApplyStops returns False, the entry keeps its earlier figures.
   ''' </summary>
   Private Sub CalcStatistics(ByVal oDP As CNSDPBase, _
                              ByVal afClose() As Single, _
                              ByVal alTBO() As Integer, _
                              ByVal nNumBarsPerYear As Integer, _
                              ByVal nStartRec As Integer, _
                              ByVal nNumRec As Integer, _
                              ByRef tData As TypeCalcData)
      Dim anSig() As Integer
      Dim tStats As modProfit.TypeProfitStats

      ReDim anSig(tData.anSig.Length - 1)
      tData.anSig.CopyTo(anSig, 0)

      '*****************************************
      '* Calculate strat stats
      '*****************************************
      If moStops.ApplyStops(oDP, anSig, Nothing, Nothing, anSig.Length, nStartRec, anSig.Length - 1, False, False) Then
         Call tStats.Calculate(anSig, afClose, alTBO, nNumBarsPerYear, oDP.ProfitData, nStartRec, nNumRec)
         tData.fAPR = tStats.fAPR
         tData.nNumLongs = tStats.nNumLongs
         tData.nNumShorts = tStats.nNumShorts
      End If
   End Sub

   ''' <summary>
   ''' Searches for the cutoff giving the best mnOptimizeBy result on records nStartRec to
   ''' nStartRec+nNumRec-1 and returns it through fOptAdvisor; the Boolean result is what
   ''' OptimizeRangeParam returns. The data provider is copied up to the interval's end. The used
   ''' score values and per-record scores travel to Optimizator in oArgs under AdvRatings and
   ''' AdvValues.
   ''' </summary>
   Private Function OptimizeAdvisor(ByVal oDP As CNSDPBase, _
                                   ByVal oSymbol As INSSymbol, _
                                   ByVal anSig() As Integer, _
                                   ByVal anScore() As Short, _
                                   ByVal abAdvRatings() As Boolean, _
                                   ByVal nStartRec As Integer, _
                                   ByVal nNumRec As Integer, _
                                   ByRef fOptAdvisor As Single) As Boolean
      Dim nNumForDP As Integer
      Dim nDPNumRec As Integer
      Dim oArgs As New SortedList

      ' Preset to 100, the same value AnalyzePC uses when there is no optimization interval.
      fOptAdvisor = 100

      OptimizeAdvisor = False

      Try
         nNumForDP = nStartRec + nNumRec
         nDPNumRec = oDP.NumRec

         'Always copy, ranged optimization settings needed in GetCalcNum
         Dim oDPNew As COTDPBase = CType(oDP, CDP).Copy(nNumForDP)

         oArgs.Add("AdvRatings", abAdvRatings)
         oArgs.Add("AdvValues", anScore)

         OptimizeAdvisor = COptimizator.OptimizeRangeParam(moStops, _
                                                           oDPNew, oSymbol, anSig, anScore, anScore, _
                                                           nNumForDP, True, nStartRec, nNumRec, _
                                                           mnOptimizeBy, _
                                                              0, 100, 1, 0, _
                                                              fOptAdvisor, _
                                                              AddressOf Optimizator, oArgs)
      Catch ex As Exception
         ' Logs the instrument, period and range sizes, then rethrows, so the failure reaches
         ' AnalyzePC's error handler.
         Call modOTError.Log(String.Format("{0};{1} {2}/{3}: OptimizeAdvisor failed. DPNumRec={4}, StartRec={5}, NumRec={6}, NumSig={7}, anSig.Length={8}", _
                                           oDP.Exchange, _
                                           oDP.Symbol, _
                                           oDP.Periodicity, _
                                           oDP.Compression, _
                                           nDPNumRec, _
                                           nStartRec, _
                                           nNumRec, _
                                           nNumForDP, _
                                           anSig.Length))
         Throw ex
      End Try
   End Function

   ''' <summary>
   ''' Callback for one candidate cutoff. If the candidate occurs among the marked scores, every
   ''' slot in the first nNumSig whose score is lower gets its signal set to 0. It returns True when
   ''' any such slot exists; a candidate that never occurs returns False and leaves anSig unchanged.
   ''' Records without a signal keep score 0 in anScore, so they count as below any positive
   ''' candidate.
   ''' </summary>
   Private Function Optimizator(ByRef anSig() As Integer, _
                                ByRef nNumSig As Integer, _
                                ByVal oDP As CNSDPBase, _
                                ByVal nStartRec As Integer, _
                                ByVal nNumRec As Integer, _
                                ByVal oListArgs As SortedList, _
                                ByVal nParamIndex As Integer, _
                                ByVal fParamValue As Single) As Boolean
      Dim abAdvRatings() As Boolean = oListArgs.Item("AdvRatings")
      Dim anScore() As Short = oListArgs.Item("AdvValues")
      Dim bPassed As Boolean
      Dim nSigIndex As Integer
      ' CShort rounds the candidate to the nearest whole number before it indexes abAdvRatings, so
      ' candidates must stay within 0 to 100.
      Dim nScore As Short = CShort(fParamValue)

      If abAdvRatings(nScore) Then
         For nSigIndex = 0 To nNumSig - 1
            If anScore(nSigIndex) < nScore Then
               bPassed = True
               anSig(nSigIndex) = 0
            End If
         Next nSigIndex
      End If

      Optimizator = bPassed
   End Function

   '*************************************************
   '* For each group of data find the best groups
   '* for the group rating.
   '*************************************************
   Private Sub FindBestRatings(ByVal nSymbolType As enuSymbolType, _
                               ByVal atData() As TypeCalcData, _
                               ByVal nNumData As Integer)
      ' Turns each source's trade count and APR into the rating CalcAdvisorRating uses as a
      ' weight. A factor from the signal count scales the APR, the adjusted APR maps to a base
      ' rating by symbol type, and factor times base rating is stored. Example: 12 signals give b
      ' = 1 - e^(0.02-2) ≈ 0.862 and a factor ≈ 0.931. An APR of 50 then becomes ≈ 46.55, a forex
      ' base rating of 5*(7+√75.48)/100 ≈ 0.784, and a rating ≈ 0.730.
      Dim fRating As Double
      Dim nUseCompression As Double
      Dim nNumSignals As Double
      Dim b As Double
      Dim fAdjustedapr As Single

      For nIndex As Integer = 0 To nNumData - 1
         '*****************************************
         '* The more signals, the better I like the data.
         '****************************************
         nNumSignals = atData(nIndex).nNumLongs + atData(nIndex).nNumShorts
         ' The factor rises from about 0.49 with no signals towards 1 as signals grow. For
         ' example, 6 signals give b = 1 - e^(-0.98) ≈ 0.625 and a factor ≈ 0.81.
         b = (1 - Math.Exp(0.02 - nNumSignals / 6))
         nUseCompression = 0.5 + 0.5 * b

         '*****************************************
         '* Calculate the adjusted gain.
         '*****************************************
         fAdjustedapr = atData(nIndex).fAPR * nUseCompression

         Select Case nSymbolType

            Case enuSymbolType.enuSymbolTypeForex, _
                 enuSymbolType.enuSymbolTypeCommodity, _
                 enuSymbolType.enuSymbolTypeIndex, _
                 enuSymbolType.enuSymbolTypeComposite, _
                 enuSymbolType.enuSymbolTypeStockSpread, _
                 enuSymbolType.enuSymbolTypeGroup, _
                 enuSymbolType.enuCurrency

               '*****************************************
               '* If adjusted gain is:
               '*     less than 0%, then gives grouprating of 0.4.
               '*     105% or greater, then give grouprating of 1.0.
               '*     in between it gives a parabola that grows with adjgain.
               '*****************************************
               If fAdjustedapr <= 0 Then
                  fRating = 0.4
               ElseIf fAdjustedapr >= 105 Then
                  fRating = 1
               Else
                  ' The curve meets both limits: at 0 it gives 5*(7+1)/100 = 0.4, and at 105 it
                  ' gives 5*(7+√169)/100 = 1.0, so the rating has no jumps.
                  fRating = 5 * (7 + Math.Sqrt(8 * fAdjustedapr / 5 + 1))
                  fRating = fRating / 100
               End If


            Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuCashEq, enuSymbolType.enuSymbolTypeOptionableEquity

               '*****************************************
               '* If adjusted gain is:
               '*     less than 0%, then gives grouprating of 0.4.
               '*     210% or greater, then give grouprating of 1.0.
               '*     in between it gives a parabola that grows with adjgain.
               '****************************************
               If fAdjustedapr <= 0 Then
                  fRating = 0.4
               ElseIf fAdjustedapr >= 210 Then
                  fRating = 1
               Else
                  ' Same shape with half the slope inside the root, so the upper limit of 210
                  ' again gives √169 = 13 and a rating of 1.0.
                  fRating = 5 * (7 + Math.Sqrt(4 * fAdjustedapr / 5 + 1))
                  fRating = fRating / 100
               End If

         End Select

         '*****************************************
         '* Calculate the group rating.
         '****************************************
         atData(nIndex).fRating = nUseCompression * fRating
         ' A source with few signals is discounted twice, once in the adjusted APR and once in
         ' this product. A negative result would be replaced by 0.001.
         If atData(nIndex).fRating < 0 Then atData(nIndex).fRating = 0.001
      Next nIndex
   End Sub

   ''' <summary>
   ''' Combines the sources' signals at nRec into a score from 1 to 99 for a signal of direction
   ''' nSigSign. An agreeing source multiplies the agree product by its rating and the disagree
   ''' product by one minus its rating; a disagreeing source does the reverse, and a silent one
   ''' changes neither. The probability agree/(agree+disagree) is then reshaped in three bands and
   ''' rounded.
   ''' </summary>
   Private Function CalcAdvisorRating(ByVal nSigSign As VelnoMex.modSignals.enuSigSign, _
                                      ByVal nRec As Integer, _
                                      ByVal atData() As TypeCalcData, _
                                      ByVal nNumData As Integer, _
                                      ByVal nTolerance As Integer) As Short
      Dim nScoreD As Double
      Dim nPosRatings As Double
      Dim nNegRatings As Double
      Dim nFrac As Double
      Dim nInt As Double
      Dim nCutoff As Double
      Dim logb As Double
      Dim expb As Double

      '*****************************************
      '* Calculate the probability that the signals are correct.
      '*****************************************
      nPosRatings = 1
      ' Both products start at 1, so with no source signalling the raw probability is 0.5.
      nNegRatings = 1
      Dim nNumVotes As Integer

      For nIndex As Integer = 0 To nNumData - 1
         Dim nSig As VelnoMex.modSignals.enuSigSign

         ' Reads the source's signal at nRec, passing the tolerance through to GetSignal.
         nSig = VelnoMex.modSignals.SigSign(VelnoMex.modSignals.GetSignal(nRec, atData(nIndex).anSig, nTolerance, False))

         '*****************************************
         '* Calculate the new signal.
         '****************************************
         If nSig <> modSignals.enuSigSign.enuNone Then
            If nSig = nSigSign Then
               ' Example: two agreeing sources rated 0.8 and 0.7 give agree = 0.56 and disagree =
               ' 0.2*0.3 = 0.06, a raw probability of 0.56/0.62 ≈ 0.903.
               nPosRatings = nPosRatings * atData(nIndex).fRating
               nNegRatings = nNegRatings * (1 - atData(nIndex).fRating)
               nNumVotes += 1
            Else
               nNegRatings = nNegRatings * atData(nIndex).fRating
               nPosRatings = nPosRatings * (1 - atData(nIndex).fRating)
            End If
         End If
      Next nIndex

      ' The sum is 0 only when both products are 0, for instance when an agreeing and a
      ' disagreeing source are both rated 1. The raw value is then 0 and ends clamped to 1.
      If nPosRatings + nNegRatings > 0 Then
         nScoreD = nPosRatings / (nPosRatings + nNegRatings)
      Else
         nScoreD = 0
      End If

      '*****************************************
      '* Apply the cutoff parameters.
      '****************************************
      If nScoreD >= 0.99 Then
         ' From 0.99999 the score is 99. Between 0.99 and that point, the percentage is capped by
         ' a ceiling that grows as 1-p shrinks and drops as tolerance rises. Example: p = 0.995 at
         ' tolerance 0 gives ln(0.005) ≈ -5.30, e^(-1/35) ≈ 0.972 and a ceiling ≈ 95.15, so 99.5
         ' becomes 95.
         If nScoreD >= 0.99999 Then
            nScoreD = 99
         Else
            logb = Math.Log(1 - nScoreD)
            expb = Math.Exp((nTolerance + 1) / -35)
            nCutoff = 90 - logb * expb

            nScoreD = nScoreD * 100

            nScoreD = Math.Min(nCutoff, nScoreD)

         End If
      ElseIf nScoreD < 0.3 Then
         ' Below 0.3 the score is the plain percentage, so 0.2 gives 20.
         nScoreD = nScoreD * 100
      Else
         ' Middle band: the percentage, less 4.5 points, less ln(tolerance+1)/1.1. The 0.903 above
         ' gives 85.8 at tolerance 0, rounded to 86. At tolerance 2 it gives about 84.8, since ln
         ' 3/1.1 ≈ 1.
         nScoreD = (nScoreD - 0.045) * 100 - Math.Log(nTolerance + 1.0) / 1.1
      End If

      '*****************************************
      '* Round
      '****************************************
      nInt = Math.Floor(nScoreD)
      nFrac = nScoreD - nInt
      ' Only a fraction above .5 rounds up, so 45.5 becomes 45 and 45.6 becomes 46.
      nScoreD = nInt + CDbl(IIf(nFrac > 0.5, 1, 0))

      ' Clamped to 1 to 99, so a computed score is never 0 and a cutoff of 100 lies above every
      ' computed score.
      If nScoreD < 1 Then
         nScoreD = 1
      Else
         If nScoreD > 99 Then
            nScoreD = 99
         End If
      End If

      Return CShort(nScoreD)
   End Function
#End Region

#Region " Voting Probe "
   ''' <summary>
   ''' Hands the probe control the current cutoff settings for record nRec. The optimized cutoff is
   ''' read from the same OptAdvisor cache key AnalyzePC writes; it starts at 0 and is loaded only
   ''' for the optimized cutoff type.
   ''' </summary>
   Friend Sub SetupVoteProbe(ByRef oFilteringProbe As ctlBlockAdvisorFilteringProbe, _
                             ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                             ByVal oResult As CVotingResultBase, _
                             ByVal oDP As CNSDPBase, _
                             ByVal nRec As Integer, _
                             ByVal tSettings As TypeAnalyzeSettings)
      Dim fMinOptAdvisor As Single


      fMinOptAdvisor = 0

      If mnCutoffType = enuCutoffType.enuOptimized Then
         oResult.LoadFloat(oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "OptAdvisor" & modUtility.TIIf(tSettings.nDynamicConfirmId <> 0, tSettings.nDynamicConfirmId.ToString, ""), fMinOptAdvisor)
      End If

      oFilteringProbe.SetupVoteProbe(oDP, oSignals, nRec, mnOptimizeBy, mnMinAdvisor, fMinOptAdvisor, mnCutoffType)
   End Sub

   ''' <summary>
   ''' Returns the cutoff in force: the last optimized value for the optimized type, otherwise
   ''' mnMinAdvisor, including for the AI score type. mfMinOptAdvisor holds whatever the last
   ''' AnalyzePC run on this instance set or loaded.
   ''' </summary>
   Friend Function AdvisorCutOff() As Single
      If mnCutoffType = enuCutoffType.enuOptimized Then
         Return mfMinOptAdvisor
      Else
         Return mnMinAdvisor
      End If
   End Function
#End Region

End Class
