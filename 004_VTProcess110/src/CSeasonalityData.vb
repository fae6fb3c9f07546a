' Builds a seasonality series for one symbol from the Seasonality table, reached through a
' CADOConnection. The shared factory first checks that the symbol has a row, stores the symbol as
' read back from the database, then calls LoadData, which copies columns Rec1 to Rec249 of that
' row into a Single array. The read-only properties return the stored symbol, the record count and
' that array. Every member catches an exception only when FilterNativeException accepts it, and
' then passes it to LogError.
Option Strict Off
Option Explicit On

Imports OleDb
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex


<ComClass("864BCB25-8401-41E6-98A6-FB6AA2C333FE", "8DE986AD-84B8-4AF3-8E47-DCA7A57ABB90")> _
Public Class CSeasonalityData
    Inherits ZenveLor.CSeasonalityBase

    Private msCommodity As String
    Private mnRecs As Integer
    Private manSeasonalityData() As Single

    ''' <summary>
    ''' The private constructor means instances come from CreateSeasonalityData.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function CreateSeasonalityData(ByVal oConn As CADOConnection, ByVal sCommodity As String) As CSeasonalityData
        Const PROCNAME As String = "CreateSeasonalityData"

        Dim sTemp As String = String.Empty
        Try

            Dim oData As OleDbDataReader
            Dim oNew As CSeasonalityData = Nothing

            ' Double quotes in the symbol are doubled so the value stays inside the quoted
            ' literal, e.g. A"B becomes A""B.
            Dim sSQL As String = "SELECT Seasonality.Symbol FROM Seasonality WHERE (((Seasonality.Symbol)=""" & Replace(sCommodity, """", """""") & """));"
            oData = oConn.GetDataReader(sSQL)

            ' When no row matches, oNew stays Nothing, so the factory returns Nothing.
            If oData.Read Then
                oNew = New CSeasonalityData
                oNew.msCommodity = oData.GetString(oData.GetOrdinal("Symbol"))
                ' The reader is closed before LoadData opens a second reader on the same
                ' connection.
                oData.Close()
                oNew.LoadData(oConn)

            End If

            ' The reader is still open here only when no row was found.
            If oData.IsClosed = False Then oData.Close()

            CreateSeasonalityData = oNew

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTemp)

            ' After logging, the function returns Nothing because its return value was never
            ' assigned.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Function

    Public Sub LoadData(ByVal oConn As CADOConnection)
        Const PROCNAME As String = "LoadData"

        Dim sTemp As String = String.Empty
        Try

            Dim sSQL As String
            Dim nCounter As Integer
            Dim oData As OleDbDataReader

            sSQL = "SELECT Seasonality.* FROM Seasonality " & _
                   "WHERE (((Seasonality.Symbol)=""" & Replace(Commodity, """", """""") & """));"
            oData = oConn.GetDataReader(sSQL)
            Try

            ' 259 - 10 gives 249 slots, indexes 0 to 248; column RecN goes to index N-1, so Rec1
            ' lands at 0 and Rec249 at 248.
            mnRecs = 259 - 10
            ReDim manSeasonalityData(mnRecs - 1)

            ' With no matching row the array keeps 249 zeros, yet NumRecs still reports 249.
            If oData.Read Then
                For nCounter = 1 To mnRecs
                    manSeasonalityData(nCounter - 1) = oData.GetFloat(oData.GetOrdinal("Rec" & nCounter))
                Next
            End If
            Finally
            ' Finally closes the reader even when a read fails, such as a missing RecN column.
            oData.Close()
            End Try
            oData = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTemp)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property Commodity() As String
        Get
            Const PROCNAME As String = "Commodity"

            Dim sTemp As String = String.Empty
            Try

                Commodity = msCommodity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTemp)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property NumRecs() As Integer
        Get
            Const PROCNAME As String = "NumRecs"

            Dim sTemp As String = String.Empty
            Try

                NumRecs = mnRecs
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTemp)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Data() As Single()
        Get
            Const PROCNAME As String = "Data"

            Dim sTemp As String = String.Empty
            Try

                ' This returns the stored array itself, so a caller that changes its elements
                ' changes this object's data.
                Data = manSeasonalityData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTemp)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

End Class
