' Wraps a fixed NSP-35 strategy as a voting block that has no settings of its own. The block hands
' analysis to CBlockNSPBase only when a support file was found at load time and the security
' object authorizes NSP-35. LoadSettings decides the block's state: it names the inner strategy
' after the strategy file or database, and it sets mbDisabled from whether the support file
' exists. Analyze and EditSettingsEx then read that flag. Every member with a body, except the
' constructors and CompileStrategy, catches only exceptions that FilterNativeException accepts and
' logs them with the native detail it returns.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports ZenveLor.modTrace
Imports ZenveLor.modTraceFunc
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTSupport
Imports ZenveLor
Imports VTDataStoreAPI110
Imports VelnoMex
Imports VelnoMex.modAppUtils
Imports VelnoMex.modMath
Imports dao

<Serializable()> Public Class CBlockNSP35
    Inherits CBlockNSPBase
    Implements ISerializable

    ''' <summary>A new block (the editor creates blocks by name).</summary>
    Public Sub New()
    End Sub

    ''' <summary>A copied block (the editor's clipboard), restored as the base restores it.</summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        MyBase.New(oData, oContext)
    End Sub

    ''' <summary>
    ''' LoadSettings sets this when the support file is absent. It is not serialized, so a new or
    ''' restored block reads False until LoadSettings runs.
    ''' </summary>
    Private mbDisabled As Boolean

    'This is called when the strategy is being stored
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
    Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Const sPROCEDURE As String = "CBlockNSP35:GetObjectData"
        Dim sNativeEx As String = String.Empty

        Try

            ' Only the base's data is written, which matches the restoring constructor: it also
            ' does nothing but call the base.
            MyBase.GetObjectData(oData, oContext)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Sub

    Public Overrides Function Name() As String
        Const sPROCEDURE As String = "CBlockNSP35:Name"
        Dim sNativeEx As String = String.Empty

        Try

            ' Name and Description return the same literal.
            Name = "NSP-35"

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Function

    Public Overrides Function Description() As String
        Const sPROCEDURE As String = "CBlockNSP35:Description"
        Dim sNativeEx As String = String.Empty

        Try

            Description = "NSP-35"

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Function

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As Database, ByVal oADOConn As OleDb.OleDbConnection)
        Const sPROCEDURE As String = "CBlockNSP35:LoadSettings"
        Dim sNativeEx As String = String.Empty

        Try

            'If file exists then set up the object
            Dim sFile As String

            ' The support file is AppPath\DataBase\NSP-35.otnsp. The Mid call supplies the letter
            ' B, and the & operator turns the block number into text.
            sFile = AppPath & "\Data" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 2, 1) & "ase\" & "N"
            sFile = sFile & "SP-" & 35 & ".otnsp"

            ' The database name is used only when both oDB and oADOConn are given; if either is
            ' missing, the strategy file name is used. For example, a strategy file Trend.ots and
            ' msUniqueID 12 give UniqueID Trend^12.
            If oDB Is Nothing = False And oADOConn Is Nothing = False Then
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(oDB.Name) & "^" & msUniqueID
            Else
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath) & "^" & msUniqueID
            End If
            ' This is recomputed on every load, so a block whose file later appears is re-enabled
            ' by the next load.
            mbDisabled = Not FileExists(sFile)
            If mbDisabled = False Then
                ' The inner strategy is loaded from the support file with a fixed password and no
                ' database or connection. The caller's sStrategyPassWord, oDB and oADOConn are not
                ' passed on.
                moStrategy.LoadSettings(sFile, sProfilePath, sResultsPath, "<NSP35-STRATEGY-PASSWORD>", Nothing, Nothing)
            End If
            ' The block is marked clean after loading, even when the support file is missing.
            mbDirty = False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Sub

    Friend Overrides Function CompileStrategy() As Boolean
        Const sPROCEDURE As String = "CBlockNSP35:CompileStrategy"

        Dim sKey As String
        sKey = "_~N"
        sKey = sKey & "SP-" & 35
        ' The key is _~NSP-35. There is no Try block here, so any exception from CompileNSPBlock
        ' reaches the caller.
        CompileStrategy = CompileNSPBlock(sKey)

    End Function

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
             ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, _
             ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Const sPROCEDURE As String = "CBlockNSP35:Analyze"
        Dim sNativeEx As String = String.Empty

        Try

            ' Both guards exit before anything runs, leaving oSignals and the score arrays as the
            ' caller passed them.
            If goSecurity.AuthorizedNSP35() = False Then Exit Sub
            If mbDisabled = True Then Exit Sub

            ' The base does all the analysis, receiving every argument unchanged, including the
            ' ByRef score arrays.
            MyBase.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Sub

    Public Overrides Function EditSettings(
            ByVal sProfileName As String,
            ByVal sStrategyPath As String,
            ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock
            ) As Boolean

        Const sPROCEDURE As String = "CBlockNSP35:EditSettings"
        Dim sNativeEx As String = String.Empty

        Try

            ' Passing Nothing for both delegates skips the wizard branch of EditSettingsEx;
            ' delAddBlock is not forwarded.
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Function

    Public Overrides Function EditSettingsEx(
            ByVal sProfileName As String,
            ByVal sPath As String,
            ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter,
            ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock
            ) As Boolean

        Const sPROCEDURE As String = "CBlockNSP35:EditSettings"
        Dim sNativeEx As String = String.Empty

        Try
            ' When delAddParam is supplied, the block says it has no wizard parameters and returns
            ' False.
            If delAddParam Is Nothing = False Then
                MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
                Exit Function
            End If
            '
            '------------------------------------------------------------------
            ' error case if no file
            '------------------------------------------------------------------
            '
            If mbDisabled = True Then
                ' The missing-file check comes before authorization, so it is reported even to an
                ' unauthorized user.
                MsgBox(TL("The NSP-35 support file is missing.  Please run the installation."), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Not installed")
                Exit Function
            End If
            '
            '------------------------------------------------------------------
            ' do the edit
            '------------------------------------------------------------------
            '
            If goSecurity.AuthorizedNSP35() = True Then
                ' Neither branch opens an editor, so NSP-35 settings cannot be changed here. The
                ' result is never assigned, so the function returns False on every path.
                MsgBox(TL("NSP-35 is a proprietary block. You cannot edit settings."), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Can't edit")
            Else
                MsgBox(TL("You are not authorized to use NSP-35."), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Not Authorized")
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Function
End Class
