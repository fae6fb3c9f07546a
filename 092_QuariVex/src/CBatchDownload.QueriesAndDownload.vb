' Serves batch-download queries and jobs over goDBCD and the symbols databases. It reports
' last-updated dates, subscriptions and symbol-name lists, exports histories to MetaStock files,
' and repairs corrupted OmniScan cache records. DownloadOmniData tries distribution servers in
' turn for one symbol type, indexed by nTypeIndex into the per-type arrays (manSymbolType,
' madLastCompleteDate and the others). It calls BeginDownload and then EndDownload. BeginDownload
' stores its async state in moActiveDownload, and CallBackBatchDownload clears it when the
' transfer completes. Most public members log exceptions that pass FilterNativeException and
' return the function's default value.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modNumerics
Imports ZenveLor.modLocalize
Imports ZenveLor.Constants
Imports VelnoMex.modAppUtils
Imports VelnoMex.modStringUtils
Imports VelnoMex.modAPIWrappers
Imports ZenveLor.modOTError
Imports ZenveLor.modErrorHandler
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class CBatchDownload
	
	''' <summary>
	''' Returns #1/1/1900# when goDBCD is Nothing or the database is not installed. After a filtered
	''' exception it returns the default Date, because the function value is never assigned.
	''' </summary>
	Public Function QuotesLastUpdated(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Date Implements ZenveLor.IOmniDataBatchDownload.QuotesLastUpdated
		Dim sErrString As String
		
		sErrString = String.Empty
		
		Try
			If goDBCD Is Nothing OrElse Not goDBCD.IsDatabaseInstalled(sCountry, nSymbolType, True) Then
				QuotesLastUpdated = #1/1/1900#
				Exit Function
			End If
			
			QuotesLastUpdated = goDBCD.LastUpdatedDate(sCountry, nSymbolType)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrString)
			LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrString, False)
		End Try
	End Function
	
	''' <summary>
	''' Follows the same pattern as QuotesLastUpdated, and bData is passed straight through to
	''' goDBCD.
	''' </summary>
	Public Function SubscriptionsLastUpdated(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bData As Boolean) As Date Implements ZenveLor.IOmniDataBatchDownload.SubscriptionsLastUpdated
		Dim sErrString As String
		
		sErrString = String.Empty
		
		Try
			If goDBCD Is Nothing OrElse Not goDBCD.IsDatabaseInstalled(sCountry, nSymbolType, True) Then
				SubscriptionsLastUpdated = #1/1/1900#
				Exit Function
			End If
			
			SubscriptionsLastUpdated = goDBCD.SubscriptionsLastUpdatedDate(sCountry, nSymbolType, bData)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrString)
			LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrString, False)
		End Try
	End Function
	
	''' <summary>
	''' Returns an empty collection when the database is not installed or has no symbols database.
	''' It returns Nothing only after a logged exception.
	''' </summary>
	Public Function GetSubscriptions(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bData As Boolean) As QuariVex.CSubscriptionCollection
		Dim oDB As QuariVex.CClientDatabase
		Dim sErrString As String
		
		Dim oSubscriptions As CSubscriptionCollection
		
		sErrString = String.Empty
		
		Try
			oSubscriptions = New CSubscriptionCollection
			
			If goDBCD Is Nothing OrElse Not goDBCD.IsDatabaseInstalled(sCountry, nSymbolType, True) Then
				GetSubscriptions = oSubscriptions
				Exit Function
			End If
			
			oDB = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
			If Not oDB Is Nothing Then
				oSubscriptions.Load(oDB.Settings, bData)
			End If
			
			GetSubscriptions = oSubscriptions
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrString)
			LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrString, False)
		End Try
	End Function
	
	''' <summary>
	''' Fills asSymbols and asNames with the Symbol and Name of every row of the given type and
	''' returns the row count. The arrays can be longer than that count, so callers must rely on the
	''' returned value.
	''' </summary>
	Public Function GetSymbolNames(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef asSymbols() As String, ByRef asNames() As String) As Integer
		Dim sErrString As String
		
		Dim nSymbol As Integer
		Dim odr As OleDb.OleDbDataReader
		Dim sSQL As String
		Dim nSymbolCol As Integer
		Dim nNameCol As Integer
		Dim oDB As CClientDatabase
		
		sErrString = String.Empty
		
		Try
			InitializeDataGlobals(False, False)
			
			oDB = goDBCD.GetSymbolsDatabase(sCountry, nSymbolType)
			' The arrays are left untouched in this case, because the reset to empty comes
			' afterwards.
			If oDB Is Nothing Then
				GetSymbolNames = 0
				Exit Function
			End If
			
			' ReDim (-1) produces zero-length arrays, so the first row always triggers the growth
			' below.
			ReDim asSymbols(-1)
			ReDim asNames(-1)
			
			sSQL = String.Format("SELECT [Symbol], [Name] FROM [Symbols] WHERE [Type]={0}", CInt(nSymbolType))
			
			odr = oDB.GetDataReaderEx(sSQL)
			
			Try
				nSymbolCol = odr.GetOrdinal("Symbol")
				nNameCol = odr.GetOrdinal("Name")
				
				While odr.Read()
					' Capacity grows in blocks of 255. With nSymbol=0 and length 0, ReDim (254)
					' gives 255 slots. At nSymbol=255, ReDim (509) gives 510. Slots past the count
					' stay Nothing.
					If nSymbol >= asSymbols.Length Then
						ReDim Preserve asSymbols(nSymbol + 254)
						ReDim Preserve asNames(nSymbol + 254)
					End If
					asSymbols(nSymbol) = odr.GetString(nSymbolCol)
					asNames(nSymbol) = odr.GetString(nNameCol)
					nSymbol = nSymbol + 1
				End While
			Finally
				' Closes the reader even when GetString throws, for example on a DBNull Name.
				odr.Close()
			End Try
			
			GetSymbolNames = nSymbol
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrString)
			LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrString, False)
		End Try
	End Function
	
	''' <summary>
	''' Shows a progress form parented to hWndParent and builds a symbol list. The list is either
	''' every US symbol of the requested types (bAll) or the supplied atSymbols. Each symbol's daily
	''' history is then written through oFN into a per-symbol folder under sMetaStockPath.
	''' </summary>
	Public Sub ExportDataToMetastock(ByVal hWndParent As IntPtr, ByVal sMetaStockPath As String, ByVal nProfileMode As ZenveLor.enuProfileMode, ByVal anSymbolType() As ZenveLor.enuSymbolType, ByVal nNumSymbolTypes As Integer, ByVal bAll As Boolean, ByVal atSymbols() As ZenveLor.tSymbol, ByVal nNumSymbols As Integer)
		Dim sErrString As String
		
		Dim adEODDate() As Date
		Dim anEODOpen() As Single
		Dim anEODHigh() As Single
		Dim anEODLow() As Single
		Dim anEODClose() As Single
		Dim anEODVolume() As Single
		Dim anOpenInterest() As Single
		Dim atBars() As QuariVex.TypeBar
		Dim atSymbolsList() As QuariVex.TypeHistoryInfo
		Dim atSymbol() As QuariVex.TypeSymbol
		Dim nSymbolType As Integer
		Dim nNumBars As Integer
		Dim nFundOffset As Integer
		Dim nNumTypeSymbols As Integer
		Dim nNumSymbols2 As Integer
		Dim nSymbol As Integer
		Dim frm As QuariVex.frmBatchDownload
		Dim oFN As ZenveLor.INSLoadSave
		Dim sMSDirectory As String
		Dim tSymbol As QuariVex.TypeSymbol
		
		sErrString = String.Empty
		
		Try
			' Leaves before any form is created when the object was not initialized.
			If Not mbInitialized Then Exit Sub
			
			frm = New frmBatchDownload
			
			SetParent((frm.Handle), hWndParent)
			frm.Initialize("OmniData Downloader", Nothing)
			CenterWindow(frm.Handle, hWndParent, True)
			frm.ProgressFileEnabled = False
			frm.Show()
			
			' assemble the complete symbol list
			If bAll Then
				frm.SetStatusMessage(TL("Building the symbol list to export..."))
				' DoEvents lets the newly shown form paint before the possibly long list build.
				System.Windows.Forms.Application.DoEvents()
				For nSymbolType = 0 To nNumSymbolTypes - 1
					' The filtered list is always requested for "US", whatever the symbol types
					' passed.
					goDBCD.GetFilteredSymbolList("US", anSymbolType(nSymbolType), False, 0, 0, atSymbolsList, nNumTypeSymbols)
					If nNumTypeSymbols <> 0 Then
						' The array is extended by one type's count at a time, and copying starts
						' at the running total nNumSymbols2.
						ReDim Preserve atSymbol(nNumSymbols2 + nNumTypeSymbols)
						For nSymbol = 0 To nNumTypeSymbols - 1
							atSymbol(nNumSymbols2 + nSymbol) = atSymbolsList(nSymbol).tSymbol
						Next nSymbol
						nNumSymbols2 = nNumSymbols2 + nNumTypeSymbols
					End If
				Next nSymbolType
			Else
				' use the provided list
				ReDim atSymbol(nNumSymbols - 1)
				For nSymbol = 0 To nNumSymbols - 1
					atSymbol(nSymbol).FromOTSymbol(atSymbols(nSymbol))
				Next nSymbol
				nNumSymbols2 = nNumSymbols
			End If
			
			' export the data
			frm.SetStatusMessage(TL("Exporting data into MetaStock format..."))
			For nSymbol = 0 To nNumSymbols2 - 1
				tSymbol = atSymbol(nSymbol)
				
				' Date.MaxValue and Integer.MaxValue are passed as the limits. A symbol whose load
				' fails is skipped but still advances the progress bar.
				If LoadHistory(tSymbol, Date.MaxValue, Integer.MaxValue, atBars, nNumBars) Then
					sMSDirectory = sMetaStockPath & "\" & CFileDatabase.SymbolToPath(tSymbol.sSymbol)
					ConvertBarsToArrays(atBars, nNumBars, adEODDate, anEODOpen, anEODHigh, anEODLow, anEODClose, anEODVolume, anOpenInterest)
					Call oFN.SaveData(atSymbol(nSymbol).sSymbol, atSymbol(nSymbol).sCountry, atSymbol(nSymbol).sExchange, atSymbol(nSymbol).nType, atSymbol(nSymbol).sName, sMSDirectory, nProfileMode, ZenveLor.enuPeriodicity.enuPeriodDaily, 1, False, nNumBars, adEODDate, anEODOpen, anEODHigh, anEODLow, anEODClose, anEODVolume, anOpenInterest, nFundOffset, #1/1/1900#)
				End If
				
				' Progress is the share of symbols processed. With 10 symbols, after index 4 it
				' reads CInt(5 / 10 * 100) = 50.
				frm.SetProgressOverall((CInt((CDbl(nSymbol + 1) / CDbl(nNumSymbols2)) * 100#)))
				System.Windows.Forms.Application.DoEvents()
			Next nSymbol
			
			' The form is disposed only on normal completion.
			frm.Dispose()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrString)
			LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrString, False)
		End Try
	End Sub
	
	''' <summary>
	''' Returns -1 when OmniScan is not entitled, the database is set for partial batch download, or
	''' it is not installed. It returns 0 when there are no corrupted records, and otherwise the
	''' number of corrupted records found, even if the run is cancelled partway.
	''' </summary>
	Public Function FixOmniScanCache(ByVal sCountry As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Integer
		Dim sErrString As String
		
		Dim nCorruptedSymbols As Integer
		Dim adDateRecorded() As Date
		Dim anReason() As modPrilaVikStorage.enuCorruptedData
		Dim asReason() As String
		Dim atSymbol() As QuariVex.TypeSymbol
		Dim oFile As System.IO.BinaryWriter
		Dim nSymbol As Integer
		Dim dPerfStart As Long
		
		sErrString = String.Empty
		
		Try
			If Not gbOmniScanEntitled OrElse goDBCD.IsDatabaseSetForPartialBatchDownload(sCountry, manSymbolType(0)) Then
				FixOmniScanCache = -1
				Exit Function
			End If
			
			If Not goDBCD.IsDatabaseInstalled(sCountry, nSymbolType, True) Then
				Log("FixOmniScanCache: OmniData not installed for {0}:{1}. Exiting now.", sCountry, nSymbolType)
				FixOmniScanCache = -1
				Exit Function
			End If
			
			' Fills the parallel arrays (date, symbol, reason code, reason text) with one entry
			' per corrupted symbol.
			nCorruptedSymbols = goDBCD.GetSymbolCorruptedRecords(sCountry, nSymbolType, adDateRecorded, atSymbol, anReason, asReason)
			
			If nCorruptedSymbols = 0 Then
				FixOmniScanCache = 0
				Exit Function
			End If
			
			Log("Detected OmniScan Cache Corrupted Data ({0} symbols):", nCorruptedSymbols)
			
			dPerfStart = Now.Ticks
			
			' BeginWrite and EndWrite bracket every update, so each UpdateSymbolData call shares
			' the same writer oFile.
			oFile = goOneHistoryFile.BeginWrite()
			Try
				For nSymbol = 0 To nCorruptedSymbols - 1
					' The GoTo leaves the Try, so the Finally still runs EndWrite before done_sub.
					If ProcessIsCancelled() Then GoTo done_sub
					
					Log("Fixing {0},{1},{2},{3}...", atSymbol(nSymbol).ToString(), adDateRecorded(nSymbol), CType(anReason(nSymbol), modPrilaVikStorage.enuCorruptedData).ToString(), asReason(nSymbol))
					goOneHistoryFile.UpdateSymbolData(atSymbol(nSymbol), True, True, True, oFile)
					' A record is deleted only after its symbol is rewritten, so a cancelled or
					' failed run leaves the remaining records for the next call.
					goDBCD.DeleteSymbolCorruptedRecord(atSymbol(nSymbol))
				Next nSymbol
			Finally
				goOneHistoryFile.EndWrite(oFile)
			End Try
			
done_sub: 
			TraceTiming(dPerfStart, "Fixing " & nCorruptedSymbols.ToString & " corrupted symbols took ")
			
			If ProcessIsCancelled() Then
				Log("Fixing OmniScan Cache Corrupted Data process aborted.")
			Else
				Log("OmniScan Cache Corrupted Data fixed.")
			End If
			
			FixOmniScanCache = nCorruptedSymbols
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrString)
			LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrString, False)
		End Try
	End Function
	
	''' <summary>
	''' Downloads one symbol type's OmniData by trying each distribution server from the login
	''' result in order. It returns True only on a success that reports downloaded files. ex
	''' receives the last exception caught. User-abort and last-server failures are rethrown, while
	''' not-entitled errors end the call with False.
	''' </summary>
	Private Function DownloadOmniData(ByVal nTypeIndex As Integer, ByVal sUserId As String, ByVal oLoginRes As CGatewayConn.CLoginResult, ByVal oGateConn As CGatewayConn, ByVal oDistrConn As CDistributionConn, ByVal nTimeOut As Integer, ByVal dProgressFraction As Double, ByVal dDownloadSplitsDate As Date, ByVal bData As Boolean, ByRef ex As Exception) As Boolean
		Dim dPerfStart As Long
		Dim nIndex As Integer
		Dim sName As String
		Dim dToday As Date
		Dim nNumFilesDownloaded As Integer
		Dim nFullMonthDelta As Integer
		Dim nSavedProgressOverall As Integer
		Dim nSavedProgressFile As Integer
		Dim adDateRecorded() As Date
		Dim anFileTypesRequest() As QuariVex.modPrilaVikStorage.enuFileType
		Dim asFileNamesRequest() As String
		Dim asReasonsRequest() As String
		Dim oSymbolsDB As CClientDatabase
		Dim sQuotesPath As String
		Dim sFundsPath As String
		
		DownloadOmniData = False
		ex = Nothing
		
		sName = modPrilaVikStorage.SymbolTypeDisplayName(manSymbolType(nTypeIndex))
		
		' set up the database
		oSymbolsDB = goDBCD.GetSymbolsDatabase("US", manSymbolType(nTypeIndex))
		
		' Quote and fundamentals downloads land in per-type folders under the Updates subfolder of
		' msDataPath, created on demand.
		sQuotesPath = CFileDatabase.GetQuotesPath(msDataPath & "Updates", "US", manSymbolType(nTypeIndex))
		If Not DirectoryExists(sQuotesPath) Then MkDir(sQuotesPath)
		
		sFundsPath = CFileDatabase.GetFundamentalsPath(msDataPath & "Updates", "US", manSymbolType(nTypeIndex))
		If Not DirectoryExists(sFundsPath) Then MkDir(sFundsPath)
		
		dToday = Now.Date
		' The timeout grows by 30 seconds for each month beyond the first since the last complete
		' date. For 90 days, the delta is 3, so a 60 second timeout becomes 60 + 2 * 30 = 120.
		nFullMonthDelta = CInt(dToday.Subtract(madLastCompleteDate(nTypeIndex)).TotalDays / 30.0#)
		If nFullMonthDelta > 1 Then
			Log("DownloadOmniData", "Increased the download timeout from " & nTimeOut & " sec to " & (nTimeOut + (nFullMonthDelta - 1) * 30) & " sec.")
			nTimeOut = nTimeOut + (nFullMonthDelta - 1) * 30
		End If
		
		For nIndex = 0 To oLoginRes.asDistrServers.Length - 1
			Try
				If ProcessIsCancelled() Then Exit For
				
				' The progress values are saved so a failover can restore what the previous
				' attempt showed.
				nSavedProgressOverall = moFrm.ProgressOverall
				nSavedProgressFile = moFrm.ProgressFile
				
				DownloadStatusNotify(enuDownloadStatus.enuMessage, TL("Connecting to the distribution server..."))
				
				oDistrConn.Connect(oLoginRes.asDistrServers(nIndex), oLoginRes.anDistrPorts(nIndex), enuDataMode.enuEODBatch, sUserId, TimeSpan.FromSeconds(nTimeOut), oLoginRes.anDistrCookies(nIndex), True)
				
				If ProcessIsCancelled() Then Exit For
				
				moFrm.SetStatusMessageMinor(TL("Downloading Data for %1...", sName))
				
				dPerfStart = DateTime.Now.Ticks
				
				' The pending file requests (dates, names, types, reasons) are sent with the
				' download, and nNumFilesDownloaded starts from their count.
				nNumFilesDownloaded = goDBCD.GetFileRequests("US", manSymbolType(nTypeIndex), adDateRecorded, asFileNamesRequest, anFileTypesRequest, asReasonsRequest)
				
				' BeginDownload returns the async state object, which is kept in moActiveDownload
				' until CallBackBatchDownload clears it.
				moActiveDownload = CType(BeginDownload("US", manSymbolType(nTypeIndex), oGateConn, oDistrConn, bData, madLastCompleteDate(nTypeIndex), madLastUpdatedDate(nTypeIndex), madFundamentalsDate(nTypeIndex), madFundamentalsLastUpdated(nTypeIndex), madFundamentalsHistoryLastUpdated(nTypeIndex), dDownloadSplitsDate, maoSubscriptions(nTypeIndex), nNumFilesDownloaded, adDateRecorded, asFileNamesRequest, anFileTypesRequest, asReasonsRequest, sQuotesPath, oSymbolsDB.DatabaseVersion.ToString, oSymbolsDB.OmniScanVersion.ToString, oSymbolsDB.LastHistDate, goDBCD.IsDatabaseInstalled("US", manSymbolType(nTypeIndex), True), mbOmniDataFeedCurrent, nTimeOut, goGlobals.DownloadPremiumSubscriptions, goGlobals.DownloadCurrentFundamentals, goGlobals.DownloadHistoricalFundamentals, goGlobals.DownloadOptionsModelingData, dProgressFraction, New System.AsyncCallback(AddressOf CallBackBatchDownload), Nothing), CBatchDownload.CASyncStateDownloadDalriza)
				
				If ProcessIsCancelled() Then Exit For
				' EndDownload receives the same per-type date slots and subscriptions that went
				' into BeginDownload.
				EndDownload(moActiveDownload, madLastCompleteDate(nTypeIndex), madLastUpdatedDate(nTypeIndex), madFundamentalsDate(nTypeIndex), madFundamentalsLastUpdated(nTypeIndex), madFundamentalsHistoryLastUpdated(nTypeIndex), maoSubscriptions(nTypeIndex), nNumFilesDownloaded)
				
				' File requests are removed only after EndDownload returns without an exception.
				goDBCD.DeleteFileRequests("US", manSymbolType(nTypeIndex))
				
				' reset the partial batch download flag
				goDBCD.JustSetForPartialBatchDownload("US", manSymbolType(nTypeIndex)) = False
				
				Timing(dPerfStart, sName & ": Download quotes took ")
				
				' The result reflects nNumFilesDownloaded as it stands after EndDownload.
				DownloadOmniData = nNumFilesDownloaded > 0
				Exit Function
				
			Catch e As Exception
				' ex is overwritten on each failed server, so the caller sees the latest failure.
				ex = e
				
				Log("Download from " + oLoginRes.asDistrServers(nIndex) + " failed: " + e.Message)
				
				If CNSException.IsNSException(e, enuNSError.enuUserAbort) Then
					'  stop processing and let the user know
					Throw New CNSException(e.Message, e)
				End If
				
				If CNSException.IsNSException(e, enuNSError.enuNotEntitled) Then
					' If the NOT ENTITLED exception occurs within DownloadOmniData, it
					'   should be handled at a higher level. If it is thrown at this
					'   level, it should be ignored since it currently means that a
					'   a user does not have fundamentals, time & sales, or institutional
					'   ownership access.  This should not prevent the rest of the dalriza
					'   download from occuring.
					DownloadOmniData = False
					Exit Function
				End If
				
				DownloadStatusNotify(enuDownloadStatus.enuError, TL("Download failed: ") + e.Message)
				
				' On a non-final server, the saved progress is restored and the connection is
				' dropped, and the next iteration connects to the next server.
				If nIndex < oLoginRes.asDistrServers.Length - 1 Then
					'  still have servers to try.
					Log("Trying the next distribution server: " + oLoginRes.asDistrServers(nIndex + 1))
					
					'  let the user read the error message
					Threading.Thread.Sleep(1000)
					
					'  keep the download date the same so the original data is re-downloaded
					DownloadStatusNotify(enuDownloadStatus.enuMessage, TL("Trying the next distribution server..."))
					
					'  display the progress of the previous download
					moFrm.SetProgressOverall(nSavedProgressOverall)
					moFrm.SetProgressFile(nSavedProgressFile)
					
					'  give the user time to read the message
					Threading.Thread.Sleep(1000)
					
					'  disconnect from the server
					oDistrConn.Disconnect(True)
				Else
					' we tried all the servers
					If CNSException.IsNSException(e, enuNSError.enuTooManySymbols) Then
						' When every server has failed with too many symbols, the file requests
						' are discarded so they are not sent again.
						goDBCD.DeleteFileRequests("US", manSymbolType(nTypeIndex))
					End If
					
					Throw New VelnoMex.CException(Err.Number, e.Message, e)
				End If
			End Try
		Next nIndex
		
		' we tried all servers and we couldn't connect
		DownloadOmniData = False
	End Function
	
	''' <summary>
	''' Runs when the quote file transfer completes. It reports the transfer status and a completion
	''' notice, then clears moActiveDownload.
	''' </summary>
	Private Sub CallBackBatchDownload(ByVal oAsyncResult As System.IAsyncResult)
		Dim ar As CASyncStateDownloadDalriza
		
		ar = CType(oAsyncResult.AsyncState, CBatchDownload.CASyncStateDownloadDalriza)
		TransferStatusNotify(ar.Status)
		DownloadStatusNotify(enuDownloadStatus.enuDownloadComplete, "")
		
		moFrm.SetStatusMessageMinor(TL("%1: Download completed.", SymbolTypeDisplayName(ar.mnSymbolType)))
		
		moActiveDownload = Nothing
	End Sub
	
	''' <summary>
	''' Records the current overall progress and dProgressFraction in the async state. It attaches
	''' DalrizaTransferProgress to the connection and starts the quote file download, which reports
	''' through oCallback with the state object.
	''' </summary>
	Private Function BeginDownload(ByVal sCountry As String, ByVal nType As ZenveLor.enuSymbolType, ByVal oGateConn As CGatewayConn, ByVal oDistrConn As CDistributionConn, ByVal bData As Boolean, ByVal dLastCompleteDate As Date, ByVal dLastUpdateDate As Date, ByVal dFundamentalsDate As Date, ByVal dFundamentalsLastUpdated As Date, ByVal dFundamentalsHistoryLastUpdated As Date, ByVal dSplitsDownloadDate As Date, ByVal colSubscriptions As CSubscriptionCollection, ByVal nNumFilesRequest As Integer, ByVal adDateRecorded() As Date, ByVal asFileNamesRequest() As String, ByVal anFileTypesRequest() As QuariVex.modPrilaVikStorage.enuFileType, ByVal asReasonsRequest() As String, ByVal sDownloadPath As String, ByVal sDBVersion As String, ByVal sOSVersion As String, ByVal dDataCDDate As Date, ByVal bOmniDataCDInstalled As Boolean, ByVal bOmniDataFeedSelected As Boolean, ByVal nTimeOut As Integer, ByVal bDownloadPremiumSubscriptions As Boolean, ByVal bDownloadCurrentFundamentals As Boolean, ByVal bDownloadHistoricalFundamentals As Boolean, ByVal bDownloadOptionsModelingData As Boolean, ByVal dProgressFraction As Double, ByVal oCallback As System.AsyncCallback, ByVal oState As Object) As System.IAsyncResult
		
		Dim ar As CBatchDownload.CASyncStateDownloadDalriza
		
		' The state records moFrm.ProgressOverall at the start, alongside dProgressFraction, for
		' use during the transfer.
		ar = New CBatchDownload.CASyncStateDownloadDalriza(nType, oGateConn, oDistrConn, dProgressFraction, moFrm.ProgressOverall, oCallback, oState)
		DownloadStatusNotify(enuDownloadStatus.enuMessage, TL(IIf(bData, "%1: Downloading data...", "%1: Downloading subscriptions data..."), SymbolTypeDisplayName(ar.mnSymbolType)))
		AddHandler oDistrConn.TransferProgress, AddressOf DalrizaTransferProgress
		ar.Result = CType(oDistrConn.BeginDownloadQuoteFiles(sCountry, nType, bData, dLastCompleteDate, dLastUpdateDate, dFundamentalsDate, dFundamentalsLastUpdated, dFundamentalsHistoryLastUpdated, dSplitsDownloadDate, colSubscriptions, nNumFilesRequest, adDateRecorded, asFileNamesRequest, anFileTypesRequest, asReasonsRequest, sDownloadPath, sDBVersion, sOSVersion, dDataCDDate, bOmniDataCDInstalled, bOmniDataFeedSelected, TimeSpan.FromSeconds(nTimeOut), bDownloadPremiumSubscriptions, bDownloadCurrentFundamentals, bDownloadHistoricalFundamentals, bDownloadOptionsModelingData, oCallback, ar), CDistributionConn.CDownloadQuoteFilesResult)
		Return ar
	End Function
	
End Class
