Option Strict Off
Option Explicit On

''' <summary>
''' The rest of CLSDalriza, the program's own price store: the open database and its SymbolData
''' table, and the database files. Each profile mode keeps its own file in the program's Database
''' folder; a missing or outdated one is replaced by a copy of SymData_Install.mdb, the empty
''' database of the current version ("2014.9.12"), which the build makes from SymData.sql.
''' </summary>
Partial Public Class CLSDalriza

    Private Const NATIVEDATASOURCE As String = "Dalriza"

    Private Const SYMDATAMDB As String = "\Database\SymData.mdb"
    Private Const SYMDATAMDB_EOD As String = "\Database\SymDataEOD.mdb"
    Private Const SYMDATAMDB_TEST As String = "\Database\SymDataTest.mdb"
    Private Const SYMDATAMDBREPLACEMENT As String = "\Database\SymData_Install.mdb"

    ''' <summary>
    ''' The numbers the Version table held before the current one; CheckVersion upgrades a database
    ''' from each to the next.
    ''' </summary>
    Private Const VERSION_1 As String = "1"
    Private Const VERSION_2 As String = "2"
    Private Const VERSION_3 As String = "3"
    Private Const VERSION_4 As String = "4"
    Private Const VERSION_5 As String = "5"

    Private mdbSymData As DAO.Database
    Private mrsSymData As DAO.Recordset
    Private msSymDataDBPath As String
    Private mbInitialized As Boolean

End Class
