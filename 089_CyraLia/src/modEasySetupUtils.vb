' Writes a newline plus three spaces per indent level to an XmlTextWriter; nIndent 0 or less
' writes only the newline.
Imports System.Xml
Module modEasySetupUtils


    Public Sub XMLNewLine(ByVal xmlFile As XmlTextWriter, ByVal nIndent As Integer)

        If nIndent > 0 Then
            Call xmlFile.WriteWhitespace(vbNewLine & New String(CChar(" "), 3 * nIndent))
        Else
            Call xmlFile.WriteWhitespace(vbNewLine)
        End If

    End Sub

End Module
