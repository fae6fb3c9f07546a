Option Strict Off
Option Explicit On

Imports System.Xml

Partial Module modXmlUtils

    ''' <summary>The value of the first node the XPath selects under the node, or sDefault if none (098's StrategyInfo and UploadStrategy read their XML so).</summary>
    Public Function GetXMLValue(ByVal nodXmlNode As XmlNode, ByVal sXPath As String, ByVal sDefault As String) As String
        For Each oNode As XmlNode In nodXmlNode.SelectNodes(sXPath)
            Return oNode.Value
        Next
        Return sDefault
    End Function
End Module
