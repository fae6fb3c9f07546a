#Region " Imports "

Imports System.Data.SqlClient
Imports VT_DataStoreAPI110.VT.DataStore
Imports VT_Patterns110.VT.Patterns
Imports VT_PatternsThree110.VT.Patterns.Three
Imports VT_PatternsFour110.VT.Patterns.Four
Imports VT_Utility110.VT.Utilities
Imports C1.Win.C1TrueDBGrid
Imports System.ComponentModel
Imports System.Math
Imports VT_ReportingEngine110.VT.Reporting
Imports VT_Stops110.VT.Stops

#End Region  'Imports

Partial Friend Class frmPatternsCPRM3
    Inherits ZenveLor.frmBase

#Region " Windows Form Designer generated code "
#End Region

End Class
