' Refreshes each stock's earnings date and consensus estimate in the symbols database from a web
' earnings calendar, for the US only. The last post date is kept in an Ini file tied to the
' symbols database. That date sets where the request starts and stops a second fetch on the same
' day. Exceptions accepted by FilterNativeException are logged rather than propagated.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modNumerics
Imports ZenveLor.modLocalize
Imports ZenveLor.Constants
Imports VelnoMex.modAppUtils
Imports VelnoMex.modStringUtils
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalSymbols
Imports ZenveLor.modErrorHandler
Imports VelnoMex.modAPIWrappers
Imports VelnoMex

Partial Public Class CBatchDownload
	
	Public Sub DownloadEarningsCalendar(ByVal bForce As Boolean, ByVal sSymbol As String) Implements ZenveLor.IOmniDataBatchDownload.DownloadEarningsCalendar
		Dim sErrString As String
		
		Dim adEarningsDate() As Date
		Dim adConsEsts() As Date
		Dim anConsensusEstimates() As Single
		Dim asSymbols() As String
		Dim dLastEarningsCalendarPostDate As Date
		Dim nSymbol As Integer
		Dim sSQL As String
		Dim dEarningsCalendarDate As Date
		Dim sActiveDate As String
		
		sErrString = String.Empty
		
		Try
			If goGlobals.gdbSymbols Is Nothing Then Exit Sub
			If String.Compare(GlobalCountry(), "US", True) <> 0 Then Exit Sub
			
			Using oWeb As VTWeb110.CWebComm = New VTWeb110.CWebComm()
				Using oIni As CIni = New CIni(goGlobals.gdbSymbols.Name, "Ini")
					' #1/2/1970# is the fallback when no date is stored, which the next check then
					' clamps to four months back.
					dLastEarningsCalendarPostDate = oIni.LoadData("Earnings Download", "Last Post Date", #1/2/1970#)
					
					' if the last post date is more than 4 month from the current date, it may be corrupt
					'   - start from current date - 4 months
					If dLastEarningsCalendarPostDate < Now.AddMonths(-4) OrElse bForce Then
						dLastEarningsCalendarPostDate = Now.AddMonths(-4)
					End If
					
					' The saved value is Today (midnight), so a later call that day sees Now.Date
					' equal to it and skips the fetch unless bForce is set.
					If bForce OrElse Now.Date > dLastEarningsCalendarPostDate Then
						If oWeb.GetEarningsCalendar(goSecurity.CustomerNumber, dLastEarningsCalendarPostDate, asSymbols, adEarningsDate, adConsEsts, anConsensusEstimates, dEarningsCalendarDate, sActiveDate) Then
							If Not asSymbols Is Nothing Then
								For nSymbol = 0 To asSymbols.Length - 1
									' An empty sSymbol updates every returned symbol; otherwise
									' only the case-insensitive match is written.
									If sSymbol.Length = 0 OrElse String.Compare(asSymbols(nSymbol), sSymbol, True) = 0 Then
										sSQL = String.Format("UPDATE [Stocks] SET [EarningsDate]=#{0}#, [ConsensusEstimate]={1} where [Symbol]='{2}'", _
											DateFormatToUS(adConsEsts(nSymbol)), _
											NumericToUS(anConsensusEstimates(nSymbol)), _
											SQLFixup(asSymbols(nSymbol)))
										goGlobals.gdbSymbols.Execute(sSQL)
									End If
								Next nSymbol
							End If
							
							' The post date advances only when GetEarningsCalendar returns True,
							' so a failed fetch is retried on the next call.
							goGlobals.EarningsPostDate = Today
							oIni.SaveData("Earnings Download", "Last Post Date", goGlobals.EarningsPostDate)
						End If
					End If
				End Using
			End Using
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrString)
			LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrString, False)
		End Try
	End Sub
	
End Class
