Partial Public Class CFormulaBuildingBlock

    ''' <summary>
    ''' A block of sCategory, named sLongName / sShortName, which inserts sLongFormula or
    ''' sShortFormula with its default and data parameters (a method always with parentheses), only
    ''' its short formula when bUseShortnameOnly, or sCodeBehind (a criteria library formula's own
    ''' code) when only code is asked for.
    ''' </summary>
    Public Sub New(ByVal sCategory As String, ByVal sLongName As String, ByVal sShortName As String, ByVal sLongFormula As String, ByVal sShortFormula As String,
                   ByVal enuLongOrShort As Editor.CProperty.enuLongsShorts, ByVal sDefaultParams As String, ByVal sDataParams As String,
                   ByVal bUseShortnameOnly As Boolean, ByVal sCodeBehind As String, ByVal enuMemberType As System.Reflection.MemberTypes)
        Category = sCategory
        LongName = sLongName
        ShortName = sShortName
        LongFormula = sLongFormula
        ShortFormula = sShortFormula
        LongOrShort = enuLongOrShort
        msDefaultParams = sDefaultParams
        msDataParams = sDataParams
        UseShortOnly = bUseShortnameOnly
        CodeBehind = sCodeBehind
        Me.enuMemberType = enuMemberType
    End Sub

End Class
