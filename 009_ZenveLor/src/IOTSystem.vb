' Declares the COM contract for a system that reports its class, advisor text and named
' measurements. It creates signals into an IOTSignals over a record range, draws through an
' IOTSystemPlot, and computes the measurement chosen by nIndex into a ByRef Single array.
' GetMeasurementIndex and MeasurementName convert between names and the indexes that
' CalculateSystemMeasurements takes.
Option Strict Off
Option Explicit On

<System.Runtime.InteropServices.Guid("98C3EFF6-A6BE-4BD5-9D67-8A3FDCBA808C")> _
Public Interface IOTSystem
    ''' <summary>
    ''' Class is a reserved word in Visual Basic, so the property name has to stay bracketed.
    ''' </summary>
    ReadOnly Property [Class]() As ZenveLor.enuSystemClass
    ReadOnly Property AdvisorText() As String
    ReadOnly Property NumMeasurements() As Integer
    ReadOnly Property MeasurementName(ByVal nIndex As Integer) As String
    Function GetMeasurementIndex(ByVal sMeasurementName As String) As Integer
    Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As ZenveLor.IOTSignals, ByVal oIndicators As INSIndicatorLib)
    Sub CreatePlot(ByVal oDP As INSDP, ByVal osignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal oPlot As IOTSystemPlot)
    Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As INSDP, ByVal oSignals As IOTSignals, ByVal oIndicators As INSIndicatorLib, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
End Interface
