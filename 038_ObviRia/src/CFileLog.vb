' Writes an application log through shared state, keeping a text log and a companion .DAT file for
' raw byte data. One of the Initialize overloads must be called before any logging, because the
' first call sets the path, file name, lock and header. Later calls only bump a reference count,
' and Terminate closes the files when that count drops back to zero. Every public logging method
' funnels into LogEntry or Log, which take the writer lock and call UpdateFiles to open or roll
' over the files before writing. In auto-name mode the files are named after the most recent
' Monday, so they change weekly.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils
Imports VelnoMex.modStringUtils
Imports System.Reflection
Imports System.Diagnostics
Imports ZenveLor.modOTDefs
Imports System.IO
Imports System.Text

<System.Runtime.InteropServices.ComVisible(False)> Public Class CFileLog

	''' <summary>
	''' Created with the executable's name, so its level comes from configuration; only the Trace*
	''' methods read it.
	''' </summary>
	Private Shared mtsTraceSwitch As TraceSwitch
	Private Shared msHeader As String
	Private Shared msLogPath As String
	Private Shared msLogName As String
	''' <summary>
	''' When True, the file name comes from GetFileNameAuto, error entries are written as single CSV
	''' lines, and the log file gets a ".LOG" extension.
	''' </summary>
	Private Shared mbAutoFileName As Boolean
	''' <summary>
	''' Writer lock taken around every file write and close, so callers on other threads cannot
	''' interleave lines.
	''' </summary>
	Private Shared moLogLock As VelnoMex.CNSLock
	Private Shared moLogFile As StreamWriter
	''' <summary>
	''' Receives the raw bytes of entries; each CSV line records the offset at which its bytes
	''' start.
	''' </summary>
	Private Shared moDatFile As StreamWriter
	''' <summary>
	''' Number of Initialize calls not yet matched by Terminate; zero means not initialized, and
	''' GetLogFileName throws in that state.
	''' </summary>
	Private Shared mnRefCount As Integer
	''' <summary>
	''' Sticky flag: once any Error-type entry is logged it stays True until a fresh first
	''' Initialize.
	''' </summary>
	Private Shared mbErrorsOccured As Boolean

	Public Shared ReadOnly Property ErrorsOccured() As Boolean
		Get
			Dim sNativeInfo As String = String.Empty
			Try
				' Reports whether LogEntry has seen an entry of type Error since the count last
				' started from zero.
				ErrorsOccured = mbErrorsOccured
			Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
				LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			End Try
		End Get
	End Property

	Public Shared Sub Initialize(ByVal sPerfCategory As String)
		Dim sNativeInfo As String = String.Empty
		Try

			' Only the first caller configures the shared state; arguments passed by later callers
			' are ignored apart from the count increment.
			If mnRefCount = 0 Then
				mtsTraceSwitch = New TraceSwitch(VelnoMex.modAppUtils.GetEXEName, "General Logging/Tracing Switch")

				msLogPath = VelnoMex.modAppUtils.AppPath & "\LOG"
				' In auto mode this full path is only a placeholder: UpdateFiles replaces
				' msLogName with the Monday-based name on the first write, though the lock name
				' below is built from this value.
				msLogName = VelnoMex.modAppUtils.AppPath & "\" & VelnoMex.modAppUtils.AppName() & ".LOG"
				moLogLock = New VelnoMex.CNSLock(sPerfCategory, "Logging: " & msLogName, 10000)

				' This overload always uses weekly auto-named files.
				mbAutoFileName = True
				msHeader = String.Format("{0} Log File" & vbCrLf & _
					"Component:" & vbTab & "{1}()" & vbCrLf & _
					"Computer Name:" & vbTab & "{2}" & vbCrLf & _
					"System:" & vbTab & vbTab & "{3}" & vbCrLf & _
					"Version:" & vbTab & vbTab & "{4}.{5} ({6})" & vbCrLf & _
					"--------------------------------------------------------" & vbCrLf, _
					VelnoMex.modAppUtils.GetProductName(), VelnoMex.modAppUtils.AppTitle, _
					Environment.MachineName, Environment.OSVersion, _
					VelnoMex.modAppUtils.AppMajor, VelnoMex.modAppUtils.AppMinor, VelnoMex.modAppUtils.AppRevision)

				'Make sure the log directory exists
				If Not IO.Directory.Exists(msLogPath) Then
					' Needed before the first write, since UpdateFiles opens files in this folder
					' and FileMode.Append does not create folders.
					IO.Directory.CreateDirectory(msLogPath)
				End If

				mbErrorsOccured = False
			End If

			' Counted even on repeated calls, so each Initialize needs its own Terminate before
			' the files are closed.
			mnRefCount += 1
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub Initialize(ByVal sPerfCategory As String, ByVal sLogName As String)
		Dim sNativeInfo As String = String.Empty
		Try

			If mnRefCount = 0 Then
				mtsTraceSwitch = New TraceSwitch(VelnoMex.modAppUtils.GetEXEName, "General Logging/Tracing Switch")

				msLogPath = VelnoMex.modAppUtils.AppPath & "\LOG"
				msLogName = sLogName
				moLogLock = New VelnoMex.CNSLock(sPerfCategory, "Logging: " & msLogName, 10000)

				msHeader = String.Format("{0} Log File" & vbCrLf & _
					"Component:" & vbTab & "{1}()" & vbCrLf & _
					"Computer Name:" & vbTab & "{2}" & vbCrLf & _
					"System:" & vbTab & vbTab & "{3}" & vbCrLf & _
					"Version:" & vbTab & vbTab & "{4}.{5} ({6})" & vbCrLf & _
					"--------------------------------------------------------" & vbCrLf, _
					VelnoMex.modAppUtils.GetProductName(), VelnoMex.modAppUtils.AppTitle, _
					Environment.MachineName, Environment.OSVersion, _
					VelnoMex.modAppUtils.AppMajor, VelnoMex.modAppUtils.AppMinor, VelnoMex.modAppUtils.AppRevision)

				' An empty name switches to weekly auto-naming; otherwise sLogName is used as the
				' file name inside the LOG folder under the application path.
				mbAutoFileName = (sLogName.Length = 0)

				'Make sure the log directory exists
				If Not IO.Directory.Exists(msLogPath) Then
					IO.Directory.CreateDirectory(msLogPath)
				End If

				mbErrorsOccured = False
			End If

			mnRefCount += 1
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub Initialize(ByVal sPerfCategory As String, ByVal sLogPath As String, ByVal sLogName As String)
		Dim sNativeInfo As String = String.Empty
		Try

			If mnRefCount = 0 Then
				mtsTraceSwitch = New TraceSwitch(VelnoMex.modAppUtils.GetEXEName, "General Logging/Tracing Switch")

				' Both path and name come from the caller; an empty name again selects
				' auto-naming.
				msLogPath = sLogPath
				msLogName = sLogName
				moLogLock = New VelnoMex.CNSLock(sPerfCategory, "Logging: " & msLogName, 10000)

				msHeader = String.Format("{0} Log File" & vbCrLf & _
					"Component:" & vbTab & "{1}()" & vbCrLf & _
					"Computer Name:" & vbTab & "{2}" & vbCrLf & _
					"System:" & vbTab & vbTab & "{3}" & vbCrLf & _
					"Version:" & vbTab & vbTab & "{4}.{5} ({6})" & vbCrLf & _
					"--------------------------------------------------------" & vbCrLf, _
					VelnoMex.modAppUtils.GetProductName(), VelnoMex.modAppUtils.AppTitle, _
					Environment.MachineName, Environment.OSVersion, _
					VelnoMex.modAppUtils.AppMajor, VelnoMex.modAppUtils.AppMinor, VelnoMex.modAppUtils.AppRevision)

				mbAutoFileName = (sLogName.Length = 0)

				'Make sure the log directory exists
				If Not IO.Directory.Exists(msLogPath) Then
					IO.Directory.CreateDirectory(msLogPath)
				End If

				mbErrorsOccured = False
			End If

			mnRefCount += 1
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub


	Public Shared Sub Terminate()
		Dim sNativeInfo As String = String.Empty
		Try

			' The count is clamped so that extra Terminate calls cannot drive it negative.
			If mnRefCount > 0 Then
				mnRefCount -= 1
			End If

			' Files stay open while any other initializer is still active.
			If mnRefCount > 0 Then Exit Sub

			' The lock ensures no LogEntry or Log call is writing while the streams are closed and
			' set to Nothing; the next write after a later Initialize reopens them through
			' UpdateFiles.
			moLogLock.AcquireWriterLock()
			Try
				If Not moLogFile Is Nothing Then
					moLogFile.Close()
					moLogFile = Nothing
				End If

				If Not moDatFile Is Nothing Then
					moDatFile.Close()
					moDatFile = Nothing
				End If
			Catch ex As Exception
			Finally
				moLogLock.ReleaseWriterLock()
			End Try
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogException(ByVal e As System.Exception)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim w32 As ComponentModel.Win32Exception
			Dim sMessage As String

			' A Win32 inner exception adds its error codes in front of the full exception text.
			If TypeOf e.InnerException Is ComponentModel.Win32Exception Then
				w32 = DirectCast(e.InnerException, ComponentModel.Win32Exception)
				sMessage = String.Format("WIN32: Error={0}, NativeError={1}{2}{3}", w32.ErrorCode, w32.NativeErrorCode, vbCrLf, e.ToString())
			Else
				sMessage = e.ToString()
			End If

			' The text goes in as an argument to "{0}", so braces inside exception text are not
			' treated as format placeholders.
			LogEntry(e.Source, "{0}", EventLogEntryType.Error, enuEventCategory.enuSystem, 17, Nothing, sMessage)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogWIN32Exception(ByVal e As ComponentModel.Win32Exception)
		Dim sNativeInfo As String = String.Empty
		Try

			' Same fixed category and event ID as LogException.
			LogEntry(e.Source, "{0}", EventLogEntryType.Error, enuEventCategory.enuSystem, 17, Nothing, e.ToString)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogInfo(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			LogEntry(sSource, sFormat, EventLogEntryType.Information, enuEventCategory.enuOther, 0, Nothing, aoArg)

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogInfoEx(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			' The product name stands in for the source.
			LogEntry(VelnoMex.modAppUtils.GetProductName(), sFormat, EventLogEntryType.Information, enuEventCategory.enuOther, 0, Nothing, aoArg)

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub


#Region "  TRACE Methods  "

	Public Shared Sub TraceError(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			If mtsTraceSwitch.TraceError Or mtsTraceSwitch.TraceWarning Or mtsTraceSwitch.TraceInfo Or mtsTraceSwitch.TraceVerbose Then
			End If

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub TraceWarning(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			If mtsTraceSwitch.TraceWarning Or mtsTraceSwitch.TraceInfo Or mtsTraceSwitch.TraceVerbose Then
			End If

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub TraceInfo(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			If mtsTraceSwitch.TraceInfo Or mtsTraceSwitch.TraceVerbose Then
			End If

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub TraceVerbose(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			If mtsTraceSwitch.TraceVerbose Then
			End If

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub


	Public Shared Sub TraceTiming(ByVal lPrevTicks As Long, ByVal sMessage As String)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lTicks As Long
			Dim sText As String
			lTicks = Now.Ticks() - lPrevTicks

			sText = Now.ToString & ": " & sMessage & Format(lTicks / 10000000, "0.000") & " sec."
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub
#End Region

	Public Shared Sub LogTiming(ByVal lPrevTicks As Long, ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim lTicks As Long
			' Ticks are 100-nanosecond units, so 15,000,000 elapsed ticks divided by 10,000,000
			' gives "1.500 sec.".
			lTicks = Now.Ticks() - lPrevTicks

			' The elapsed time is appended to the format string itself before formatting, so the
			' caller's placeholders still line up with aoArg.
			sFormat &= (" " & Format(lTicks / 10000000, "0.000") & " sec.")

			LogEntry(sSource, sFormat, EventLogEntryType.Information, enuEventCategory.enuOther, 0, Nothing, aoArg)

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogWarning(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			LogEntry(sSource, sFormat, EventLogEntryType.Warning, enuEventCategory.enuOther, 0, Nothing, aoArg)

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogAppError(ByVal sSource As String, ByVal sFormat As String, ByVal nCategory As enuEventCategory, ByVal nEventID As Integer, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			LogEntry(sSource, sFormat, EventLogEntryType.Error, nCategory, nEventID, Nothing, aoArg)

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogAppError(ByVal sSource As String, ByVal sFormat As String, ByVal nCategory As enuEventCategory, ByVal nEventID As Integer, ByVal abyRawData() As Byte, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			LogEntry(sSource, sFormat, EventLogEntryType.Error, nCategory, nEventID, abyRawData, aoArg)

		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub LogEntry(ByVal sSource As String, ByVal sFormat As String, ByVal nType As EventLogEntryType, ByVal nCategory As enuEventCategory, ByVal nEventID As Integer, ByVal abyRawData() As Byte, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try
			Dim sShortError As String
			Dim sCompleteError As String
			Dim sModule As String
			Dim sRoutine As String
			Dim sTrace As String
			Dim sMessage As String

			' Held across file update, formatting and writing so that the data-file offset and the
			' raw bytes written after it stay paired.
			moLogLock.AcquireWriterLock()

			'Need a special 'Try...Catch' here to prevent infinite recurse...  If the log file
			'is not accessible we do not want to display an error popup before jumping back
			'into the logging routine again.
			Try
				' Or keeps the flag set once any error has been seen.
				mbErrorsOccured = mbErrorsOccured Or (nType = EventLogEntryType.Error)

				' Opens the files on first use and switches to new files when the weekly name
				' changes.
				UpdateFiles()

				' Done inside the inner Try, so a format string whose placeholders do not match
				' aoArg is handed to HandleLogException instead of being raised to the caller.
				sMessage = String.Format(sFormat, aoArg)

				If nType = EventLogEntryType.Error Then

					' Splits exception-style text into its first line, module, routine and call
					' stack; plain messages keep "N/A" for all but the short error.
					ParseErrorMessage(sMessage, sShortError, sModule, sRoutine, sTrace)
					' Falls back to the caller's source when no module could be pulled from a call
					' stack.
					If sModule = "N/A" Then
						sModule = sSource
					End If

					sCompleteError = String.Format("{0} Error {1}: {2}." & vbCrLf & _
																"Occured in routine {3} - {4} .{5}" & vbCrLf & _
																vbCrLf & _
																"Process Sequence (" & Assembly.GetExecutingAssembly().GetName().Name & "):" & vbCrLf & _
																"-----------------" & vbCrLf & _
																"{6}", _
																Now.ToString, nEventID, sShortError, 9999, sModule, sRoutine, sTrace)

					' Auto-named logs keep one CSV line per entry even for errors; the multi-line
					' error block is written only to fixed-name logs.
					If mbAutoFileName Then
						' The last column is the .DAT stream length before this entry's bytes are
						' written, which is their start offset, or -1 when there are none;
						' AutoFlush keeps that length current.
						moLogFile.WriteLine("{0},{1},{2},{3},{4},{5},{6}", Now.ToString, sSource, CInt(nType), CInt(nCategory), nEventID, sMessage, IIf(abyRawData Is Nothing, -1, moDatFile.BaseStream.Length))
					Else
						moLogFile.WriteLine(sCompleteError)
					End If
				Else
					moLogFile.WriteLine("{0},{1},{2},{3},{4},{5},{6}", Now.ToString, sSource, CInt(nType), CInt(nCategory), nEventID, sMessage, IIf(abyRawData Is Nothing, -1, moDatFile.BaseStream.Length))
				End If

				If Not abyRawData Is Nothing Then
					' Each byte becomes an ASCII character, and bytes above 127 turn into '?', so
					' the .DAT file holds text rather than the exact bytes.
					moDatFile.Write(ASCIIEncoding.ASCII.GetChars(abyRawData))
				End If

			Catch ex As Exception
				'!!! Suppress Exception 
				HandleLogException(ex)
			Finally
				moLogLock.ReleaseWriterLock()
			End Try
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Sub Log(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
		Dim sNativeInfo As String = String.Empty
		Try

			' Log writes the formatted text as is, with no timestamp or CSV columns, under the
			' same lock as LogEntry.
			moLogLock.AcquireWriterLock()
			Try
				UpdateFiles()

				' Format errors and a missing initialization both end in the inner Catch.
				moLogFile.WriteLine(sFormat, aoArg)
			Catch ex As Exception
				'!!! Suppress Exception 
				HandleLogException(ex)
			Finally
				moLogLock.ReleaseWriterLock()
			End Try
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Function GetFileNameAuto() As String
		Dim sNativeInfo As String = String.Empty
		Try
			'Find the most recent monday
			Dim oDate As DateTime
			' Steps back one day at a time: on a Thursday it takes three steps, on a Monday none.
			oDate = Today
			While oDate.DayOfWeek <> DayOfWeek.Monday
				oDate = oDate.Subtract(TimeSpan.FromDays(1))
			End While

			' Year, then zero-padded month and day: month 3 and day 4 give "03" and "04" after the
			' four-digit year, so names sort by date.
			GetFileNameAuto = String.Format("{0}{1}{2}", oDate.Year, Format(oDate.Month, "00"), Format(oDate.Day, "00"))
		Catch e As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function


	Private Shared Sub HandleLogException(ByVal e As Exception)
	End Sub

	Private Shared Sub UpdateFiles()
		Dim sLogName As String
		sLogName = GetLogFileName()
		' Files stay open while the computed name still matches, compared without regard to case;
		' in fixed-name mode this holds after the first open, so only auto mode reopens.
		If Not moLogFile Is Nothing And String.Compare(msLogName, sLogName, True) = 0 Then
			Exit Sub
		End If

		' Both old streams are closed before new ones are opened so the previous week's files are
		' released.
		If Not moLogFile Is Nothing Then moLogFile.Close()
		If Not moDatFile Is Nothing Then moDatFile.Close()

		msLogName = sLogName
		' Auto mode adds ".LOG" to the date name; fixed mode uses the name as given and appends
		' ".DAT" for the data file, so "app.txt" pairs with "app.txt.DAT".
		If mbAutoFileName Then
			' Append creates missing files and continues existing ones, and FileShare.ReadWrite
			' lets other processes open the files while they are held here.
			moLogFile = New StreamWriter(New FileStream(msLogPath & "\" & msLogName & ".LOG", FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
			moDatFile = New StreamWriter(New FileStream(msLogPath & "\" & msLogName & ".DAT", FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
		Else
			moLogFile = New StreamWriter(New FileStream(msLogPath & "\" & msLogName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
			moDatFile = New StreamWriter(New FileStream(msLogPath & "\" & msLogName & ".DAT", FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
		End If

		' Flushing every write keeps the files readable while open and keeps BaseStream.Length
		' accurate for the offsets written by LogEntry.
		moLogFile.AutoFlush = True
		moDatFile.AutoFlush = True
	End Sub

	Private Shared Function GetLogFileName() As String
		' Throwing here, inside the callers' inner Try blocks, routes a missing Initialize to
		' HandleLogException.
		If mnRefCount = 0 Then
			Throw New Exception("Logging support not initialized.")
		End If

		If mbAutoFileName Then
			'Find the most recent monday
			GetLogFileName = GetFileNameAuto()
		Else
			'the name is set in msLogName
			GetLogFileName = msLogName
		End If
	End Function

	Private Shared Sub ParseErrorMessage(ByVal sFullError As String, ByRef sShortError As String, ByRef sModule As String, ByRef sRoutine As String, ByRef sCallStack As String)
		Dim sArray() As String
		Dim sTemp() As String
		Dim nItems As Integer
		Dim achLSplit() As Char = {vbLf, vbCr}, achRSplit() As Char = {".", "("}
		Dim j As Integer

		Try
			sShortError = sFullError
			sModule = "N/A" : sRoutine = "N/A" : sCallStack = "N/A"

			'Do an initial split on vbCrLf
			sTemp = sFullError.Split(achLSplit)

			'No Data?
			If sTemp.Length = 0 Then Exit Sub

			'Discard empty lines
			sArray = New String(sTemp.Length - 1) {}
			' Splitting on CR and LF separately leaves an empty entry between each CR and LF, and
			' such blank entries are dropped here.
			For j = 0 To sTemp.Length - 1
				If sTemp(j).Trim.Length Then
					sArray(nItems) = sTemp(j)
					nItems += 1
				End If
			Next j

			'nothing left?
			If nItems = 0 Then Exit Sub

			' Trims the array to the lines kept, so Length below counts only non-blank lines.
			ReDim Preserve sArray(nItems - 1)

			'First item is the short message
			sShortError = sArray(0)

			'Insufficient Data
			If sArray.Length < 2 Then Exit Sub

			'No Call Stack
			If sArray(1).Length < 6 Then Exit Sub
			' Exception text carries its stack as lines starting with three spaces and "at"; any
			' other second line is treated as having no call stack.
			If String.Compare(sArray(1).Substring(0, 6), "   at ", True) <> 0 Then Exit Sub

			'Second item starts the call stack information excluding the first tab
			'  "  at blahblah" --> "at blahblah"
			sCallStack = sArray(1).Substring(1)

			For j = 2 To sArray.Length - 1
				' Each stack line loses only its first leading character, keeping the rest of its
				' indentation.
				sCallStack &= (vbCrLf & sArray(j).Substring(1))
			Next j

			'Add trailing vbcrlf
			sCallStack &= vbCrLf

			' For a second line "   at Ns.Cls.Method()", skipping seven characters leaves
			' "s.Cls.Method()", which splits on '.' and '(' into "s", "Cls", "Method" and ")".
			sArray = sArray(1).Substring(7).Split(achRSplit)

			If sArray.Length < 3 Then Exit Sub

			' Items 1 and 2 become module and routine, so the example above gives "Cls" and
			' "Method"; failures write directly to moLogFile, because the caller already holds the
			' lock and going through LogEntry would re-enter it.
			sModule = sArray(1)
			sRoutine = sArray(2)

		Catch e As Exception
			'!!! Write directly to the log file, no module trap
			moLogFile.WriteLine("{0},{1},{2},{3},{4},{5},{6}", Now.ToString, "ParseErrorMessage", 17, 0, -1, e.ToString, -1)
		End Try
	End Sub


End Class
