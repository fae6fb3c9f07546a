' Base for IOTSystem implementations. It keeps a system class and a list of measurement names,
' which derived classes set through InitializeSystem and InitializeSystemMeasurements, and it
' answers the interface's queries from that state. The IOTSystem plot, signal and measurement
' calls arrive at private explicit implementations. These skip reversed record ranges, call
' AdjustDP on the data provider and, only when it returns True, forward to the MustOverride or
' Overridable members with concrete-typed arguments. The property getters and GetMeasurementIndex
' run their work in a Try whose catch is guarded by FilterNativeException, so a filtered error is
' logged and the default value is returned instead of being thrown.
Imports System.Runtime.InteropServices

Public MustInherit Class CSystemBase
    Inherits CPlottableBase
    Implements IOTSystem
    ''' <summary>
    ''' Set only through InitializeSystem; until then Class reports the enum's zero value.
    ''' </summary>
    Private mnClass As enuSystemClass
    ''' <summary>
    ''' Count of valid names in masSystemMeasurements. GetMeasurementIndex scans exactly this many
    ''' entries, so a count larger than the array raises an index error during the scan.
    ''' </summary>
    Protected mnNumMeasurements As Integer
    ''' <summary>
    ''' Holds the array reference given to InitializeSystemMeasurements, indexed from 0; it is
    ''' Nothing until that call.
    ''' </summary>
    Protected masSystemMeasurements() As String
    ''' <summary>
    ''' Reached from IOTSystem.CreatePlot through IOTSystem_CreatePlot, and only when AdjustDP
    ''' returns True.
    ''' </summary>
    Public MustOverride Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    ''' <summary>
    ''' Reached from IOTSystem.CreateSignals only when lEndRec &gt;= lStartRec and AdjustDP returns
    ''' True.
    ''' </summary>
    Public MustOverride Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    ' Mandatory ctors
    Protected Sub New()
        MyBase.New
    End Sub
    ''' <summary>
    ''' Derived classes call this to set the value Class reports; a later call overwrites it.
    ''' </summary>
    Protected Sub InitializeSystem(ByVal nClass As enuSystemClass)
        mnClass = nClass
    End Sub
    ''' <summary>
    ''' Stores nNumber and the array exactly as given, with no check that they agree. For example,
    ''' nNumber 2 with {"Profit","Drawdown"} makes indexes 0 and 1 available.
    ''' </summary>
    Protected Sub InitializeSystemMeasurements(ByVal nNumber As Integer, ByVal asMeasurementNames() As String)
        mnNumMeasurements = nNumber
        masSystemMeasurements = asMeasurementNames
    End Sub

    ' Overridable interface
    Public Overridable ReadOnly Property AdvisorText() As String Implements IOTSystem.AdvisorText
        Get
            ' Catch any errors here to prevent killing the UI
            Dim sRet As String = String.Empty
            ' Stays Nothing if the catch runs, so a failure returns Nothing rather than text.
            Dim ret As String
            Try
                ' An empty Name makes Chars(0) throw, which goes to the filtered catch. Only
                ' uppercase vowels select "an": "Oscillator" gives "an Oscillator", but
                ' "oscillator" gives "a oscillator".
                Select Case Me.Name.Chars(0)
                    Case "A"c, "E"c, "I"c, "O"c, "U"c
                        ret = "an " + Me.Name
                    Case Else
                        ret = "a " + Me.Name
                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
                ' The When clause is evaluated before the stack unwinds, so
                ' Marshal.GetExceptionPointers still refers to this exception. Only when
                ' FilterNativeException returns True is it caught, and sRet is appended after the
                ' managed stack trace under the native-info heading.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
            End Try
            Return ret
        End Get
    End Property

    ' Interface properties/methods
    Public ReadOnly Property [Class]() As enuSystemClass Implements IOTSystem.Class
        Get
            ' Catch any errors here to prevent killing the UI
            Dim sRet As String = String.Empty
            Dim ret As enuSystemClass
            Try
                ret = mnClass
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
            End Try
            Return ret
        End Get
    End Property
    Public ReadOnly Property NumMeasurements() As Integer Implements IOTSystem.NumMeasurements
        Get
            ' Catch any errors here to prevent killing the UI
            Dim sRet As String = String.Empty
            Dim ret As Integer
            Try
                ret = mnNumMeasurements
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
            End Try
            Return ret
        End Get
    End Property
    Public ReadOnly Property MeasurementName(ByVal nIndex As Integer) As String Implements IOTSystem.MeasurementName
        Get
            ' Catch any errors here to prevent killing the UI
            Dim sRet As String = String.Empty
            Dim ret As String
            Try
                ' An index outside the array, or an array never set, throws here; if caught,
                ' Nothing is returned.
                ret = masSystemMeasurements(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
            End Try
            Return ret
        End Get
    End Property
    Public Function GetMeasurementIndex(ByVal sMeasurementName As String) As Integer Implements IOTSystem.GetMeasurementIndex
        ' Catch any errors here to prevent killing the UI
        Dim sRet As String = String.Empty
        Dim ret As Integer
        Try
            Dim lInd As Integer
            ' Linear scan of the first mnNumMeasurements names that returns the first match. With
            ' {"Profit","Drawdown"}, looking up "Drawdown" misses at 0 and matches at 1, giving 1.
            ' A count of 0 skips the body entirely and yields -1.
            For lInd = 0 To mnNumMeasurements - 1 Step 1
                If masSystemMeasurements(lInd) = sMeasurementName Then
                    ret = lInd
                    ' Jumps over the -1 assignment while staying inside the Try, so the found
                    ' index is kept.
                    GoTo EndFunction
                End If
            Next lInd
            ' Reached only when no name in the scanned range matched.
            ret = -1
EndFunction:
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
        End Try
        Return ret
    End Function
    Public Overridable Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        ' Catch any errors here to prevent killing the UI
        Dim sRet As String = String.Empty
        ' Empty by default, so a system that does not override this leaves afMeasurement exactly
        ' as the caller passed it.
        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
        End Try
    End Sub
    Private Sub IOTSystem_CreatePlot(ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot) Implements IOTSystem.CreatePlot
        ' The interface-typed arguments are converted implicitly to the concrete base types that
        ' the MustOverride CreatePlot expects.
        If AdjustDP(oDP) Then Me.CreatePlot(oDP, oSignals, oIndicators, oPlot)
    End Sub
    Private Sub IOTSystem_CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib) Implements IOTSystem.CreateSignals
        ' A reversed range (end before start) skips the call, so CreateSignals overrides always
        ' see lStartRec <= lEndRec.
        If lEndRec >= lStartRec Then
            If AdjustDP(oDP) Then CreateSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators)
        End If
    End Sub
    Private Sub IOTSystem_CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal nIndex As Integer, ByRef afMeasurement() As Single) Implements IOTSystem.CalculateSystemMeasurements
        ' Same guards as CreateSignals: for a reversed range or a False from AdjustDP nothing is
        ' calculated, and afMeasurement is left untouched.
        If lEndRec >= lStartRec Then
            If AdjustDP(oDP) Then CalculateSystemMeasurements(lStartRec, lEndRec, oDP, oSignals, oIndicators, nIndex, afMeasurement)
        End If
    End Sub


    ''' <summary>
    ''' NotOverridable fixes the plot type at enuPlotTypeSystem for every derived system.
    ''' </summary>
    Public NotOverridable Overrides ReadOnly Property PlotType() As enuPlotType
        Get
            ' Catch any errors here to prevent killing the UI
            Dim sRet As String = String.Empty
            Dim ret As enuPlotType
            Try
                ret = enuPlotType.enuPlotTypeSystem
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sRet)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sRet, False)
            End Try
            Return ret
        End Get
    End Property
End Class
