' Supplies the helper types and routines behind a COM-visible batch download class. Two nested
' async-state classes carry the symbol type, connections and progress settings between the start
' and completion of an asynchronous step, and CMultiBars collects bars for one symbol in a growing
' array. DownloadFile shows a progress form and fetches a URL asynchronously through CInet. It
' then polls a shared CDownloadStatus that the DownloadProgress and DownloadComplete handlers fill
' in, while mbUserAbort records a user cancel. The remaining routines prepare symbol databases:
' marking them for partial download, inserting an extra symbol type after stocks, and queueing
' history requests for focus-list symbols.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports VTNDSServices110
Imports VTVendorUtils110
Imports VTWeb110
Imports System.IO
Imports VTOmniVestAPI110
Imports System.Collections.Specialized
Imports System.Threading

<
ComClass(CBatchDownload.ClassId, CBatchDownload.InterfaceId, CBatchDownload.EventsId)> _
Partial Public Class CBatchDownload
    Implements IOmniDataBatchDownload

    ''' <summary>
    ''' These three GUIDs are the identities COM clients register against, so they must stay fixed
    ''' for existing registrations to keep resolving this class.
    ''' </summary>
    Public Const ClassId As String = "765AC031-86C9-47FA-96EE-F067AA4DF0C3"
    Public Const InterfaceId As String = "00E581C6-BB4C-4B49-9A0E-2AD51BC1D7C6"
    Public Const EventsId As String = "0FB859B8-0790-4BFC-9601-153BD869F2EA"

    ''' <summary>
    ''' DownloadFile clears this flag before each download, and its wait loop stops as soon as the
    ''' flag is True. The flag alone decides DownloadFile's return value; the progress form's cancel
    ''' delegate points at AbortDownloadDalriza.
    ''' </summary>
    Private mbUserAbort As Boolean

    ''' <summary>
    ''' Zero is enuDone, which is the value a fresh async state starts with; the negative value
    ''' marks an error and the positive values name the next step to perform.
    ''' </summary>
    Private Enum enuTransferStatus
        enuError = -1
        enuDone = 0
        enuEvolveDownloadGateConn = 1 'Re-establish connection to Gateway (for downloads)
        enuEvolveUnzipFiles = 2   'Unzip files
        enuEvolveDownloadDistrConn = 3 'Re-establish connection to Downloads server
        enuEvolveDownload = 4     'Download file (for evolve login)
    End Enum

    ''' <summary>
    ''' Async state for one quote-file download. It keeps the gateway and distribution connections
    ''' and the progress settings together so the step that finishes the download has them at hand.
    ''' </summary>
    Private Class CASyncStateDownloadDalriza
        Inherits CNSAsyncResult

        Friend mnSymbolType As ZenveLor.enuSymbolType
        Private moGateConn As CGatewayConn
        Private moDistrConn As CDistributionConn
        Private moResult As CDistributionConn.CDownloadQuoteFilesResult
        Private mnStatus As enuTransferStatus
        Private msDownloadPath As String
        ''' <summary>
        ''' The progress fields are Friend, so code in the enclosing class reads or changes them
        ''' directly rather than through properties.
        ''' </summary>
        Friend mdProgressFraction As Double
        Friend mnProgressInitial As Integer

        ''' <summary>Download</summary>
        Public Sub New(ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oGateConn As CGatewayConn, ByVal oDistrConn As CDistributionConn, _
                       ByVal dProgressFraction As Double, ByVal nProgressInitial As Integer, ByVal oCallback As AsyncCallback, ByVal oState As Object)
            MyBase.New(oState, oCallback)
            mnSymbolType = nSymbolType
            moGateConn = oGateConn
            moDistrConn = oDistrConn
            ' Starts at enuDone, so a state nobody advances reads as finished rather than as an
            ' error.
            mnStatus = enuTransferStatus.enuDone
            mdProgressFraction = dProgressFraction
            mnProgressInitial = nProgressInitial
        End Sub

        ''' <summary>
        ''' Only the Result reference is released here; the two connections are left to whoever
        ''' passed them in.
        ''' </summary>
        Public Sub Dispose()
            moResult = Nothing
        End Sub

        Public Property Result() As CDistributionConn.CDownloadQuoteFilesResult
            Get
                Return moResult
            End Get
            Set(ByVal value As CDistributionConn.CDownloadQuoteFilesResult)
                moResult = value
            End Set
        End Property

        Public Property Status() As enuTransferStatus
            Get
                Return mnStatus
            End Get

            Set(ByVal Value As enuTransferStatus)
                mnStatus = Value
            End Set
        End Property

        Public ReadOnly Property DownloadPath() As String
            Get
                Return msDownloadPath
            End Get
        End Property

        Public ReadOnly Property GateConn() As CGatewayConn
            Get
                Return moGateConn
            End Get
        End Property

        Public ReadOnly Property DistrConn() As CDistributionConn
            Get
                Return moDistrConn
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Async state for a history update; every value is fixed in the constructor and exposed
    ''' read-only, and Dispose has nothing to release.
    ''' </summary>
    Private Class CASyncStateHistUpdate
        Inherits CNSAsyncResult

        Private mnSymbolType As ZenveLor.enuSymbolType
        Private mbData As Boolean
        Private mdProgressFraction As Double
        Private mdUpdateDate As Date

        Public Sub New(ByVal oState As Object, ByVal oCallback As AsyncCallback, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bData As Boolean, ByVal dProgressFraction As Double, ByVal dUpdateDate As Date)
            MyBase.New(oState, oCallback)
            mnSymbolType = nSymbolType
            mbData = bData
            mdProgressFraction = dProgressFraction
            mdUpdateDate = dUpdateDate
        End Sub

        Public ReadOnly Property SymbolType() As enuSymbolType
            Get
                Return mnSymbolType
            End Get
        End Property

        Public ReadOnly Property Data() As Boolean
            Get
                Return mbData
            End Get
        End Property

        Public ReadOnly Property ProgressFraction() As Double
            Get
                Return mdProgressFraction
            End Get
        End Property

        Public ReadOnly Property UpdateDate() As Date
            Get
                Return mdUpdateDate
            End Get
        End Property

        Public Sub Dispose()
        End Sub
    End Class

    ''' <summary>Progress state of an asynchronous file download.</summary>
    Private Class CDownloadStatus
        ''' <summary>
        ''' DownloadProgress and DownloadComplete write these fields, and the DownloadFile loop
        ''' polls them to update the form and decide when to stop.
        ''' </summary>
        Public Complete As Boolean
        Public Canceled As Boolean
        Public BytesReceived As Long
        Public TotalBytesToReceive As Long
        Public ProgressPercentage As Integer
    End Class

    ''' <summary>Helper class to store a series of quotes for a single symbol for efficient appending.</summary>
    Private Class CMultiBars
        Private mtSymbol As TypeSymbol          'Symbol record for the symbol
        Private matBars() As TypeBar            'Bar data, ordered from least recent (lowest subsript) to most recent (highest subscript)
        Private mnNumBars As Integer            'Number of quotes presently in matBars()
        Private mnCapacity As Integer           'Number of bars' space originally requested for

        ''' <summary>Constructor; sets up a storage space for nCapacity quotes of the
        ''' specified symbol.</summary>
        Public Sub New(ByVal tSymbol As TypeSymbol, ByVal nCapacity As Integer)
            mtSymbol = tSymbol
            mnCapacity = nCapacity
            mnNumBars = 0
            ' ReDim takes the upper bound, so this gives exactly nCapacity slots; a capacity of 0
            ' gives an empty array that AddBar grows on the first add.
            ReDim matBars(nCapacity - 1)
        End Sub

        ''' <summary>Returns the symbol for this symbol history.</summary>
        Public ReadOnly Property Symbol() As TypeSymbol
            Get
                Return mtSymbol
            End Get
        End Property

        ''' <summary>Returns the number of quotes currently contained in Bars().</summary>
        Public ReadOnly Property NumBars() As Integer
            Get
                Return mnNumBars
            End Get
        End Property

        ''' <summary>Returns the quote data in this symbol history.</summary>
        Public ReadOnly Property Bars() As TypeBar()
            Get
                ' Returns the whole backing array, which can be longer than NumBars; only the
                ' first NumBars entries hold real bars.
                Return matBars
            End Get
        End Property

        ''' <summary>Adds a new bar to those being kept in Bars()</summary>
        Public Sub AddBar(ByVal tBar As TypeBar, ByVal bSort As Boolean)
            ' When full, the array grows by the original capacity plus one. With capacity 100, the
            ' 101st bar triggers ReDim Preserve(200), giving 201 slots.
            If (mnNumBars >= matBars.Length) Then
                ReDim Preserve matBars(mnNumBars + mnCapacity)
            End If
            matBars(mnNumBars) = tBar
            mnNumBars += 1
            ' Only the filled prefix is sorted, using TypeBar's own comparison; with bSort True
            ' every add re-sorts all bars so far.
            If (bSort AndAlso mnNumBars > 0) Then
                Array.Sort(matBars, 0, mnNumBars)
            End If
        End Sub
    End Class

#Region " Implementation of Interface Methods "

    ''' <summary>
    ''' The symbols database comes from goDBCD when it exists; otherwise a temporary CFileDatabase
    ''' is opened, and the Finally block terminates it. Nothing changes when the flag already equals
    ''' bSet.
    ''' </summary>
    Private Sub SetForPartialBatchDownload(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bSet As Boolean)
        Dim oFileDB As CFileDatabase = Nothing
        Try
            Dim dbSymbols As CClientDatabase
            If goDBCD IsNot Nothing Then
                dbSymbols = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
            Else
                oFileDB = New CFileDatabase(nSymbolType)
                oFileDB.Initialize(gsRootPath, sCountry, True, False, False, False, False)
                dbSymbols = oFileDB.GetSymbolsDatabase(sCountry, nSymbolType)
            End If
            If dbSymbols IsNot Nothing AndAlso dbSymbols.IsSetForPartialBatchDownload <> bSet Then
                dbSymbols.IsSetForPartialBatchDownload = bSet
                ' A copy is made only if no original exists, so repeated toggling keeps the first
                ' snapshot rather than overwriting it.
                Dim sOriginalPath As String = CFileDatabase.GetSymbolsDatabaseName(gsRootPath, sCountry, nSymbolType, CFileDatabase.enuDatabaseType.enuOriginal)
                If Not File.Exists(sOriginalPath) Then
                    File.Copy(dbSymbols.DBPath, sOriginalPath)
                End If
                ' LastUpdatedDate becomes today's daily trade date and LastCompleteDate the
                ' previous trade date; the history date is set equal to the last complete date.
                dbSymbols.LastUpdatedDate = goTradePeriodMgr.DefaultTP(ZenveLor.enuPeriodicity.enuPeriodDaily, 1).MakeTradeDate(DateTime.Now)
                dbSymbols.LastCompleteDate = goTradePeriodMgr.DefaultTP(ZenveLor.enuPeriodicity.enuPeriodDaily, 1).PrevTradeDate(DateTime.Now)
                dbSymbols.LastHistDate = dbSymbols.LastCompleteDate
                dbSymbols.LastHistUpdateDate = Now
                dbSymbols.JustSetForPartialDownload = True
            End If
        Finally
            If oFileDB IsNot Nothing Then
                oFileDB.Terminate()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows a progress form parented to and centred on the application window, then loops until
    ''' the download completes, WebClient reports a cancel, or the user aborts. Only a user abort
    ''' makes it return False; a finished or WebClient-canceled download returns True.
    ''' </summary>
    Private Function DownloadFile(ByVal sTitle As String, ByVal sURL As String, ByVal sLocalFile As String) As Boolean
        Dim frmDownload As frmBatchDownload
        Dim oStatus As CDownloadStatus
        Dim oInet As New CInet(30000, False)
        oStatus = New CDownloadStatus
        frmDownload = New frmBatchDownload
        mbUserAbort = False
        modAppUtils.SetParent(frmDownload.Handle, gnAppWindow)
        frmDownload.Initialize(sTitle, New frmBatchDownload.DelegateCancel(AddressOf AbortDownloadDalriza))
        modAppUtils.CenterWindow(frmDownload.Handle, gnAppWindow, True)
        frmDownload.ProgressFileEnabled = False
        frmDownload.Show()
        Dim oClient As System.Net.WebClient = Nothing
        Try
            ' oStatus is passed as the user token, so both event handlers receive this same object
            ' through e.UserState.
            oClient = oInet.FileDownloadAsync(sURL, sLocalFile, oStatus, New System.Net.DownloadProgressChangedEventHandler(AddressOf DownloadProgress), New System.ComponentModel.AsyncCompletedEventHandler(AddressOf DownloadComplete))
            While Not oStatus.Complete And Not oStatus.Canceled And Not mbUserAbort
                ' Integer division shows whole kilobytes; 1,536,000 of 3,072,000 bytes shows as
                ' 1500 of 3000. An unknown total of -1 shows as 0.
                frmDownload.SetStatusMessage(String.Format("Downloading {0} of {1} KBytes...", oStatus.BytesReceived \ 1024L, oStatus.TotalBytesToReceive \ 1024L))
                frmDownload.SetProgressOverall(oStatus.ProgressPercentage)
                ' DoEvents keeps the form responsive so its cancel button can run; it also lets
                ' WebClient events queued to this thread reach the handlers.
                Thread.Sleep(1)
                System.Windows.Forms.Application.DoEvents()
            End While
        Finally
            ' The client is canceled before disposal so an unfinished transfer stops when the loop
            ' exits early or an exception escapes.
            frmDownload.Dispose()
            If oClient IsNot Nothing Then
                oClient.CancelAsync()
                oClient.Dispose()
            End If
            oInet.Dispose()
        End Try
        Return Not mbUserAbort
    End Function

    ''' <summary>
    ''' Copies the byte counts and percentage into the CDownloadStatus given as the user token.
    ''' Exceptions that the native filter accepts are logged with native stack details; others
    ''' propagate.
    ''' </summary>
    Private Sub DownloadProgress(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oStatus As CDownloadStatus = CType(e.UserState, CDownloadStatus)
            oStatus.BytesReceived = e.BytesReceived
            oStatus.TotalBytesToReceive = e.TotalBytesToReceive
            oStatus.ProgressPercentage = e.ProgressPercentage
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Complete is set for every ending, including errors, so the wait loop in DownloadFile always
    ''' exits; Canceled mirrors the WebClient flag.
    ''' </summary>
    Private Sub DownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oStatus As CDownloadStatus = CType(e.UserState, CDownloadStatus)
            oStatus.Complete = True
            oStatus.Canceled = e.Cancelled
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns -1 after logging when the remote size lookup throws, so callers treat negative sizes
    ''' as unknown.
    ''' </summary>
    Private Function GetFileSize(ByVal sURL As String) As Long
        Dim nSize As Long
        Try
            nSize = CInet.RemoteFileSize(sURL, 5)
        Catch ex As Exception
            modOTError.Log("CInet.RemoteFileSize for " & sURL & " failed: " & ex.Message)
            nSize = -1L
        End Try
        Return nSize
    End Function

    ''' <summary>
    ''' Inserts enuSymbolTypeOptionableEquityV2 directly after the first stock entry. For example,
    ''' [Stock, Fund] with a count of 2 becomes [Stock, OptionableEquityV2, Fund] with a count of 3.
    ''' Entries past nNumSymbolTypes are dropped by the ReDim.
    ''' </summary>
    Private Sub AdjustSymbolTypes(ByRef anSymbolType() As enuSymbolType, ByRef nNumSymbolTypes As Integer)
        'VtNasdaq.dat files contain both Nasdaq issues and NYSE Arca issues.
        'However the VT MDB splits all of these out into separate symbol databases, nasdaq.mdb, nysearca.mdb etc.
        'However for NS I want to combine them into a single symbol type.
        'So intercept the call here to process files for enuSymbolTypeCL i.e. nasdaq.mdb
        'and redirect.
        If (Not goSecurity.AuthorizedOptionsModule2) Then Return
        For nType As Integer = 0 To nNumSymbolTypes - 1
            If (anSymbolType(nType) = enuSymbolType.enuSymbolTypeStock) Then
                ReDim Preserve anSymbolType(nNumSymbolTypes)
                Array.Copy(anSymbolType, nType + 1, anSymbolType, nType + 2, nNumSymbolTypes - nType - 1)
                anSymbolType(nType + 1) = enuSymbolType.enuSymbolTypeOptionableEquityV2
                nNumSymbolTypes += 1
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the second dot-separated part when the name has three or more parts, so
    ''' "VtNasdaq.sub1.dat" gives "sub1" and "VtNasdaq.dat" gives the default.
    ''' </summary>
    Private Function ParseSubscriptionName(ByVal sFileName As String, ByVal sDefaultSubscription As String) As String
        Dim sSplit() As String = sFileName.Split(New Char() {"."c})
        If sSplit.Length <= 2 Then
            Return sDefaultSubscription
        Else
            Return sSplit(1)
        End If
    End Function

    ''' <summary>
    ''' Returns False for every symbol type, so any path gated on it never allows a partial batch
    ''' download.
    ''' </summary>
    Private Function AllowPartialBatchDownload(ByVal nSymbolType As enuSymbolType) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Always replaces colSymbols with a new collection, so callers get an empty one on early
    ''' return. A history file request is queued for each focus-list row under the nSymbolType
    ''' argument, not the row's Type.
    ''' </summary>
    Private Sub AddSymbolHistoryRequestsforProfile(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef colSymbols As System.Collections.Specialized.StringCollection)

        colSymbols = New System.Collections.Specialized.StringCollection

        If goGlobals.gdbProfile Is Nothing Then
            Return
        End If

        Dim dbSymbols As QuariVex.CClientDatabase = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
        If dbSymbols Is Nothing Then
            Return
        End If

        ' The recordset is forward-only and read-only, and the Finally block closes it even when a
        ' row fails to convert.
        Dim dbs As dao.Recordset = goGlobals.gdbProfile.OpenRecordset("SELECT [Symbol],[Country],[Exchange],[Type] FROM [FocusList]", dao.RecordsetTypeEnum.dbOpenForwardOnly, dao.RecordsetOptionEnum.dbReadOnly)
        Try
            While Not dbs.EOF
                Dim tSym As New TypeSymbol(CStr(dbs.Fields("Symbol").Value), CStr(dbs.Fields("Country").Value), CStr(dbs.Fields("Exchange").Value), CType(CInt(dbs.Fields("Type").Value), ZenveLor.enuSymbolType))
                Dim dtNow As Date = Now()
                ' Recently downloaded symbols are skipped only when the database was updated
                ' within the last 10 days; at 12 days, every focus-list row is requested again.
                If dtNow.Subtract(dbSymbols.LastUpdatedDate).TotalDays <= 10 Then
                    'See if symbol was downloaded recently
                    If dbSymbols.SymbolDownloaded(tSym.sSymbol) Then
                        ' The row must be advanced before Continue While, or the loop would read
                        ' the same row forever.
                        dbs.MoveNext()
                        Continue While
                    End If
                End If
                goDBCD.AddFileRequest(sCountry, nSymbolType, modPrilaVikStorage.enuFileType.enuHistory, goDBUpdates.GetHistoryFileName(tSym), "User Delete Data")
                colSymbols.Add(tSym.sSymbol)

                dbs.MoveNext()
            End While
        Finally
            dbs.Close()
        End Try

    End Sub

#End Region

End Class
