' Keeps per-commodity seasonality data in memory, loaded from a database that the constructor
' creates when the file is missing. Entries live in a SortedList keyed by commodity; Add loads one
' from the database, Reload refreshes all, and Item reads by position or by name, optionally
' loading a missing commodity. mbLeaveDBOpen chooses between holding one connection open from
' construction until Dispose and opening and closing it around each load. Exceptions accepted by
' FilterNativeException are logged instead of thrown, leaving the default return value.
Option Strict On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

<ComClass("64541D15-79EC-4D23-8889-8F3A73F52F6A", "4A80F734-3135-4765-8211-35F842354D4C")> _
Public Class CSeasonality
    Implements IDisposable

#Region " Interfaces Implemented "
    ''' <summary>
    ''' Closes the connection only in leave-open mode, since the other mode never leaves it open;
    ''' after this the object's references are cleared and it must not be used again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeErrString As String = String.Empty

        Try
            If mbLeaveDBOpen = True Then
                moSeasonalityConn.Close()
            End If

            moSeasonalityConn = Nothing
            moCommodityData = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads every loaded commodity through one connection; in leave-open mode it reopens a
    ''' connection found closed.
    ''' </summary>
    Sub Reload()
        Dim sNativeErrString As String = String.Empty

        Try
            If mbLeaveDBOpen = False Then
                moSeasonalityConn.Open()
            Else
                If moSeasonalityConn.State = ConnectionState.Closed Then moSeasonalityConn.Open()
            End If

            Dim i As Int32

            ' Entries are reloaded in key order through GetByIndex; the list itself is not
            ' changed.
            For i = 0 To moCommodityData.Count - 1
                DirectCast(moCommodityData.GetByIndex(i), CSeasonalityData).LoadData(moSeasonalityConn)
            Next i

            If mbLeaveDBOpen = False Then
                moSeasonalityConn.Close()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        Finally
            ' In per-call mode this closes the connection even when a load throws, so a failure
            ' never leaves it open.
            If mbLeaveDBOpen = False AndAlso moSeasonalityConn IsNot Nothing AndAlso moSeasonalityConn.State <> ConnectionState.Closed Then moSeasonalityConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads one commodity and returns its position, or -1 when CreateSeasonalityData returns
    ''' Nothing; a commodity already present raises an exception instead of loading it twice.
    ''' </summary>
    Public Function Add(ByVal sCommodity As String) As Int32
        Dim sNativeErrString As String = String.Empty

        Try
            If moCommodityData.Contains(sCommodity) Then
                Throw New Exception(TL("Unable to add commodity " & sCommodity & ". Commodity is already loaded."))
            End If

            If mbLeaveDBOpen = False Then
                moSeasonalityConn.Open()
            Else
                If moSeasonalityConn.State = ConnectionState.Closed Then moSeasonalityConn.Open()
            End If

            Dim oData As CSeasonalityData = CSeasonalityData.CreateSeasonalityData(moSeasonalityConn, sCommodity)

            If oData Is Nothing Then
                If mbLeaveDBOpen = False Then moSeasonalityConn.Close()
                Return -1
            End If
            ' The entry is keyed by oData.Commodity while the returned index is looked up by
            ' sCommodity, so the two must be equal for a non-negative result.
            moCommodityData.Add(oData.Commodity, oData)

            If mbLeaveDBOpen = False Then
                moSeasonalityConn.Close()
            End If

            ' Positions follow key order, so an Add or Remove can shift the index of other
            ' commodities.
            Return IndexOf(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        Finally
            If mbLeaveDBOpen = False AndAlso moSeasonalityConn IsNot Nothing AndAlso moSeasonalityConn.State <> ConnectionState.Closed Then moSeasonalityConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' SortedList.IndexOfKey returns -1 when the commodity is not loaded.
    ''' </summary>
    Public Function IndexOf(ByVal sCommodity As String) As Int32
        Dim sNativeErrString As String = String.Empty

        Try
            Return moCommodityData.IndexOfKey(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Function

    Public Sub Remove(ByVal sCommodity As String)
        Dim sNativeErrString As String = String.Empty

        Try
            ' SortedList.Remove does nothing when the key is absent.
            moCommodityData.Remove(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Sub

    Public Function Contains(ByVal sCommodity As String) As Boolean
        Dim sNativeErrString As String = String.Empty

        Try
            Return moCommodityData.Contains(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Function

#End Region

#Region " Properties "
    ''' <summary>
    ''' Returns the entry at a sorted position; an index outside 0 to Count-1 makes GetByIndex
    ''' throw.
    ''' </summary>
    Public ReadOnly Property Item(ByVal nIndex As Int32) As CSeasonalityData
        Get
            Dim sNativeErrString As String = String.Empty

            Try
                Return DirectCast(moCommodityData.GetByIndex(nIndex), CSeasonalityData)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Item(ByVal sCommodity As String) As CSeasonalityData
        Get
            Dim sNativeErrString As String = String.Empty

            Try
                ' Nothing or empty returns Nothing before the lookup, as SortedList rejects a
                ' Nothing key; a name not loaded also yields Nothing.
                If sCommodity Is Nothing OrElse sCommodity.Length = 0 Then Return Nothing

                Return DirectCast(moCommodityData(sCommodity), CSeasonalityData)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Like the name lookup, but with bAdd True a missing commodity is loaded first; if that load
    ''' returns -1 the lookup still yields Nothing.
    ''' </summary>
    Public ReadOnly Property Item(ByVal sCommodity As String, ByVal bAdd As Boolean) As CSeasonalityData
        Get
            Dim sNativeErrString As String = String.Empty

            Try
                If sCommodity Is Nothing OrElse sCommodity.Length = 0 Then Return Nothing

                If Not moCommodityData.Contains(sCommodity) Then
                    If bAdd Then
                        Add(sCommodity)
                    Else
                        Return Nothing
                    End If
                End If

                Return DirectCast(moCommodityData(sCommodity), CSeasonalityData)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
            End Try
        End Get
    End Property

#End Region

#Region " Member Variables "
    ''' <summary>
    ''' Commodity name mapped to its CSeasonalityData, kept in key order.
    ''' </summary>
    Private moCommodityData As SortedList
    Private moSeasonalityConn As CADOConnection
    ''' <summary>
    ''' True keeps moSeasonalityConn open for the object's lifetime; False opens and closes it
    ''' inside each loading call.
    ''' </summary>
    Private mbLeaveDBOpen As Boolean

    ''' <summary>
    ''' Opens the seasonality database at sPath, creating it (its Seasonality table: a commodity's
    ''' Symbol and its 249 values Rec1 to Rec249) when the program folder has none yet.
    ''' </summary>
    Public Sub New(ByVal sPath As String, ByVal bLeaveDBOpen As Boolean)
        moCommodityData = New SortedList
        mbLeaveDBOpen = bLeaveDBOpen
        If Not IO.File.Exists(sPath) Then
            ' The CREATE TABLE text is built with a text primary key Symbol followed by 249 SINGLE
            ' columns, Rec1 through Rec249.
            Dim oSQL As New System.Text.StringBuilder("CREATE TABLE Seasonality (Symbol TEXT(50) NOT NULL PRIMARY KEY")
            For nRec As Integer = 1 To 249
                oSQL.Append(", Rec" & nRec & " SINGLE")
            Next
            ' The new file is created through the DAO engine with the connect options shown, and
            ' the table is made before any connection to it is opened.
            Dim oDB As DAO.Database = VelnoMex.modUtility.goDBEngine().CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            oDB.Execute(oSQL.Append(")").ToString())
            oDB.Close()
        End If
        ' Later reads go through the Jet OLE DB provider on the same path.
        moSeasonalityConn = New CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sPath)
        ' Opened here only in leave-open mode; otherwise Add and Reload open it on demand.
        If mbLeaveDBOpen Then moSeasonalityConn.Open()
    End Sub
#End Region

End Class
