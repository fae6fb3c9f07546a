' Defines the NSP-33 trading block, which extends CBlockNSPBase with one option, mbNSPFilter,
' chosen in the frmNSPFilter dialog and kept in the strategy's ini data under NSPFilter/Value.
' LoadSettings reads that option first because it decides which support file is loaded, the plain
' NSP-33 file or its ARM variant, and which name CompileStrategy compiles. SaveSettings writes the
' option back, and GetObjectData adds it to the serialized data. The mbDisabled flag that
' LoadSettings sets, together with the NSP-33 authorization, gates Analyze. EditSettingsEx also
' requires one of the ARM2 authorizations before it shows the dialog. Release builds catch and log
' exceptions in every method except the constructors and CompileStrategy.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex

<Serializable()>
Public Class CBlockNSP33
    Inherits VTVotingEngine110.CBlockNSPBase
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>A new block (the editor creates blocks by name).</summary>
    Public Sub New()
    End Sub

    ''' <summary>A copied block (the editor's clipboard), restored as the base restores it.</summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        MyBase.New(oData, oContext)
    End Sub

    ''' <summary>
    ''' True selects the NSP-33 support file and False its ARM variant; LoadSettings defaults it to
    ''' True when the ini holds no value.
    ''' </summary>
    Private mbNSPFilter As Boolean

    ''' <summary>
    ''' True when the support file chosen by mbNSPFilter was not found at the last LoadSettings; it
    ''' is False until LoadSettings runs.
    ''' </summary>
    Private mbDisabled As Boolean

  <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
  Public Overloads Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    Dim sCaller As String = String.Empty
    #If Not DEBUG Then 
    Try
    #End If
      MyBase.GetObjectData(oData, oContext)
      
      ' The filter choice is the only state this class adds to the base's serialized data;
      ' mbDisabled is not written, since LoadSettings recomputes it from the file's presence.
      oData.AddValue("mbNSPFilter", mbNSPFilter)
    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
  End Sub

  Public Overrides Function Name() As String
    Dim sCaller As String = String.Empty
    Dim sRet As String
    #If Not DEBUG Then 
    Try
    #End If
      sRet = "NSP-33"
    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
    Return sRet
  End Function

  ''' <summary>
  ''' Returns the same text as Name.
  ''' </summary>
  Public Overrides Function Description() As String

    Dim sCaller As String = String.Empty
    Dim sRet As String
    #If Not DEBUG Then 
     Try
    #End If
      sRet = "NSP-33"
    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
    Return sRet

  End Function

  ''' <summary>
  ''' The order matters: the ini value has to be read before the file path is built, because
  ''' mbNSPFilter chooses the file name.
  ''' </summary>
  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)

    Dim sCaller As String = String.Empty
    Dim sFilePath As String
    Dim oIni As CIni

    #If Not DEBUG Then 
    Try
    #End If

    ' The ini is opened on the strategy path and scoped by msUniqueID, the same pair SaveSettings
    ' writes to, so the value round-trips when both are given the same path.
    oIni = New CIni(sStrategyPath, msUniqueID)

    'get block settings from ini file
    mbNSPFilter = oIni.LoadData("NSPFilter", "Value", True)

    ' Released right after the single read; nothing later in the method needs the ini.
    oIni.Dispose()

    ' Mid picks B here and N on the next line. With mbNSPFilter True the path is
    ' AppPath\DataBase\_~NSP-33.otnsp; with False it is AppPath\DataBase\_~NSP-33 ARM.otnsp.
    sFilePath = AppPath & "\" & "Data" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 2, 1) & "ase" & "\" & "_~" 'db path, split and mid so search/replace not find
    sFilePath = sFilePath & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 14, 1) 'add N
    sFilePath = sFilePath & "SP-" & 33.ToString & IIf(mbNSPFilter, "", " ARM") & ".otnsp" 'add block name

    ' Builds the same unique ID as in NSP-31: the file name without extension, a caret, then
    ' msUniqueID, using the database name when both database objects are supplied.
    If oDB Is Nothing Or oADOConn Is Nothing Then
      moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath) & "^" & msUniqueID
    Else
      moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(oDB.Name) & "^" & msUniqueID
    End If

    ' Because the file name follows mbNSPFilter, choosing a variant whose file is not installed
    ' disables the block at the next load instead of raising an error.
    mbDisabled = Not FileExists(sFilePath)

    'do not compile the file data
    If Not mbDisabled Then moStrategy.LoadSettings(sFilePath, sProfilePath, sResultsPath, "NSP33_STRATEGY_PASSWORD", Nothing, Nothing)

    'indicate that the block is up-to-date
    mbDirty = False

    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If

  End Sub

  ''' <summary>
  ''' Only the filter flag is written; mbDirty is not cleared here.
  ''' </summary>
  Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)

    Dim sCaller As String = String.Empty
    Dim oIni As CIni

    #If Not DEBUG Then 
    Try
    #End If

    oIni = New CIni(sPath, msUniqueID)

    'save block settings to profile
    oIni.SaveData("NSPFilter", "Value", mbNSPFilter)

    oIni.Dispose()

    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If

  End Sub

  ''' <summary>
  ''' Builds _~NSP-33 or _~NSP-33 ARM, the same stem LoadSettings uses for the support file, so
  ''' compile and load agree on the variant.
  ''' </summary>
  Friend Overrides Function CompileStrategy() As Boolean

    Dim sPath As String

    '--- please do not modify this code! ---

    sPath = "_~" & "N" 'db path, split and mid so search/replace not find
    sPath = sPath & "SP-" & 33.ToString & IIf(mbNSPFilter, "", " ARM") 'add block name
    Return CompileNSPBlock(sPath)

    '--- end ---

  End Function

  ''' <summary>
  ''' Base analysis runs only with NSP-33 authorization and a found support file; otherwise this
  ''' method leaves the results, signals and score arrays untouched.
  ''' </summary>
  Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)

    Dim sCaller As String = String.Empty

#If Not DEBUG Then
    Try
#End If

      If modMain.goSecurity.AuthorizedNSP33 Then
        If Not mbDisabled Then
          'do not analyze if disabled
          MyBase.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)
        End If
      End If

#If Not DEBUG Then
    Catch oExcept As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
#End If

  End Sub

  ''' <summary>
  ''' Forwards with no wizard delegate, so the wizard check in EditSettingsEx does not fire.
  ''' </summary>
  Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean

    Dim sCaller As String = String.Empty
#If Not DEBUG Then
    Try
#End If

      Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

#If Not DEBUG Then
    Catch oExcept As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
#End If

  End Function

  ''' <summary>
  ''' Four checks must pass before the dialog opens: not a wizard call, support file present, NSP-33
  ''' authorized, and any ARM2 authorization. Each failure shows a message and returns False.
  ''' </summary>
  Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean

    Dim sCaller As String = String.Empty
    Dim bdirty As Boolean
    Dim oForm As frmNSPFilter

    #If Not DEBUG Then
    Try
    #End If

      'check if called from strategy wizard
      If Not (delAddParam Is Nothing) Then
        MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information + MsgBoxStyle.OkOnly, TL("Strategy Wizard"))
        Return False
      End If

      If mbDisabled Then
        MsgBox(TL("The NSP-33 support file is missing.  Please run the installation."), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Not installed")
        Return False
      End If

      If Not modMain.goSecurity.AuthorizedNSP33 Then
        MsgBox(TL("You are not authorized to use NSP-33."), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Not Authorized")
        Return False
      End If

      'generic check for legal to run
      If Not (modMain.goSecurity.AuthorizedARM2Stocks Or modMain.goSecurity.AuthorizedARM2Futures Or modMain.goSecurity.AuthorizedARM2Funds) Then
        ' Any one of the three ARM2 authorizations is enough; without one the filter dialog is
        ' never shown.
        MsgBox(TL("NSP-33 is a proprietary block. You cannot edit settings."), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Can't edit")
        Return False
      End If

      ' Keeps the value from before the dialog so the change can be detected afterwards.
      bdirty = mbNSPFilter

      'show form
      oForm = New frmNSPFilter
      oForm.BlockReadOnly = BlockReadOnly
      oForm.Initialize(mbNSPFilter, False)
      ' Only OK copies the choice back; Cancel leaves mbNSPFilter and mbDirty as they were.
      If oForm.ShowDialog = System.Windows.Forms.DialogResult.OK Then
        oForm.GetValues(mbNSPFilter)

        ' Example: True before and False after sets mbDirty True; choosing the original value
        ' again sets it False, even if an earlier edit had set it True.
        mbDirty = (bdirty <> mbNSPFilter)
      End If
      oForm.Dispose()

      ' Returns False even after OK; a changed setting is reported only through mbDirty.
      Return False
    #If Not DEBUG Then
    Catch oExcept As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
  End Function

End Class
