Option Strict Off
Option Explicit On

Imports System.Xml

''' <summary>
''' Helpers for the program's XML settings.
''' </summary>
Public Module modXmlUtils

    ''' <summary>The value of the first node the XPath selects under the node, or "" if none.</summary>
    Public Function GetXMLValue(ByVal nodXmlNode As XmlNode, ByVal sXPath As String) As String
        For Each oNode As XmlNode In nodXmlNode.SelectNodes(sXPath)
            Return oNode.Value
        Next
        Return ""
    End Function
End Module
