Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports OleDb

''' <summary>
''' The short forms of the structure checks that 084's blocks call on their strategy tables: a
''' column of the type (and a text column of the length) given, whether or not it may be empty
''' (the blocks create many of these columns NOT NULL), and a primary key given column by column.
''' </summary>
Partial Public Class CADOConnection

    Public Function FieldTypeCheck(ByVal sTable As String, ByVal sColumn As String, ByVal nDBType As OleDbType, Optional ByVal nLength As Integer = 0) As Boolean
        Dim oColumns As DataTable = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, sTable, sColumn})
        If oColumns.Rows.Count = 0 OrElse CInt(oColumns.Rows(0)("DATA_TYPE")) <> nDBType Then Return False
        Return Not IsDBStringType(nDBType) OrElse CInt(oColumns.Rows(0)("CHARACTER_MAXIMUM_LENGTH")) = nLength
    End Function

    Public Function PrimaryKeyCheck(ByVal sTable As String, ByVal sColumn As String, ByVal ParamArray asMoreColumns() As String) As Boolean
        Dim asColumns As New List(Of String)
        asColumns.Add(sColumn)
        asColumns.AddRange(asMoreColumns)
        Return PrimaryKeyCheck(sTable, asColumns.ToArray())
    End Function

End Class
