' Runs the OmniData history update as a pool worker thread. StartThread hands UpdateHistoryThread
' to the base CThread. That method leaves early unless a stock or fund database is installed.
' Otherwise it counts the quote files waiting in the Updates folder, repairs the OmniScan stock
' cache, and runs the batch history update only when enough quote files exist. Errors, including a
' user abort raised when MustStop is seen, are stored in moException and CThreadPool.LastErrNumber
' instead of escaping. StopThread aborts the batch download before stopping the thread, so a long
' update can return.
Imports ZenveLor
Imports VTVBA110
Imports VelnoMex
Imports QuariVex
Imports dao
Imports System.Windows.Forms
Imports System.Diagnostics
Imports System.IO

Public Class CUpdateHistory
	Inherits CThread

	''' <summary>
	''' Shared between the worker thread and StopThread, which calls AbortUpdateHistory on it from
	''' the caller's thread.
	''' </summary>
	Private moBatchDownload As New CBatchDownload
	Private moOmniScans As New COmniScans
    Private msDataPath As String
    Private mbSilent As Boolean
    Private mbForceUpdate As Boolean

    Public Sub New(ByVal sDataPath As String, ByVal bSilent As Boolean, ByVal bForceUpdate As Boolean)
        MyBase.New("", "Update History", True)

        msDataPath = sDataPath
        mbSilent = bSilent
        mbForceUpdate = bForceUpdate
    End Sub

    Private Sub UpdateHistoryThread()
        Dim nError As Long
        Dim nNumStockFiles As Integer
        Dim nNumFundFiles As Integer
        Dim oFileDB As New CFileDatabase
        ' Index 0 is stocks and index 1 is funds; bOMFSymbols and bRecalcSymbols are parallel
        ' arrays over these same two indexes.
        Dim eSymbolTypes(1) As enuSymbolType
        Dim bOMFSymbols() As Boolean
        Dim bRecalcSymbols() As Boolean

        eSymbolTypes(0) = enuSymbolType.enuSymbolTypeStock
        eSymbolTypes(1) = enuSymbolType.enuSymbolTypeFund

        ReDim bOMFSymbols(1)
        bOMFSymbols(0) = False
        bOMFSymbols(1) = False

        ReDim bRecalcSymbols(1)
        bRecalcSymbols(0) = True
        bRecalcSymbols(1) = True

        Dim oUtility As New VelnoMex.CUtility

        'Check if any of the symbol database is installed in the OmniData CD first
        Dim bInstalled As Boolean = False
        ' Stops at the first installed type, so one installed database of either kind is enough to
        ' continue.
        For i As Integer = 0 To eSymbolTypes.Length - 1 Step 1
            If CFileDatabase.IsDatabaseInstalled(gsRootPath, gsUS, eSymbolTypes(i), True) = True Then
                bInstalled = True
                Exit For
            End If
        Next i

        If bInstalled = False Then
            'No stock or fund file installed from the OmniData CD.  Don't bother updating History
            Log("UpdateHistoryThread: OmniData CD not installed, exiting now.")
            Exit Sub
        End If

        ' Set only after the install check, so the early exit above leaves no engine to clear; it
        ' is cleared again near the end.
        oUtility.SetDBEngine(New DBEngine)

        Log("Starting Update History/Cache File Checking Process...")
        ' Terminate runs in the Finally even if GetFileInfo throws, so the Updates database is
        ' never left initialized.
        oFileDB.Initialize(msDataPath & "\Updates", gsUS, False, False, False, False, False)
        Try
            'Check if there are enough files to update history
            'we don't need to worry if OmniData CD (has enough file) has already been tested
            oFileDB.GetFileInfo(enuFileType.enuQuote, gsUS, enuSymbolType.enuSymbolTypeStock, Nothing, False, Nothing, nNumStockFiles)
            oFileDB.GetFileInfo(enuFileType.enuQuote, gsUS, enuSymbolType.enuSymbolTypeFund, Nothing, False, Nothing, nNumFundFiles)
        Finally
            oFileDB.Terminate()
        End Try

        'New system, stocks, funds, or both updates can be downloaded, so either 5 stocks or
        'funds should be enough to download without asking too many files info form NIM server.
        Dim bEnoughFiles As Boolean = (nNumStockFiles >= CBatchDownload.MAX_NUM_QUOTE_FILES) Or _
                (nNumFundFiles >= CBatchDownload.MAX_NUM_QUOTE_FILES)

        ' The last argument is the inverse of bEnoughFiles, so the batch download is told when the
        ' local quote files are too few.
        moBatchDownload.Initialize(msDataPath, "", "", Not bEnoughFiles)
        moOmniScans.Initialize("", enuSymbolType.enuSymbolTypeStock, True)
        ' Only the stock slot follows the OmniScan entitlement; the fund slot stays False.
        bOMFSymbols(0) = gbOmniScanEntitled

        Try
            If MustStop Then
                Throw New CNSException(enuNSError.enuUserAbort, "UpdateHistory aborted")
            End If
            ' The cache repair runs whether or not there are enough files, and its count is only
            ' acted on after the update below.
            Dim nNumCacheFilesCorrupted As Integer = moBatchDownload.FixOmniScanCache(gsUS, enuSymbolType.enuSymbolTypeStock)
            If MustStop Then
                Throw New CNSException(enuNSError.enuUserAbort, "UpdateHistory aborted")
            End If
            If bEnoughFiles Then
                moBatchDownload.UpdateHistory(eSymbolTypes, bOMFSymbols, bRecalcSymbols, True, eSymbolTypes.Length, mbSilent, mbForceUpdate, True)
            Else
                Log(String.Format("Data Maintenance Update History not performed: Not enough files for an history update ({0} stock files, {1} fund files).", nNumStockFiles, nNumFundFiles))
            End If

            ' Thrown after the update so the history still gets updated. The repair is then
            ' reported as bad data, stamped with the CD's last history date.
            If nNumCacheFilesCorrupted > 0 Then
                Dim oserverdate As DateTime = goDBCD.LastHistDate(gsUS, enuSymbolType.enuSymbolTypeStock)
                Dim oDate As Date = oserverdate.Date
                Throw New CNSException(enuNSError.enuBadData, String.Format("CD={0}. OmniScan Cache file corrupted (fixed {1} symbols)", CFileDatabase.DateFormatToUS(oDate), nNumCacheFilesCorrupted))
            End If
        Catch ex As CNSException
            ' Keeps the failure on the thread object and in the pool's last error number, so the
            ' caller can report it after the threads finish.
            CThreadPool.LastErrNumber = ex.ErrorCode
            moException = ex
        Catch ex As Exception
            CThreadPool.LastErrNumber = Err.Number
            moException = ex
        Finally
            ' Runs on every path after both objects were initialized, including abort and error.
            moOmniScans.Terminate()
            moBatchDownload.Terminate()
        End Try

        Me.Dispose()

        oUtility.SetDBEngine(Nothing)

        Log("Exiting Update History/Check Cache File Process.")
    End Sub

    Public Overrides Sub StartThread()
        MyBase.StartThread(AddressOf UpdateHistoryThread)
    End Sub

    Public Overrides Sub StopThread()
        ' Aborting first lets a running UpdateHistory call return, so the base stop does not wait
        ' on it.
        moBatchDownload.AbortUpdateHistory(False)
        MyBase.StopThread()
    End Sub
End Class
