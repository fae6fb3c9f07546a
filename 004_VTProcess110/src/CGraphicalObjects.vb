' Keeps each instrument's graphical-object blob in a memory cache and in the GraphicalObjects
' table through DAO, and passes graph changes on to the client objects watching that instrument.
' Initialize must run before any other member, because it creates both collections and opens the
' table recordset that every other method uses; Terminate sets them all to Nothing. The blob cache
' and the subscriber lists share one key, which Key builds from symbol, country, exchange and
' symbol type. AddGraph, DeleteGraph and ChangeGraph take the new blob from the sending client,
' cache it, notify the other subscribers and write it to the table. RemoveAlert, RemoveFulcrum and
' EnableAlert rebuild the stored blob entry by entry with CPersistenceGO before they save it and
' notify.
Imports dao
Imports ZenveLor

''' <summary>
''' The ComClass attribute exposes the public members to COM under these fixed class and interface
''' identifiers.
''' </summary>
<ComClass("02846E2E-C8EF-4BA9-9155-72BC93DD1E3B", "B68C5480-6501-4153-A3FB-B70D94511B8B")> _
Public Class CGraphicalObjects

    Private mdbGO As Database
    ''' <summary>
    ''' Table-type recordset over GraphicalObjects with the PrimaryKey index set. Seek calls pass
    ''' the uppercased symbol, country and exchange, then the symbol type, in that order.
    ''' </summary>
    Private mrsGO As Recordset
    ''' <summary>
    ''' Subscribers per instrument key. The inner list maps each client's Tag, converted to a
    ''' string, to its notify object. Because the inner keys are strings they sort as text, so a
    ''' loop over Values visits a client tagged 10 before one tagged 2.
    ''' </summary>
    Private mcolGraphNotify As SortedList(Of String, SortedList(Of String, IOTGraphNotify))
    ''' <summary>
    ''' Blob cache by instrument key. An entry can hold Nothing when a client's GraphData returned
    ''' Nothing, and LoadGO then returns Nothing from the cache without seeking.
    ''' </summary>
    Private mcolGraphs As SortedList(Of String, Byte())
    ''' <summary>
    ''' Last tag given out by Subscribe. Only Initialize resets it, so tags are never reused while
    ''' the object lives.
    ''' </summary>
    Private mlLastClientTag As Integer

    <CLSCompliant(False)>
    Public Sub Initialize(oDB As Database)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            mlLastClientTag = 0
            mcolGraphNotify = New SortedList(Of String, SortedList(Of String, IOTGraphNotify))
            mcolGraphs = New SortedList(Of String, Byte())

            mdbGO = oDB
            ' Opening the table as table-type is what makes the Index property and Seek available
            ' to the lookups below.
            mrsGO = oDB.OpenRecordset("GraphicalObjects", dao.RecordsetTypeEnum.dbOpenTable)
            mrsGO.Index = "PrimaryKey"

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ' Reached only when FilterNativeException returns True, after it has filled
            ' sNativeExceptionInfo. Any other exception is not caught here and goes to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' This closes the table and drops references. Cached blobs are not written here; rows are
    ''' written by SaveGO calls from the graph methods and Unsubscribe.
    ''' </summary>
    Public Sub Terminate()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            mcolGraphNotify = Nothing
            mcolGraphs = Nothing
            ' The recordset is closed only if Initialize opened it. Afterwards every other member
            ' needs a new Initialize, because the collections and the recordset are Nothing.
            If mrsGO IsNot Nothing Then mrsGO.Close()
            mrsGO = Nothing
            mdbGO = Nothing
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one instrument's blob through the cache. A cache hit returns without touching the
    ''' table, and a table hit is added to the cache before it is returned. A miss returns Nothing
    ''' without caching, so the next call seeks again. When an exception is caught, the result is
    ''' also Nothing.
    ''' </summary>
    Public Function LoadGO(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Byte()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)

            If mcolGraphs.ContainsKey(sKey) Then
                Return mcolGraphs(sKey)
            End If

            ' The text parts are uppercased for the seek, while the cache key built above keeps
            ' the caller's spelling.
            mrsGO.Seek("=", UCase(sSymbol), UCase(sCountry), UCase(sExchange), nSymbolType)
            If mrsGO.NoMatch Then
                Return Nothing
            Else
                mcolGraphs.Add(sKey, CType(mrsGO.Fields("GO").Value, Byte()))
                Return CType(mrsGO.Fields("GO").Value, Byte())
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ' After logging, the function falls through and returns Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes or removes one instrument's row and leaves the cache alone; callers keep the cache in
    ''' step themselves. Nothing or DBNull deletes the row if one exists and otherwise does nothing.
    ''' Any other value inserts a new row, or replaces only the GO field of the existing row.
    ''' </summary>
    Public Sub SaveGO(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal vGO As Object)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            mrsGO.Seek("=", UCase(sSymbol), UCase(sCountry), UCase(sExchange), nSymbolType)
            If IsDBNull(vGO) OrElse (vGO Is Nothing) Then
                If Not mrsGO.NoMatch Then mrsGO.Delete()
            Else
                If mrsGO.NoMatch Then
                    mrsGO.AddNew()
                    ' New rows store symbol, country and exchange as passed, not uppercased.
                    mrsGO.Fields("Symbol").Value = sSymbol
                    mrsGO.Fields("Country").Value = sCountry
                    mrsGO.Fields("Exchange").Value = sExchange
                    mrsGO.Fields("SymbolType").Value = nSymbolType
                    mrsGO.Fields("GO").Value = vGO
                    mrsGO.Update(UpdateType:=dao.UpdateTypeEnum.dbUpdateRegular, Force:=False)
                Else
                    mrsGO.Edit()
                    mrsGO.Fields("GO").Value = vGO
                    mrsGO.Update(UpdateType:=dao.UpdateTypeEnum.dbUpdateRegular, Force:=False)
                End If

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Registers a client for one instrument and gives it a fresh Tag. A Tag above 0 marks a client
    ''' that is already registered, so its old entry under this key is removed first; lists under
    ''' other keys are not searched. Example: two clients subscribe and get tags 1 and 2; when the
    ''' first subscribes again, its entry 1 is removed and it is stored under 3.
    ''' </summary>
    Public Sub Subscribe(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraphNotify As IOTGraphNotify)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)

            If mcolGraphNotify.ContainsKey(sKey) Then
                colGraphNotify = mcolGraphNotify(sKey)
                'A symbol is being reinitialized - remove previously subscribed graph notify object
                If oGraphNotify.Tag > 0 Then
                    If colGraphNotify.ContainsKey(oGraphNotify.Tag) Then
                        colGraphNotify.Remove(oGraphNotify.Tag)
                    End If

                End If
            Else
                colGraphNotify = New SortedList(Of String, IOTGraphNotify)
                mcolGraphNotify.Add(sKey, colGraphNotify)
            End If
            ' The counter is raised before use, so the first tag handed out is 1 and 0 stays free
            ' to mean not subscribed.
            mlLastClientTag += 1
            oGraphNotify.Tag = mlLastClientTag
            colGraphNotify.Add(oGraphNotify.Tag, oGraphNotify)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a client from an instrument's list and sets its Tag to 0, so a later Subscribe
    ''' treats it as new. When the list becomes empty and a blob is cached, the blob written to the
    ''' table comes from the leaving client's GraphData, not from the cache. The cache entry and the
    ''' empty list are then removed, so the next LoadGO reads from the table.
    ''' </summary>
    Public Sub Unsubscribe(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraphNotify As IOTGraphNotify)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)

            ' With no list for this key there is nothing to remove, and the cache is left as it
            ' is.
            If Not mcolGraphNotify.ContainsKey(sKey) Then Return
            colGraphNotify = mcolGraphNotify(sKey)
            If colGraphNotify.ContainsKey(oGraphNotify.Tag) Then
                colGraphNotify.Remove(oGraphNotify.Tag)
                oGraphNotify.Tag = 0
            End If
            If colGraphNotify.Count = 0 Then
                If mcolGraphs.ContainsKey(sKey) Then
                    ' Update the database if the graph is not saved
                    SaveGO(sSymbol, sCountry, sExchange, nSymbolType, oGraphNotify.GraphData())
                    mcolGraphs.Remove(sKey)
                End If
                mcolGraphNotify.Remove(sKey)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shares a graph that one client added. The cache takes the sender's current GraphData, every
    ''' other subscriber of the instrument (told apart by Tag) gets NotifyGraphAdded, and the same
    ''' blob is then saved. If GraphData returns Nothing, the cache holds Nothing and SaveGO deletes
    ''' the row.
    ''' </summary>
    Public Sub AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraph As IOTGraph, ByVal oGraphNotifySrc As IOTGraphNotify)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim sKey As String
            Dim oGraphNotify As IOTGraphNotify
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim vGraphData As Byte()

            ' Keep the blob saved
            sKey = Key(sSymbol, sCountry, sExchange, nSymbolType)
            ' Removing the old entry first lets the Add below succeed, since SortedList.Add throws
            ' on a key it already holds.
            If mcolGraphs.ContainsKey(sKey) Then
                ' Always overwrite. Old graph shouldn't be current
                mcolGraphs.Remove(sKey)
            End If
            vGraphData = oGraphNotifySrc.GraphData()
            mcolGraphs.Add(sKey, vGraphData)

            ' The cache is replaced before anyone is notified, so a subscriber that calls LoadGO
            ' during its notification gets the new blob.
            If mcolGraphNotify.ContainsKey(sKey) Then
                colGraphNotify = mcolGraphNotify(sKey)
                For Each oGraphNotify In colGraphNotify.Values
                    If oGraphNotify.Tag <> oGraphNotifySrc.Tag Then
                        oGraphNotify.NotifyGraphAdded(oGraph)
                    End If
                Next
            End If
            ' The save comes after the notifications, so an exception thrown by a subscriber skips
            ' it and only the cache is updated.
            SaveGO(sSymbol, sCountry, sExchange, nSymbolType, vGraphData)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same sequence as AddGraph, but the other subscribers receive NotifyGraphDeleted.
    ''' The blob cached and saved is whatever the sender's GraphData returns; oGraph is only passed
    ''' on.
    ''' </summary>
    Public Sub DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraph As IOTGraph, ByVal oGraphNotifySrc As IOTGraphNotify)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim sKey As String
            Dim oGraphNotify As IOTGraphNotify
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim vGraphData As Byte()

            ' Keep the blob saved
            sKey = Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolGraphs.ContainsKey(sKey) Then
                ' Always overwrite. Old graph shouldn't be current
                mcolGraphs.Remove(sKey)
            End If
            vGraphData = oGraphNotifySrc.GraphData()
            mcolGraphs.Add(sKey, vGraphData)

            If mcolGraphNotify.ContainsKey(sKey) Then
                colGraphNotify = mcolGraphNotify(sKey)
                For Each oGraphNotify In colGraphNotify.Values
                    If oGraphNotify.Tag <> oGraphNotifySrc.Tag Then
                        oGraphNotify.NotifyGraphDeleted(oGraph)
                    End If
                Next
            End If
            SaveGO(sSymbol, sCountry, sExchange, nSymbolType, vGraphData)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same sequence as AddGraph with NotifyGraphChanged. Only the client whose Tag
    ''' matches the sender's is skipped.
    ''' </summary>
    Public Sub ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oGraph As IOTGraph, ByVal oGraphNotifySrc As IOTGraphNotify)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim sKey As String
            Dim oGraphNotify As IOTGraphNotify
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim vGraphData As Byte()

            ' Keep the blob saved
            sKey = Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolGraphs.ContainsKey(sKey) Then
                ' Always overwrite. Old graph shouldn't be current
                mcolGraphs.Remove(sKey)
            End If
            vGraphData = oGraphNotifySrc.GraphData()
            mcolGraphs.Add(sKey, vGraphData)

            If mcolGraphNotify.ContainsKey(sKey) Then
                colGraphNotify = mcolGraphNotify(sKey)
                For Each oGraphNotify In colGraphNotify.Values
                    If oGraphNotify.Tag <> oGraphNotifySrc.Tag Then
                        oGraphNotify.NotifyGraphChanged(oGraph)
                    End If
                Next
            End If
            SaveGO(sSymbol, sCountry, sExchange, nSymbolType, vGraphData)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the alert-carrying drawing whose tag equals lTag from an instrument's blob.
    ''' GetGraphBlob finds the instrument by symbol alone and overwrites the local country, exchange
    ''' and symbol type with the stored values, and those values are then used for the save and the
    ''' key. Nothing is saved or sent unless a match is found and bRemoveChart is True.
    ''' </summary>
    Public Sub RemoveAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lTag As Integer, ByVal bRemoveChart As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim abGOSrc As Byte()
            Dim abGOTarget As Byte()
            Dim bAddSetting As Boolean
            Dim nType As enuGraphType
            Dim sName As String
            Dim deleteGraph As IOTGraph = Nothing
            Dim settings As IOTGraph
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim oGraphNotify As IOTGraphNotify
            Dim pgo As New CPersistenceGO
            Dim pgoTarget As New CPersistenceGO

            If Not GetGraphBlob(sSymbol, sCountry, sExchange, nSymbolType, abGOSrc) Then Exit Sub
            pgo.BBlob = abGOSrc
            pgo.EnumBegin("")
            ' Walks the blob entry by entry and copies each entry to pgoTarget unless it is the
            ' one to drop, so the rebuilt blob keeps the remaining entries in their original
            ' order.
            While pgo.EnumNextSBlob(nType, sName, abGOTarget)
                ' Only alert, eights and line, segment or ray entries are decoded; entries of any
                ' other type are copied unchanged without being read.
                Select Case nType
                    Case enuGraphType.enuGraphTypeAlert
                        settings = New VTGraphs110.CDrawAlert()

                    Case enuGraphType.enuGraphTypeEights
                        settings = New VTGraphs110.CDrawEights()

                    Case enuGraphType.enuGraphTypeLine, enuGraphType.enuGraphTypeSegment, enuGraphType.enuGraphTypeRay
                        settings = New VTGraphs110.CDrawTrendline()

                    Case Else
                        settings = Nothing
                End Select
                If Not settings Is Nothing Then
                    settings.SetSettings(abGOTarget)
                    ' And evaluates both sides. Every entry with the alert property set and the
                    ' given tag is left out, and deleteGraph keeps the last such entry for the
                    ' notification.
                    If CType(settings.GetProperties(enuTrendlineProp.enuLinePropAlert), Boolean) And CInt(settings.GetTag) = lTag Then
                        bAddSetting = True
                        deleteGraph = settings
                    Else
                        pgoTarget.AppendBlob(abGOTarget, sName)
                    End If
                    settings = Nothing
                Else
                    pgoTarget.AppendBlob(abGOTarget, sName)
                End If
            End While

            ' When bRemoveChart is False, the scan above has no effect.
            If bAddSetting And bRemoveChart Then
                abGOSrc = pgoTarget.BBlob
                SaveGO(sSymbol, sCountry, sExchange, nSymbolType, abGOSrc)
                Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)

                ' The cache entry is put back only when someone is subscribed; otherwise the next
                ' read goes to the table. When the rebuilt blob is Nothing, SaveGO has deleted the
                ' row and nothing is cached.
                mcolGraphs.Remove(sKey)
                If mcolGraphNotify.ContainsKey(sKey) Then
                    If abGOSrc IsNot Nothing Then
                        mcolGraphs.Add(sKey, abGOSrc)
                    End If
                    colGraphNotify = mcolGraphNotify(sKey)
                    ' Every subscriber is notified, since no sending client takes part here.
                    For Each oGraphNotify In colGraphNotify.Values
                        oGraphNotify.NotifyGraphDeleted(deleteGraph)
                    Next
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the same rebuild as RemoveAlert, but for fulcrum entries only. Entries are matched
    ''' by tag alone with no alert check, and the result is always saved and sent once a match is
    ''' found.
    ''' </summary>
    Public Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lTag As Integer)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim abGOSrc As Byte()
            Dim abGOTarget As Byte()
            Dim nType As enuGraphType
            Dim sName As String
            Dim deleteGraph As CGraphBase = Nothing
            Dim settings As CGraphBase
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim oGraphNotify As IOTGraphNotify
            Dim pgo As New CPersistenceGO
            Dim pgoTarget As New CPersistenceGO

            If Not GetGraphBlob(sSymbol, sCountry, sExchange, nSymbolType, abGOSrc) Then Exit Sub
            pgo.BBlob = abGOSrc
            pgo.EnumBegin("")
            While pgo.EnumNextSBlob(nType, sName, abGOTarget)
                If nType = enuGraphType.enuGraphTypeFulcrum Then
                    settings = New VTGraphs110.CDrawFulcrum()
                    settings.SetSettings(abGOTarget)
                    If CInt(settings.GetTag()) = lTag Then
                        deleteGraph = settings
                    Else
                        pgoTarget.AppendBlob(abGOTarget, sName)
                    End If
                    settings = Nothing
                Else
                    pgoTarget.AppendBlob(abGOTarget, sName)
                End If
            End While
            If deleteGraph IsNot Nothing Then
                abGOSrc = pgoTarget.BBlob
                SaveGO(sSymbol, sCountry, sExchange, nSymbolType, abGOSrc)
                Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)

                mcolGraphs.Remove(sKey)
                If mcolGraphNotify.ContainsKey(sKey) Then
                    If abGOSrc IsNot Nothing Then
                        mcolGraphs.Add(sKey, abGOSrc)
                    End If
                    colGraphNotify = mcolGraphNotify(sKey)
                    For Each oGraphNotify In colGraphNotify.Values
                        oGraphNotify.NotifyGraphDeleted(deleteGraph)
                    Next
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the alert-carrying entry with tag lTag instead of removing it. Its enabled flag
    ''' becomes bEnable, and for an eights entry its alert line becomes nAlertLine. Every entry,
    ''' changed or not, is appended, so the changed one keeps its position; subscribers receive
    ''' NotifyGraphChanged.
    ''' </summary>
    Public Sub EnableAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lTag As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Integer)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim abGOSrc As Byte()
            Dim abGOTarget As Byte()
            Dim bAddSetting As Boolean
            Dim nType As enuGraphType
            Dim sName As String
            Dim deleteGraph As CGraphBase = Nothing
            Dim settings As CGraphBase
            Dim colGraphNotify As SortedList(Of String, IOTGraphNotify)
            Dim oGraphNotify As IOTGraphNotify
            Dim pgo As New CPersistenceGO
            Dim pgoTarget As New CPersistenceGO

            If Not GetGraphBlob(sSymbol, sCountry, sExchange, nSymbolType, abGOSrc) Then Exit Sub
            pgo.BBlob = abGOSrc
            pgo.EnumBegin("")
            While pgo.EnumNextSBlob(nType, sName, abGOTarget)
                Select Case nType
                    Case enuGraphType.enuGraphTypeAlert
                        settings = New VTGraphs110.CDrawAlert()

                    Case enuGraphType.enuGraphTypeEights
                        settings = New VTGraphs110.CDrawEights()

                    Case enuGraphType.enuGraphTypeLine, enuGraphType.enuGraphTypeSegment, enuGraphType.enuGraphTypeRay
                        settings = New VTGraphs110.CDrawTrendline()

                    Case Else
                        settings = Nothing
                End Select
                If Not settings Is Nothing Then
                    settings.SetSettings(abGOTarget)
                    If CType(settings.GetProperties(enuTrendlineProp.enuLinePropAlert), Boolean) And CInt(settings.GetTag()) = lTag Then
                        deleteGraph = settings
                        deleteGraph.SetProperties(enuTrendlineProp.enuLinePropAlertEnabled, bEnable)
                        If (deleteGraph.Type = enuGraphType.enuGraphTypeEights) Then
                            deleteGraph.SetProperties(VTGraphs110.CDrawEights.enuEightsProp.enuEightsPropAlertLine, nAlertLine)
                        End If
                        ' Replacing abGOTarget makes the append below store the changed settings
                        ' instead of the original bytes.
                        abGOTarget = deleteGraph.GetSettings()
                        bAddSetting = True
                    End If
                End If
                pgoTarget.AppendBlob(abGOTarget, sName)
            End While

            If bAddSetting Then
                abGOSrc = pgoTarget.BBlob
                SaveGO(sSymbol, sCountry, sExchange, nSymbolType, abGOSrc)
                Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)

                mcolGraphs.Remove(sKey)
                If mcolGraphNotify.ContainsKey(sKey) Then
                    If Not abGOSrc Is Nothing Then
                        mcolGraphs.Add(sKey, abGOSrc)
                    End If
                    colGraphNotify = mcolGraphNotify(sKey)
                    For Each oGraphNotify In colGraphNotify.Values
                        oGraphNotify.NotifyGraphChanged(deleteGraph)
                    Next
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Finds an instrument's blob from the symbol alone and returns, through the ByRef arguments,
    ''' the country, exchange and symbol type it is stored under; those arguments stay unchanged
    ''' when nothing is found. Returns True only for a blob that is not Nothing, so a cached Nothing
    ''' gives False. A caught exception also gives False.
    ''' </summary>
    Public Function GetGraphBlob(ByVal sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType, ByRef abData As Byte()) As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            abData = Nothing

            ' Check the graph if it is saved
            For i As Integer = 0 To mcolGraphs.Count - 1
                Dim sKey As String = mcolGraphs.Keys(i)
                If StrComp(sSymbol, Left(sKey, InStr(sKey, "|") - 1), vbTextCompare) = 0 Then
                    Dim sValues() As String = Split(sKey, "|")
                    sCountry = sValues(1)
                    sExchange = sValues(2)
                    nSymbolType = sValues(3)
                    abData = mcolGraphs(sKey)
                    Return (abData IsNot Nothing)
                End If
            Next
            ' With a single value, Seek matches on the first index field only, and the first row
            ' it finds is used.
            mrsGO.Index = "PrimaryKey"
            mrsGO.Seek("=", UCase(sSymbol))
            If Not mrsGO.NoMatch Then
                sCountry = mrsGO.Fields("Country").Value
                sExchange = mrsGO.Fields("Exchange").Value
                nSymbolType = mrsGO.Fields("SymbolType").Value
                Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)
                ' The entry is cached under the caller's symbol spelling with the stored country,
                ' exchange and type, so a later call with the same symbol finds it in the scan
                ' above.
                mcolGraphs.Add(sKey, mrsGO.Fields("GO").Value)
                abData = CType(mrsGO.Fields("GO").Value, Byte())
            End If
            Return (abData IsNot Nothing)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Joins the parts with "|" and writes the symbol type as its integer value. For symbol ABC,
    ''' country C1, exchange E1 and a type whose value is 2, the key is ABC|C1|E1|2. No part is
    ''' case-folded, and GetGraphBlob relies on the symbol being the text before the first "|".
    ''' </summary>
    Private Function Key(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymboltype As enuSymbolType) As String
        Return sSymbol & "|" & sCountry & "|" & sExchange & "|" & CInt(nSymboltype)
    End Function

End Class
