''' <summary>
''' Read-only snapshot of a plot's parameter values, value strings and types, and of its line
''' colours, styles and widths. Each group is offered both as a whole array and as a per-index
''' property.
''' </summary>
<System.Runtime.InteropServices.Guid("5E5D55A7-5D64-436E-BC80-9BB24557850A")> _
Public Interface IZalviRoSettings
    ''' <summary>
    ''' Returns the whole parameter value array; ParameterValueString and ParameterType below give
    ''' single entries by nIndex instead.
    ''' </summary>
    ReadOnly Property ArrParameterValue() As Single()
    ReadOnly Property ArrParameterValueString() As String()
    ReadOnly Property ParameterValueString(ByVal nIndex As Integer) As String
    ReadOnly Property ArrParameterType() As enuParamType()
    ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType
    ReadOnly Property ArrLineColor() As Integer()
    ReadOnly Property LineColor(ByVal nIndex As Integer) As Integer
    ReadOnly Property ArrLineStyle() As enuLineStyle()
    ReadOnly Property LineStyle(ByVal nIndex As Integer) As enuLineStyle
    ReadOnly Property ArrLineWidth() As Short()
    ReadOnly Property LineWidth(ByVal nIndex As Integer) As Short
End Interface
