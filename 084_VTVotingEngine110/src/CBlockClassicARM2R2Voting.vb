' Combines a voting block and an ARM2R2 block so the host can treat the pair as a single strategy
' block. Loading, saving, deleting, time frames, plotting and analysis are each passed to the
' voting child first and then to the ARM2R2 child, with the same arguments.
' SynchronizeVoteProperties keeps the pair consistent: it copies the voting tolerance into the
' ARM2R2 child and forces the voting method to enuAny. It runs after deserialization, loading,
' saving and a confirmed edit. The status properties merge what both children report, and vote
' clicks open either the voting assistant or a combined probe dialog.
Imports ZenveLor
Imports VelnoMex.modSignals
Imports OleDb


''' <summary>
''' Serialization goes through ISerializable, so only what GetObjectData writes survives a round
''' trip, and the deserializing constructor must read the same keys back.
''' </summary>
<Serializable()> Public Class CBlockClassicARM2R2Voting
    Inherits CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Typed as the base class, but both constructors store a CBlockVoting here.
    ''' SynchronizeVoteProperties, EditSettingsEx and DoVoteProbe cast it back and would throw
    ''' InvalidCastException if another block type were assigned.
    ''' </summary>
    Private moVote As CStrategyBlockBase
    ''' <summary>
    ''' Holds a CBlockARM2R2 in both constructors. The same casts depend on that type as on moVote.
    ''' </summary>
    Private moARM2R2 As CStrategyBlockBase


    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        ' Both children exist from construction on, so the other members use them without checking
        ' for Nothing.
        moVote = New CBlockVoting
        moARM2R2 = New CBlockARM2R2
    End Sub

    ''' <summary>
    ''' Formatter constructor. It restores the two children under the keys GetObjectData wrote, then
    ''' re-synchronizes, so any stored ARM2R2 tolerance is replaced by the voting tolerance.
    ''' </summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)

        moVote = CType(oData.GetValue("moVote", GetType(CBlockVoting)), CBlockVoting)
        moARM2R2 = CType(oData.GetValue("moARM2R2", GetType(CBlockARM2R2)), CBlockARM2R2)
        SynchronizeVoteProperties()

    End Sub

    ''' <summary>
    ''' Writes only the two children. The key strings and types must match the reads in the
    ''' deserialization constructor, or restoring fails.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Overloads Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        oData.AddValue("moVote", moVote, GetType(CBlockVoting))
        oData.AddValue("moARM2R2", moARM2R2, GetType(CBlockARM2R2))

    End Sub

    ''' <summary>
    ''' The Try with a filtered Catch is the pattern used throughout. FilterNativeException gets the
    ''' exception pointers and fills sTEMP with native details. When it returns True, the error is
    ''' logged and a function falls through to its type's default value (Nothing, False or 0). When
    ''' it returns False, the exception propagates to the caller.
    ''' </summary>
    Public Overrides Function Name() As String

        Dim sTEMP As String = String.Empty

        Try


            Return "ARM2R2"

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Function

    ''' <summary>
    ''' The getter returns the stored ID. The setter also pushes the value into both children, so
    ''' all three carry the same ID.
    ''' </summary>
    Public Overloads Overrides Property UniqueID() As String
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return msUniqueID

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
        Set(ByVal Value As String)
            msUniqueID = Value

            moVote.UniqueID = Value
            moARM2R2.UniqueID = Value
        End Set
    End Property

    Public Overrides Function Description() As String

        Dim sTEMP As String = String.Empty

        Try


            Return TL("ARM2 Release 2 Voting")

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Function

    Public Overrides Function LongDescription() As String

        Dim sTEMP As String = String.Empty

        Try


            Return TL("Vote arrays of signals and generates a voteline. Then filter the signals using the ARM2 Release 2 Knowledge Base.")

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string, and Timeframe below returns 0, so the combined block reports no
    ''' symbol or time frame of its own.
    ''' </summary>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return ""

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return 0

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Follows the voting child only; the ARM2R2 child is not consulted here.
    ''' </summary>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return moVote.AcceptsMultipleConnections

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' HasTracks, HasVote, HasFilters and Dirty each OR the two children, so the pair reports a
    ''' feature or an unsaved change when either child does. VB's Or evaluates both operands, so
    ''' both child getters always run.
    ''' </summary>
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return moVote.HasTracks Or moARM2R2.HasTracks

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property


    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return moVote.HasVote Or moARM2R2.HasVote

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return moVote.HasFilters Or moARM2R2.HasFilters

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Dirty() As Boolean
        Get
            Dim sTEMP As String = String.Empty

            Try


                Return moVote.Dirty Or moARM2R2.Dirty

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Returns the later of the two children's settings dates, compared as OLE Automation doubles.
    ''' For example, voting 45000.5 and ARM2R2 45003.25 give Math.Max = 45003.25, which is converted
    ''' back to a Date. A newer save in either child therefore makes the whole block look newer.
    ''' </summary>
    Public Overrides ReadOnly Property SettingsDate() As Date
        Get
            Dim sTEMP As String = String.Empty

            Try

                Dim dDate As Date

                dDate = moVote.SettingsDate

                Return Date.FromOADate(Math.Max(dDate.ToOADate, moARM2R2.SettingsDate.ToOADate))

            Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Overload without open storage. It passes Nothing for both the DAO database and the OleDb
    ''' connection, so the children receive no database handle.
    ''' </summary>
    Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sTEMP As String = String.Empty

        Try


            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    Public Overloads Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As Dao.Database, ByVal oADOConn As OleDbConnection)
        Dim sTEMP As String = String.Empty

        Try

            ' Both children read from the same paths and password. The sync afterwards makes the
            ' loaded voting tolerance override the ARM2R2 one and resets the voting method to
            ' enuAny, whatever was stored.
            moVote.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            moARM2R2.LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, oDB, oADOConn)
            SynchronizeVoteProperties()

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sTEMP As String = String.Empty

        Try


            ' Each child saves under the same path, voting first. The synchronization follows the
            ' saves and acts on the children in memory.
            moVote.SaveSettings(sPath, bReSave)
            moARM2R2.SaveSettings(sPath, bReSave)
            SynchronizeVoteProperties()


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub


    ''' <summary>
    ''' Keeps the pairing's invariant: the ARM2R2 child always uses the voting child's tolerance,
    ''' and the voting method is always enuAny. Tolerance flows one way only, from voting to ARM2R2,
    ''' so a value set only on the ARM2R2 child is overwritten at the next call.
    ''' </summary>
    Private Sub SynchronizeVoteProperties()

        Dim oVote As CBlockVoting
        Dim oARM As CBlockARM2R2

        oVote = CType(moVote, CBlockVoting)
        oARM = CType(moARM2R2, CBlockARM2R2)

        oARM.Tolerance = oVote.Tolerance
        oVote.VoteMethod = CBlockVoting.enuVoteMethod.enuAny

    End Sub


    ''' <summary>
    ''' Both children delete their settings under the same path, voting first.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)

        Dim sTEMP As String = String.Empty

        Try


            moVote.DeleteSettings(sPath)
            moARM2R2.DeleteSettings(sPath)


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    ''' <summary>
    ''' The add-block delegate is ignored. Editing goes through EditSettingsEx with neither
    ''' delegate, which takes the plain editor path rather than the Strategy Wizard one.
    ''' </summary>
    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
        Dim sTEMP As String = String.Empty

        Try

            Return EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Function

    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sTEMP As String = String.Empty
        Dim frmBlock As frmBlockClassicARM2R2Voting
        Dim oVote As CBlockVoting
        Dim oARM2R2 As CBlockARM2R2
        Dim bOK As Boolean

        Try

            oVote = CType(moVote, CBlockVoting)
            oARM2R2 = CType(moARM2R2, CBlockARM2R2)

            ' Editing needs at least one of the three ARM2 authorizations. With none of them, no
            ' dialog is built and False is returned. Analyze checks authorization again for the
            ' specific symbol type.
            If (Not goSecurity.AuthorizedARM2Stocks) And (Not goSecurity.AuthorizedARM2Futures) And (Not goSecurity.AuthorizedARM2Funds) Then
                MsgBox(TL("You're not authorized to use ARM2."), MsgBoxStyle.Exclamation, "Not Authorized")
                Return False
            End If

            ' A parameter delegate means the caller wants Strategy Wizard parameters. This block
            ' offers none, which matches the empty GetParameterList and SetParameters.
            If Not delAddParam Is Nothing Then
                MsgBox(TL("This block does not have any parameters which can be added to a Strategy Wizard experiment."), MsgBoxStyle.Information, TL("Strategy Wizard"))
                Return False
            End If


            ' One dialog hosts both children's editing controls, and each child fills its own
            ' control from its current settings. The read-only flag is copied before the controls
            ' are initialised.
            frmBlock = New frmBlockClassicARM2R2Voting

            frmBlock.BlockReadOnly = Me.BlockReadOnly
            oVote.InitUI(frmBlock.ctlBlockVoting1, False, False, True, Nothing)
            oARM2R2.InitUI(sPath, frmBlock.ctlBlockARM2R21)

            ' Values are copied back only when the dialog returns OK. On any other result, both
            ' children keep their previous settings.
            bOK = frmBlock.ShowDialog = Windows.Forms.DialogResult.OK

            If bOK Then
                oVote.GetValuesFromUI(frmBlock.ctlBlockVoting1)
                ' SynchronizeVoteProperties follows, so a tolerance edited in the voting control
                ' reaches the ARM2R2 block at once.
                oARM2R2.GetValuesFromUI(frmBlock.ctlBlockARM2R21)
                SynchronizeVoteProperties()
            End If

            ' Disposed on both the OK and the cancel path before the result is returned.
            frmBlock.Dispose()

            Return bOK

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Function

    ''' <summary>
    ''' Both children receive the same arrays, voting first. Any element change the voting child
    ''' makes to anPeriodicity or anCompression is therefore what the ARM2R2 child sees.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Dim sTEMP As String = String.Empty

        Try


            moVote.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)
            moARM2R2.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    ''' <summary>
    ''' Adds nothing to colList, so the combined block exposes no parameters, consistent with the
    ''' refusal in EditSettingsEx.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As System.Collections.SortedList)
        Dim sTEMP As String = String.Empty

        Try


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    ''' <summary>
    ''' Ignores colList, so parameter values from the caller change neither child.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As System.Collections.SortedList)
        Dim sTEMP As String = String.Empty

        Try


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing, and neither child receives these arguments.
    ''' </summary>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Dim sTEMP As String = String.Empty

        Try


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    ''' <summary>
    ''' Both children draw into the same oPlot with identical arguments. The voting child goes
    ''' first, so the ARM2R2 output is drawn after the voteline.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Dim sTEMP As String = String.Empty

        Try

            moVote.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)
            moARM2R2.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, nStartRec, nNumRec, oSymbol, oResult, oSignals, oPlot, oDisplaySettings, tSettings)


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    ''' <summary>
    ''' Only nButton = 1 is handled. With nShift = 0 it opens the voting assistant; with nShift = 1
    ''' it opens the combined probe for record lRec. Any other combination, such as nShift = 2 or
    ''' nButton = 2, does nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

        Dim sTEMP As String = String.Empty

        Try

            If nButton = 1 And nShift = 0 Then
                DoAssistant(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, nPeriodicity, nCompression, lRec, sStrategyPath)
            ElseIf nButton = 1 And nShift = 1 Then
                ' The probe takes tSettings.dBTEndDate, which is passed on to the ARM2R2 probe
                ' setup.
                DoVoteProbe(oSignals, tSettings.dBTEndDate, oDP, oSymbol, lRec)
            End If


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    ''' <summary>
    ''' Track clicks go to the voting child only; the ARM2R2 child never sees them.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Dim sTEMP As String = String.Empty

        Try

            moVote.ClickTrack(nButton, nShift, sUniqueID, oDP, oResult, oSignals, nPeriodicity, nCompression, tSettings, sName, nType)


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sTEMP As String = String.Empty

        Try


            ' Authorization is checked for the data's symbol type. On failure the sub returns
            ' before either child runs, leaving oSignals and both score arrays as the caller
            ' passed them.
            If Not goSecurity.AuthorizedARM2(oDP.SymbolType) Then
                Exit Sub
            End If

            ' Order matters here. The voting child runs first on the shared oSignals and score
            ' arrays, and the ARM2R2 child receives them after the vote has written to them. This
            ' matches the vote-then-filter sequence in LongDescription.
            moVote.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)

            moARM2R2.Analyze(oDP, nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, anScoreLong, anScoreShort)


        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sTEMP)

            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTEMP, False)

        End Try

    End Sub


    ''' <summary>
    ''' Hands the assistant to the voting child's own ClickVote with Nothing as the symbol; the
    ''' ARM2R2 child takes no part.
    ''' </summary>
    Private Sub DoAssistant(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

        moVote.ClickVote(nButton, nShift, sStrategyID, sBlockID, oDP, oResult, oSignals, tSettings, Nothing, nPeriodicity, nCompression, lRec, sStrategyPath)

    End Sub

    ''' <summary>
    ''' Shows one modal dialog that combines the voting probe and the ARM2R2 probe for a single
    ''' record.
    ''' </summary>
    Private Sub DoVoteProbe(ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal nRec As Integer)

        ' Rejects records outside 0 to NumRec - 1. With NumRec = 100, nRec values 0 to 99 pass,
        ' while 100 or -1 exit before any form is created.
        If nRec > (oDP.NumRec - 1) Or nRec < 0 Then
            Exit Sub
        End If

        Dim oFrm As frmBlockClassicARM2R2Probe
        Dim oVProbe As ctlBlockVotingProbe
        Dim oAProbe As ctlBlockARM2R2Probe
        Dim nSignal As enuSigSign

        ' The two probe control variables go to the form and then to the children's SetupVoteProbe
        ' calls. Voting is set up first, then ARM2R2 with the same record, signals and nSignal
        ' variable.
        oFrm = New frmBlockClassicARM2R2Probe(oVProbe, oAProbe)

        CType(moVote, CBlockVoting).SetupVoteProbe(oVProbe, oSignals, oDP, nRec, nSignal)
        CType(moARM2R2, CBlockARM2R2).SetupVoteProbe(oAProbe, oDP, dBTEndDate, oSignals, oSymbol, nRec, nSignal)

        ' ShowDialog blocks until the user closes the probe, after which the form is disposed.
        oFrm.ShowDialog()
        oFrm.Dispose()

    End Sub



End Class
