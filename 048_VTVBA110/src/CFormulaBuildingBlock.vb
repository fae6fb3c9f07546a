' Holds one formula building block and renders the text inserted for it. The output uses either
' the long or short formula name, with or without a parameter list. GetBlockText chooses the
' output by category, a short-only flag and the stored member kind. It calls DefaultParams to join
' the data and default parameters.
Imports System.Text
Imports ZenveLor
Imports Editor.Enums

Public Class CFormulaBuildingBlock

    Friend Category As String
    Friend LongName As String
    Public ShortName As String
    Public LongFormula As String
    Public ShortFormula As String
    Friend enuExcludedUserTypes As UserType

    Private LongOrShort As Editor.CProperty.enuLongsShorts
    Private msDefaultParams As String
    Private msDataParams As String
    Private CodeBehind As String
    Private UseShortOnly As Boolean

    ''' <summary>
    ''' Sets the shape GetBlockText produces: methods always get parentheses, properties get them
    ''' only when parameters are requested and present, fields never get them.
    ''' </summary>
    Private enuMemberType As System.Reflection.MemberTypes

    Public Overridable Function GetBlockText(ByVal bUseLongName As Boolean, ByVal bAddDefaultParams As Boolean, ByVal bCodeOnly As Boolean, ByVal bAddDataParam As Boolean) As String
        Const sPROC As String = "GetBlockText"
        Dim sNativeError As String = String.Empty

        Try
            ' Case-sensitive compare; CodeBehind is returned only for code-only requests on
            ' Criteria Library blocks.
            If bCodeOnly AndAlso String.Compare(Category, "Criteria Library") = 0 Then
                Return CodeBehind
            End If

            ' Short-only blocks return ShortFormula unchanged, ignoring the name and parameter
            ' flags.
            If UseShortOnly Then Return ShortFormula

            Dim sParams As String
            sParams = DefaultParams(bAddDataParam)

            Select Case enuMemberType
                Case System.Reflection.MemberTypes.Method
                    GetBlockText = IIf(bUseLongName, LongFormula, ShortFormula)
                    ' Methods always get parentheses, even with no parameters: ShortFormula "Avg"
                    ' with empty params gives "Avg()".
                    GetBlockText = GetBlockText & IIf(bAddDefaultParams, "(" & sParams & ")", "()")
                Case System.Reflection.MemberTypes.Property
                    GetBlockText = IIf(bUseLongName, LongFormula, ShortFormula)
                    GetBlockText = GetBlockText & IIf(bAddDefaultParams And sParams.Length > 0, "(" & sParams & ")", "")
                Case System.Reflection.MemberTypes.Field
                    GetBlockText = IIf(bUseLongName, LongFormula, ShortFormula)
                Case Else
                    GetBlockText = ""
            End Select

        Catch ex As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError)
        End Try
    End Function

    Private Function DefaultParams(ByVal bAddDataParam As Boolean) As String
        Dim nBldr As New StringBuilder

        If bAddDataParam = True Then nBldr.Append(msDataParams)

        ' Example: data "Data" and default "14" give "Data,14". The comma is added only when both
        ' parts are present. msDefaultParams must be non-Nothing, since its Length is read.
        If msDefaultParams.Length > 0 Then
            If nBldr.Length > 0 Then nBldr.Append(",")
            nBldr.Append(msDefaultParams)
        End If

        DefaultParams = nBldr.ToString

    End Function


End Class
