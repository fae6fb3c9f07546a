' Sets the quote string in a private constructor and copies the indicator's parameter names and
' types into an array, in parameter order.
Imports ZenveLor
Imports VTLanguage110

Partial Public Class CCreateWrapper

    Private Sub New()
        msQuote = """"
    End Sub

    ''' <summary>The indicator's parameters, by name and type, in their order.</summary>
    Private Function CollectParamInfo() As _modIndicators.ParameterInfo()
        ' With zero parameters the upper bound is -1, which gives an empty array.
        Dim auInfo(moIndicator.NumParameters - 1) As _modIndicators.ParameterInfo
        For nCount As Integer = 0 To moIndicator.NumParameters - 1
            auInfo(nCount) = New _modIndicators.ParameterInfo(moIndicator.ParameterName(nCount), moIndicator.ParameterType(nCount))
        Next
        Return auInfo
    End Function

End Class
