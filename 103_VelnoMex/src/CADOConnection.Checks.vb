Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports OleDb

''' <summary>
''' The short forms of the structure checks that 084's blocks call on their strategy tables: a
''' column that may be empty and has no default value, and a primary key given column by column.
''' </summary>
Partial Public Class CADOConnection

    Public Function FieldTypeCheck(ByVal sTable As String, ByVal sColumn As String, ByVal nDBType As OleDbType, Optional ByVal nLength As Integer = 0) As Boolean
        Return FieldTypeCheck(sTable, sColumn, nDBType, nLength, False, False, Nothing)
    End Function

    Public Function PrimaryKeyCheck(ByVal sTable As String, ByVal sColumn As String, ByVal ParamArray asMoreColumns() As String) As Boolean
        Dim asColumns As New List(Of String)
        asColumns.Add(sColumn)
        asColumns.AddRange(asMoreColumns)
        Return PrimaryKeyCheck(sTable, asColumns.ToArray())
    End Function

End Class
