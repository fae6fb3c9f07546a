' Shared helpers for finding the application, snapping and searching dates, mapping scan-list ids
' to names, and escaping or cleaning strings. ReplaceChar edits a ByRef string in place and drives
' SQLFixup, SQLFixupDAO, FileNameFixup and NumericToUS. GetListNameFromId and GetListIdFromName
' are inverses over the same eleven names. The two binary searches assume an ascending array and
' share one midpoint loop, differing in how a miss is reported. Every routine runs inside a Try
' whose filter FilterNativeException collects native details before unwinding; when it catches,
' LogError runs and functions return their type's default value.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class CMWUtils


    ''' <summary>
    ''' Returns the entry assembly's directory with a trailing backslash. GetEntryAssembly is
    ''' Nothing when an unmanaged host such as a COM client started the process, so this library's
    ''' own location is used instead.
    ''' </summary>
    Public Shared Function AppPath() As String
        Dim sNativeInfo As String = String.Empty
        Try

            Dim strPath As String

            '-- Find the full path name of the app's startup directory.
            If Not System.Reflection.Assembly.GetEntryAssembly Is Nothing Then
                strPath = System.Reflection.Assembly.GetEntryAssembly.Location
            Else
                strPath = System.Reflection.Assembly.GetExecutingAssembly.Location
            End If
            strPath = System.IO.Path.GetDirectoryName(strPath)
            ' GetDirectoryName already ends a drive-root result in a backslash, so the check keeps
            ' it from being doubled.
            If strPath.Chars(strPath.Length - 1) <> "\" Then strPath += "\"

            AppPath = strPath

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the simple assembly name without extension or version, falling back to this library
    ''' under an unmanaged host.
    ''' </summary>
    Public Shared Function AppName() As String
        Dim sNativeInfo As String = String.Empty
        Try

            If Not (System.Reflection.Assembly.GetEntryAssembly() Is Nothing) Then
                Return System.Reflection.Assembly.GetEntryAssembly().GetName().Name
            End If
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Name

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Weekend dates first step back one day at a time to Friday: Saturday once, Sunday twice.
    ''' Daily bars take their date from dDate and their time of day from dValidDate. Minute bars
    ''' snap to a multiple of nCompression minutes. Any other periodicity returns the adjusted dDate
    ''' unchanged.
    ''' </summary>
    Public Shared Function MakeTradeDate(ByVal dValidDate As Date, ByVal dDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date

        Dim nVal As Double
        Dim sNativeInfo As String = String.Empty

        Try

            While dDate.DayOfWeek = DayOfWeek.Saturday Or dDate.DayOfWeek = DayOfWeek.Sunday
                dDate = dDate.Subtract(System.TimeSpan.FromDays(1.0))
            End While

            Select Case nPeriodicity
                Case enuPeriodicity.enuPeriodDaily
                    MakeTradeDate = dDate.Date.Add(dValidDate.TimeOfDay)
                Case enuPeriodicity.enuPeriodMinutes
                    ' At 10:37 with nCompression 15, 637 \ 15 = 42 and 42 * 15 = 630 minutes gives
                    ' 10:30. The Double TotalMinutes is rounded to a whole number before the
                    ' integer division, so leftover seconds can push a time into the next bucket.
                    ' An nCompression of 0 raises DivideByZeroException.
                    nVal = dDate.TimeOfDay.TotalMinutes \ nCompression
                    MakeTradeDate = dDate.Date.AddMinutes(nVal * nCompression)
                Case Else
                    MakeTradeDate = dDate
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' An id matching no Case returns Nothing.
    ''' </summary>
    Public Shared Function GetListNameFromId(ByVal nListId As enuScanList) As String
        Dim sNativeInfo As String = String.Empty
        Try

            Select Case nListId
                Case enuScanList.enuDOW30 : GetListNameFromId = "DOW30"
                Case enuScanList.enuNASD100 : GetListNameFromId = "NASDAQ100"
                Case enuScanList.enuFirst : GetListNameFromId = "DALRIZA100"
                Case enuScanList.enuGALVEVAN500 : GetListNameFromId = "DALRIZA500"
                Case enuScanList.enuGALVEVAN1000 : GetListNameFromId = "DALRIZA1000"
                Case enuScanList.enuSP100 : GetListNameFromId = "SP100"
                Case enuScanList.enuSP500 : GetListNameFromId = "SP500"
                Case enuScanList.enuIndexes : GetListNameFromId = "INDEXES"
                Case enuScanList.enuFutures : GetListNameFromId = "FUTURES"
                Case enuScanList.enuAllLists : GetListNameFromId = "ALL LISTS"
                Case enuScanList.enuWholeMarket : GetListNameFromId = "WHOLE MARKET"
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Trims and upper-cases the name first, so " sp500 " maps to enuSP500; an unrecognised name
    ''' returns the enum's zero value.
    ''' </summary>
    Public Shared Function GetListIdFromName(ByVal sListName As String) As enuScanList
        Dim sNativeInfo As String = String.Empty
        Try

            Select Case UCase(Trim(sListName))
                Case "DOW30" : GetListIdFromName = enuScanList.enuDOW30
                Case "NASDAQ100" : GetListIdFromName = enuScanList.enuNASD100
                Case "DALRIZA100" : GetListIdFromName = enuScanList.enuFirst
                Case "DALRIZA500" : GetListIdFromName = enuScanList.enuGALVEVAN500
                Case "DALRIZA1000" : GetListIdFromName = enuScanList.enuGALVEVAN1000
                Case "SP100" : GetListIdFromName = enuScanList.enuSP100
                Case "SP500" : GetListIdFromName = enuScanList.enuSP500
                Case "INDEXES" : GetListIdFromName = enuScanList.enuIndexes
                Case "FUTURES" : GetListIdFromName = enuScanList.enuFutures
                Case "ALL LISTS" : GetListIdFromName = enuScanList.enuAllLists
                Case "WHOLE MARKET" : GetListIdFromName = enuScanList.enuWholeMarket
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Searches the first lNumVals entries of an ascending array, which must hold at least one
    ''' entry. An exact match returns its index, and values at or beyond either end clamp to 0 or
    ''' lNumVals - 1. Otherwise it returns the nearest lower index when bDefaultLow is True and the
    ''' nearest higher one when it is False.
    ''' </summary>
    Public Shared Function BinarySearchDate(ByRef adVals() As Date, ByVal lNumVals As Long, ByVal dSearchVal As Date, ByVal bDefaultLow As Boolean) As Integer

        Dim lHigh As Integer
        Dim lLow As Integer
        Dim sNativeInfo As String = String.Empty

        Try

            lHigh = lNumVals - 1

            '-- Special case, check bounds
            If dSearchVal <= adVals(0) Then
                BinarySearchDate = 0
                Exit Function
            ElseIf (dSearchVal >= adVals(lHigh)) Then
                BinarySearchDate = lHigh
                Exit Function
            End If

            '-- Binary search the array looking for the value
            While lHigh >= lLow

                Dim lTest As Integer

                ' The Double midpoint is rounded half-to-even, so 1.5 becomes 2 and 0.5 becomes 0.
                ' It always lands between lLow and lHigh, so each pass narrows the range.
                lTest = (lHigh + lLow) / 2.0#

                If (dSearchVal = adVals(lTest)) Then
                    '-- We found it!
                    BinarySearchDate = lTest
                    Exit Function

                ElseIf (adVals(lTest) > dSearchVal) Then
                    '-- Bottom half
                    lHigh = lTest - 1

                Else
                    '-- Top half
                    lLow = lTest + 1

                End If

            End While
            '-- If we get here, we were unable to find an exact match
            '-- for what we were looking for. Return the min or max bound
            '-- depending on our search criteria.
            If (lHigh >= lNumVals) Then
                BinarySearchDate = lNumVals - 1
            ElseIf (lHigh < 0) Then
                BinarySearchDate = 0
            ElseIf (bDefaultLow) Then
                ' At loop exit lHigh sits just below lLow, with adVals(lHigh) < dSearchVal <
                ' adVals(lHigh + 1). With days 1, 3, 5, 7 and a search for 4, the tests hit index
                ' 2, then 0, then 1, leaving lHigh = 1. The result is 1 (day 3) when bDefaultLow
                ' is True, otherwise 2 (day 5).
                BinarySearchDate = lHigh
            Else
                BinarySearchDate = IIf(lHigh + 1 < lNumVals, lHigh + 1, lHigh)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Matches any element within DATE_SECOND of dSearchVal, with the difference taken as OLE
    ''' Automation day values, and returns -1 when none is that close. The range check is strict, so
    ''' a value a fraction of a second before adVals(0) returns -1 even though it is within
    ''' tolerance.
    ''' </summary>
    Public Shared Function BinarySearchDateExact(ByRef adVals() As Date, ByVal lNumVals As Long, ByVal dSearchVal As Date) As Long

        Dim lHigh As Integer
        Dim lLow As Long
        Dim diff As Double
        Dim sNativeInfo As String = String.Empty

        Try

            lHigh = lNumVals - 1

            '-- Special case, check bounds
            If dSearchVal < adVals(0) Then
                BinarySearchDateExact = -1
                Exit Function
            ElseIf (dSearchVal > adVals(lHigh)) Then
                BinarySearchDateExact = -1
                Exit Function
            End If

            '-- Binary search the array looking for the value
            While lHigh >= lLow

                Dim lTest As Integer

                lTest = (lHigh + lLow) / 2.0#

                diff = Math.Abs(dSearchVal.ToOADate - adVals(lTest).ToOADate)

                If (diff < DATE_SECOND) Then
                    '-- We found it!
                    BinarySearchDateExact = lTest
                    Exit Function

                ElseIf (adVals(lTest) > dSearchVal) Then
                    '-- Bottom half
                    lHigh = lTest - 1

                Else
                    '-- Top half
                    lLow = lTest + 1

                End If

            End While

            BinarySearchDateExact = -1

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Escapes text for a quoted SQL literal joined with +. Inside quotes, O'Neil reads as 'O' +
    ''' Char(39) + 'Neil', and the pipe character is rewritten the same way.
    ''' </summary>
    Public Shared Function SQLFixup(ByVal sStr As String) As String

        Dim sNativeInfo As String = String.Empty

        Try

            ' With bAll False the search resumes after each inserted text, so the quotes just
            ' added are not rescanned. The quote pass must run first; otherwise the quotes added
            ' by the pipe pass would be escaped again.
            ReplaceChar(sStr, "'", "' + Char(39) + '", CompareMethod.Text, False)
            ReplaceChar(sStr, "|", "' + Char(124)  + '", CompareMethod.Text, False)

            SQLFixup = sStr

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Function

    ''' <summary>
    ''' Same escaping as SQLFixup, but with &amp; and Chr() concatenation.
    ''' </summary>
    Public Shared Function SQLFixupDAO(ByVal sStr As String) As String

        Dim sNativeInfo As String = String.Empty

        Try

            ReplaceChar(sStr, "'", "' & Chr(39)  & '", CompareMethod.Text, False)
            ReplaceChar(sStr, "|", "' & Chr(124)  & '", CompareMethod.Text, False)

            SQLFixupDAO = sStr

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Function

    ''' <summary>
    ''' Splices Left$ and Mid$ around each 1-based match; CompareMethod.Text matches letters
    ''' regardless of case. With bAll False, each search resumes just past the inserted text, so
    ''' every original occurrence is replaced once; "a,b,c" with "," to "." finds 2, resumes at 3,
    ''' finds 4 and gives "a.b.c". With bAll True, each search restarts at 1 and the loop stops
    ''' after 200 replacements, which bounds it when sReplace contains sChar.
    ''' </summary>
    Public Shared Sub ReplaceChar(ByRef sStr As String, ByVal sChar As String, ByVal sReplace As String, ByVal nCompareMode As CompareMethod, ByVal bAll As Boolean)

        Dim lPos As Integer
        Dim sTmp As String
        Dim lCount As Integer
        Dim sNativeInfo As String = String.Empty

        Try

            lCount = 0

            lPos = InStr(1, sStr, sChar, nCompareMode)
            While lPos > 0 And lCount < 200
                sTmp = Left$(sStr, lPos - 1)
                sTmp &= sReplace
                sTmp &= Mid$(sStr, lPos + Len(sChar))
                sStr = sTmp

                If (bAll) Then
                    lPos = InStr(1, sStr, sChar, nCompareMode)
                    lCount += 1
                Else
                    ' With an empty sReplace the position stays put, which is right because the
                    ' next character has moved into it.
                    lPos = InStr(lPos + Len(sReplace), sStr, sChar, nCompareMode)
                End If
            End While

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' An empty replacement deletes every occurrence, so a:b?c becomes abc.
    ''' </summary>
    Public Shared Function FileNameFixup(ByVal sStr As String) As String

        Dim sNativeInfo As String = String.Empty

        Try

            ReplaceChar(sStr, "\", "", CompareMethod.Binary, False)
            ReplaceChar(sStr, "/", "", CompareMethod.Binary, False)
            ReplaceChar(sStr, ":", "", CompareMethod.Binary, False)
            ReplaceChar(sStr, "?", "", CompareMethod.Binary, False)
            ReplaceChar(sStr, "*", "", CompareMethod.Binary, False)
            ReplaceChar(sStr, ControlChars.Quote, "", CompareMethod.Binary, False)
            ReplaceChar(sStr, "<", "", CompareMethod.Binary, False)
            ReplaceChar(sStr, ">", "", CompareMethod.Binary, False)
            ReplaceChar(sStr, "|", "", CompareMethod.Binary, False)

            FileNameFixup = sStr

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Cuts at the first null character, as left in fixed-size native buffers, then trims spaces.
    ''' </summary>
    Public Shared Sub FixZStr(ByRef sz As String)

        Dim lPos As Integer
        Dim sNativeInfo As String = String.Empty

        Try

            lPos = InStr(sz, vbNullChar)
            If lPos > 0 Then
                sz = Left$(sz, lPos - 1)
            End If
            sz = Trim$(sz)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Separators are literals and each field is formatted as a number, so the result is MM/dd/yyyy
    ''' HH:mm:ss (24-hour) regardless of culture.
    ''' </summary>
    Public Shared Function DateFormatToUS(ByVal dDate As Date) As String
        Dim sNativeInfo As String = String.Empty
        Try

            DateFormatToUS = Format$(Month(dDate), "00") & "/" & Format$(dDate.Day, "00") & "/" & Format$(dDate.Year, "0000") & _
                             " " & Format$(dDate.Hour, "00") & ":" & Format$(dDate.Minute, "00") & ":" & Format$(dDate.Second, "00")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilding from whole fields drops milliseconds and smaller ticks.
    ''' </summary>
    Public Shared Function FixDate(ByVal dDate As Date) As Date
        Dim sNativeInfo As String = String.Empty
        Try
            Return New Date(dDate.Year, dDate.Month, dDate.Day, dDate.Hour, dDate.Minute, dDate.Second)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads fixed positions: month from 1-2, day from 4-5 and year from 7-10. Characters 3 and 6
    ''' are not checked, so any separator passes. Short or non-numeric input returns the default
    ''' Date.
    ''' </summary>
    Public Shared Function DateStringToUS(ByVal sDate As String) As Date

        Dim nMonth As Short
        Dim nYear As Short
        Dim nDay As Short
        Dim sNativeInfo As String = String.Empty

        Try

            If Len(sDate) >= 8 Then

                If IsNumeric(Mid$(sDate, 1, 2)) And IsNumeric(Mid$(sDate, 7, 4)) And IsNumeric(Mid$(sDate, 4, 2)) Then
                    nMonth = CShort(Mid$(sDate, 1, 2))
                    nDay = CShort(Mid$(sDate, 4, 2))
                    nYear = CShort(Mid$(sDate, 7, 4))

                    ' DateSerial rolls out-of-range parts forward, so month 13 becomes January of
                    ' the next year.
                    DateStringToUS = DateSerial(nYear, nMonth, nDay)
                End If

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Shared Function NumericToUS(ByVal vValue As Object) As String
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sValue As String = vValue
            ' Every comma becomes a period, so 1234,5 becomes 1234.5.
            ReplaceChar(sValue, ",", ".", CompareMethod.Binary, False)
            NumericToUS = sValue

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Pads on the left with the first character of sChar; ("42", 5, "0") gives 00042. Longer text
    ''' is returned as is, not truncated.
    ''' </summary>
    Public Shared Function RightAlign(ByVal sText As String, ByVal nNumChar As Short, ByVal sChar As String) As String
        Dim sNativeInfo As String = String.Empty
        Try

            If nNumChar - Len(sText) >= 0 Then
                RightAlign = New String(sChar, nNumChar - Len(sText)) & sText
            Else
                RightAlign = sText
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Shared Function GetWinDir() As String
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sTmp As String

            ' When windir is unset the result is just a backslash.
            sTmp = Trim(Environ$("windir"))
            If Right(sTmp, 1) <> "\" Then
                sTmp = sTmp & "\"
            End If

            GetWinDir = sTmp

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' True only when the path is non-empty, Dir matches it, and the file name plus extension that
    ''' CPath splits out equal Dir's result, compared without case. Dir accepts wildcards and
    ''' returns the first match, so this comparison requires the name in sPath to be the file Dir
    ''' found. Every other exit leaves False.
    ''' </summary>
    Public Shared Function FileExists(ByVal sPath As String) As Boolean

        Dim oPath As CPath
        Dim sNativeInfo As String = String.Empty

        Try

            oPath = New CPath

            If Len(sPath) = 0 Then
                Exit Function
            End If

            If Len(Dir(sPath)) = 0 Then
                Exit Function
            End If

            oPath.Full = sPath

            If Len(oPath.File) = 0 Then
                Exit Function
            End If

            If StrComp(oPath.File & oPath.Extension, Dir$(sPath), CompareMethod.Text) <> 0 Then
                Exit Function
            End If

            FileExists = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Only DBNull yields vDefault; Nothing and all other values come back unchanged.
    ''' </summary>
    Public Shared Function ScreenForNull(ByVal vField As Object, ByVal vDefault As Object) As Object

        Dim sNativeInfo As String = String.Empty

        Try

            If DBNull.Value.Equals(vField) Then
                ScreenForNull = vDefault
                Exit Function
            End If

            ScreenForNull = vField
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Collects the byte settings in a fixed order: height, radius, body and roof colour for
    ''' bGeometry, then clock leading and trend for bClock. Duplicates are dropped and the first
    ''' position is kept. Height 2, radius 2, body 5 and roof 3 with only bGeometry gives {2, 5, 3}.
    ''' </summary>
    Public Shared Function GetMeasureArray(ByRef tyTransforms As tTransformSettings, ByVal bGeometry As Boolean, ByVal bClock As Boolean) As Byte()

        Dim atTmp() As Byte
        Dim tyBuff As ArrayList
        Dim sNativeInfo As String = String.Empty

        Try

            tyBuff = New ArrayList(6)

            If bGeometry Then

                tyBuff.Add(tyTransforms.byHeight)

                ' Contains compares the boxed Bytes by value; height needs no check because the
                ' list starts empty.
                If Not tyBuff.Contains(tyTransforms.byRadius) Then
                    tyBuff.Add(tyTransforms.byRadius)
                End If

                If Not tyBuff.Contains(tyTransforms.byBodyColor) Then
                    tyBuff.Add(tyTransforms.byBodyColor)
                End If

                If Not tyBuff.Contains(tyTransforms.byRoofColor) Then
                    tyBuff.Add(tyTransforms.byRoofColor)
                End If

            End If

            If bClock Then

                If Not tyBuff.Contains(tyTransforms.byClockLeading) Then
                    tyBuff.Add(tyTransforms.byClockLeading)
                End If

                If Not tyBuff.Contains(tyTransforms.byClockTrend) Then
                    tyBuff.Add(tyTransforms.byClockTrend)
                End If

            End If

            'Re-dim the array
            ReDim atTmp(tyBuff.Count - 1)
            ' With both flags False, Count - 1 is -1 and the array is empty; CopyTo works because
            ' every element is a Byte.
            tyBuff.CopyTo(atTmp)

            GetMeasureArray = atTmp

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Class
