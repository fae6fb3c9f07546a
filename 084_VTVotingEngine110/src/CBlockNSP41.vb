' Wraps a fixed NSP-41 strategy as a voting block with one user setting, AllowShorts. That setting
' is kept in the INI section named by msUniqueID (through LoadSettings and SaveSettings), kept in
' serialized data (through GetObjectData and the restoring constructor), and edited through
' frmNSPFilter. LoadSettings also names the inner strategy and sets mbDisabled from whether the
' support file exists. Analyze and EditSettingsEx refuse to work when the file is missing or
' NSP-41 is not authorized. With AllowShorts off, Analyze lets CBlockNSPBase vote first, then
' rebuilds the vote line from only the voted entries whose direction is 1.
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

<Serializable()> Public Class CBlockNSP41
    Inherits CBlockNSPBase
    Implements ISerializable

    ''' <summary>A new block (the editor creates blocks by name).</summary>
    Public Sub New()
    End Sub

    ''' <summary>A copied block (the editor's clipboard), restored as the base restores it.</summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        MyBase.New(oData, oContext)
        ' The key must match the one GetObjectData writes; a stream without it makes GetBoolean
        ' throw SerializationException.
        mbAllowShorts = oData.GetBoolean("mbAllowShorts")
    End Sub

    ''' <summary>
    ''' Read from the INI file with True as the fallback and changed only by EditSettingsEx. When it
    ''' is False, Analyze filters the voted signals.
    ''' </summary>
    Private mbAllowShorts As Boolean
    ''' <summary>
    ''' Set by LoadSettings when the support file is absent. It is not serialized, so a new or
    ''' restored block reads False until LoadSettings runs.
    ''' </summary>
    Private mbDisabled As Boolean

    'This is called when the strategy is being stored
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
    Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Const sPROCEDURE As String = "CBlockNSP41:GetObjectData"
        Dim sNativeEx As String = String.Empty

        Try

            MyBase.GetObjectData(oData, oContext)
            ' Written after the base's values, under the name the restoring constructor reads.
            oData.AddValue("mbAllowShorts", mbAllowShorts)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Sub

    Public Overrides Function Name() As String
        Const sPROCEDURE As String = "CBlockNSP41:Name"
        Dim sNativeEx As String = String.Empty

        Try

            ' Name and Description return the same literal.
            Name = "NSP-41"

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Function

    Public Overrides Function Description() As String
        Const sPROCEDURE As String = "CBlockNSP41:Description"
        Dim sNativeEx As String = String.Empty

        Try

            Description = "NSP-41"

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Function

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As Database, ByVal oADOConn As OleDb.OleDbConnection)
        Const sPROCEDURE As String = "CBlockNSP41:LoadSettings"
        Dim sNativeEx As String = String.Empty

        Try

            'If file exists then set up the object
            Dim sFile As String
            Dim oIni As CIni

            oIni = New CIni(sStrategyPath, msUniqueID)
            ' AllowShorts is read from sStrategyPath under section msUniqueID, the same section
            ' SaveSettings writes, with True supplied as the fallback.
            mbAllowShorts = oIni.LoadData("AllowShorts", "Value", True)
            oIni.Dispose()

            ' The support file is AppPath\DataBase\NSP-41.otnsp. The Mid call supplies the letter
            ' B.
            sFile = AppPath & "\Data" & Mid("ABCDEFGHIJKLMNOPQRSTUVWXYZ", 2, 1) & "ase\" & "N"
            sFile = sFile & "SP-" & 41 & ".otnsp"

            ' The database name is used only when both oDB and oADOConn are given. For example,
            ' strategy file Trend.ots with msUniqueID 12 gives Trend^12.
            If oDB Is Nothing = False And oADOConn Is Nothing = False Then
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(oDB.Name) & "^" & msUniqueID
            Else
                moStrategy.UniqueID = System.IO.Path.GetFileNameWithoutExtension(sStrategyPath) & "^" & msUniqueID
            End If
            ' This is recomputed on every load, so a block whose file later appears is re-enabled
            ' by the next load.
            mbDisabled = Not FileExists(sFile)
            If mbDisabled = False Then
                ' The inner strategy loads from the support file with a fixed password and no
                ' database or connection, not with the caller's.
                moStrategy.LoadSettings(sFile, sProfilePath, sResultsPath, "<NSP41-STRATEGY-PASSWORD>", Nothing, Nothing)
            End If
            ' The block is marked clean after loading, even when the file is missing.
            mbDirty = False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Const sPROCEDURE As String = "CBlockNSP41:SaveSettings"
        Dim sNativeEx As String = String.Empty

        Try
            Dim oIni As CIni

            oIni = New CIni(sPath, msUniqueID)
            ' Only AllowShorts is stored; the inner strategy's settings come from the support file
            ' and are not written here.
            oIni.SaveData("AllowShorts", "Value", mbAllowShorts)
            oIni.Dispose()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Sub

    Friend Overrides Function CompileStrategy() As Boolean
        Const sPROCEDURE As String = "CBlockNSP41:CompileStrategy"

        Dim sKey As String
        sKey = "_~N"
        sKey = sKey & "SP-" & 41
        ' The key is _~NSP-41. With no Try block, exceptions from CompileNSPBlock reach the
        ' caller.
        CompileStrategy = CompileNSPBlock(sKey)

    End Function

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer,
         ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase,
         ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Const sPROCEDURE As String = "CBlockNSP41:Analyze"
        Dim sNativeEx As String = String.Empty

        Try

            ' Both guards exit before anything runs, leaving oSignals and the score arrays
            ' untouched.
            If goSecurity.AuthorizedNSP41() = False Then Exit Sub
            If mbDisabled = True Then Exit Sub

            ' The base gets Nothing in place of the score arrays, so it cannot fill the caller's
            ' arrays. When AllowShorts is on, they come back as passed in.
            MyBase.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec,
                bOptimize, tSettings, oSymbol, oResult, oSignals,
                Nothing, Nothing)

            If mbAllowShorts = False Then
                Dim lDirection1() As Integer
                Dim lDate1() As Integer

                ' Both arrays get nStartRec + nNumRec elements, and ReDim without Preserve
                ' discards their old contents. For nStartRec 100 and nNumRec 50 they hold 150
                ' entries, indices 0 to 149.
                ReDim anScoreLong(nStartRec + nNumRec - 1)
                ReDim anScoreShort(nStartRec + nNumRec - 1)
                ' oSignals must be a CVotingSignals here or CType throws InvalidCastException.
                ' VotedSignals returns parallel direction and date arrays and the scores through
                ' its ByRef arguments.
                CType(oSignals, CVotingSignals).VotedSignals(nPeriodicity, nCompression, lDirection1, lDate1, anScoreLong, anScoreShort)

                ' The vote line is set to zero signals before the filtered set is written, so if
                ' no entry survives the filter, the line stays empty.
                oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)

                Dim nRec As Integer
                Dim lDate() As Integer
                Dim lDirection() As Integer
                Dim nIndex As Integer
                ' lDirection1 and lDate1 are read as parallel arrays. Only entries whose direction
                ' is 1 are handed to AddSignal, together with lDate, lDirection and nIndex, to
                ' collect them.
                For nRec = 0 To lDirection1.Length - 1
                    If lDirection1(nRec) = 1 Then 'Short signals
                        AddSignal(lDate1(nRec), True, lDate, lDirection, nIndex)
                    End If
                Next

                ' lDirection stays Nothing when no entry had direction 1, and then the empty vote
                ' line stands. Otherwise its length gives the signal count written with the
                ' scores.
                If lDirection Is Nothing = False Then
                    oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, lDirection.Length,
                        lDate, lDirection,
                        anScoreLong, anScoreShort)
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Sub


    Public Overrides Function EditSettings(
        ByVal sProfileName As String,
        ByVal sStrategyPath As String,
        ByVal delAddBlock As ZenveLor.CStrategyBlockBase.DelegateAddStrategyMakerBlock
        ) As Boolean

        Const sPROCEDURE As String = "CBlockNSP41:EditSettings"
        Dim sNativeEx As String = String.Empty

        Try

            ' Passing Nothing for both delegates skips the wizard branch of EditSettingsEx.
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

        Const sPROCEDURE As String = "CBlockNSP41:EditSettings"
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
                ' The missing-file check comes before authorization, so it is reported to every
                ' user.
                MsgBox(TL("The NSP-41 support file is missing.  Please run the installation."), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Not installed")
                Exit Function
            End If
            '
            '------------------------------------------------------------------
            ' do the edit
            '------------------------------------------------------------------
            '
            If goSecurity.AuthorizedNSP41() = False Then
                ' This early exit leaves the result unassigned, so it is the Boolean default
                ' False.
                MsgBox(TL("You are not authorized to use NSP-41."), MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "Not Authorized")
                Exit Function
            End If

            ' Kept so the dirty flag can compare the edited value with the one the dialog opened
            ' with.
            Dim bAllowShortSave As Boolean = mbAllowShorts

            Dim frmFilter As New frmNSPFilter
            frmFilter.BlockReadOnly = BlockReadOnly
            ' The form receives the block's BlockReadOnly flag and the current AllowShorts. On
            ' Cancel, mbAllowShorts and mbDirty are left unchanged.
            frmFilter.Initialize(mbAllowShorts, True)
            If frmFilter.ShowDialog() = Windows.Forms.DialogResult.OK Then
                frmFilter.GetValues(mbAllowShorts)
                ' mbDirty is True only if the value changed. Going from True to False, (True =
                ' False) is False, and False = False gives True. An unchanged True gives (True =
                ' True) = False, which is False, so pressing OK without a change clears an earlier
                ' dirty flag.
                mbDirty = (bAllowShortSave = mbAllowShorts) = False
            End If
            ' The form is disposed after both OK and Cancel, and the function returns False
            ' whether or not the value changed.
            frmFilter.Dispose()
            '
            '------------------------------------------------------------------
            ' exit
            '------------------------------------------------------------------
            '
            EditSettingsEx = False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeEx, False)
        End Try
    End Function
End Class
