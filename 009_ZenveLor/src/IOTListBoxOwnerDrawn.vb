' Declares an owner-drawn list that is filled through Add overloads. An overload takes one of four
' enuOwnerDrawn entry kinds, one or two text columns, or two columns with font style, font size, a
' font object and a color. BeginUpdate and EndUpdate bracket batches of Add calls, and Clear
' empties the list.
Imports System.Runtime.InteropServices

<Guid("FCADE337-8BA8-448B-AC30-86D6C192F4C1")> _
Public Interface IOTListBoxOwnerDrawn

    <Guid("EC7752CE-DA46-400E-99E7-D79124E95200")> _
    Enum enuOwnerDrawn
        enuText
        enuLine
        enuEmpty
        enuEmptyHalf
    End Enum

    Sub Clear()
    Sub BeginUpdate()
    Sub EndUpdate()
    Sub Add(ByVal nType As enuOwnerDrawn)
    Sub Add(ByVal sText As String)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal nFontStyle As System.Drawing.FontStyle, ByVal oColor As System.Drawing.Color)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal nFontStyle As System.Drawing.FontStyle, ByVal fFontSize As Single, ByVal oColor As System.Drawing.Color)
    Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal oFont As System.Drawing.Font, ByVal oColor As System.Drawing.Color)

End Interface
