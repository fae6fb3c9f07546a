' Shared helpers for the trade period code: cutting dates to whole seconds, finding the Sunday
' that starts a date's week, counting and capping bars per periodicity, escaping text for SQL
' literals, cleaning zero-terminated native strings, Win32 declarations for time zone and file
' search calls, and an OS version check. Its public fields hold process-wide state that other code
' assigns, among them the time zone manager, the exchanges connection, the settings file and the
' ini reader. MyNow reads gbFixedMarketDate and gdMarketDate, so setting that flag pins every
' caller of MyNow to one date. The ERROR_ constants form one numbered block that starts at
' ERROR_BASE.
Imports System.IO
Imports System.Runtime.InteropServices

Imports Dao
Imports ZenveLor
Imports VelnoMex

Friend Module modTradePeriodUtils

   '******************************************************************************
   'Description: Utility module.
   '******************************************************************************

   'Increased by this value to distinguish from intraday
   Public Const BASE_TBO_OFFSET As Integer = 500000

   'Values for daily bars in weekends (Sat or Sun, or both)
   Public Enum enuDailyBarsInWeekend
      enuNoDailyBarsInWeekend = 0
      enuDailyBarsSaturday = 1
      enuDailyBarsSunday = 2
      ''' <summary>
      ''' The value 3 equals 1 Or 2, so the Saturday and Sunday values combine as bit flags into
      ''' this one.
      ''' </summary>
      enuDailyBarsBothSundaySaturday = 3
   End Enum

   Public DATE_SECOND As TimeSpan = TimeSpan.FromSeconds(1)
   Public DATE_MINUTE As TimeSpan = TimeSpan.FromMinutes(1)
   Public DATE_HOUR As TimeSpan = TimeSpan.FromHours(1)
   ''' <summary>
   ''' Half a second, which is below the one-second resolution that FixDate keeps.
   ''' </summary>
   Public DATE_EPSILON As TimeSpan = TimeSpan.FromMilliseconds(500)

   ''' <summary>
   ''' A time-only literal lands on 1/1/0001, so this equals Date's default value, the same as an
   ''' unassigned Date.
   ''' </summary>
   Public Const DATE_INVALID As Date = #12:00:00 AM#
   Public Const DATE_EARLIEST As Date = #1/1/1970#
   Public Const DATE_LATEST As Date = #1/18/2038#

   ' Daily anchor should be a Monday, not a sunday because its intervals have no days collapsed
   Public Const DATE_ANCHOR_DAILY As Date = #10/23/1989#

   ''' <summary>
   ''' This date falls on a Sunday, the weekday that GetDateZero anchors weeks to.
   ''' </summary>
   Public Const TP_RootDate As Date = #1/4/1998#

   ''' <summary>
   ''' Call Initialize on the structure first so both name arrays hold the 32 elements its MarshalAs
   ''' layout declares; a result of TIME_ZONE_ID_INVALID means the call failed.
   ''' </summary>
   Public Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer

   ''' <summary>
   ''' The ANSI variant returns a search handle that FindNextFile advances and FindClose must
   ''' release.
   ''' </summary>
   Public Declare Function FindFirstFile Lib "kernel32" _
      Alias "FindFirstFileA" _
      (ByVal lpFileName As String, _
      ByRef lpFindFileData As WIN32_FIND_DATA) As Integer

   Public Declare Function FindNextFile Lib "kernel32" _
      Alias "FindNextFileA" _
      (ByVal hFindFile As Integer, _
      ByRef lpFindFileData As WIN32_FIND_DATA) As Integer

   Public Declare Function GetFileAttributes Lib "kernel32" _
      Alias "GetFileAttributesA" _
      (ByVal lpFileName As String) As Integer

   Public Declare Function FindClose Lib "kernel32" _
      (ByVal hFindFile As Integer) As Integer

   ''' <summary>
   ''' Used in sequence with FileTimeToSystemTime to turn a UTC file time from WIN32_FIND_DATA into
   ''' local calendar fields.
   ''' </summary>
   Public Declare Function FileTimeToLocalFileTime Lib "kernel32" _
      (ByRef lpFileTime As FILETIME, _
      ByRef lpLocalFileTime As FILETIME) As Integer

   Public Declare Function FileTimeToSystemTime Lib "kernel32" _
      (ByRef lpFileTime As FILETIME, _
      ByRef lpSystemTime As SYSTEMTIME) As Integer

   Public Structure TIME_ZONE_INFORMATION
      Dim Bias As Integer
      ''' <summary>
      ''' VBFixedArray(31) gives bounds 0 to 31, which is 32 elements and matches SizeConst.
      ''' </summary>
      <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32), VBFixedArray(31)> Dim StandardName() As Short
      Dim StandardDate As SYSTEMTIME
      Dim StandardBias As Integer
      <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32), VBFixedArray(31)> Dim DaylightName() As Short
      Dim DaylightDate As SYSTEMTIME
      Dim DaylightBias As Integer
      ''' <summary>
      ''' ReDim 0 To 31 sizes both arrays to the 32 elements the marshalled layout expects.
      ''' </summary>
      Public Sub Initialize()
         Dim sNativeCallStack As String = String.Empty
         Try
            ReDim StandardName(0 To 31)
            ReDim DaylightName(0 To 31)
         Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeCallStack)
            ' The filter runs before unwinding, so the exception pointers it reads still describe
            ' the original fault; exceptions it rejects propagate to the caller, and any text it
            ' leaves in sNativeCallStack is appended to the logged stack.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeCallStack, False)
         End Try
      End Sub
   End Structure

   ''' <summary>
   ''' The two halves together form the 64-bit Win32 count of 100-nanosecond intervals since 1601.
   ''' </summary>
   Public Structure FILETIME
      Dim dwLowDateTime As Integer
      Dim dwHighDateTime As Integer
   End Structure

   Public Structure WIN32_FIND_DATA
      Dim dwFileAttributes As Integer
      Dim ftCreationTime As FILETIME
      Dim ftLastAccessTime As FILETIME
      Dim ftLastWriteTime As FILETIME
      Dim nFileSizeHigh As Integer
      Dim nFileSizeLow As Integer
      Dim dwReserved0 As Integer
      Dim dwReserved1 As Integer
      ''' <summary>
      ''' The name comes back padded with nulls up to 260 characters, the same as MAX_PATH; FixZStr
      ''' cuts it at the first null.
      ''' </summary>
      <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260), VBFixedString(260)> Dim cFileName As String
      <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14), VBFixedString(14)> Dim cAlternate As String
   End Structure

   Public goTZManager As CTimeZonesManager
   Public goSystemTimeZone As CTimeZone

   Public gdbExchanges As CADOConnection

   Public gsSettingsFile As String
   Public goIni As CIni
   Public gsAppPath As String
   Public Const COMPRESSION_LOADDATA As Short = 1

   ''' <summary>
   ''' When True, MyNow returns gdMarketDate instead of the system clock.
   ''' </summary>
   Public gbFixedMarketDate As Boolean
   Public gdMarketDate As Date

   ''' <summary>
   ''' Equals vbObjectError + 1000, so this code and the four after it sit in the range left for
   ''' application-defined errors.
   ''' </summary>
   Public Const ERROR_BASE As Integer = -2147220504
   Public Const ERROR_INVALIDPC As Integer = ERROR_BASE 'Invalid periodicity/compression
   Public Const ERROR_INVALIDDATE As Integer = ERROR_BASE + 1 'Invalid date
   Public Const ERROR_INVALIDINTERVAL As Integer = ERROR_BASE + 2 'Invalid interval format for daily+ bars
   Public Const ERROR_MAXTBO As Integer = ERROR_BASE + 3 'Max tbo exceeded
   Public Const ERROR_GETTIMEZONEINFO As Integer = ERROR_BASE + 4 'GetTimeZoneInformation failed
   Public Const TIME_ZONE_ID_INVALID As Integer = (-1)

   Public Const MAX_PATH As Short = 260


   ''' <summary>
   ''' Drops fractions of a second, then steps back at most six days to the Sunday on or before the
   ''' date and returns that midnight. dDiffDateZero gets the time since that Sunday expressed as a
   ''' Date counted from 1/1/0001. For example, Wednesday 3/4/2020 10:30 returns Sunday 3/1/2020 and
   ''' an offset of 1/4/0001 10:30:00, which is three days and ten and a half hours. A Sunday at
   ''' midnight gives an offset equal to DATE_INVALID.
   ''' </summary>
   Public Function GetDateZero(ByVal dDate As Date, ByRef dDiffDateZero As Date) As Date
      dDate = FixDate(dDate)
      Dim dDateZero As Date = dDate.Date
      Do Until dDateZero.DayOfWeek = DayOfWeek.Sunday
         dDateZero = dDateZero.AddDays(-1)
      Loop
      dDiffDateZero = FixDate(New Date(dDate.Subtract(dDateZero).Ticks))
      Return dDateZero
   End Function

   ''' <summary>
   ''' Rebuilding the value from its fields truncates rather than rounds, so 10:30:15.750 becomes
   ''' 10:30:15, and the result's Kind is Unspecified.
   ''' </summary>
   Public Function FixDate(ByVal dDate As Date) As Date
      Return New Date(dDate.Year, dDate.Month, dDate.Day, dDate.Hour, dDate.Minute, dDate.Second)
   End Function

   ''' <summary>
   ''' TimeSerial places the time on 1/1/0001, so the date part and fractions of a second are both
   ''' dropped.
   ''' </summary>
   Public Function TimeValueEx(ByVal dDate As Date) As Date
      Return TimeSerial(Hour(dDate), Minute(dDate), Second(dDate))
   End Function

   ''' <summary>
   ''' Splits the text into concatenated pieces so it can sit inside a single-quoted literal. O'Neil
   ''' becomes O' &amp; Chr(39)  &amp; 'Neil, which reads as 'O' &amp; Chr(39)  &amp; 'Neil' once
   ''' quoted. bAll is False because the replacement itself contains an apostrophe, and a restart
   ''' from position 1 would match it again.
   ''' </summary>
   Public Function SQLFixup(ByVal sStr As String) As String
      ReplaceChar(sStr, "'", "' & Chr(39) " & " & '", CompareMethod.Binary, False)
      ReplaceChar(sStr, "|", "' & Chr(124) " & " & '", CompareMethod.Binary, False)
      Return sStr
   End Function

   ''' <summary>
   ''' With bAll True, each pass rescans from position 1, so the 200 cap bounds the loop when
   ''' sReplace contains sChar. With bAll False, the search resumes just past the inserted text and
   ''' has no cap.
   ''' </summary>
   Public Sub ReplaceChar(ByRef sStr As String, ByVal sChar As String, ByVal sReplace As String, _
                          Optional ByVal nCompareMode As CompareMethod = CompareMethod.Binary, _
                          Optional ByVal bAll As Boolean = True)
      Dim nPos As Integer
      Dim nCount As Integer = 0

      nPos = InStr(1, sStr, sChar, nCompareMode)
      Do While (nPos > 0) And (nCount < 200)

         sStr = Left(sStr, nPos - 1) & sReplace & Mid(sStr, nPos + Len(sChar))

         If bAll Then
            nPos = InStr(1, sStr, sChar, nCompareMode)
            nCount = nCount + 1
         Else
            ' For "a'b" with a five-character replacement, the match is at 2, so the search
            ' restarts at 7, right after the inserted text.
            nPos = InStr(nPos + Len(sReplace), sStr, sChar, nCompareMode)
         End If

      Loop
   End Sub

   ''' <summary>
   ''' Builds MM/dd/yyyy HH:mm:ss with a 24-hour clock regardless of culture; 3/4/2020 2:05:09 PM
   ''' gives "03/04/2020 14:05:09".
   ''' </summary>
   Public Function DateFormatToUS(ByVal dDate As Date) As String
      Return Format$(Month(dDate), "00") & "/" & Format$(dDate.Day, "00") & "/" & _
            Format$(Year(dDate), "0000") & " " & _
            Format$(Hour(dDate), "00") & ":" & Format$(Minute(dDate), "00") & ":" & Format$(Second(dDate), "00")
   End Function

   '******************************************************************************
   'Routine: StringFromWChar, fixes Zero string converted from WCHAR.
   '******************************************************************************
   Public Function StringFromWChar(ByRef awString() As Short, ByVal nLen As Short) As String
      Dim i As Integer
      ' Starting as Nothing means an nLen of 0, or a first element of zero, returns Nothing rather
      ' than an empty string.
      Dim sRet As String = Nothing
      Try
         ' Reads at most nLen UTF-16 code units and stops at the first zero terminator.
         For i = 0 To nLen - 1
            If awString(i) = 0 Then
               Exit For
            Else
               sRet = sRet & ChrW(awString(i))
            End If
         Next i
         Return sRet
      Catch exc As Exception
         sRet = ""
         If awString IsNot Nothing Then
            ' Limiting the dump to the shorter of nLen and the array length keeps this loop from
            ' hitting the index fault that may have brought control here.
            For i = 0 To Math.Min(CInt(nLen), awString.Length) - 1
               sRet = sRet & Format$(awString(i), "") & ","
            Next i
         End If
         Call Log("StringFromWChar: WString=" & sRet)
         LogError(exc, Err.Number, exc.Message, False)
         Return ""
      End Try
   End Function

   '******************************************************************************
   'Routine: FixZStr, fixes Zero string converted from char[].
   '******************************************************************************
   Public Sub FixZStr(ByRef sz As String)
      ' Truncating at the first null, then trimming spaces, turns a null-padded fixed buffer into
      ' the plain text it holds.
      Dim nZero As Integer = InStr(sz, ControlChars.NullChar)
      If (nZero > 0) Then sz = Left$(sz, nZero - 1)
      sz = Trim$(sz)
   End Sub

   '******************************************************************************
   'Routine: GetAttr, safe version, returns 0 upon failure (no error)
   '******************************************************************************
   Public Function SafeGetAttr(ByVal sPath As String) As FileAttribute
      ' If GetAttr raises an error, the second assignment is skipped, so the result stays
      ' FileAttribute.Normal, which is 0; callers cannot tell a missing path from one with no
      ' attribute bits set.
      On Error Resume Next
      SafeGetAttr = FileAttribute.Normal
      SafeGetAttr = GetAttr(sPath)
      Err.Clear()
   End Function

   ''' <summary>
   ''' Returns how many periods of the given kind separate the two dates. For minutes, the minute
   ''' gap is divided by the compression and CInt rounds half to even, so 90 minutes at compression
   ''' 60 gives 2 and 150 gives 2. A compression of zero or less returns 0. Only the minute case
   ''' uses the compression. Weekly counts use DateDiff's default Sunday week start, matching
   ''' GetDateZero. Any unlisted periodicity returns -1.
   ''' </summary>
   Public Function CalcDateDiffPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer
      'NEW: supports daily, weekly & montly
      Select Case nPeriodicity
         Case enuPeriodicity.enuPeriodMinutes
            If (nCompression > 0) Then
               CalcDateDiffPC = CInt(DateDiff(DateInterval.Minute, dDate1, dDate2) / nCompression)
            Else
               Return 0
            End If
         Case enuPeriodicity.enuPeriodDaily
            CalcDateDiffPC = DateDiff(DateInterval.Day, dDate1, dDate2)
         Case enuPeriodicity.enuPeriodWeekly
            CalcDateDiffPC = DateDiff(DateInterval.WeekOfYear, dDate1, dDate2)
         Case enuPeriodicity.enuPeriodMonthly
            CalcDateDiffPC = DateDiff(DateInterval.Month, dDate1, dDate2)
         Case enuPeriodicity.enuPeriodQuarterly
            CalcDateDiffPC = DateDiff(DateInterval.Quarter, dDate1, dDate2)
         Case enuPeriodicity.enuPeriodYearly
            CalcDateDiffPC = DateDiff(DateInterval.Year, dDate1, dDate2)
         Case Else
            Return -1
      End Select
   End Function

   ''' <summary>
   ''' The caps depend only on periodicity; nCompression is not read. Non-time-based periodicities
   ''' are checked first and share the minute cap of BASE_TBO_OFFSET, and any unlisted periodicity
   ''' gets 10000.
   ''' </summary>
   Public Function MaxTBOSize(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer
      If CPeriod.IsNonTimeBased(nPeriodicity) Then
         MaxTBOSize = BASE_TBO_OFFSET
      Else
         Select Case nPeriodicity
            Case enuPeriodicity.enuPeriodMinutes
               MaxTBOSize = BASE_TBO_OFFSET
            Case enuPeriodicity.enuPeriodDaily
               MaxTBOSize = 14000
            Case enuPeriodicity.enuPeriodWeekly
               MaxTBOSize = 2250
            Case enuPeriodicity.enuPeriodMonthly
               MaxTBOSize = 480
            Case enuPeriodicity.enuPeriodQuarterly
               MaxTBOSize = 160
            Case enuPeriodicity.enuPeriodYearly
               MaxTBOSize = 40
            Case Else
               MaxTBOSize = 10000
         End Select
      End If
   End Function

   Public Function IsIntradayPeriodicity(ByVal nPeriodicity As enuPeriodicity) As Boolean
      Return CPeriod.IsIntradayPeriodicity(nPeriodicity)
   End Function

   Public Function MyNow() As Date
      If (gbFixedMarketDate) Then
         Return gdMarketDate
      Else
         Return [Now]
      End If
   End Function

   Public Enum enuOSVersion
      enuWinNT351
      enuWinNT40
      enuWin2000
      enuWinXP
      enuWinServer2003
      enuWinNTx
      enuWinVista
      enuWin95
      enuWin98
      enuWinMe
      enuWin9x
      enuWin32s
      enuError
   End Enum
   ''' <summary>
   ''' Every 6.x version reports enuWinVista whatever its minor number, and NT majors above 6 report
   ''' enuWinNTx. Platforms other than the three tested keep enuError.
   ''' </summary>
   Public Function GetOSVersion() As enuOSVersion
      GetOSVersion = enuOSVersion.enuError
      Select Case Environment.OSVersion.Platform
         Case PlatformID.Win32NT
            Select Case Environment.OSVersion.Version.Major
               Case 3
                  GetOSVersion = enuOSVersion.enuWinNT351
               Case 4
                  GetOSVersion = enuOSVersion.enuWinNT40
               Case 5
                  Select Case Environment.OSVersion.Version.Minor
                     Case 0
                        GetOSVersion = enuOSVersion.enuWin2000
                     Case 1
                        GetOSVersion = enuOSVersion.enuWinXP
                     Case 2
                        GetOSVersion = enuOSVersion.enuWinServer2003
                     Case Else
                        GetOSVersion = enuOSVersion.enuWinNTx
                  End Select
               Case 6
                  GetOSVersion = enuOSVersion.enuWinVista
               Case Else
                  GetOSVersion = enuOSVersion.enuWinNTx
            End Select
         ' Version 4.0 maps to Win95, 4.10 to Win98, and 4.90 or above, or any major above 4, to
         ' WinMe; minors in between fall to enuWin9x.
         Case PlatformID.Win32Windows
            If Environment.OSVersion.Version.Major <= 4 And _
               Environment.OSVersion.Version.Minor <= 0 Then
               GetOSVersion = enuOSVersion.enuWin95
            ElseIf Environment.OSVersion.Version.Major = 4 And _
               Environment.OSVersion.Version.Minor = 10 Then
               GetOSVersion = enuOSVersion.enuWin98
            ElseIf (Environment.OSVersion.Version.Major = 4 And _
               Environment.OSVersion.Version.Minor >= 90) Or _
               Environment.OSVersion.Version.Major > 4 Then
               GetOSVersion = enuOSVersion.enuWinMe
            Else
               GetOSVersion = enuOSVersion.enuWin9x
            End If
         Case PlatformID.Win32S
            GetOSVersion = enuOSVersion.enuWin32s
      End Select

   End Function

End Module
