' Keeps a cache of per-commodity COT data objects keyed by symbol in a SortedList and manages the
' Jet database connection they load from. The constructor creates the database file with an empty
' Symbols table when it is missing, then builds the connection. bLeaveDBOpen chooses between one
' connection kept open for the object's lifetime and opening and closing around each Add and
' Reload. Add loads a commodity through CCOTCommodityData.CreateCOTCommodityData and inserts it,
' and Reload refreshes every cached commodity in place through LoadData. The Item accessors read
' by sorted position or by symbol, and Dispose closes a kept-open connection.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

<ComClass("B108D2BF-54F1-405E-8996-6A7AC605B988", "140BDDB7-E8DF-4B04-8FE9-FD55116126FD")> _
Public Class CCOTData
    Implements System.IDisposable
    
    'We maintain a list of COT symbols in a sorted list
    Private moCommodityData As SortedList
    ''' <summary>
    ''' The connection shared by every CCOTCommodityData load; whether it stays open between calls
    ''' depends on mbLeaveDBOpen.
    ''' </summary>
    Private moCOTConn As VelnoMex.CADOConnection
    Private mbLeaveDBOpen As Boolean

    ''' <summary>
    ''' Opens the COT database at sPath, creating it (with its Symbols table; each commodity's
    ''' reports are a table named after it) when the program folder has none yet.
    ''' </summary>
    Public Sub New(ByVal sPath As String, ByVal bLeaveDBOpen As Boolean)
        moCommodityData = New SortedList
        mbLeaveDBOpen = bLeaveDBOpen
        ' Only a missing file triggers creation; an existing file is used as is, without checking
        ' that Symbols exists.
        If Not IO.File.Exists(sPath) Then
            ' DAO creates the Jet file with the locale string given here, and the Symbols columns
            ' created next are the ones CreateCOTCommodityData reads.
            Dim oDB As DAO.Database = VelnoMex.modUtility.goDBEngine().CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            oDB.Execute("CREATE TABLE Symbols (OTSymbol TEXT(50) NOT NULL PRIMARY KEY, Exchange TEXT(50), COTID TEXT(255))")
            oDB.Close()
        End If
        moCOTConn = New VelnoMex.CADOConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sPath)
        ' In leave-open mode the connection opens once here and stays open until Dispose;
        ' otherwise Add and Reload open and close it on each call.
        If mbLeaveDBOpen Then moCOTConn.Open()
    End Sub
    
    'DESTRUCTOR '
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty
        
        Try
            ' Closes only in leave-open mode, because in the other mode every method closes the
            ' connection before returning.
            If mbLeaveDBOpen = True AndAlso moCOTConn IsNot Nothing Then
                moCOTConn.Close()
            End If

            moCOTConn = Nothing
            moCommodityData = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    
    Public Sub Reload()
        Dim sNativeInfo As String = String.Empty
        Dim i As Integer
        
        Try
            ' Opens unconditionally in per-call mode; in leave-open mode it reopens only when the
            ' connection is found closed.
            If mbLeaveDBOpen = False Then
                moCOTConn.Open()
            Else
                If moCOTConn.State = ConnectionState.Closed Then
                    moCOTConn.Open()
                End If
            End If
            
            ' Refreshes each cached commodity in place in sorted key order, so references that
            ' callers already hold see the new rows.
            For i = 0 To moCommodityData.Count - 1
                DirectCast(moCommodityData.GetByIndex(i), CCOTCommodityData).LoadData(moCOTConn)
            Next i
            
            If mbLeaveDBOpen = False Then
                moCOTConn.Close()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            ' Also closes the connection on the error path, so per-call mode does not leave it
            ' open after a logged exception.
            If mbLeaveDBOpen = False AndAlso moCOTConn.State <> ConnectionState.Closed Then
                moCOTConn.Close()
            End If
        End Try
    End Sub
    
    ''' <summary>
    ''' The index is the position in sorted key order, so an entry's index shifts when commodities
    ''' are added or removed before it.
    ''' </summary>
    Public ReadOnly Property Item(ByVal nIndex As Integer) As CCOTCommodityData
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                Item = CType(moCommodityData.GetByIndex(nIndex), CCOTCommodityData)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property Item(ByVal sCommodity As String) As CCOTCommodityData
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                ' An empty or missing symbol returns Nothing without touching the list; a symbol
                ' that is not loaded also gives Nothing, because SortedList returns Nothing for an
                ' absent key.
                If sCommodity Is Nothing OrElse sCommodity.Length = 0 Then
                    Item = Nothing
                    Exit Property
                End If
                Item = CType(moCommodityData.Item(sCommodity), CCOTCommodityData)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property Item(ByVal sCommodity As String, ByVal bAdd As Boolean) As CCOTCommodityData
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                If sCommodity Is Nothing OrElse sCommodity.Length = 0 Then
                    Item = Nothing
                    Exit Property
                End If
                ' With bAdd set, a missing symbol is loaded through Add; if Symbols has no such
                ' row, Add leaves the list unchanged and the lookup below returns Nothing.
                If moCommodityData.Contains(sCommodity) = False Then
                    If bAdd = True Then
                        Add(sCommodity)
                    Else
                        Item = Nothing
                        Exit Property
                    End If
                End If
                Item = CType(moCommodityData.Item(sCommodity), CCOTCommodityData)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    ''' <summary>
    ''' Loads a commodity and returns its position in sorted order, or -1 when Symbols has no
    ''' matching row; adding a symbol that is already loaded raises a localized error.
    ''' </summary>
    Public Function Add(ByVal sCommodity As String) As Integer
        Dim sNativeInfo As String = String.Empty
        
        Try
            Dim oCmdLoad As CCOTCommodityData
            
            If moCommodityData.Contains(sCommodity) = True Then
                Throw New Exception(TL("Unable to add commodity " & sCommodity & _
                    ". Commodity is already loaded."))
            End If
            
            If mbLeaveDBOpen = False Then
                moCOTConn.Open()
            Else
                If moCOTConn.State = ConnectionState.Closed Then
                    moCOTConn.Open()
                End If
            End If
            
            oCmdLoad = CCOTCommodityData.CreateCOTCommodityData(moCOTConn, sCommodity)
            
            If (oCmdLoad Is Nothing) Then
                If mbLeaveDBOpen = False Then
                    moCOTConn.Close()
                End If
                Add = -1
                Exit Function
            End If
            
            ' The list is keyed by the symbol as read back from Symbols, while the returned index
            ' is looked up with sCommodity.
            moCommodityData.Add(oCmdLoad.Commodity, oCmdLoad)
            
            If mbLeaveDBOpen = False Then
                moCOTConn.Close()
            End If
            
            Add = IndexOf(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            If mbLeaveDBOpen = False AndAlso moCOTConn.State <> ConnectionState.Closed Then
                moCOTConn.Close()
            End If
        End Try
    End Function
    
    Public Function IndexOf(ByVal sCommodity As String) As Integer
        Dim sNativeInfo As String = String.Empty
        
        Try
            ' SortedList.IndexOfKey returns -1 for a key that is not in the list.
            IndexOf = moCommodityData.IndexOfKey(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    
    Public Sub Remove(ByVal sCommodity As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' SortedList.Remove does nothing when the key is absent.
            moCommodityData.Remove(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    
    Public Function Contains(ByVal sCommodity As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        
        Try
            Contains = moCommodityData.Contains(sCommodity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
