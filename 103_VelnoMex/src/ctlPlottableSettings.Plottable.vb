Option Strict Off
Option Explicit On

Partial Public Class ctlPlottableSettings

    ''' <summary>The plottable shown; setting one shows its parameters and line styles for editing.</summary>
    Public Property Plottable() As CPlottableBase
        Get
            Return moPlottable
        End Get
        Set(ByVal oPlottable As CPlottableBase)
            If oPlottable Is Nothing Then Exit Property
            Initialize(oPlottable, True, False, True, Nothing)
        End Set
    End Property

    ''' <summary>True while the parameters shown are not valid for the plottable.</summary>
    Public ReadOnly Property HasErrors() As Boolean
        Get
            Dim sDescription As String = String.Empty
            If moPlottable Is Nothing Then Return False
            Return Not moPlottable.ValidParameters(sDescription)
        End Get
    End Property

    ''' <summary>Sets the shown plottable's parameters back to their defaults.</summary>
    Public Sub RestoreDefaultValues()
        RestoreDefaultValues(Nothing)
    End Sub

End Class
