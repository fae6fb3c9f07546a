Option Strict On
Option Explicit On

Imports System.Runtime.Serialization
Imports ZenveLor
Imports VTVBA110

''' <summary>
''' The class is marked Serializable and also implements ISerializable. Because of that, the runtime
''' uses GetObjectData and the (SerializationInfo, StreamingContext) constructor instead of copying
''' fields automatically.
''' </summary>
<Serializable()>
Public MustInherit Class CBlockNSPBase
    Inherits CStrategyBlockBase
    Implements IDisposable
    Implements ISerializable

    ''' <summary>
    ''' This block owns the strategy. It is created in the constructor, recreated in LoadSettings
    ''' when it is Nothing, and disposed in Dispose.
    ''' </summary>
    Protected moStrategy As CStrategyBlockBase


    ''' <summary>
    ''' Each derived block supplies its own compile step. CompileNSPBlock is the shared helper it
    ''' can call with its block file name.
    ''' </summary>
    Friend MustOverride Function CompileStrategy() As Boolean


    Protected Sub New()
        MyBase.New()

        'Set the unique strategy ID 
        msUniqueID = Me.GetType().ToString()

        mbDirty = True
        ' Every block starts with a CStrategyMain as its inner strategy. Most members below just
        ' forward to it.
        moStrategy = New CStrategyMain()

    End Sub


    ''' <summary>
    ''' Deserialization reads nothing from oData, because GetObjectData writes nothing. A restored
    ''' block is rebuilt from the parameterless constructor's defaults with a fresh CStrategyMain.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)

        ' Chaining to New() is what sets msUniqueID, mbDirty and moStrategy for a deserialized
        ' instance.
        Me.New()
        mbDirty = True

        ' The settings date of a restored block is the moment it was deserialized, not any saved
        ' value.
        mdSettingsDate = Now

    End Sub


    ''' <summary>
    ''' Serialization function.
    ''' </summary>
    ''' <param name="oData"></param>
    ''' <param name="oContext"></param>
    ''' <remarks>It is likely that some of these parameters need to be serialized</remarks>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
  Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData

    End Sub

    Public Overrides Function LongDescription() As String


        Dim sError As String = String.Empty

        Try

            LongDescription = "Signal generator for PriveRel Proprietary block."

            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' Catching happens only when FilterNativeException returns True. Exceptions the filter
            ' rejects propagate to the caller. sError is handed to the filter, and its text is
            ' appended after the managed stack trace in the log entry.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' Get symbol from strategy
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Symbol() As String
        Get
            Dim sError As String = String.Empty

            Try

                ' With no strategy, for example after Dispose, the symbol is the empty string
                ' rather than Nothing.
                If moStrategy Is Nothing Then
                    Symbol = ""
                    Return Symbol
                Else
                    Symbol = moStrategy.Symbol
                    Return Symbol
                End If

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                ' When an exception is caught here, Symbol keeps its default value, Nothing, which
                ' is different from the empty string returned above.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' This property tells the outside world what timeframe this block needs to calculate signals.
    ''' This is useful for oscilators where the raw information processed is not the close, but a long term
    ''' average of the close..
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Timeframe() As Int32
        Get

            Dim sError As String = String.Empty

            Try

                ' Unlike Symbol, this reads moStrategy directly. If the exception filter accepts
                ' an error here, it is logged and the property returns the Int32 default, 0.
                Timeframe = moStrategy.Timeframe

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Whether this block will accept multiple input connections.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Dim sError As String = String.Empty

            Try

                ' A block of this kind always takes a single input connection.
                AcceptsMultipleConnections = False


            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

            End Try
        End Get
    End Property


    ''' <summary>
    ''' Whether this block has any tracks - this is used to determine imn the 
    ''' analyze dialog (Results+Filters Analyze module) whether the "Add as Filter" button should be enabled.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>PriveRel Block does not have any tracks
    ''' </remarks>
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Dim sError As String = String.Empty

            Try
                ' This is always False, so the analyze dialog never enables "Add as Filter" for
                ' this block on account of tracks.
                HasTracks = False
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Whether this block has a voting track.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Dim sError As String = String.Empty

            Try
                ' This is always True, so the engine treats the block as a voting block whose
                ' output is the vote line set in Analyze.
                HasVote = True

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Whether this block has any filters - this is used to determine imn the 
    ''' analyze dialog (Results+Filters Analyze module) whether the "Add as Filter" button should be enabled.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>PriveRel Block does not have any filters
    ''' </remarks>
    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Dim sError As String = String.Empty

            Try

                ' This is always False, matching HasTracks, so "Add as Filter" is never enabled
                ' for this block.
                HasFilters = False

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' This function loads the settings from a file into the block
    ''' </summary>
    ''' <param name="sStrategyPath">The path to the strategy location</param>
    ''' <param name="sProfilePath">The path for the profile</param>
    ''' <param name="sResultsPath">The path to the common Results Database</param>
    ''' <param name="sStrategyPassWord">The password to the strategy system file</param>
    ''' <remarks></remarks>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        Dim sError As String = String.Empty

        Try
            ' This recreates the strategy if Dispose has cleared it, so that a disposed block can
            ' be loaded again.
            If moStrategy Is Nothing Then
                moStrategy = New CStrategyMain()
            End If
            ' This forwards to the six-argument LoadSettings overload on this block, passing
            ' Nothing for the last two arguments.
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This function saves the settings from a block into the file.
    ''' </summary>
    ''' <param name="sPath">Locartion of ther project file</param>
    ''' <param name="bReSave">Saving also components.</param>
    ''' <remarks></remarks>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' Delete Block settings from object model file
    ''' </summary>
    ''' <param name="sPath"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This function allows the information about the timeframes to be communicated to the NB
    ''' Any other info like prediction horizons should also go through here.
    ''' This should also set any Indicator blocks to return the primary Timeframe information ..this is required to 
    ''' force indicator to return their binary values even when no filter manipulation has taken place.
    ''' </summary>
    ''' <param name="nNumPCs"></param>
    ''' <param name="anPeriodicity"></param>
    ''' <param name="anCompression"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Int16, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Int16)

        Dim sError As String = String.Empty

        Try

            ' The period and compression arrays are passed ByRef to the strategy, so any array it
            ' assigns replaces the caller's array.
            moStrategy.SetTimeFrames(nNumPCs, anPeriodicity, anCompression)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' Gets the paramters list
    ''' </summary>
    ''' <param name="colList"></param>
    ''' <remarks></remarks>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try
    End Sub

    ''' <summary>
    ''' Sets the parameters
    ''' </summary>
    ''' <param name="colList"></param>
    ''' <remarks></remarks>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This function is called to let strategy blocks know how to find other blocks
    ''' referenced by a strategy
    ''' </summary>
    ''' <param name="sBaseStrategy">The path to the strategy files</param>
    ''' <param name="asBaseUniqueID">The unique IDs of the blocks used</param>
    ''' <param name="asStrategy">The strategies for </param>
    ''' <param name="asUniqueID"></param>
    ''' <param name="nIndex"></param>
    ''' <param name="bSaveSettings"></param>
    ''' <remarks>Not all blocks use this function. renamed (of SetProject()) and signature updated to allow to pass strategy id together with strategy name</remarks>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Int32, ByVal bSaveSettings As Boolean)

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' Plot the results.
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <param name="oDP"></param>
    ''' <param name="oResult"></param>
    ''' <param name="oPlot"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Plot(ByVal sUniqueID As String, _
                     ByVal sName As String, _
                     ByVal oDP As CNSDPBase, _
                     ByVal nPeriodicity As enuPeriodicity, _
                     ByVal nCompression As Int16, _
                     ByVal nStartRec As Int32, _
                     ByVal nNumRec As Int32, _
                     ByVal oSymbol As INSSymbol, _
                     ByVal oResult As CVotingResultBase, _
                     ByVal oSignals As CVotingSignalsBase, _
                     ByVal oPlot As CSystemPlotExBase, _
                     ByVal oDisplaySettings As INSDisplaySettings, _
                     ByRef tSettings As TypeAnalyzeSettings)

        Dim sError As String = String.Empty

        Try


        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    Public Overrides Sub ClickVote(ByVal nButton As Int16, _
                               ByVal nShift As Int16, _
                               ByVal sStrategyID As String, _
                               ByVal sBlockID As String, _
                               ByVal oDP As CNSDPBase, _
                               ByVal oResult As CVotingResultBase, _
                               ByVal oSignals As CVotingSignalsBase, _
                               ByRef tSettings As TypeAnalyzeSettings, _
                               ByVal oSymbol As INSSymbol, _
                               ByVal nPeriodicity As enuPeriodicity, _
                               ByVal nCompression As Int16, _
                               ByVal lRec As Int32, _
                               ByVal sStrategyPath As String)

        Dim sError As String = String.Empty

        Try

            'Handle voting track
            If nButton = 1 And nShift = 0 Then Exit Sub


        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub

    Public Overrides Function GetParametersOfRightClickedItem(sUniqueId As String, sName As String, nPeriodicity As enuPeriodicity, nCompression As Int16, _
           oResult As CVotingResultBase, _
           oSignals As CVotingSignalsBase, _
           bSystem As Boolean, _
           ByRef tSettings As TypeAnalyzeSettings, _
           ByRef bValidParams As Boolean) As Single()

        Dim sError As String = String.Empty

        Try

            'get parameters here
            GetParametersOfRightClickedItem = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Function


    Public Overrides Sub ClickTrack(ByVal nButton As Int16, ByVal nShift As Int16, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try
    End Sub

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, _
                              ByVal nPeriodicity As enuPeriodicity, _
                              ByVal nCompression As Int16, _
                              ByVal nStartRec As Int32, _
                              ByVal nNumRec As Int32, _
                              ByVal bOptimize As Boolean, _
                              ByRef tSettings As TypeAnalyzeSettings, _
                              ByVal oSymbol As INSSymbol, _
                              ByVal oResult As CVotingResultBase, _
                              ByRef oSignals As CVotingSignalsBase, _
                              ByRef anScoreLong() As Int16, _
                              ByRef anScoreShort() As Int16)

        Dim sError As String = String.Empty

        Try

            Dim oSignals2 As CVotingSignalsBase
            Dim anSigDateLng As Int32()
            Dim anSigTime As Int32()
            Dim anVote As Int16()
            Dim anConfidence As Int16()
            Dim nNumOfVotes As Integer


            'Iterate through each price bar         
            moStrategy.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, _
                                tSettings, oSymbol, oResult, oSignals2, anScoreLong, anScoreShort)

            ' VotedSignals must run after moStrategy.Analyze, because it reads the signals that
            ' the strategy has just put into oSignals2. It fills the four arrays and returns how
            ' many votes they hold. The cast requires the strategy's signals object to derive from
            ' CVoteLineBase, or an InvalidCastException is raised.
            nNumOfVotes = DirectCast(oSignals2, CVotingSignals).VotedSignals(nPeriodicity, nCompression, anSigDateLng, _
                         anSigTime, anVote, anConfidence)

            ' The record count passed here is oDP.NumRec, the provider's full record count, not
            ' nNumRec, the size of the range that was analysed.
            oSignals.SetVoteLine(nPeriodicity, nCompression, oDP.NumRec, nNumOfVotes, anSigDateLng, _
                 anSigTime, anVote, anConfidence)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose

        Dim sError As String = String.Empty

        Try
            Dim oDispose As IDisposable

            ' After disposal moStrategy is Nothing. The members that check for Nothing then do
            ' nothing, and LoadSettings creates a new CStrategyMain.
            oDispose = CType(moStrategy, IDisposable)
            If Not oDispose Is Nothing Then oDispose.Dispose()
            moStrategy = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' This function compiles the PriveRel Proprietary vba code, so that it can be run.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function CompileNSPBlock(ByVal sBlockFileName As String) As Boolean

        Dim sError As String

        'Compile first
        If CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileStrategies, sBlockFileName, False, False, False, False, SettingsDate, sError) = False Then
            'There were compile errors VBA code
            'Log compile errors            
            modOTError.Log(modLocalize.TL("Compile errors in strategy: '%1'", sBlockFileName))
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Delete symbol[timeframe] results
    ''' </summary>
    ''' <param name="sSymbol"></param>
    ''' <param name="sCountry"></param>
    ''' <param name="sExchange"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DeleteSymbolResults(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType)
        Dim sError As String = String.Empty

        Try

            ' The guard lets results be cleared on a disposed block without error; in that case
            ' nothing is deleted.
            If Not moStrategy Is Nothing Then
                moStrategy.DeleteSymbolResults(sSymbol, sCountry, sExchange, nSymbolType)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes results for all [symbols][timeframe] that have been removed from From the the fiilter list
    ''' </summary>
    ''' <param name="sProfilePath"></param>
    ''' <remarks></remarks>
    Public Overrides Sub DeleteResultsNotInFL(ByVal sProfilePath As String)
        Dim sError As String = String.Empty

        Try

            If Not moStrategy Is Nothing Then
                moStrategy.DeleteResultsNotInFL(sProfilePath)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes results for all [symbols][timeframes] in removal filter
    ''' </summary>
    ''' <param name="sProfilePath"></param>
    ''' <param name="sOmniDataDBPath"></param>
    ''' <param name="sKeepFilter"></param>
    ''' <param name="bStaticList"></param>
    ''' <remarks>This is an expensive operation!!!</remarks>
    Public Overrides Sub DeleteResultsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)

        Dim sError As String = String.Empty

        Try

            ' The expensive deletion is left entirely to the strategy. Without a strategy the call
            ' does nothing.
            If Not moStrategy Is Nothing Then
                moStrategy.DeleteResultsByFilter(sProfilePath, sOmniDataDBPath, sKeepFilter, bStaticList)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try

    End Sub


    Public Overrides Sub ReleaseResultsDatabase()
        Dim sError As String = String.Empty

        Try
            ' Releasing and acquiring the results database are both forwarded to the strategy and
            ' skipped when it is Nothing.
            If Not moStrategy Is Nothing Then moStrategy.ReleaseResultsDatabase()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

    Public Overrides Sub AcquireResultsDatabase(ByVal sResultsDB As String)
        Dim sError As String = String.Empty

        Try
            If Not moStrategy Is Nothing Then moStrategy.AcquireResultsDatabase(sResultsDB)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub


    ''' <summary>
    ''' Reset Block Cache
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ResetCache()
        Dim sError As String = String.Empty

        Try
            ' Resetting the cache is forwarded to the strategy. A disposed block has no cache to
            ' reset.
            If Not moStrategy Is Nothing Then moStrategy.ResetCache()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

End Class
