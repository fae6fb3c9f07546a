Option Strict Off
Option Explicit On

Imports System.Xml

''' <summary>A node of a directory tree: its parent, its path, its name, and whether it is a folder.</summary>
Partial Public Class CDirectoryTree
    Public Sub New(ByVal oParent As CDirectoryTree, ByVal sFullPath As String, ByVal sName As String, ByVal bDirectory As Boolean)
        moParent = oParent
        msFullPath = sFullPath
        msName = sName
        mbIsDirectory = bDirectory
        ReDim maoItems(-1)
    End Sub
End Class

''' <summary>A column of a setup: made empty with its ordinal, or read from the setup's XML.</summary>
Partial Public Class CEasySetupColumn
    Public Sub New(ByVal sSetup As String, ByVal nOrdinal As Integer)
        msSetup = sSetup
        mnOrdinal = nOrdinal
        mcolRules = New SortedList(Of Integer, CEasySetupColorRule)
    End Sub

    Public Sub New(ByVal sSetup As String, ByVal xmlNode As XmlNode)
        Me.New(sSetup, 0)
        Load(xmlNode)
    End Sub
End Class

''' <summary>A colour rule of a setup column: read from the XML, or given its function, formula, symbol and colour.</summary>
Partial Public Class CEasySetupColorRule
    Public Sub New(ByVal xmlNode As XmlNode)
        Load(xmlNode)
    End Sub

    Public Sub New(ByVal sFunctionName As String, ByVal sFormula As String, ByVal sSymbol As String, ByVal nColorIndex As Integer)
        msFunctionName = sFunctionName
        msFormula = sFormula
        msSymbol = sSymbol
        mnColorIndex = nColorIndex
    End Sub
End Class

''' <summary>The commodity editor works on the exchanges database its caller has opened.</summary>
Partial Public Class frmCommodity
    Public Sub New(ByVal oConnExchange As VelnoMex.CADOConnection)
        MyBase.New()
        InitializeComponent()
        mConnExchange = oConnExchange
    End Sub
End Class
