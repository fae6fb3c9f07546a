' Defines the NSP-31 trading block, a thin layer over CBlockNSPBase that adds no settings of its
' own. LoadSettings has to run before the other methods. It builds the strategy's unique ID and
' looks for the block's support file under the application's data folder. When the file is found,
' it loads it into moStrategy, and the mbDisabled flag it sets then gates both Analyze and the
' edit dialog. Analyze hands work to the base only when NSP-31 is authorized and the file exists,
' and the edit entry points only show messages and return False. In release builds every method
' except the constructors and CompileStrategy catches exceptions through a native-exception filter
' and logs them instead of rethrowing.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex

''' <summary>-----------------------------------------------------------------------------
''' CBlockNSP - is a Trading Block that uses the NSP formula
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()>
Public Class CBlockNSP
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
    ''' True when the last LoadSettings did not find the support file; it starts False until
    ''' LoadSettings runs, and GetObjectData does not store it.
    ''' </summary>
    Private mbDisabled As Boolean

  ''' <summary>
  ''' The attribute demands serialization-formatter permission from callers, which ISerializable
  ''' implementations customarily require; the base writes all the state this block has.
  ''' </summary>
  <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
 Public Overloads Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    Dim sCaller As String = String.Empty
    #If Not DEBUG Then 
    ' In DEBUG builds the Try is compiled out so exceptions reach the debugger; in release builds
    ' they are caught only when FilterNativeException accepts them, and sCaller is then appended
    ' to the logged stack trace.
    Try
    #End If
      MyBase.GetObjectData(oData, oContext)

      'no properties to persist
    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
  End Sub

  ''' <summary>
  ''' The fixed short name that identifies the block.
  ''' </summary>
  Public Overrides Function Name() As String
    Dim sCaller As String = String.Empty
    Dim sRet As String
    #If Not DEBUG Then 
    Try
    #End If
      sRet = "NSP"
    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
    Return sRet
  End Function

  ''' <summary>
  ''' The fixed description, which differs from Name by the version suffix.
  ''' </summary>
  Public Overrides Function Description() As String
    Dim sCaller As String = String.Empty
    Dim sRet As String
    #If Not DEBUG Then 
     Try
    #End If
      sRet = "NSP-31"
    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
    Return sRet
  End Function

  Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)
    Dim sCaller As String = String.Empty
    Dim sFilePath As String

    #If Not DEBUG Then 
    Try
    #End If

      ' With Mid taking the second letter of the alphabet string, these two lines give
      ' AppPath\DataBase\NSP-31.otnsp; changing either piece changes which file decides
      ' mbDisabled.
      sFilePath = AppPath & "\" & "Data" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 2, 1) & "ase" & "\" & "N" 'db path, split and mid so search/replace not find
      sFilePath = sFilePath & "SP-" & 31.ToString & ".otnsp" 'add block name

      ' Both operands of Or are evaluated, which is harmless here. Example: sStrategyPath
      ' C:\x\Trend.ots with msUniqueID 7 gives Trend^7; when both database objects are supplied,
      ' the database file name replaces Trend.
      If oDB Is Nothing Or oADOConn Is Nothing Then
        moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath) & "^" & msUniqueID
      Else
        moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(oDB.Name) & "^" & msUniqueID
      End If

      ' A missing file does not raise an error: the block just stays unloaded, and Analyze and
      ' EditSettingsEx check this flag.
      mbDisabled = Not FileExists(sFilePath)

      'do not compile the file data
      If Not mbDisabled Then moStrategy.LoadSettings(sFilePath, sProfilePath, sResultsPath, "NSP31_STRATEGY_PASSWORD", Nothing, Nothing)

      'indicate that the block is up-to-date
      mbDirty = False

    #If Not DEBUG Then 
    Catch oExcept As System.Exception when FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
    #End If
  End Sub

  ''' <summary>
  ''' Passes the name _~NSP-31 to CompileNSPBlock and returns its result; there is no release-mode
  ''' Try here, so failures reach the caller.
  ''' </summary>
  Friend Overrides Function CompileStrategy() As Boolean

    Dim sPath As String

    '--- please do not modify this code! ---

    sPath = "_~" & "N" 'db path, split and mid so search/replace not find
    sPath = sPath & "SP-" & 31.ToString
    Return CompileNSPBlock(sPath)

    '--- end ---

  End Function

  ''' <summary>
  ''' Both gates must pass. Without NSP-31 authorization or without the support file, the method
  ''' returns without touching oResult, oSignals or the score arrays itself.
  ''' </summary>
  Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)

    Dim sCaller As String = String.Empty

#If Not DEBUG Then
    Try
#End If
      If modMain.goSecurity.AuthorizedNSP31 Then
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
  ''' Forwards with no wizard delegate, so EditSettingsEx skips its Strategy Wizard message and goes
  ''' straight to the install and authorization checks.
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
  ''' The checks run in order: wizard call, missing file, then authorization. Every path shows a
  ''' message and returns False, and no settings dialog exists for this block.
  ''' </summary>
  Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean

    Dim sCaller As String = String.Empty
#If Not DEBUG Then
    Try
#End If

      'check if called from strategy wizard
      If Not (delAddParam Is Nothing) Then
        ' A non-Nothing parameter delegate means the Strategy Wizard is asking for parameters, and
        ' this block has none to offer.
        MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information + MsgBoxStyle.OkOnly, TL("Strategy Wizard"))
        Return False
      End If

      If mbDisabled Then
        MsgBox(TL("The NSP-31 support file is missing.  Please run the installation."), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Not installed")
        Return False
      End If

      'generic check for legal to run
      If modMain.goSecurity.AuthorizedNSP31 Then
        ' Authorization only chooses which message appears; neither branch opens an editor.
        MsgBox(TL("NSP-31 is a proprietary block. You cannot edit settings."), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Can't edit")
      Else
        MsgBox(TL("You are not authorized to use NSP-31."), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Not Authorized")
      End If

      Return False

#If Not DEBUG Then
    Catch oExcept As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller)
    End Try
#End If

  End Function

End Class
