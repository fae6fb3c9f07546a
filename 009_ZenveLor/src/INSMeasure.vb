''' <summary>
''' Declares a named measure with indexed Single parameters and positive and negative thresholds.
''' Its Transform reads an INSDP and an INSIndicatorLib up to nEndRec and returns fValue and
''' fMaxValue ByRef.
''' </summary>
<System.Runtime.InteropServices.Guid("8857AA37-5B5D-4449-A00E-58BBEEF2E1BB")> _
Public Interface INSMeasure
    ReadOnly Property Name() As String
    ReadOnly Property DisplayName() As String
    Default Property Parameter(ByVal nParameter As Short) As Single
    ReadOnly Property PositiveThreshold() As Single
    ReadOnly Property NegativeThreshold() As Single
    Function Transform(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal nEndRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTradeDate As Date, ByRef fValue As Single, ByRef fMaxValue As Single) As Boolean
    Sub Dispose()
End Interface
