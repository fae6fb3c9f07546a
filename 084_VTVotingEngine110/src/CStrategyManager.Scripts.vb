' Forwards script deletion and change notifications from the strategy manager to its voting block
' (moVote), its ranking block (moRanking) and every strategy in mcolStrategies, saving whichever
' settings those calls leave dirty. Each handler does nothing unless msProfilePath is set, and
' strategies are saved under their collection key. It also exposes the symbol array, stamps a
' version on older settings files, deletes a strategy's script files by name prefix, and prompts
' for and validates the name and path of a new strategy. Most members catch only exceptions
' accepted by FilterNativeException and log them through LogError.
Imports ZenveLor
Imports VelnoMex
Imports VTStops110
Imports VTIndicators110
Imports VTNeuralNetworkSolver110
Imports VTGeneticAlgorithmSolver110
Imports VTReportingEngine110
Imports VTLanguage110
Imports VTVBA110
Imports VTDataStoreAPI110

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase
    Implements IStrategyManager

    '*-----------------------------------------------------------------------------*
    '* Modules                      : CStrategyManager
    '*-----------------------------------------------------------------------------*
    '* Type                         : Class
    '*-----------------------------------------------------------------------------*

    Private Structure TypeStrategyRun
        ''' <summary>
        ''' Pairs a strategy block with the voting signals object used for it.
        ''' </summary>
        Dim moStrategy As CStrategyBlockBase
        Dim moSignals As CVotingSignalsBase
    End Structure

    ''' <summary>
    ''' The handler receives the affected strategy's name.
    ''' </summary>
    Public Delegate Sub StrategyAddedEventHandler(ByVal sStrategy As String)
    Public Delegate Sub StrategyRemovedEventHandler(ByVal sStrategy As String)
    Public Delegate Sub BestStrategyChangedEventHandler()

    ''' <summary>
    ''' Returns mnNumSymbols and hands back matSymbols by reference, so the caller gets the
    ''' manager's own array rather than a copy. If a filtered exception is caught, the function
    ''' returns 0.
    ''' </summary>
    Public Function GetBlockSymbols(ByRef atSymbols() As tSymbol) As Integer

        ' Passed to the exception filter and appended to the logged stack text under the native
        ' exception heading.
        Dim sFunction As String = String.Empty

        Try
            atSymbols = matSymbols
            GetBlockSymbols = mnNumSymbols

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFunction)

            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunction, False)
        End Try

    End Function

    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Dim sFunction As String = String.Empty
            Try
                ' The script notification name is simply this manager's Name.
                VBAScriptNotifyName = Name()
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFunction)
                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunction, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority
        Get
            Dim sFunction As String = String.Empty
            Try
                ' The manager always reports the fixed priority enuHighest2.
                VBAScriptNotifyPriority = enumNotifyPriority.enuHighest2
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFunction)
                LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunction, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' With no profile path there is nowhere to save the manager's settings, so nothing is
    ''' forwarded, not even to the strategies.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)

        Dim sFunction As String = String.Empty
        Dim sStrategy As String
        Dim lIndex As Integer
        Try

            If msProfilePath = vbNullString Then Exit Sub
            If msProfilePath.Length = 0 Then Exit Sub

            ' Dirty is captured first so that only a change made by the two calls below triggers a
            ' save. If the manager was already dirty, it is not saved here. For example, if it was
            ' clean and the voting block turns it dirty, it is saved to msProfilePath.
            Dim bWasDirty As Boolean = Dirty
            moVote.VBAScriptDeleted(nType, sProgID)
            moRanking.VBAScriptDeleted(nType, sProgID)
            If Not bWasDirty And Dirty Then SaveSettings(msProfilePath, False)

            ' An empty collection skips the loop, because the range is 0 To -1. Each strategy is
            ' saved under its collection key, so the key serves as its settings name.
            For lIndex = 0 To mcolStrategies.Count - 1

                Dim oStrategy As CStrategyBlockBase = mcolStrategies.GetByIndex(lIndex)
                oStrategy.VBAScriptDeleted(nType, sProgID)

                If oStrategy.Dirty Then
                    sStrategy = CType(mcolStrategies.GetKey(lIndex), String)
                    oStrategy.SaveSettings(sStrategy, False)
                End If
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFunction)

            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunction, False)
        End Try

    End Sub
    ''' <summary>
    ''' Both arrays are passed by reference, unchanged, to the voting block, the ranking block and
    ''' every strategy in turn.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)

        Dim sFunction As String = String.Empty
        Dim sStrategy As String
        Dim lIndex As Integer
        Try

            If msProfilePath = vbNullString Then Exit Sub
            If msProfilePath.Length = 0 Then Exit Sub

            Dim bWasDirty As Boolean = Dirty
            moVote.VBAScriptChanged(anType, asProgID)
            moRanking.VBAScriptChanged(anType, asProgID)
            If Not bWasDirty And Dirty Then SaveSettings(msProfilePath, False)

            For lIndex = 0 To mcolStrategies.Count - 1

                Dim oStrategy As CStrategyBlockBase = mcolStrategies.GetByIndex(lIndex)
                oStrategy.VBAScriptChanged(anType, asProgID)

                If oStrategy.Dirty Then
                    sStrategy = CType(mcolStrategies.GetKey(lIndex), String)
                    oStrategy.SaveSettings(sStrategy, False)
                End If
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFunction)

            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunction, False)
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same save-if-newly-dirty pattern as the two handlers above.
    ''' </summary>
    Public Overrides Sub VBAScriptChangedFinalCall()

        Dim sFunction As String = String.Empty
        Dim sStrategy As String
        Dim lIndex As Integer
        Try

            If msProfilePath = vbNullString Then Exit Sub
            If msProfilePath.Length = 0 Then Exit Sub

            Dim bWasDirty As Boolean = Dirty
            moVote.VBAScriptChangedFinalCall()
            moRanking.VBAScriptChangedFinalCall()
            If Not bWasDirty And Dirty Then SaveSettings(msProfilePath, False)

            For lIndex = 0 To mcolStrategies.Count - 1

                Dim oStrategy As CStrategyBlockBase = mcolStrategies.GetByIndex(lIndex)
                oStrategy.VBAScriptChangedFinalCall()

                If oStrategy.Dirty Then
                    sStrategy = CType(mcolStrategies.GetKey(lIndex), String)
                    oStrategy.SaveSettings(sStrategy, False)
                End If
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFunction)

            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunction, False)
        End Try

    End Sub

    ''' <summary>
    ''' Only a file with no Version/Number entry is converted. Any existing version string is left
    ''' untouched.
    ''' </summary>
    Private Sub CheckVersion(ByVal oIni As CIni)

        Dim sVersion As String
        Dim bDirty As Boolean

        sVersion = oIni.LoadData("Version", "Number", "")

        If sVersion = "" Then
            ConvertSettingsVersionNoneToOT2008PR2E(oIni)
            sVersion = "OT2008 PR2E"
            bDirty = True
        End If

        ' bDirty is set only after a conversion, so an existing version is never rewritten.
        If bDirty Then oIni.SaveData("Version", "Number", sVersion)

    End Sub

    ''' <summary>
    ''' Reads FilterMethod, defaulting to 0 when it is absent. Unless the method is enuBestRank, it
    ''' writes RateSystemsBy = 5.
    ''' </summary>
    Private Sub ConvertSettingsVersionNoneToOT2008PR2E(ByVal oIni As CIni)

        Dim lFilterMethod As CBlockVoting.enuVoteMethod

        lFilterMethod = oIni.LoadData("General", "FilterMethod", 0)

        If lFilterMethod <> CBlockVoting.enuVoteMethod.enuBestRank Then
            oIni.SaveData("General", "RateSystemsBy", 5)
        End If

    End Sub

    ''' <summary>
    ''' Lists the script files of the strategy project for sStrategy and deletes each one whose file
    ''' name (the text after the last backslash) starts with sNameRoot. The comparison is
    ''' case-insensitive and both sides are trimmed, so a root of "Block1" matches "block1Entry".
    ''' </summary>
    Friend Shared Sub DeleteScriptsOfThisBlock(ByVal sStrategy As String, ByVal sNameRoot As String)

        Dim asFilePaths() As String = CIDE.GetScriptFilesForProject(enuVBACompileProject.enuCompileStrategies, sStrategy)
        Dim asFileParts() As String

        For i As Integer = 0 To asFilePaths.Length - 1
            asFileParts = Split(asFilePaths(i), "\")
            If InStr(asFileParts(asFileParts.Length - 1).Trim, sNameRoot.Trim, CompareMethod.Text) = 1 Then
                CIDE.DeleteScriptWithFullPath(asFilePaths(i))
            End If
        Next
    End Sub

#Region "UI Shared Functions"


    ''' <summary>
    ''' Returns True only when every check passes. sStrategyOut and sPath can already be assigned
    ''' when it returns False, so callers should act only on the return value.
    ''' </summary>
    Public Shared Function GetNewPath(ByVal sStrategyIn As String, ByVal sReserved As String, ByRef sPath As String, ByRef sStrategyOut As String) As Boolean

        Dim sNewName As String
        Dim sFunction As String = String.Empty
        Try

            sNewName = Trim(InputBox(TL("Enter the name for the strategy."), "Save As", sStrategyIn))

            ' A cancelled or blank entry trims to nothing and exits silently with False.
            If Len(sNewName) = 0 Then Exit Function
            If Len(sNewName) > 34 Then
                MsgBox(TL("'%1' is too long! maximum strategy name length is %2", sNewName, 34), MsgBoxStyle.Exclamation, TL("Name too long"))
                Exit Function
            End If

            ' Any change FileNameFixup makes to the name means it contains a character not allowed
            ' in a file name, so the name is rejected rather than silently altered.
            sStrategyOut = FileNameFixup(sNewName)
            If sStrategyOut <> sNewName Then
                MsgBox(TL("'%1' is an invalid filename! Filenames cannot include the characters \/:?*""<>|", sNewName), _
                    MsgBoxStyle.Exclamation, TL("Invalid filename"))
                Exit Function
            End If

            ' The same comparison is repeated for characters rejected as strategy names, checked
            ' with SafeTableName.
            sStrategyOut = SafeTableName(sNewName)
            If sStrategyOut <> sNewName Then
                MsgBox(TL("'%1' is an invalid name! Strategies cannot include the characters '""[]|`.!;", sNewName), _
                    MsgBoxStyle.Exclamation, TL("Invalid filename"))
                Exit Function
            End If

            ' For example, the name "Trend" becomes UserAppPath & "\Strategies\Trend.ots".
            sPath = UserAppPath & "\Strategies\" & sStrategyOut & ".ots"

            If FileExists(sPath) Then
                MsgBox(TL("The strategy '%1' already exists!", sStrategyOut), MsgBoxStyle.Exclamation, TL("Duplicate strategy name"))
                Exit Function
            End If

            ' The reserved name is checked case-insensitively, and only after the duplicate-file
            ' check.
            If StrComp(sStrategyOut, sReserved, CompareMethod.Text) = 0 Then
                MsgBox(TL("The name '%1' is reserved and cannot be used as a strategy name!", sReserved), MsgBoxStyle.Exclamation, TL("Invalid strategy name"))
                Exit Function
            End If

            GetNewPath = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFunction)

            LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunction, False)
        End Try

    End Function

#End Region

End Class
