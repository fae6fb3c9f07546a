' Provides the common base for strategy blocks. It supplies default answers to the block
' capability queries, stores the identity, checked, read-only and dirty state that derived blocks
' share, and declares the analysis, plotting, settings and editing members that every concrete
' block must implement. Host calls arrive through the INSStrategyBlock interface. Its private
' implementations cast the interface-typed arguments to the concrete base classes and forward them
' to the overridable members, passing Nothing for the voting-result argument. Parameter
' registration goes back to the host through a delegate field that derived classes fill. Many
' members wrap their body in a filtered Try that logs native-exception details through modOTError.
Option Strict On
Option Explicit On

Imports System.Collections
Imports OleDb
Imports System.Runtime.InteropServices
Imports VTStrategyUtility
Imports OmniTrader110

''' <summary>
''' Derived blocks inherit both interfaces. Some INSStrategyBlock members are implemented directly
''' by the members below, and the rest forward to them, so overriding a virtual member here changes
''' what the host sees through the interface.
''' </summary>
Public MustInherit Class CStrategyBlockBase
    Implements INSStrategyBlock, IOTVBAScriptNotify

    ''' <summary>
    ''' Callback type for registering a finder parameter. A block calls it through
    ''' AddStrategyFinderParameters, which writes the block's unique ID into asParam(1) first. The
    ''' three Single values are passed through unchanged.
    ''' </summary>
    Public Delegate Sub DelegateAddStrategyFinderParameter( _
    ByVal asParam() As String, _
    ByVal nType As enuFieldType, _
    ByVal bDisplayValues As Boolean, _
    ByVal fDisplayMin As Single, _
    ByVal fDisplayMay As Single, _
    ByVal fDisplayIncrement As Single)

    ''' <summary>
    ''' Callback type handed to EditSettings and EditSettingsEx. Its arguments are a unique ID, a
    ''' type string, a checked flag and a template-flowchart flag.
    ''' </summary>
    Public Delegate Sub DelegateAddStrategyMakerBlock(ByVal sUniqueID As String, ByVal sType As String, ByVal bChecked As Boolean, ByVal bFromTemplateFlowChart As Boolean)

    ''' <summary>
    ''' Nothing in this class assigns this field. While it is Nothing, AddStrategyFinderParameters
    ''' returns without doing anything. A derived class must store a delegate here, such as the
    ''' delAddParam argument of EditSettingsEx, before parameters can reach the host.
    ''' </summary>
    Protected mdelAddParam                  As DelegateAddStrategyFinderParameter
    ''' <summary>
    ''' Holds the block callback for derived classes; this base class neither assigns nor reads it.
    ''' </summary>
    Protected mdelAddBlock                  As DelegateAddStrategyMakerBlock

    ''' <summary>
    ''' Backing field of UniqueID. AddStrategyFinderParameters also copies it into each parameter
    ''' array it forwards, so set it before any parameters are registered.
    ''' </summary>
    Protected msUniqueID                    As String               'ID Unico
    ''' <summary>
    ''' Backing field of Checked only. It is independent of mbBlockChecked, and setting one flag
    ''' never changes the other.
    ''' </summary>
    Protected mbChecked                     As Boolean              'Utilizado o no
    Protected msChartTemplate               As String               'Ultimo template utilizado
    ''' <summary>
    ''' Only derived classes set or clear this; the Dirty property exposes it read-only. A new
    ''' block is dirty until its settings are loaded or saved.
    ''' </summary>
    Protected mbDirty                       As Boolean = True       'Ha sido guardado
    ''' <summary>
    ''' Returned by SettingsDate. It keeps the default value of the Date type until a derived class
    ''' assigns it.
    ''' </summary>
    Protected mdSettingsDate                As Date                 'Fecha del ultimo Save Settings
    ''' <summary>
    ''' Not created in this class, so it is Nothing until a derived class assigns a SortedList. Code
    ''' that reads it must handle that case.
    ''' </summary>
    Protected mcolTimeframes                As SortedList           'Timeframe global

    ''' <summary>
    ''' Stored and returned through VBAScriptNotifyUniqueID; it stays zero until a caller sets it.
    ''' </summary>
    Private mnVBAScriptUniqueID             As Integer = 0
    ''' <summary>
    ''' Backing field of BlockChecked, kept separately from mbChecked.
    ''' </summary>
    Private mbBlockChecked                  As Boolean
    ''' <summary>
    ''' Backing field of BlockReadOnly; it is False for a new block.
    ''' </summary>
    Private mbBlockReadOnly                 As Boolean

    'Virtual functions that can be overridden
    Public Overridable ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            ' sNativeStack starts empty and is handed to FilterNativeException in the catch
            ' filter. Whatever it then holds is appended to the log entry under a native-exception
            ' header. The same pattern repeats in the guarded members below.
            Dim sNativeStack As String = String.Empty
            Try
                ' The base answer is False. A derived block overrides this property to allow
                ' itself in the last position.
                Const cnAllowed = False

                AllowedAsLastBlock = cnAllowed
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overridable Property BlockReadOnly() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The getter only reads the field; nothing else in this class consults
                ' mbBlockReadOnly.
                BlockReadOnly = mbBlockReadOnly
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The setter stores the value without a filter or logging, so any exception here goes
            ' straight to the caller.
            mbBlockReadOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' The base version returns Nothing and leaves tSettings and bValidParams as the caller passed
    ''' them. The interface overload further down reaches this method and always passes Nothing for
    ''' oResult.
    ''' </summary>
    Public Overridable Function GetParametersOfRightClickedItem( _
    ByVal sUniqueId As String, _
    ByVal sName As String, _
    ByVal nPeriodicity As enuPeriodicity, _
    ByVal nCompression As Short, _
    ByVal oResults As CVotingResultBase, _
    ByVal oSignals As CVotingSignalsBase, _
    ByVal bSystem As Boolean, _
    ByRef tSettings As TypeAnalyzeSettings, _
    ByRef bValidParams As Boolean) As Single()
        Dim sNativeStack As String = String.Empty
        Try
            ' Returning Nothing means callers get no parameter array unless a derived block
            ' overrides this method.
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overridable Function UsesOptions() As Boolean Implements INSStrategyBlock.UsesOptions
        Dim sNativeStack As String = String.Empty
        Try
            ' The base block reports that it does not use options; derived blocks override this to
            ' change the answer.
            Const mcbUsesOptions = False

            UsesOptions = mcbUsesOptions
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overridable Function MechanicalExits() As Boolean Implements INSStrategyBlock.MechanicalExits
        Dim sNativeStack As String = String.Empty
        Try
            ' The base block reports True; a derived block overrides this to report otherwise.
            Const mcbMechExits = True

            MechanicalExits = mcbMechExits
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overridable Function NoOptimization() As Boolean Implements INSStrategyBlock.NoOptimization
        Dim sNativeStack As String = String.Empty
        Try
            ' The base block reports True, so a block that supports optimization must override
            ' this.
            Const mcbNoOptimization = True

            NoOptimization = mcbNoOptimization
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overridable Property UniqueID() As String Implements INSStrategyBlock.UniqueID
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Returns the ID as stored. The setter does no validation, so an empty, Nothing or
                ' duplicate ID is kept exactly as given.
                UniqueID = msUniqueID
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' No check for duplicates against other blocks happens here. The value is used as
            ' given by AddStrategyFinderParameters.
            msUniqueID = Value
        End Set
    End Property

    Public Overridable ReadOnly Property Trainable() As enuAITrain Implements INSStrategyBlock.Trainable
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' A base block reports enuAITrainNone; a block that supports training overrides
                ' this property.
                Trainable = enuAITrain.enuAITrainNone
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Dirty() As Boolean Implements INSStrategyBlock.Dirty
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Reads the flag that derived classes maintain. A new block reports True because
                ' mbDirty starts True.
                Dirty = mbDirty
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property SettingsDate() As Date Implements INSStrategyBlock.SettingsDate
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Returns whatever a derived class last assigned; with no assignment it is the
                ' Date default.
                SettingsDate = mdSettingsDate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Symbol() As String Implements INSStrategyBlock.Symbol
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The base block reports an empty symbol; derived blocks tied to a symbol override
                ' this.
                Const msNoSymbol = ""

                [Symbol] = msNoSymbol
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Timeframe() As Integer Implements INSStrategyBlock.Timeframe
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The base block reports zero; derived blocks override this to report their own
                ' timeframe.
                Const mnNoTimeframe = 0

                Timeframe = mnNoTimeframe
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property Setup() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The base block reports an empty setup string.
                Const msNoSetup = ""

                Setup = msNoSetup
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property ChartTemplate() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The base getter returns an empty constant and does not read msChartTemplate. A
                ' derived class that wants to expose the stored template must override this
                ' property.
                Const msNoTemplate = ""

                ChartTemplate = msNoTemplate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    'Properties and methods
    Public Overridable Property Checked() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Reads mbChecked only. BlockChecked is a separate flag with its own field.
                Checked = mbChecked
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The setter stores the value unguarded and does not touch mbBlockChecked or mbDirty.
            mbChecked = Value
        End Set
    End Property

    Public Overridable Property BlockChecked() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Independent of Checked: the two properties can hold different values at the same
                ' time.
                BlockChecked = mbBlockChecked
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The value is stored as given, with no logging and no effect on other state.
            mbBlockChecked = Value
        End Set
    End Property

    ''' <summary>
    ''' The base version does nothing, so oStopInfo and tSettings come back unchanged. The interface
    ''' route passes Nothing for oResult, so overrides must accept Nothing there.
    ''' </summary>
    Public Overridable Sub GetCurrentStops(ByVal sUniqueId As String, _
                                           ByVal oDP As CNSDPBase, _
                                           ByVal oSignals As CVotingSignalsBase, _
                                           ByVal oResult As CVotingResultBase, _
                                           ByRef tSettings As TypeAnalyzeSettings, _
                                           ByVal oStopInfo As CStopInfoBase)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The Try is empty, so the function name is never assigned. The base version therefore returns
    ''' False and leaves every ByRef output exactly as the caller passed it.
    ''' </summary>
    Public Overridable Function CurrentOrderDetails( _
                                                   ByVal oDP As CNSDPBase, _
                                                   ByVal oSignals As CVotingSignalsBase, _
                                                   ByVal nPeriodicity As enuPeriodicity, _
                                                   ByVal nCompression As Short, _
                                                   ByRef dSignalDate As Date, _
                                                   ByRef dEntryDate As Date, _
                                                   ByRef nAdvisor As Integer, _
                                                   ByRef sClosestStop As String, _
                                                   ByRef fClosestStopLevel As Single, _
                                                   ByRef sChartTemplate As String _
                                                ) As Boolean
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The base version does nothing for any symbol, country, exchange or type. Derived blocks that
    ''' keep per-symbol results override it.
    ''' </summary>
    Public Overridable Sub DeleteSymbolResults(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' No action in the base class; derived blocks decide what sProfilePath selects.
    ''' </summary>
    Public Overridable Sub DeleteResultsNotInFL(ByVal sProfilePath As String)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The base version ignores all four arguments. Overrides define how sKeepFilter and
    ''' bStaticList select which results stay.
    ''' </summary>
    Public Overridable Sub DeleteResultsByFilter(ByVal sProfilePath As String, ByVal sOmniDataDBPath As String, ByVal sKeepFilter As String, ByVal bStaticList As Boolean)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' No action in the base class; it pairs with AcquireResultsDatabase in derived blocks that
    ''' hold a results database.
    ''' </summary>
    Public Overridable Sub ReleaseResultsDatabase()
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The base version ignores sResultsDB. Derived blocks that open a results store override this
    ''' together with ReleaseResultsDatabase.
    ''' </summary>
    Public Overridable Sub AcquireResultsDatabase(ByVal sResultsDB As String)
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The base block keeps no cache, so this does nothing unless a derived block overrides it.
    ''' </summary>
    Public Overridable Sub ResetCache()
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the block's own ID into element 1 of the caller's array before forwarding, so each
    ''' registered parameter carries the ID of the block that owns it. Arrays are references, so the
    ''' caller's array keeps the new value. For example, {"A","","C"} with msUniqueID "B7" becomes
    ''' {"A","B7","C"}. An array with fewer than two elements raises IndexOutOfRangeException, which
    ''' is caught only if the filter accepts it.
    ''' </summary>
    Public Sub AddStrategyFinderParameters(ByVal asParam() As String, ByVal nType As enuFieldType, ByVal bDisplayValues As Boolean, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, ByVal fDisplayIncrement As Single)
        Dim sNativeStack As String = String.Empty
        Try
            ' With no callback stored, the call does nothing and asParam is left untouched,
            ' including element 1.
            If mdelAddParam Is Nothing Then Exit Sub
            asParam(1) = msUniqueID
            ' The other arguments are forwarded unchanged. fDisplayMax is passed in the position
            ' the delegate declares as fDisplayMay.
            mdelAddParam(asParam, nType, bDisplayValues, fDisplayMin, fDisplayMax, fDisplayIncrement)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    'Labels VotingSystemObject parameters
    Public MustOverride Sub GetParameterList(ByVal colList As SortedList)

    ''' <summary>
    ''' Counterpart of GetParameterList: a derived block reads its parameter values back from
    ''' colList.
    ''' </summary>
    Public MustOverride Sub SetParameters(ByVal colList As SortedList)

    ''' <summary>
    ''' asStrategy and asUniqueID are passed ByVal. An implementation can fill the elements of the
    ''' caller's arrays, but it cannot replace the arrays themselves.
    ''' </summary>
    Public MustOverride Sub SetBlocks(ByVal sBaseStrategy As String, _
    ByVal asBaseUniqueID() As String, _
    ByVal asStrategy() As String, _
    ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
    'SOLICITUD: FINDER MEJORAS AL MODELO DE DATOS (ID X ESTRATEGIA)
    'Graba la definición de funciones de la capa superior de los bloques en las librerias de estrategias
    'asBaseUniqueID = contiene los ids unicos de las funciones recibidas del parametro de la otra capa, son variables y hay que buscarlos en la libreria de estrategias
    'optional In Out asStrategy = contiene el id de las estrategias a grabar, este valor se devuelve lleno cuando se va a grabar la primera libreria de estrategias
    'optional In Out asUniqueID = contiene los ids unicos de los bloques utilizados en la capa superior, este valor se devuelve lleno cuando se va a grabar la libreria de estrategias de la capa mas baja
    'nIndex = indica si el segmento binario del array se manda ordenado 0 o no 1
    'tambien maneja todos los bloques en un solo acceso a datos para bajar el trafico de la conexión a la red

    Public MustOverride ReadOnly Property AcceptsMultipleConnections() As Boolean Implements INSStrategyBlock.AcceptsMultipleConnections

    ''' <summary>
    ''' Main analysis entry. The interface overload calls it with oResult set to Nothing and copies
    ''' the possibly replaced oVotedSignals back to the host. anScoreLong and anScoreShort are
    ''' ByRef, so an implementation may reallocate them.
    ''' </summary>
    Public MustOverride Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oVotedSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)

    ''' <summary>
    ''' Reached from the interface ClickTrack with oResult set to Nothing, so implementations must
    ''' accept a Nothing result.
    ''' </summary>
    Public MustOverride Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)

    ''' <summary>
    ''' Reached from the interface ClickVote with oResult set to Nothing. The other arguments arrive
    ''' converted from their interface types.
    ''' </summary>
    Public MustOverride Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

    Public MustOverride Sub DeleteSettings(ByVal sPath As String) Implements INSStrategyBlock.DeleteSettings

    Public MustOverride Function Description() As String Implements INSStrategyBlock.Description

    ''' <summary>
    ''' Implements the interface edit call. It receives only the block callback, while
    ''' EditSettingsEx also receives the parameter callback.
    ''' </summary>
    Public MustOverride Function EditSettings(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean Implements INSStrategyBlock.EditSettings

    ''' <summary>
    ''' Not part of INSStrategyBlock. It is the only declared member that receives a
    ''' DelegateAddStrategyFinderParameter, which a derived block can keep in mdelAddParam.
    ''' </summary>
    Public MustOverride Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean

    Public MustOverride ReadOnly Property HasFilters() As Boolean Implements INSStrategyBlock.HasFilters

    Public MustOverride ReadOnly Property HasTracks() As Boolean Implements INSStrategyBlock.HasTracks

    Public MustOverride ReadOnly Property HasVote() As Boolean Implements INSStrategyBlock.HasVote

    ''' <summary>
    ''' One of two LoadSettings overloads; both are mapped to INSStrategyBlock.LoadSettings.
    ''' </summary>
    Public MustOverride Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String) Implements INSStrategyBlock.LoadSettings

    ''' <summary>
    ''' This overload also receives an already open DAO database and OleDb connection. The
    ''' CLSCompliant(False) attribute exempts it from CLS compliance checks.
    ''' </summary>
    <CLSCompliant(False)> _
    Public MustOverride Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDbConnection) Implements INSStrategyBlock.LoadSettings

    Public MustOverride Function LongDescription() As String Implements INSStrategyBlock.LongDescription

    Public MustOverride Function Name() As String Implements INSStrategyBlock.Name

    Public MustOverride Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)

    ''' <summary>
    ''' Derived blocks implement saving here. bReSave is passed through from the interface
    ''' unchanged.
    ''' </summary>
    Public MustOverride Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean) Implements INSStrategyBlock.SaveSettings

    ''' <summary>
    ''' nNumPCs comes with ByRef periodicity and compression arrays. An implementation may replace
    ''' the arrays, and the host sees the new ones through INSStrategyBlock_SetTimeFrames.
    ''' </summary>
    Public MustOverride Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)

#Region " Interface Procedures "
    ''' <summary>
    ''' Explicit interface implementation that converts the host's interface-typed arguments to the
    ''' base classes derived blocks work with. CType on an object of a different class raises
    ''' InvalidCastException. The forwarding methods in this region have no Try, so such errors
    ''' reach the host.
    ''' </summary>
    Private Sub Analyze(ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByRef oVotedSignals As INSVotingSignals, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short) Implements INSStrategyBlock.Analyze
        ' Under Option Strict an interface-typed ByRef argument cannot be passed straight to a
        ' CVotingSignalsBase ByRef parameter, so it is converted into a local first.
        Dim oSignals As CVotingSignalsBase = CType(oVotedSignals, CVotingSignalsBase)

        ' oResult is passed as Nothing because the interface call carries no voting-result object.
        Analyze(CType(oDP, CNSDPBase), nPeriodicity, nCompression, lStartRec, lNumRec, bOptimize, tSettings, oSymbol, Nothing, oSignals, anScoreLong, anScoreShort)

        ' Copies back whatever object Analyze left in oSignals. A derived block that replaces the
        ' signals object therefore hands the new one to the host.
        oVotedSignals = oSignals
    End Sub

    Private Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType) Implements INSStrategyBlock.ClickTrack
        ' Converts oDP and oSignals, inserts Nothing for oResult, and passes tSettings by
        ' reference so changes made by the override return to the host.
        ClickTrack(nButton, nShift, sUniqueId, CType(oDP, CNSDPBase), Nothing, CType(oSignals, CVotingSignalsBase), nPeriodicity, nCompression, tSettings, sName, nType)
    End Sub

    Private Function GetParametersOfRightClickedItem(ByVal sUniqueId As String, ByVal sName As String, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bSystem As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByRef bValidParams As Boolean) As Single() Implements INSStrategyBlock.GetParametersOfRightClickedItem
        ' The interface signature has no oResult argument, so Nothing is inserted. tSettings and
        ' bValidParams stay ByRef through both layers.
        Return GetParametersOfRightClickedItem(sUniqueId, sName, nPeriodicity, nCompression, Nothing, CType(oSignals, CVotingSignalsBase), bSystem, tSettings, bValidParams)
    End Function

    Private Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyId As String, ByVal sBlockId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String) Implements INSStrategyBlock.ClickVote
        ' Forwards with Nothing in the oResult position; tSettings changes made by the override
        ' return to the host.
        ClickVote(nButton, nShift, sStrategyId, sBlockId, CType(oDP, CNSDPBase), Nothing, CType(oSignals, CVotingSignalsBase), tSettings, oSymbol, nPeriodicity, nCompression, lRec, sStrategyPath)
    End Sub

    Private Sub INSStrategyBlock_SetTimeFrames(ByVal nNumPCs As Short, ByRef anSAPeriodicity() As enuPeriodicity, ByRef anSACompression() As Short) Implements INSStrategyBlock.SetTimeFrames
        ' Passes the arrays ByRef through to the overridable SetTimeFrames, so replacements made
        ' there reach the caller.
        SetTimeFrames(nNumPCs, anSAPeriodicity, anSACompression)
    End Sub

    Private Sub Plot(ByVal sUniqueId As String, ByVal sName As String, ByVal oDP As INSDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oSignals As INSVotingSignals, ByVal oPlot As IOTSystemPlot, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings) Implements INSStrategyBlock.Plot
        ' Also converts the plot object to CSystemPlotExBase, so a host plot of another class
        ' makes the CType fail before the override runs.
        Plot(sUniqueId, sName, CType(oDP, CNSDPBase), nPeriodicity, nCompression, lStartRec, lNumRec, oSymbol, Nothing, CType(oSignals, CVotingSignalsBase), CType(oPlot, CSystemPlotExBase), oDisplaySettings, tSettings)
    End Sub

    Private Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As INSDP, ByVal oSignals As INSVotingSignals, ByRef tSettings As TypeAnalyzeSettings, ByVal oStopInfo As INSStopInfo) Implements INSStrategyBlock.GetCurrentStops
        ' Converts oStopInfo to CStopInfoBase and passes Nothing for oResult, matching the order
        ' of the overridable overload's parameters.
        GetCurrentStops(sUniqueId, CType(oDP, CNSDPBase), CType(oSignals, CVotingSignalsBase), Nothing, tSettings, CType(oStopInfo, CStopInfoBase))
    End Sub

    Private Function CurrentOrderDetails( _
                                           ByVal oDP As INSDP, _
                                           ByVal oSignals As INSVotingSignals, _
                                           ByVal nPeriodicity As enuPeriodicity, _
                                           ByVal nCompression As Short, _
                                           ByRef dSignalDate As Date, _
                                           ByRef dEntryDate As Date, _
                                           ByRef nAdvisor As Integer, _
                                           ByRef sClosestStop As String, _
                                           ByRef fClosestStopLevel As Single, _
                                           ByRef sChartTemplate As String _
                                        ) As Boolean Implements INSStrategyBlock.CurrentOrderDetails
        ' Forwards every ByRef output, so values written by an override reach the host. With the
        ' base version the result is False and the outputs are unchanged.
        Return CurrentOrderDetails(CType(oDP, CNSDPBase), _
                                   CType(oSignals, CVotingSignalsBase), _
                                   nPeriodicity, _
                                   nCompression, _
                                   dSignalDate, _
                                   dEntryDate, _
                                   nAdvisor, _
                                   sClosestStop, _
                                   fClosestStopLevel, _
                                   sChartTemplate)
    End Function

#End Region


#Region " IOTVBAScriptNotify Interface Implementation "

    ''' <summary>
    ''' Uses the derived block's Name function, so the notification name always matches the block's
    ''' Name.
    ''' </summary>
    Public Overridable ReadOnly Property VBAScriptNotifyName() As String Implements IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' An exception from a derived Name is handled by this getter's filter like any
                ' other exception raised in it.
                VBAScriptNotifyName = Name()
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Not overridable. The setter stores any integer without checks, and the getter returns zero
    ''' until then.
    ''' </summary>
    Public Property VBAScriptNotifyUniqueID() As Integer Implements IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Dim sNativeStack As String = String.Empty
            Try
                VBAScriptNotifyUniqueID = mnVBAScriptUniqueID
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnVBAScriptUniqueID = Value
        End Set
    End Property

    Public Overridable ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The base priority is enuMedium; a derived block overrides this to change it.
                VBAScriptNotifyPriority = enumNotifyPriority.enuMedium
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The base version ignores script deletions; a block that depends on scripts overrides this.
    ''' </summary>
    Public Overridable Sub VBAScriptDeleted(ByVal nType As OTVBASrv.enumVBAScriptType, ByVal sProgID As String) Implements IOTVBAScriptNotify.VBAScriptDeleted
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The arrays arrive ByRef, but the base version neither reads nor changes them.
    ''' </summary>
    Public Overridable Sub VBAScriptChanged(ByRef anType() As OTVBASrv.enumVBAScriptType, ByRef asProgID() As String) Implements IOTVBAScriptNotify.VBAScriptChanged
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' No action in the base class after a series of change notifications.
    ''' </summary>
    Public Overridable Sub VBAScriptChangedFinalCall() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The base version ignores nCompileType; overrides can react to the updated delegates.
    ''' </summary>
    Public Overridable Sub DelegatesUpdated(ByVal nCompileType As OTVBASrv.enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated
        Dim sNativeStack As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

#End Region

End Class
