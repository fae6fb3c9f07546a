' Wraps a writable performance counter and, optionally, a base counter with the same category and
' instance whose name is the counter's name plus " Base". Both constructors set RawValue to zero
' on creation. ResetCounter zeros the counters again along with InitialValue, and the private
' Terminate closes and disposes them. The counter type passed in is only stored for CounterType;
' the PerformanceCounter objects are created from category, name and instance alone.
Option Strict On
Option Explicit On 
Imports System.Diagnostics
''' <summary>
''' Perfomance counters for debugging
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CPerfCounter
    Private mlInit_Value As Long
    Private moCounter As PerformanceCounter
    Private moCounterBase As PerformanceCounter
    Private msBase As String = " Base"
    Private menuCounterType As PerformanceCounterType
    ''' <summary>
    ''' Only the second constructor sets this to True, and ResetCounter and Terminate touch the base
    ''' counter only when it is True. A base object assigned through CounterBaseObj on a
    ''' single-counter instance is therefore never reset or disposed here.
    ''' </summary>
    Private mbExistBase As Boolean

    Public Sub New(ByVal sCounter As String, ByVal sCategory As String, _
        ByVal sInstance As String, _
        ByVal enuCounterType As PerformanceCounterType)
        menuCounterType = enuCounterType
        ' The final False opens the counter writable, which the RawValue assignment that follows
        ' requires.
        moCounter = _
            New PerformanceCounter( _
                sCategory, _
                sCounter, _
                sInstance, _
                False)
        moCounter.RawValue = 0
        mbExistBase = False
    End Sub

    Public Sub New(ByVal sCounter As String, ByVal sCategory As String, _
        ByVal sInstance As String, _
        ByVal enuCounterType As PerformanceCounterType, _
        ByVal enuBaseType As PerformanceCounterType)
        menuCounterType = enuCounterType
        moCounter = _
            New PerformanceCounter( _
                sCategory, _
                sCounter, _
                sInstance, _
                False)
        moCounter.RawValue = 0

        ' For a counter named "Requests", the base counter opened is "Requests Base".
        moCounterBase = _
            New PerformanceCounter( _
                sCategory, _
                sCounter & msBase, _
                sInstance, _
                False)
        moCounterBase.RawValue = 0
        mbExistBase = True
    End Sub

    ''' <summary>
    ''' InitialValue is only stored here; within this class only ResetCounter changes it, setting it
    ''' back to 0.
    ''' </summary>
    Public Property InitialValue() As Long
        Get
            Return mlInit_Value
        End Get
        Set(ByVal Value As Long)
            mlInit_Value = Value
        End Set
    End Property

    Public ReadOnly Property CounterType() As PerformanceCounterType
        Get
            CounterType = menuCounterType
        End Get
    End Property
    Public Property CounterObj() As PerformanceCounter
        Get
            CounterObj = moCounter
        End Get
        Set(ByVal Value As PerformanceCounter)
            moCounter = Value
        End Set
    End Property

    Public Property CounterBaseObj() As PerformanceCounter
        Get
            CounterBaseObj = moCounterBase
        End Get
        Set(ByVal Value As PerformanceCounter)
            moCounterBase = Value
        End Set
    End Property

    'reset the performance counter
    Public Sub ResetCounter()
        If Not IsNothing(moCounter) Then
            moCounter.RawValue = 0
            mlInit_Value = 0
        End If
        If mbExistBase Then
            If Not IsNothing(moCounterBase) Then
                moCounterBase.RawValue = 0
                mlInit_Value = 0
            End If
        End If
    End Sub
    'close and dispose the performance counter
    Private Sub Terminate()
        ' Each counter is set to Nothing after disposal, so a repeated call skips it at the
        ' IsNothing check.
        If Not IsNothing(moCounter) Then
            moCounter.Close()
            moCounter.Dispose()
            moCounter = Nothing
        End If
        If mbExistBase Then
            If Not IsNothing(moCounterBase) Then
                moCounterBase.Close()
                moCounterBase.Dispose()
                moCounterBase = Nothing
            End If
        End If
    End Sub

End Class
