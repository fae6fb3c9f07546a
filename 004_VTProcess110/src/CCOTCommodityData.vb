' Loads and exposes the report history of one commodity: its symbol, exchange and COTID from the
' Symbols row, plus dated rows of commercial, non-commercial and unreportable long and short
' figures from a table named after the symbol. Instances come only from CreateCOTCommodityData,
' which reads the Symbols row and then calls LoadData on the same open connection. LoadData can be
' called again later to refresh the rows in place. Rows are held in seven parallel arrays indexed
' 0 to NumRecs - 1 in ascending date order and read through indexed read-only properties. Public
' members log exceptions that FilterNativeException accepts through LogError, so a failed call
' yields Nothing, zero or the type's default.
Option Strict Off
Option Explicit On

Imports OleDb
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' ComClass exposes the class to COM under the fixed class and interface GUIDs given here; changing
''' them changes the identity that COM clients bind to.
''' </summary>
<ComClass("C8F458F9-885A-4FA9-8012-ED661EFAEE45", "13D6C57D-30CA-4AD5-9433-295762EBA72A")> _
Public Class CCOTCommodityData
    Inherits ZenveLor.CCOTCommodityDataBase
    
    ''' <summary>
    ''' Symbol from Symbols.OTSymbol; LoadData also uses it, through the Commodity property, as the
    ''' name of the table that holds this commodity's rows.
    ''' </summary>
    Private msCommodity As String
    Private msExchange As String
    ''' <summary>
    ''' Filled from the COTID column of the Symbols row, not from a description column.
    ''' </summary>
    Private msDescription As String
    ''' <summary>
    ''' Count of valid rows in the arrays. After a completed LoadData it equals the array length,
    ''' and the next LoadData reuses it as the starting capacity; the arrays stay Nothing if no row
    ''' has ever been read.
    ''' </summary>
    Private mnRecs As Integer
    
    ''' <summary>
    ''' Seven parallel arrays in which index i of each holds the same report row, so every resize
    ''' must touch all of them together, as ResizeArrays does.
    ''' </summary>
    Private madDate() As Date
    Private manCommercialLong() As Integer
    Private manCommercialShort() As Integer
    Private manNonCommercialLong() As Integer
    Private manNonCommercialShort() As Integer
    Private manUnreportableLong() As Integer
    Private manUnreportableShort() As Integer
    
    ''' <summary>
    ''' Private, so instances are built only through CreateCOTCommodityData, which fills the symbol
    ''' fields before loading rows.
    ''' </summary>
    Private Sub New()
    End Sub
    
    Public Shared Function CreateCOTCommodityData(ByVal oConn As VelnoMex.CADOConnection, ByVal sCommodity As String) As CCOTCommodityData
        Dim sNativeInfo As String = String.Empty
        
        Dim oRead As OleDbDataReader = Nothing
        
        Try
            Dim oCmdLoad As CCOTCommodityData = Nothing
            Dim sSQL As String
            
            ' Doubling each double quote keeps a quote inside sCommodity from ending the Jet
            ' string literal; for example, ab"c is written as "ab""c" in the WHERE clause.
            sSQL = "SELECT Symbols.* FROM Symbols " & _
                "WHERE (((Symbols.OTSymbol)=""" & Replace(sCommodity, """", """""") & """));"
            
            oRead = oConn.GetDataReader(sSQL)
            ' Only the first matching row is used; when no row matches, oCmdLoad stays Nothing and
            ' the function returns Nothing.
            If (oRead.Read = True) Then
                oCmdLoad = New CCOTCommodityData
                
                oCmdLoad.msCommodity = oRead.GetString(oRead.GetOrdinal("OTSymbol"))
                oCmdLoad.msExchange = oRead.GetString(oRead.GetOrdinal("Exchange"))
                oCmdLoad.msDescription = oRead.GetString(oRead.GetOrdinal("COTID"))
                
                ' The Symbols reader is closed before LoadData opens its own reader on the same
                ' connection.
                oRead.Close()
                
                oCmdLoad.LoadData(oConn)
                
            End If
            
            ' Closes the reader in the no-match case, where it is still open; the Finally block
            ' repeats the check for the error path.
            If oRead.IsClosed = False Then oRead.Close()
            
            CreateCOTCommodityData = oCmdLoad
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' When an accepted exception occurs before the result is assigned, the function
            ' returns Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            If oRead IsNot Nothing AndAlso oRead.IsClosed = False Then oRead.Close()
        End Try
    End Function
    
    ''' <summary>
    ''' Reads every row of the table named by Commodity, in date order, into the arrays and replaces
    ''' what was there. The connection must already be open, as CreateCOTCommodityData and
    ''' CCOTData.Reload ensure.
    ''' </summary>
    Public Sub LoadData(ByVal oConn As VelnoMex.CADOConnection)
        Dim sNativeInfo As String = String.Empty
        
        Dim oRead As OleDbDataReader = Nothing
        
        Try
            Dim nSize As Integer
            Dim sSQL As String
            
            sSQL = "SELECT " & Commodity & ".* FROM " & Commodity & _
                " ORDER BY " & Commodity & ".Date;"
            
            oRead = oConn.GetDataReader(sSQL)
            
            ' Uses the previous row count as the capacity because the last load shrank the arrays
            ' to exactly that length, so existing slots are overwritten before any growth.
            nSize = mnRecs
            mnRecs = 0
            
            Do While (oRead.Read = True)
                ' Grows by 10 slots whenever the arrays are full. For example, on a first load of
                ' 23 rows the capacity goes from 0 to 10 (indices 0-9) at row 0, to 20 at row 10
                ' and to 30 at row 20, and the shrink below cuts it to 23.
                If (mnRecs = nSize) Then
                    nSize = nSize + 10
                    ResizeArrays(nSize - 1)
                End If
                
                ' Each column is read by name with a typed getter, so the table must have these
                ' seven columns with date and 32-bit integer types.
                madDate(mnRecs) = oRead.GetDateTime(oRead.GetOrdinal("Date"))
                manCommercialLong(mnRecs) = oRead.GetInt32(oRead.GetOrdinal("CommercialLong"))
                manCommercialShort(mnRecs) = oRead.GetInt32(oRead.GetOrdinal("CommercialShort"))
                manNonCommercialLong(mnRecs) = oRead.GetInt32(oRead.GetOrdinal("NonCommercialLong"))
                manNonCommercialShort(mnRecs) = oRead.GetInt32(oRead.GetOrdinal("NonCommercialShort"))
                manUnreportableLong(mnRecs) = oRead.GetInt32(oRead.GetOrdinal("UnreportableLong"))
                manUnreportableShort(mnRecs) = oRead.GetInt32(oRead.GetOrdinal("UnreportableShort"))
                
                mnRecs = mnRecs + 1
            Loop
            
            oRead.Close()
            
            'shrink to fit
            If (mnRecs < nSize) Then
                ' Also runs when a reload returns fewer rows than before; zero rows after an
                ' earlier load resizes to bounds 0 To -1, which leaves empty arrays.
                ShrinkArrays()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' If an accepted exception stops the loop part way, mnRecs counts only the rows
            ' stored, but the arrays keep their unshrunk capacity.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            If oRead IsNot Nothing AndAlso oRead.IsClosed = False Then oRead.Close()
        End Try
    End Sub
    
    ''' <summary>
    ''' Trims all arrays to exactly mnRecs elements by passing the last valid index.
    ''' </summary>
    Private Sub ShrinkArrays()
        'shrink to fit
        ResizeArrays(mnRecs - 1)
    End Sub
    
    ''' <summary>
    ''' nSize is the new upper bound, not a length; ReDim Preserve keeps the elements up to that
    ''' bound, drops any above it and zero-fills new slots.
    ''' </summary>
    Private Sub ResizeArrays(ByVal nSize As Integer)
        ReDim Preserve madDate(0 To nSize)
        ReDim Preserve manCommercialLong(0 To nSize)
        ReDim Preserve manCommercialShort(0 To nSize)
        ReDim Preserve manNonCommercialLong(0 To nSize)
        ReDim Preserve manNonCommercialShort(0 To nSize)
        ReDim Preserve manUnreportableLong(0 To nSize)
        ReDim Preserve manUnreportableShort(0 To nSize)
    End Sub
    
    Public Overrides ReadOnly Property Commodity() As String
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                Commodity = msCommodity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public Overrides ReadOnly Property Exchange() As String
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                Exchange = msExchange
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public Overrides ReadOnly Property Description() As String
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                Description = msDescription
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    ''' <summary>
    ''' Valid indexes for the indexed properties run from 0 to NumRecs - 1.
    ''' </summary>
    Public Overrides ReadOnly Property NumRecs() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                NumRecs = mnRecs
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    ''' <summary>
    ''' As the default member, oData(i) yields the report date of row i. An out-of-range index
    ''' raises inside the Try, and if the filter accepts the exception the getter logs it and
    ''' returns Date's default value.
    ''' </summary>
    Default Public Overrides ReadOnly Property [Date](ByVal nIndex As Integer) As Date
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                [Date] = madDate(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    ''' <summary>
    ''' Like the other indexed getters below, this returns 0 after logging when the index is outside
    ''' the loaded rows and the filter accepts the exception.
    ''' </summary>
    Public Overrides ReadOnly Property CommercialLong(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                CommercialLong = manCommercialLong(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public Overrides ReadOnly Property CommercialShort(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                CommercialShort = manCommercialShort(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public Overrides ReadOnly Property NonCommercialLong(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                NonCommercialLong = manNonCommercialLong(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public Overrides ReadOnly Property NonCommercialShort(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                NonCommercialShort = manNonCommercialShort(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public Overrides ReadOnly Property UnreportableLong(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                UnreportableLong = manUnreportableLong(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public Overrides ReadOnly Property UnreportableShort(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            
            Try
                UnreportableShort = manUnreportableShort(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
End Class
