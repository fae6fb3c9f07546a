' Abstract base for stop rules that plug into the plotting hierarchy and the INSStops contract. It
' stores the stop's configuration flags, which one of the three InitializeStop overloads sets, and
' exposes them through properties. Its calculation and plotting methods do nothing or only
' forward, so subclasses supply the real behaviour. The overloads that take a position array drop
' it and call the shorter overload through virtual dispatch, so a subclass that overrides only the
' short form still serves both. The explicit INSStops members pass interface-typed arguments to
' the class-typed overridables, which relies on Option Strict Off allowing implicit narrowing
' casts. Every guarded body uses the same filtered catch that logs native stack text and swallows
' the exception.
Option Strict Off
Option Explicit On

''' <summary>
''' MustInherit, so only subclasses are created. Fields are Protected so subclasses can read the
''' configuration directly instead of going through the logging property getters.
''' </summary>
Public MustInherit Class CStopBase
    Inherits CPlottableBase
    Implements INSStops
    'Data
    Protected mnUnit As enuPriceUnit
    Protected mnEntryCalcOption As INSStops.enuEntryCalcOptions
    Protected mbStopLossType As Boolean
    Protected mbPriceBased As Boolean
    Protected mbUseClosePrice As Boolean
    Protected mbUseEntryPrice As Boolean
    ''' <summary>
    ''' Meaningful only when mbTermUsed is True. The overloads without a term still store
    ''' enuTermMedium here, so Term never returns a value left over from a previous setup.
    ''' </summary>
    Protected mnTerm As enuTerm
    Protected mbTermUsed As Boolean
    Protected mbUseCalcOption As Boolean
    Protected mbUseActiveOption As Boolean
    ''' <summary>
    ''' No InitializeStop overload touches this flag. It changes only through the Active property,
    ''' so reinitializing a stop keeps its active state.
    ''' </summary>
    Protected mbActive As Boolean
    Protected mbHasThreshold As Boolean
    ''' <summary>
    ''' Only the ten-argument InitializeStop writes this field and mbAlwaysAbove. The other
    ''' overloads leave whatever they held before, which is False on a fresh instance.
    ''' </summary>
    Protected mbAlwaysBelow As Boolean
    Protected mbAlwaysAbove As Boolean

    ''' <summary>
    ''' The only overload that takes a term. It marks the term as used, so TermUsed reports True
    ''' afterwards.
    ''' </summary>
    Public Overloads Sub InitializeStop(ByVal bUseClosePrice As Boolean, ByVal bStopLossType As Boolean, ByVal nUnit As enuPriceUnit, ByVal nTerm As enuTerm, ByVal bUseCalcOption As Boolean, ByVal bPriceBased As Boolean, ByVal bUseActiveOption As Boolean, ByVal nEntryCalcOption As INSStops.enuEntryCalcOptions, ByVal bHasThreshold As Boolean)
        ' Handed to FilterNativeException and then appended to the log text, so the log carries
        ' whatever native stack text the filter placed in it.
        Dim sNativeStack As String = String.Empty
        Try
            mbUseClosePrice = bUseClosePrice
            mbStopLossType = bStopLossType
            mbPriceBased = bPriceBased
            mnUnit = nUnit
            ' Consumers read this through TermUsed to learn whether mnTerm was chosen by the
            ' caller or is only the default.
            mbTermUsed = True
            mnTerm = nTerm
            mbUseCalcOption = bUseCalcOption
            mbUseActiveOption = bUseActiveOption
            mnEntryCalcOption = nEntryCalcOption
            mbHasThreshold = bHasThreshold
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' The handler logs and does not rethrow, so the call returns normally. Any fields
            ' after the failing assignment keep their earlier values.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the term overload, except it marks the term as unused. It leaves mbAlwaysBelow and
    ''' mbAlwaysAbove as they were.
    ''' </summary>
    Public Overloads Sub InitializeStop(ByVal bUseClosePrice As Boolean, ByVal bStopLossType As Boolean, ByVal nUnit As enuPriceUnit, ByVal bUseCalcOption As Boolean, ByVal bPriceBased As Boolean, ByVal bUseActiveOption As Boolean, ByVal nEntryCalcOption As INSStops.enuEntryCalcOptions, ByVal bHasThreshold As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
            mbUseClosePrice = bUseClosePrice
            mbStopLossType = bStopLossType
            mbPriceBased = bPriceBased
            mnUnit = nUnit
            mbTermUsed = False
            ' Default term stored while TermUsed is False. For example, a caller that later sets
            ' Term directly changes mnTerm, but TermUsed still reports False.
            mnTerm = enuTerm.enuTermMedium
            mbUseCalcOption = bUseCalcOption
            mbUseActiveOption = bUseActiveOption
            mnEntryCalcOption = nEntryCalcOption
            mbHasThreshold = bHasThreshold
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The only setup that writes mbAlwaysBelow and mbAlwaysAbove. Nothing here stops both from
    ''' being True together, so any meaning that combination has is left to subclasses and callers.
    ''' </summary>
    Public Overloads Sub InitializeStop(ByVal bUseClosePrice As Boolean, ByVal bStopLossType As Boolean, ByVal nUnit As enuPriceUnit, ByVal bUseCalcOption As Boolean, ByVal bPriceBased As Boolean, ByVal bUseActiveOption As Boolean, ByVal nEntryCalcOption As INSStops.enuEntryCalcOptions, ByVal bHasThreshold As Boolean, ByVal bAlwaysBelow As Boolean, ByVal bAlwaysAbove As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
            mbUseClosePrice = bUseClosePrice
            mbStopLossType = bStopLossType
            mbPriceBased = bPriceBased
            mnUnit = nUnit
            mbTermUsed = False
            mnTerm = enuTerm.enuTermMedium
            mbUseCalcOption = bUseCalcOption
            mbUseActiveOption = bUseActiveOption
            mnEntryCalcOption = nEntryCalcOption
            mbHasThreshold = bHasThreshold
            mbAlwaysBelow = bAlwaysBelow
            mbAlwaysAbove = bAlwaysAbove
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Base version does nothing, so tExitInfo comes back exactly as the caller passed it.
    ''' Subclasses override this nine-argument form to compute an exit from the entry record and
    ''' value.
    ''' </summary>
    Public Overridable Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The position-aware entry point. The base ignores aoPositions and dispatches to the
    ''' nine-argument overload, so a subclass must override this form itself if it needs the
    ''' positions.
    ''' </summary>
    Public Overridable Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeStack As String = String.Empty
        Try
            ' Virtual call, so it runs the most-derived nine-argument override, and that result
            ' flows back through the ByRef tExitInfo.
            CalculateExit(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, tExitInfo)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Base plotting does nothing. The INSStops Plot member reaches this through Plot1, so an
    ''' override here is what the interface caller actually runs.
    ''' </summary>
    Public Overridable Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Base version leaves fStopLevel unchanged. Overrides are expected to write the computed level
    ''' into the ByRef fStopLevel for the records from lEntryRec to lEndRec.
    ''' </summary>
    Public Overridable Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops aoPositions and forwards, so fStopLevel ends up with whatever the seven-argument
    ''' override writes.
    ''' </summary>
    Public Overridable Sub CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean, ByVal aoPositions() As CPositionInfo)
        Dim sNativeStack As String = String.Empty
        Try
            CalculateParam(fEntryValue, fStopLevel, oDP, oIndicators, lEntryRec, lEndRec, bLong)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Base version does nothing to fStopLevel. Callers can use HasThreshold to tell whether a
    ''' subclass gives this a meaning.
    ''' </summary>
    Public Overridable Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same forwarding pattern as the other position overloads: the array is ignored and virtual
    ''' dispatch picks the subclass's seven-argument form.
    ''' </summary>
    Public Overridable Sub CalculateThreshold(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean, ByVal aoPositions() As CPositionInfo)
        Dim sNativeStack As String = String.Empty
        Try
            CalculateThreshold(fEntryValue, fStopLevel, oDP, oIndicators, lEntryRec, lEndRec, bLong)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    'INSStop interface
    Public ReadOnly Property StopLossType() As Boolean Implements INSStops.StopLossType
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' If the filter catches an exception here, the getter returns the Boolean default
                ' False rather than the stored flag. The same holds for every guarded Boolean
                ' getter below.
                StopLossType = mbStopLossType
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property PriceBased() As Boolean Implements INSStops.PriceBased
        Get
            Dim sNativeStack As String = String.Empty
            Try
                PriceBased = mbPriceBased
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Read-only from outside. It is set only by the ten-argument InitializeStop.
    ''' </summary>
    Public ReadOnly Property AlwaysBelow() As Boolean Implements INSStops.AlwaysBelow
        Get
            Dim sNativeStack As String = String.Empty
            Try
                AlwaysBelow = mbAlwaysBelow
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property AlwaysAbove() As Boolean Implements INSStops.AlwaysAbove
        Get
            Dim sNativeStack As String = String.Empty
            Try
                AlwaysAbove = mbAlwaysAbove
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike most of this configuration, this flag can be changed after InitializeStop through the
    ''' setter.
    ''' </summary>
    Public Property UseClosePrice() As Boolean Implements INSStops.UseClosePrice
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UseClosePrice = mbUseClosePrice
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Setters are not wrapped in the filtered catch, so a failure here reaches the caller
            ' directly.
            mbUseClosePrice = Value
        End Set
    End Property

    ''' <summary>
    ''' Not part of INSStops and never set by InitializeStop. It stores the value even when
    ''' UseEntryPriceEnabled is False, so consumers must check that property themselves.
    ''' </summary>
    Public Property UseEntryPrice() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UseEntryPrice = mbUseEntryPrice
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbUseEntryPrice = Value
        End Set
    End Property

    ''' <summary>
    ''' Base returns False. A subclass overrides this to advertise that UseEntryPrice has an effect
    ''' for it.
    ''' </summary>
    Public Overridable ReadOnly Property UseEntryPriceEnabled() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UseEntryPriceEnabled = False
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Base returns False. Subclasses that make use of the aoPositions overloads can override this
    ''' to report it.
    ''' </summary>
    Public Overridable ReadOnly Property PositionBased() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                PositionBased = False
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writable after initialization. A caught exception in the getter returns the enum's zero
    ''' value instead of mnUnit.
    ''' </summary>
    Public Property Unit() As enuPriceUnit Implements INSStops.Unit
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Unit = mnUnit
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As enuPriceUnit)
            mnUnit = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed and stored even when CalcOptionUsed is False, so readers should consult that flag
    ''' before acting on it.
    ''' </summary>
    Public Property EntryCalcOption() As INSStops.enuEntryCalcOptions Implements INSStops.EntryCalcOption
        Get
            Dim sNativeStack As String = String.Empty
            Try
                EntryCalcOption = mnEntryCalcOption
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As INSStops.enuEntryCalcOptions)
            mnEntryCalcOption = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter changes mnTerm but not mbTermUsed, so assigning a term after a termless
    ''' InitializeStop still leaves TermUsed reporting False.
    ''' </summary>
    Public Property Term() As enuTerm Implements INSStops.Term
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Term = mnTerm
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As enuTerm)
            mnTerm = Value
        End Set
    End Property

    ''' <summary>
    ''' True only after the overload that takes nTerm. The other two overloads reset it to False.
    ''' </summary>
    Public ReadOnly Property TermUsed() As Boolean Implements INSStops.TermUsed
        Get
            Dim sNativeStack As String = String.Empty
            Try
                TermUsed = mbTermUsed
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports the bUseCalcOption argument from the last InitializeStop call.
    ''' </summary>
    Public ReadOnly Property CalcOptionUsed() As Boolean Implements INSStops.CalcOptionUsed
        Get
            Dim sNativeStack As String = String.Empty
            Try
                CalcOptionUsed = mbUseCalcOption
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reports whether the Active flag has meaning for this stop. It is independent of the Active
    ''' value itself.
    ''' </summary>
    Public ReadOnly Property ActiveOptionUsed() As Boolean Implements INSStops.ActiveOptionUsed
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ActiveOptionUsed = mbUseActiveOption
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The only path that changes mbActive. It starts False on a new instance, and no
    ''' InitializeStop call resets it.
    ''' </summary>
    Public Property Active() As Boolean Implements INSStops.Active
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Active = mbActive
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbActive = Value
        End Set
    End Property

    ''' <summary>
    ''' Overridable, so a subclass may report a threshold regardless of the bHasThreshold value it
    ''' passed at setup.
    ''' </summary>
    Public Overridable ReadOnly Property HasThreshold() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                HasThreshold = mbHasThreshold
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property, so instance(n) reads it. The base answers False for every index,
    ''' including negative or out-of-range ones.
    ''' </summary>
    Default Public Overridable ReadOnly Property ParamAdjustable(ByVal nParamIndex As Integer) As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ParamAdjustable = False
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Explicit interface adapter. The INSDP and INSIndicatorLib arguments narrow implicitly to the
    ''' class types, so the objects passed must be CNSDPBase and CIndicatorLibBase instances or the
    ''' call fails before reaching the guarded overload.
    ''' </summary>
    Private Sub INSStops_CalculateExit(ByVal bLong As Boolean, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo) Implements INSStops.CalculateExit
        CalculateExit(bLong, oDP, oIndicators, lEntryRec, fEntryValue, bCloseThruStop, anLongAdvisor, anShortAdvisor, tExitInfo)
    End Sub

    ''' <summary>
    ''' Public bridge between the interface's argument types and the class-typed Plot. Its own catch
    ''' also logs a cast failure raised while converting arguments.
    ''' </summary>
    Public Sub Plot1(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short)
        Dim sNativeStack As String = String.Empty
        Try
            Plot(oDP, oSignals, oIndicators, oPlot, anLongAdvisor, anShortAdvisor)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The interface Plot goes through Plot1 rather than straight to Plot, so cast errors get
    ''' logged there.
    ''' </summary>
    Private Sub INSStops_Plot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot, ByRef anLongAdvisor() As Short, ByRef anShortAdvisor() As Short) Implements INSStops.Plot
        Plot1(oDP, oSignals, oIndicators, oPlot, anLongAdvisor, anShortAdvisor)
    End Sub

    ''' <summary>
    ''' Maps the interface CalculateParam onto the seven-argument overridable, with the same
    ''' implicit narrowing of oDP and oIndicators as CalculateExit.
    ''' </summary>
    Private Sub INSStops_CalculateParam(ByVal fEntryValue As Single, ByRef fStopLevel As Single, ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal lEntryRec As Integer, ByVal lEndRec As Integer, ByVal bLong As Boolean) Implements INSStops.CalculateParam
        CalculateParam(fEntryValue, fStopLevel, oDP, oIndicators, lEntryRec, lEndRec, bLong)
    End Sub

    ''' <summary>
    ''' Sealed with NotOverridable, so every stop reports the stops plot type and subclasses cannot
    ''' change how the plotting layer classifies them.
    ''' </summary>
    Public NotOverridable Overrides ReadOnly Property PlotType() As enuPlotType
        Get
            Dim sNativeStack As String = String.Empty
            Try
                PlotType = enuPlotType.enuPlotTypeStops
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shared, so it can be used without a stop instance. Returns fLevel snapped to the nearest
    ''' multiple of dTickSize, and returns it unchanged when rounding is impossible.
    ''' </summary>
    Public Shared Function RoundLevel(ByVal fLevel As Single, ByVal dTickSize As Double) As Single
        'perform some rounding of the level - there appear to be some round-off with floating point numbers.  Also strips off
        'excess ticks for brokers/live trading etc.

        Dim sNativeStack As String = String.Empty
        Try
            ' A zero or negative tick size has no grid to snap to, and zero would also divide by
            ' zero below.
            If dTickSize <= 0 Then
                RoundLevel = fLevel
                Exit Function
            End If
            ' CInt would overflow outside the Integer range. A level that is huge relative to the
            ' tick, for example a ratio of 3e9, is returned unrounded. The check uses >=, so a
            ' ratio exactly at Integer.MaxValue is also left unrounded.
            If (fLevel / dTickSize >= Integer.MaxValue) Or (fLevel / dTickSize <= Integer.MinValue) Then
                RoundLevel = fLevel
                Exit Function
            End If
            ' The division runs in Double. CInt rounds half to even, so 1.2345 with tick 0.01
            ' gives 123.45, then 123, then 1.23, while 0.375 with tick 0.25 gives 1.5, then 2,
            ' then 0.5. The Double result narrows implicitly back to Single.
            RoundLevel = CInt(fLevel / dTickSize) * dTickSize
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' If an exception is caught here, the function returns 0 rather than the original
            ' level, because RoundLevel was not yet assigned.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
End Class
