Imports System.Runtime.InteropServices

''' <summary>
''' nNumValues is stored beside afValues, not derived from the array length.
''' </summary>
<Guid("9D63C3D4-DBB1-4A70-B955-1DF86A0F65C8")> _
Public Structure TypeResult
    Dim sItem As String     ' name of the performance statistic
    Dim nNumValues As Integer   ' number of values that this item returns
    Dim afValues() As Single    ' values returned by this item
End Structure
