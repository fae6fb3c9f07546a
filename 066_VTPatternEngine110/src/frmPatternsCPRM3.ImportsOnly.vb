#Region " Imports "

Imports System.Data.SqlClient
Imports VTDataStoreAPI110
Imports CyvoVio
Imports VTPatternsThree110
Imports VTPatternsFour110
Imports VelnoMex
Imports C1.Win.C1TrueDBGrid
Imports System.ComponentModel
Imports System.Math
Imports VTReportingEngine110
Imports VTStops110

#End Region  'Imports

Partial Friend Class frmPatternsCPRM3
    Inherits ZenveLor.frmBase

#Region " Windows Form Designer generated code "
#End Region

End Class
