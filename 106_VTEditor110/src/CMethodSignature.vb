Namespace Global.Editor

    ''' <summary>
    ''' One signature of a script language function: its parameter types and what it returns (a
    ''' property or constant has no parameters and returns its own type).
    ''' </summary>
    Public Class CMethodSignature

        Public ReadOnly Name As String
        Public ReadOnly ParamTypes() As Type
        Public ReadOnly ReturnType As Type

        Public Sub New(ByVal sName As String, ByVal atParamTypes() As Type, ByVal tReturnType As Type)
            Name = sName
            ParamTypes = atParamTypes
            ReturnType = tReturnType
        End Sub

    End Class

End Namespace
