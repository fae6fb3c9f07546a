' Shared helpers for a Jet/DAO data layer: a size-driven compaction routine, culture-fixed
' conversion of numbers, booleans and dates to and from text, builders for SELECT statements and
' column lists, DAO schema and recordset helpers, and null-screening readers for OleDbDataReader.
' CompactDatabase ties the compaction members together: it asks NeedToCompact, closes the settings
' store, runs DBCompact, then reopens the store so UpdateCompactedStatistics can record the new
' size. Every routine wraps its body in a Try whose Catch is filtered by FilterNativeException and
' logs through LogError. When that handler runs, a function returns its type's default value
' (False, 0, Nothing or Date.MinValue). When the filter returns False, the exception propagates to
' the caller.
Option Strict Off
Option Explicit On

Imports OleDb
Imports System.Globalization
Imports System.Runtime.InteropServices

Public Module modDBUtils

#Region "Database Constants"
''' <summary>
''' Jet OLE DB connection string that deliberately ends with "Data Source=", so callers append the
''' database file path directly. Mode=Share Deny None leaves the file open to other connections.
''' </summary>
Public Const gsDSN As String = "Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source="
    ''' <summary>
    ''' Composite format for String.Format with seven placeholders. Supply them in this order: user
    ''' id, password, network library, data source, initial catalog, connect timeout and application
    ''' name.
    ''' </summary>
    Private Const gsDSNFormatSQL As String = "User id={0};Password={1};Network Library={2};Data Source={3};Initial Catalog={4};Connect Timeout={5};Application Name={6};Max Pool Size=1000"
#End Region

#Region "Database Compacting Module"
    ''' <summary>
    ''' Section and key names under which compaction statistics are stored through CIni.
    ''' NeedToCompact reads them and UpdateCompactedStatistics writes them, so renaming one orphans
    ''' the values already saved.
    ''' </summary>
    Private Const INI_SECT_COMPACT As String = "Compact Database"
    Private Const INI_ITEM_COMPACTFORCED As String = "Force"
    Private Const INI_ITEM_COMPACTSIZE As String = "Last file size"
    Private Const INI_ITEM_COMPACTCOUNT As String = "Open count"
    Private Const MAX_DB_SIZE As Long = 2000000000

    ''' <summary>
    ''' Compacts the database at sDBPath only when NeedToCompact says so. Nothing happens when the
    ''' file is missing. The CIni store is opened on the same path and table, is disposed before
    ''' compaction and is reopened afterwards. The statistics are refreshed only when DBCompact
    ''' reports success.
    ''' </summary>
    Public Sub CompactDatabase(ByVal sDBPath As String, ByVal sINITable As String)
        Dim sNativeStack As String = String.Empty
        Try
            Dim oFI As New IO.FileInfo(sDBPath)
            If Not oFI.Exists Then Exit Sub

            ' The store is built from the database path itself, which is why it must be closed
            ' before the file is renamed and replaced.
            Dim oINI As New CIni(sDBPath, sINITable)

            ' This NeedToCompact overload also increments and saves the open counter on every
            ' call, whether or not a compaction follows.
            If NeedToCompact(oINI, INI_SECT_COMPACT, sDBPath) Then
                oINI.Dispose() 'close the ini database before compacting the file
                ' The statistics are written from a fresh CIni because the file under sDBPath is
                ' now the compacted copy. When DBCompact fails, the old statistics and the Force
                ' flag are left as they were.
                If DBCompact(sDBPath) Then
                    oINI = New CIni(sDBPath, sINITable)
                    UpdateCompactedStatistics(oINI, INI_SECT_COMPACT, sDBPath)
                End If
            End If

            oINI.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Compacts through DAO into a ".cmp" sibling file, renames the original to ".old", moves the
    ''' ".cmp" file onto the original name, then deletes ".old". The result is False when the file
    ''' is missing or any step throws, because the inner Catch swallows the exception after logging
    ''' it. oFIOld is declared outside the inner Try so that the Catch can use it to move ".old"
    ''' back.
    ''' </summary>
    Public Function DBCompact(ByVal sPath As String) As Boolean
        'Return False on failure, then the old database is restored to its original name
        'Return True if compacted successfully, then old DB file is deleted
        Dim nLabel As Integer

        ' Step markers stored in nLabel just before each stage. The Catch reads them to tell how
        ' far the sequence got and whether the original file must be restored.
        Const INITIAL As Integer = 0
        Const OPEN_DB As Integer = 1
        Const PREPARE_COMPACT As Integer = 2
        Const RENAME_DB As Integer = 3
        Const RENAME_COMPACT As Integer = 4
        Const FINALIZE As Integer = 5

        Dim sNativeStack As String = String.Empty
        Try
            Dim oFIOld As IO.FileInfo = Nothing
            Try
                nLabel = INITIAL
                Dim oFICmp As IO.FileInfo
                Dim oFIDb As New IO.FileInfo(sPath)
                If Not oFIDb.Exists Then Exit Function

                Dim sPathCmp As String
                Dim sPathOld As String
                ' ChangeExtension replaces only the last extension, so a database at
                ' C:\data\app.mdb yields C:\data\app.old and C:\data\app.cmp in the same folder.
                sPathOld = IO.Path.ChangeExtension(sPath, ".old")
                sPathCmp = IO.Path.ChangeExtension(sPath, ".cmp")

                oFIOld = New IO.FileInfo(sPathOld)
                ' Leftover ".old" and ".cmp" files are removed first, because both the compaction
                ' output and the later MoveTo calls fail when their target already exists.
                If oFIOld.Exists Then oFIOld.Delete()

                oFICmp = New IO.FileInfo(sPathCmp)
                If oFICmp.Exists Then oFICmp.Delete()

                nLabel = PREPARE_COMPACT
                ' Writes a compacted copy to sPathCmp with a fixed locale string and the Jet 4.0
                ' format. The original file is untouched, so a failure here leaves the database
                ' exactly as it was.
                goDBEngine.CompactDatabase(sPath, sPathCmp, ";LANGID=0x0409;CP=1252;COUNTRY=0", DAO.DatabaseTypeEnum.dbVersion40)

                nLabel = RENAME_DB
                ' After MoveTo, oFIDb refers to the ".old" file. From this point the original path
                ' is empty until the ".cmp" file is moved in.
                oFIDb.MoveTo(sPathOld)

                nLabel = RENAME_COMPACT
                ' Guards against a file having reappeared at the original path, which would make
                ' the following MoveTo throw.
                If IO.File.Exists(sPath) Then
                    Log("DBCompact (I): The file " & sPath & " should not exist after renaming it to .OLD")
                    IO.File.Delete(sPath)
                End If
                ' Refresh is needed because oFICmp was created before the compacted file existed,
                ' and FileInfo caches the state it first read.
                oFICmp.Refresh()
                oFICmp.MoveTo(sPath)

                nLabel = FINALIZE
                ' The original copy is discarded only after the compacted file is in place. If
                ' this Delete throws, nLabel is FINALIZE and the Catch restores nothing.
                oFIOld.Delete()

                Return True

            Catch ex As Exception
                ' Logging differs by stage. Any stage other than OPEN_DB is logged with its
                ' numeric label and Err.Description.
                Select Case nLabel
                    Case OPEN_DB
                        Log("")
                        Log("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                        Log("DBCompact: The database '" & sPath & "' is CORRUPT!" & vbNewLine & "It cannot be repaired: " & Err.Description)
                        Log("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx")
                    Case Else
                        Log("DBCompact: nLabel=" & Format(nLabel) & " " & Err.Description)
                End Select

                ' Only a failure while moving the compacted file needs undoing: at that stage the
                ' original sits under ".old" and nothing is at sPath. Failures during compaction
                ' or the first rename leave the original path in place.
                If nLabel = RENAME_COMPACT Then
                    If IO.File.Exists(sPath) Then
                        Log("DBCompact (II): The file " & sPath & " should not exist after renaming it to .OLD")
                        IO.File.Delete(sPath)
                    End If
                    oFIOld.Refresh()
                    oFIOld.MoveTo(sPath)
                End If
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Decides whether compaction is due and also counts opens. The counter is loaded, incremented
    ''' and saved on each call, but it does not enter the decision. The result is True when the
    ''' Force flag is set, the file is over 1,900,000,000 bytes, or the file has grown more than six
    ''' times since the last recorded size.
    ''' </summary>
    Public Function NeedToCompact(ByVal oINI As CIni, ByVal sSection As String, ByVal sPathDB As String) As Boolean
        Dim bForce As Boolean
        Dim nOpenCount As Long
        Dim nSizeNow As Long
        Dim nSizeLast As Long
        Dim nSizeMax As Long
        Dim sNativeStack As String = String.Empty
        Try
            Dim oFI As New IO.FileInfo(sPathDB)
            If Not oFI.Exists Then
                Return False
            End If

            nSizeMax = 1900000000
            ' With no stored count the default 0 is used, so the first call saves 1.
            nOpenCount = oINI.LoadData(sSection, INI_ITEM_COMPACTCOUNT, 0) + 1
            oINI.SaveData(sSection, INI_ITEM_COMPACTCOUNT, nOpenCount)
            bForce = oINI.LoadData(sSection, INI_ITEM_COMPACTFORCED, False)
            nSizeNow = oFI.Length
            ' With no stored size the default is 0, so any non-empty file satisfies the growth
            ' test and compaction runs on the first check.
            nSizeLast = oINI.LoadData(sSection, INI_ITEM_COMPACTSIZE, 0)
            ' The / operator yields a Double. For example, with a last size of 100,000,000 and a
            ' current size of 700,000,000, 700,000,000 / 6 ≈ 116,666,667 > 100,000,000, so the
            ' result is True. At 600,000,000 the quotient equals the last size and the growth test
            ' is False.
            Return bForce Or (nSizeNow > nSizeMax) Or ((nSizeNow / 6) > nSizeLast)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Variant that reads the fixed compaction section and takes the growth factor from the caller.
    ''' It does not touch the open counter.
    ''' </summary>
    Public Function NeedToCompact(ByVal oINI As CIni, ByVal sPathDB As String, ByVal nSizeIncreaseTimes As Integer) As Boolean
        Dim bForce As Boolean
        Dim nSizeNow As Long
        Dim nSizeLast As Long
        Dim nSizeMax As Long
        Dim sNativeStack As String = String.Empty
        Try
            Dim oFI As New IO.FileInfo(sPathDB)
            If Not oFI.Exists Then
                Return False
            End If

            nSizeMax = 1900000000
            bForce = oINI.LoadData(INI_SECT_COMPACT, INI_ITEM_COMPACTFORCED, False)
            nSizeNow = oFI.Length
            nSizeLast = oINI.LoadData(INI_SECT_COMPACT, INI_ITEM_COMPACTSIZE, 0)
            ' The growth test divides by nSizeIncreaseTimes as a Double. With a factor of 3, a
            ' current size of 400 and a last size of 100, 133.3 > 100 gives True. A factor of 0
            ' yields positive infinity for a non-empty file (True) and NaN for an empty one
            ' (False).
            Return bForce Or (nSizeNow > nSizeMax) Or ((nSizeNow / nSizeIncreaseTimes) > nSizeLast)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Resets the record after a successful compaction: it clears Force, zeroes the open counter
    ''' and stores the current file length as the baseline for later growth tests. It does nothing
    ''' when the file is missing.
    ''' </summary>
    Public Sub UpdateCompactedStatistics(ByVal oIni As CIni, ByVal sSection As String, ByVal sPathDB As String)
        Dim nSizeNow As Long
        Dim sNativeStack As String = String.Empty
        Try
            Dim oFI As New IO.FileInfo(sPathDB)
            If Not oFI.Exists Then Exit Sub

            oIni.SaveData(sSection, INI_ITEM_COMPACTFORCED, False)
            oIni.SaveData(sSection, INI_ITEM_COMPACTCOUNT, 0)
            nSizeNow = oFI.Length
            ' The length must be read after compaction. Storing a pre-compaction size would raise
            ' the baseline and delay the next compaction.
            oIni.SaveData(sSection, INI_ITEM_COMPACTSIZE, nSizeNow)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "SQL Functions"
    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a quoted SQL string literal: O'Neil
    ''' becomes O''Neil. A Nothing argument returns an empty string rather than throwing.
    ''' </summary>
    Public Function SQLFixup(ByVal sStr As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            If sStr Is Nothing Then
                Return ""
            End If
            Return sStr.Replace("'", "''")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

#End Region

#Region "US Language - Number, Date and Boolean Handling; rev. 2/12/03"

    ''' <summary>
    ''' Formats with the en-US culture so the decimal separator is always a period, whatever the
    ''' machine's regional settings. The four overloads differ only in the numeric type they format.
    ''' </summary>
    Public Function NumericToUS(ByVal fValue As Single) As String
        'When you convert a Double fValue to a String using the ToString method, 
        'you can optionally provide a NumberFormatInfo object as an argument. This 
        'object provides a NumberDecimalSeparator property that specifies the string to 
        'use as the decimal separator.

        Dim sNativeStack As String = String.Empty
        Try
            ' Passing False as useUserOverride ignores the user's customized regional settings, so
            ' the output depends only on the built-in en-US conventions.
            Dim cliINFO As New CultureInfo("EN-US", False)
            NumericToUS = fValue.ToString(cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Default ToString formatting uses no group separators, so 1234.5 becomes "1234.5", not
    ''' "1,234.5".
    ''' </summary>
    Public Function NumericToUS(ByVal dValue As Double) As String
        Dim sNativeStack As String = String.Empty
        Try
            Dim cliINFO As New CultureInfo("EN-US", False)
            NumericToUS = dValue.ToString(cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function NumericToUS(ByVal nValue As Integer) As String
        Dim sNativeStack As String = String.Empty
        Try
            Dim cliINFO As New CultureInfo("EN-US", False)
            NumericToUS = nValue.ToString(cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function NumericToUS(ByVal cValue As Decimal) As String
        Dim sNativeStack As String = String.Empty
        Try
            Dim cliINFO As New CultureInfo("EN-US", False)
            NumericToUS = cValue.ToString(cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Always produces the English words "True" or "False", independent of culture. IIf returns an
    ''' Object, which Option Strict Off lets convert implicitly to the String result.
    ''' </summary>
    Public Function BooleanToUS(ByVal bValue As Boolean) As String
        Dim sNativeStack As String = String.Empty
        Try
            BooleanToUS = IIf(bValue, "True", "False")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Parses text written in en-US conventions into a Single, the inverse of NumericToUS. A null
    ''' or unparsable string throws inside the Try.
    ''' </summary>
    Public Function StringToNumericUS(ByVal sData As String) As Single
        Dim sNativeStack As String = String.Empty
        Try
            Dim cliINFO As New CultureInfo("EN-US", False)
            ' NumberStyles.Any accepts leading and trailing signs, parentheses, group separators,
            ' a currency symbol and an exponent, so both "1,234.5" and "$1,234.5" parse to 1234.5.
            StringToNumericUS = [Single].Parse(sData, NumberStyles.Any, cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function StringToDoubleUS(ByVal sData As String) As Double
        Dim sNativeStack As String = String.Empty
        Try
            Dim cliINFO As New CultureInfo("EN-US", False)
            StringToDoubleUS = [Double].Parse(sData, NumberStyles.Any, cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function StringToDecimalUS(ByVal sData As String) As Decimal
        Dim sNativeStack As String = String.Empty
        Try
            Dim cliINFO As New CultureInfo("EN-US", False)
            StringToDecimalUS = [Decimal].Parse(sData, NumberStyles.Any, cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' NumberStyles.Any allows a decimal point, so "12.0" parses to 12, while "12.5" throws because
    ''' the fraction is not zero.
    ''' </summary>
    Public Function StringToIntegerUS(ByVal sData As String) As Integer
        Dim sNativeStack As String = String.Empty
        Try
            Dim cliINFO As New CultureInfo("EN-US", False)
            StringToIntegerUS = [Integer].Parse(sData, NumberStyles.Any, cliINFO)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Produces month/day/year hour:minute:second with fixed widths: two digits each for month,
    ''' day, hour, minute and second, four for the year, and a 24-hour clock. The fixed positions
    ''' are what DateStringToUS relies on.
    ''' </summary>
    Public Function DateFormatToUS(ByVal dDate As Date) As String
        Dim sNativeStack As String = String.Empty
        Try
            DateFormatToUS = Format(Month(dDate), "00") & "/" & _
                             Format(Microsoft.VisualBasic.Day(dDate), "00") & "/" & _
                             Format(Year(dDate), "0000") & " " & _
                             Format(Hour(dDate), "00") & ":" & _
                             Format(Minute(dDate), "00") & ":" & _
                             Format(Second(dDate), "00")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Parses the fixed-width layout written by DateFormatToUS using 1-based Mid positions: month
    ''' at 1–2, day at 4–5, year at 7–10, and optionally hour at 12–13, minute at 15–16 and second
    ''' at 18–19. The separator characters are never checked.
    ''' </summary>
    Public Function DateStringToUS(ByVal sDate As String) As Date
        Dim sNativeStack As String = String.Empty
        Try
            Dim nMonth, nDay, nYear As Integer
            Dim nHour, nMin, nSec As Integer
            nMonth = Integer.Parse(Mid(sDate, 1, 2))
            nDay = Integer.Parse(Mid(sDate, 4, 2))
            nYear = Integer.Parse(Mid(sDate, 7, 4))
            ' Any text beyond the ten date characters means a time part is expected. A string of
            ' 11 to 18 characters makes Mid return a short or empty piece, and Integer.Parse then
            ' throws.
            If sDate.Length > 10 Then
                nHour = Integer.Parse(Mid(sDate, 12, 2))
                nMin = Integer.Parse(Mid(sDate, 15, 2))
                nSec = Integer.Parse(Mid(sDate, 18, 2))
                Return (New Date(nYear, nMonth, nDay)).Add(New TimeSpan(nHour, nMin, nSec))
            Else
                Return New Date(nYear, nMonth, nDay)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Same layout as DateFormatToUS plus a period and three-digit milliseconds, so the output is
    ''' always 23 characters long.
    ''' </summary>
    Public Function DateFormatToUSFull(ByVal dDate As Date) As String
        Dim sNativeStack As String = String.Empty
        Try
            DateFormatToUSFull = Format(Month(dDate), "00") & "/" & _
                             Format(Microsoft.VisualBasic.Day(dDate), "00") & "/" & _
                             Format(Year(dDate), "0000") & " " & _
                             Format(Hour(dDate), "00") & ":" & _
                             Format(Minute(dDate), "00") & ":" & _
                             Format(Second(dDate), "00") & "." & _
                             Format(dDate.Millisecond, "000")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the date and time at the same fixed positions as DateStringToUS, then takes
    ''' milliseconds from whatever follows the period.
    ''' </summary>
    Public Function DateStringToUSFull(ByVal sDate As String) As Date
        Dim sNativeStack As String = String.Empty
        Try
            Dim nMonth, nDay, nYear As Integer
            Dim nHour, nMin, nSec, nMil As Integer
            Dim nPos As Integer
            nMonth = Integer.Parse(Mid(sDate, 1, 2))
            nDay = Integer.Parse(Mid(sDate, 4, 2))
            nYear = Integer.Parse(Mid(sDate, 7, 4))

            If sDate.Length > 10 Then
                nHour = Integer.Parse(Mid(sDate, 12, 2))
                nMin = Integer.Parse(Mid(sDate, 15, 2))
                nSec = Integer.Parse(Mid(sDate, 18, 2))
                ' IndexOf is 0-based here, so searching from 19 starts at the character right
                ' after the two seconds digits, where DateFormatToUSFull places the period.
                nPos = sDate.IndexOf("."c, 19)
                If nPos > 0 Then
                    ' Everything after the period is parsed as a whole number of milliseconds.
                    ' ".123" gives 123 ms and ".5" gives 5 ms. More than 999 makes the TimeSpan
                    ' spill into the next second.
                    nMil = Integer.Parse(sDate.Substring(nPos + 1))
                Else
                    nMil = 0
                End If
                Return (New Date(nYear, nMonth, nDay)).Add(New TimeSpan(0, nHour, nMin, nSec, nMil))
            Else
                Return New Date(nYear, nMonth, nDay)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Removes every apostrophe, double quote, square bracket, pipe, backtick, period, exclamation
    ''' mark and semicolon from the name; other characters, spaces included, pass through. For
    ''' example, "[my.table]" becomes "mytable". A Nothing argument throws on the first Replace.
    ''' </summary>
    Public Function SafeTableName(ByVal sTableName As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            sTableName = sTableName.Replace("'", "")  '//Apostrophe 
            sTableName = sTableName.Replace(Chr(34), "")  '//Quotes 
            sTableName = sTableName.Replace("[", "")
            sTableName = sTableName.Replace("]", "")
            sTableName = sTableName.Replace("|", "")
            sTableName = sTableName.Replace("`", "")
            sTableName = sTableName.Replace(".", "")
            sTableName = sTableName.Replace("!", "")
            sTableName = sTableName.Replace(";", "")
            Return sTableName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "DB Null Screen"
    ''' <summary>
    ''' Replaces only DBNull with the default. Nothing and every other value, including empty
    ''' strings, are returned unchanged.
    ''' </summary>
    Public Function ScreenForNull(ByVal oField As Object, ByVal oDefault As Object) As Object
        Dim sNativeStack As String = String.Empty
        Try
            If IsDBNull(oField) Then
                Return oDefault
            Else
                Return oField
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Beltalix Date Functions"
    ''' <summary>
    ''' Parses an eight-character yyyymmdd string by 0-based Substring: year at 0–3, month at 4–5,
    ''' day at 6–7.
    ''' </summary>
    Public Function DateStringToNS(ByVal sNSDate As String) As Date
        'A date is entered as a string of 8 digits in the format '%Y%m%d'.  The year is as expected.
        'the month ranges from 0 to 11, and the day ranges from 1 to 31 
        'Unknown month and days are represented by zero.
        Dim sNativeStack As String = String.Empty
        Try
            ' Only the first character is tested. When it is not a digit, Return Nothing gives the
            ' default Date (Date.MinValue). An empty string throws on Chars(0).
            If Not Char.IsDigit(sNSDate.Chars(0)) Then
                Return Nothing
            End If

            Dim nYear As Integer = Integer.Parse(sNSDate.Substring(0, 4))
            Dim nMonth As Integer = Integer.Parse(sNSDate.Substring(4, 2))
            Dim nDay As Integer = Integer.Parse(sNSDate.Substring(6, 2))
            ' The two month digits go to the Date constructor unchanged, and it accepts only 1–12.
            ' A day outside the month's range also makes it throw.
            Return New Date(nYear, nMonth, nDay)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Create SELECT DISTINCT Query"
    ''' <summary>
    ''' Appends to the caller's sColumnList, which is ByRef and is not cleared first. Each
    ''' "Table.Column" source entry whose table part exactly matches an entry of asTables adds
    ''' either "Table.[Column]," or "[DestName],", where the destination name is taken from the same
    ''' index in asDestCols. For example, "Orders.Qty" with tables {"Orders"} adds "Orders.[Qty]".
    ''' </summary>
    Public Sub BuildSQLColumnList(ByVal asSourceCols() As String, ByVal asDestCols() As String, ByVal asTables() As String, ByVal bSameColumns As Boolean, ByRef sColumnList As String)
        Dim sNativeStack As String = String.Empty
        Try
            Dim nCol As Integer
            Dim asColumnName() As String
            Dim nTable As Integer
            For nCol = 0 To asSourceCols.Length - 1
                ' Splitting on the period means a source entry without one has no second element,
                ' and reading it in the same-columns branch throws.
                asColumnName = asSourceCols(nCol).Split(".".ToCharArray)
                For nTable = 0 To asTables.Length - 1
                    ' CompareTo is case-sensitive, so "orders.Qty" does not match table "Orders".
                    ' A table listed twice adds the column twice.
                    If asColumnName(0).CompareTo(asTables(nTable)) = 0 Then
                        If bSameColumns Then
                            sColumnList &= SQLFixup(asColumnName(0).ToString()) & ".[" & SQLFixup(asColumnName(1).ToString()) & "],"
                        Else
                            sColumnList &= "[" & SQLFixup(asDestCols(nCol).ToString()) & "],"
                        End If
                    End If
                Next
            Next
            ' Removes the last trailing comma. If nothing was appended and the list started empty,
            ' Substring receives a length of −1 and throws.
            sColumnList = sColumnList.Substring(0, sColumnList.Length - 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a bracketed column list: every key name first, then each name read from the given
    ''' column positions of every row. Names equal to the first key are skipped. For example, keys
    ''' {"ID"} and rows yielding "ID" and "Name" give " [ID], [Name]". Like the other overload, it
    ''' appends to the existing ByRef string.
    ''' </summary>
    Public Sub BuildSQLColumnList(ByVal drcSelectRows As DataRowCollection, _
                                  ByVal anColumnPosn() As Integer, _
                                  ByVal asColumnKey() As String, _
                                  ByRef sColumnList As String)
        Dim sNativeStack As String = String.Empty
        Try
            Dim nRow As Integer
            Dim nCol As Integer
            Dim drRow As DataRow
            Dim sColName As String
            ' Key names are bracketed as given, without SQLFixup, and are always placed ahead of
            ' the row-derived names.
            For nCol = 0 To asColumnKey.Length - 1
                sColumnList = sColumnList & " [" & asColumnKey(nCol) & "],"
            Next nCol

            For nRow = 0 To drcSelectRows.Count - 1
                drRow = drcSelectRows(nRow)
                For nCol = 0 To anColumnPosn.Length - 1
                    ' Converting a DBNull cell to String throws, so every referenced cell must
                    ' hold a value. The name is trimmed before the comparison and before it is
                    ' bracketed.
                    sColName = CType(drRow(anColumnPosn(nCol)), String).Trim
                    ' Only the first key is excluded, so later keys that also appear in the rows
                    ' are listed twice. Duplicate names across rows are not merged either.
                    If sColName.CompareTo(asColumnKey(0)) <> 0 Then
                        sColumnList = sColumnList & " [" & SQLFixup(sColName) & "],"
                    End If
                Next nCol
            Next nRow
            ' Drops the final comma. The list always ends with one when at least one key or name
            ' was added.
            sColumnList = sColumnList.Substring(0, sColumnList.Length - 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Create SELECT Query"
    ''' <summary>
    ''' Builds a SELECT with optional WHERE and ORDER BY into the ByRef sOrderStmt, and returns
    ''' True. It returns False only when asTables is empty. The filter and order texts are inserted
    ''' verbatim.
    ''' </summary>
    Public Function BuildOrderSelectQuery(ByVal asTables() As String, _
                                            ByVal sColumnList As String, _
                                            ByVal sFunKey As String, _
                                            ByVal sFilterCondition As String, _
                                            ByVal sOrderCondition As String, _
                                            ByRef sOrderStmt As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            If asTables.Length < 1 Then
                Return False
            End If

            Dim nTable As Integer
            Dim sFDTables As String = String.Empty
            sFDTables = asTables(0)
            ' Chains each table to the one before it on the same key column. {"A","B","C"} with
            ' key "Id" gives "A INNER JOIN B ON A.Id=B.Id INNER JOIN C ON B.Id=C.Id". Empty
            ' entries are not joined.
            For nTable = 1 To asTables.Length - 1
                If asTables(nTable).Length > 0 Then
                    sFDTables = sFDTables & " INNER JOIN " & asTables(nTable) & _
                                                " ON " & asTables(nTable - 1) & "." & _
                                                               sFunKey & "=" & _
                                                               asTables(nTable) & "." & _
                                                               sFunKey
                End If
            Next

            ' An empty column list selects all columns. sColumnList is ByVal, so the substitution
            ' never reaches the caller.
            If sColumnList.Length = 0 Then sColumnList = " * "

            sOrderStmt = "SELECT " & sColumnList & " FROM " & sFDTables
            If sFilterCondition.Length > 0 Then sOrderStmt = sOrderStmt & " WHERE " & sFilterCondition
            If sOrderCondition.Length > 0 Then sOrderStmt = sOrderStmt & " ORDER BY " & sOrderCondition

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Same join chain and column fallback as BuildOrderSelectQuery, without ORDER BY. The
    ''' statement is written to the ByRef sSQL.
    ''' </summary>
    Public Function BuildSelectQuery(ByVal asTables() As String, ByVal sColumnList As String, ByVal sFunKey As String, ByVal sFilterCond As String, ByRef sSQL As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            If asTables.Length < 1 Then
                Return False
            End If

            Dim nTable As Integer
            Dim sFDTables As String = String.Empty
            sFDTables = asTables(0)
            For nTable = 1 To asTables.Length - 1
                If asTables(nTable).Length > 0 Then
                    sFDTables = sFDTables & " INNER JOIN " & asTables(nTable) & _
                                                " ON " & asTables(nTable - 1) & "." & _
                                                               sFunKey & "=" & _
                                                               asTables(nTable) & "." & _
                                                               sFunKey
                End If
            Next

            If sColumnList.Length = 0 Then sColumnList = " * "
            ' sFilterCond is ByVal, so prefixing it here lets it be concatenated directly whether
            ' or not it is empty.
            If sFilterCond.Length > 0 Then sFilterCond = " WHERE " & sFilterCond

            sSQL = "SELECT " & sColumnList & " FROM " & sFDTables & sFilterCond
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "IsKeyColumn"
    ''' <summary>
    ''' Linear search that uses String.CompareTo, so the match is culture-aware and case-sensitive.
    ''' An empty list returns False. A Nothing column name throws.
    ''' </summary>
    Public Function IsKeyColumn(ByVal sColumnName As String, ByVal asKeyList() As String) As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            Dim nItem As Integer
            For nItem = 0 To asKeyList.Length - 1
                If sColumnName.CompareTo(asKeyList(nItem)) = 0 Then
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Set Database Field Attributes"
    ''' <summary>
    ''' Sets a field's Description property, matching the property name case-insensitively through
    ''' LCase. If the field has no such property yet, it creates a text property named "Description"
    ''' and appends it.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub SetDBFieldDescription(ByVal fldField As DAO.Field, ByVal sDescription As String)
        Dim sNativeStack As String = String.Empty
        Try
            Dim nProperty As Integer
            Dim oProp As DAO.Property

            For nProperty = 0 To fldField.Properties.Count - 1
                ' Exit Sub after updating keeps control from reaching the create-and-append code,
                ' which would fail for a property that already exists.
                If LCase(fldField.Properties(nProperty).Name) = "description" Then
                    fldField.Properties(nProperty).Value = sDescription
                    Exit Sub
                End If
            Next
            oProp = fldField.CreateProperty("Description", DAO.DataTypeEnum.dbText, sDescription)
            fldField.Properties.Append(oProp)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Query DAO Structure"
    ''' <summary>
    ''' Case-insensitive scan of every TableDef, which includes linked and system tables. A miss
    ''' returns False.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function DAOTableExists(ByVal oDB As DAO.Database, ByVal sTable As String) As Boolean
        Dim nTable As Integer
        Dim sNativeStack As String = String.Empty
        Try
            For nTable = 0 To oDB.TableDefs.Count - 1
                If String.Compare(oDB.TableDefs(nTable).Name, sTable, True) = 0 Then
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Finds the table case-insensitively and delegates to the TableDef overload. It returns False
    ''' when no table matches.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function DAOFieldExists(ByVal oDB As DAO.Database, ByVal sTable As String, ByVal sField As String) As Boolean
        Dim nTable As Integer
        Dim sNativeStack As String = String.Empty
        Try
            For nTable = 0 To oDB.TableDefs.Count - 1
                If StrComp(oDB.TableDefs(nTable).Name, sTable, vbTextCompare) = 0 Then
                    Return DAOFieldExists(oDB.TableDefs(nTable), sField)
                End If
            Next
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive scan of the table definition's Fields collection.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function DAOFieldExists(ByVal oTD As DAO.TableDef, ByVal sField As String) As Boolean
        Dim nField As Integer
        Dim sNativeStack As String = String.Empty
        Try
            For nField = 0 To oTD.Fields.Count - 1
                If StrComp(oTD.Fields(nField).Name, sField, vbTextCompare) = 0 Then
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Create a DAO Field"
    ''' <summary>
    ''' Replaces a column: it exits silently when the table is missing, deletes any existing field
    ''' of that name, and then appends a fresh field. Any data held in the old column is lost when
    ''' it is deleted.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub DAOCreateField(ByVal oDB As DAO.Database, ByVal sTable As String, ByVal sField As String, _
                              ByVal nType As DAO.DataTypeEnum, ByVal bRequired As Boolean, ByVal oDefaultValue As Object)
        Dim oTD As DAO.TableDef
        Dim oNew As DAO.Field
        Dim sNativeStack As String = String.Empty
        Try
            'assume that the table is already created with all its required fields
            If Not DAOTableExists(oDB, sTable) Then
                Exit Sub
            End If

            'delete the old field if it exists
            oTD = oDB.TableDefs(sTable)
            ' The existing field is deleted before the new one is created, because Append fails
            ' when the name is already in the collection.
            If DAOFieldExists(oDB, sTable, sField) Then
                oTD.Fields.Delete(sField)
            End If

            'create the new field and provide its default value
            oNew = oTD.CreateField(sField, nType)
            oNew.Required = bRequired
            oNew.DefaultValue = oDefaultValue

            'append the field to its table
            oTD.Fields.Append(oNew)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Create a DAO Field in a Table Def"
    ''' <summary>
    ''' Sets the required flag, size and default on the new text field before appending it, so it
    ''' enters the table definition already configured.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub CreateDBFieldText(ByVal tbTable As DAO.TableDef, ByVal sName As String, ByVal nSize As Integer, ByVal bRequired As Boolean, ByVal sDefaultValue As String)
        Dim sNativeStack As String = String.Empty
        Try
            Dim fld As DAO.Field

            fld = tbTable.CreateField(sName, DAO.DataTypeEnum.dbText)
            fld.Required = bRequired
            fld.Size = nSize
            fld.DefaultValue = sDefaultValue
            tbTable.Fields.Append(fld)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' A date default is written through DateFormatToUS, so the stored default text uses the fixed
    ''' month/day/year layout regardless of the current culture. Any other default is assigned as
    ''' given.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub CreateDBField(ByVal tbTable As DAO.TableDef, ByVal sName As String, ByVal nType As DAO.DataTypeEnum, ByVal bRequired As Boolean, ByVal oDefaultValue As Object)
        Dim sNativeStack As String = String.Empty
        Try
            Dim fld As DAO.Field
            fld = tbTable.CreateField(sName, nType)
            fld.Required = bRequired
            ' IsDate also accepts strings that parse as dates under the current culture, and those
            ' strings are re-emitted in the fixed layout.
            If nType = DAO.DataTypeEnum.dbDate And IsDate(oDefaultValue) Then
                fld.DefaultValue = DateFormatToUS(CDate(oDefaultValue))
            Else
                fld.DefaultValue = oDefaultValue
            End If
            tbTable.Fields.Append(fld)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Create a DAO Linked Table"
    ''' <summary>
    ''' Replaces any TableDef named sLocalTable with a link to sRemoteTable in the database at
    ''' sDataBasePath. Whatever already has that local name is deleted first, whether it is a link
    ''' or an ordinary table.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub DAOCreateLinkedTable(ByVal oDB As DAO.Database, ByVal sLocalTable As String, ByVal sRemoteTable As String, ByVal sDataBasePath As String)
        Dim tb As DAO.TableDef
        Dim sNativeStack As String = String.Empty
        Try
            'assume that the database is already open
            'assume that both tables exist
            'delete the link if it exists
            If DAOTableExists(oDB, sLocalTable) Then
                oDB.TableDefs.Delete(sLocalTable)
            End If

            'create the link; can't assign open DB to Connect propety
            tb = oDB.CreateTableDef(sLocalTable)
            ' The Connect string takes the file path only, after the ";DATABASE=" prefix, as the
            ' existing comment notes.
            tb.Connect = ";DATABASE=" & sDataBasePath
            tb.SourceTableName = sRemoteTable
            oDB.TableDefs.Append(tb)
            tb = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Delete a DAO Table"
    ''' <summary>
    ''' The existence check keeps TableDefs.Delete from raising an error for a missing table, so
    ''' calling this when the table is absent does nothing.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub DAODeleteTable(ByVal oDB As DAO.Database, ByVal sTable As String)
        Dim sNativeStack As String = String.Empty
        Try
            'assume that the database is already open
            If DAOTableExists(oDB, sTable) Then
                oDB.TableDefs.Delete(sTable)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Create a DAO Table"
    ''' <summary>
    ''' Drops any table of that name and returns a new, empty TableDef. The table exists in the
    ''' database only after the caller adds fields and appends the returned object to TableDefs.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Function DAOCreateTable(ByVal oDB As DAO.Database, ByVal sTableName As String) As DAO.TableDef
        Dim sNativeStack As String = String.Empty
        Try
            'assume that the database is already open
            'create new table
            If DAOTableExists(oDB, sTableName) Then
                oDB.TableDefs.Delete(sTableName)
            End If
            Return oDB.CreateTableDef(sTableName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Copy a DAO Field"
    ''' <summary>
    ''' Copies one field between recordsets by name. Text is cut to the destination size, a null or
    ''' empty text becomes a single space, and a null non-text value becomes 0. The destination
    ''' recordset must already be in edit or add mode.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub DAOCopyField(ByVal rsDest As DAO.Recordset, ByVal rsSource As DAO.Recordset, ByVal sDestField As String, ByVal sSourceField As String)
        Dim sNativeStack As String = String.Empty
        Try
            If rsSource.Fields(sSourceField).Type = DAO.DataTypeEnum.dbText Then
                Dim s As String
                ' Truncation applies only when the source field's declared size exceeds the
                ' destination's. For example, a 50-character source into a 20-character field
                ' keeps the first 20 characters.
                If rsSource.Fields(sSourceField).Size > rsDest.Fields(sDestField).Size Then
                    s = CType(ScreenForNull(Left(CStr(ScreenForNull(rsSource.Fields(sSourceField).Value, "")), rsDest.Fields(sDestField).Size), ""), String)
                Else
                    s = CType(ScreenForNull(rsSource.Fields(sSourceField).Value, ""), String)
                End If

                ' An empty result, including one produced from a null source, is stored as one
                ' space rather than a zero-length string.
                If s = "" Then
                    s = " "
                End If
                rsDest.Fields(sDestField).Value = s
            Else
                ' Null non-text values are replaced with 0, so a null date or number arrives as
                ' zero rather than as null.
                rsDest.Fields(sDestField).Value = ScreenForNull(rsSource.Fields(sSourceField).Value, 0)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Copy DAO Fields"
    ''' <summary>
    ''' Copies every source field into the same-named destination field. Each source field must
    ''' exist in the destination, and the destination must already be in edit or add mode.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub DAOCopyFields(ByVal rsSrc As DAO.Recordset, ByVal rsDst As DAO.Recordset)
        Dim fldSrc As DAO.Field
        Dim sNativeStack As String = String.Empty
        Try
            For Each fldSrc In rsSrc.Fields
                rsDst.Fields(fldSrc.Name).Value = rsSrc.Fields(fldSrc.Name).Value
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Other DAO Functions"
    ''' <summary>
    ''' Sets AllowZeroLength on a field of an existing table, which is looked up by name. A missing
    ''' table or field throws inside the Try.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub DAOFieldAllowZero(ByVal ds As DAO.Database, ByVal sTableName As String, ByVal sFieldName As String, ByVal bAllowZero As Boolean)
        Dim sNativeStack As String = String.Empty
        Try
            ds.TableDefs(sTableName).Fields(sFieldName).AllowZeroLength = bAllowZero

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds and executes an ALTER TABLE statement listing the given fields in brackets. {"A","B"}
    ''' on table T gives "Alter Table T Add Primary Key ([A], [B]) PrimaryKey". The table name is
    ''' inserted without brackets.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub CreatePrimaryKey(ByRef db As DAO.Database, ByVal sTableName As String, ByRef asFields() As String)
        Dim nField As Integer
        Dim sSQL As String
        Dim sNativeStack As String = String.Empty
        Try
            sSQL = "Alter Table " & sTableName & " Add Primary Key ("
            ' The loop stops one short of the last field so that the last one is appended with the
            ' closing parenthesis instead of a comma. With a single field the loop does not run.
            ' An empty array makes the index −1 and throws.
            For nField = 0 To asFields.Length - 2
                sSQL = sSQL & "[" & asFields(nField) & "], "
            Next
            sSQL = sSQL & "[" & asFields(asFields.Length - 1) & "]) PrimaryKey"
            db.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

#Region "Screen For Null from Data Reader"
    ''' <summary>
    ''' Returns the default for a DB null. Otherwise GetString is used, which throws when the column
    ''' does not hold a string. The name-based overloads of these readers resolve the ordinal with
    ''' GetOrdinal, which throws for an unknown column, and then delegate here.
    ''' </summary>
    Public Function StringScreenForNull(ByVal rd As OleDbDataReader, ByVal nOrdinal As Integer, ByVal sDefaultValue As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            If rd.IsDBNull(nOrdinal) Then
                Return sDefaultValue
            Else
                Return rd.GetString(nOrdinal)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function StringScreenForNull(ByVal rd As OleDbDataReader, ByVal sField As String, ByVal sDefaultValue As String) As String
        Dim sNativeStack As String = String.Empty
        Try
            Return StringScreenForNull(rd, rd.GetOrdinal(sField), sDefaultValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Same null screening for dates. GetDateTime requires the column to already be a date value.
    ''' </summary>
    Public Function DateScreenForNull(ByVal rd As OleDbDataReader, ByVal nOrdinal As Integer, ByVal dDefaultValue As Date) As Date
        Dim sNativeStack As String = String.Empty
        Try
            If rd.IsDBNull(nOrdinal) Then
                Return dDefaultValue
            Else
                Return rd.GetDateTime(nOrdinal)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function DateScreenForNull(ByVal rd As OleDbDataReader, ByVal sField As String, ByVal dDefaultValue As Date) As Date
        Dim sNativeStack As String = String.Empty
        Try
            Return DateScreenForNull(rd, rd.GetOrdinal(sField), dDefaultValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' GetInt32 requires a 32-bit integer column. A 16-bit or floating column throws rather than
    ''' converting.
    ''' </summary>
    Public Function Int32ScreenForNull(ByVal rd As OleDbDataReader, ByVal nOrdinal As Integer, ByVal nDefaultValue As Int32) As Int32
        Dim sNativeStack As String = String.Empty
        Try
            If rd.IsDBNull(nOrdinal) Then
                Return nDefaultValue
            Else
                Return rd.GetInt32(nOrdinal)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function Int32ScreenForNull(ByVal rd As OleDbDataReader, ByVal sField As String, ByVal nDefaultValue As Int32) As Int32
        Dim sNativeStack As String = String.Empty
        Try
            Return Int32ScreenForNull(rd, rd.GetOrdinal(sField), nDefaultValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' GetInt16 is strict in the same way and needs a 16-bit integer column.
    ''' </summary>
    Public Function Int16ScreenForNull(ByVal rd As OleDbDataReader, ByVal nOrdinal As Integer, ByVal nDefaultValue As Int16) As Int16
        Dim sNativeStack As String = String.Empty
        Try
            If rd.IsDBNull(nOrdinal) Then
                Return nDefaultValue
            Else
                Return rd.GetInt16(nOrdinal)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function Int16ScreenForNull(ByVal rd As OleDbDataReader, ByVal sField As String, ByVal nDefaultValue As Int16) As Int16
        Dim sNativeStack As String = String.Empty
        Try
            Return Int16ScreenForNull(rd, rd.GetOrdinal(sField), nDefaultValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' GetDouble expects a double-precision column. A single-precision column throws.
    ''' </summary>
    Public Function DoubleScreenForNull(ByVal rd As OleDbDataReader, ByVal nOrdinal As Integer, ByVal nDefaultValue As Double) As Double
        Dim sNativeStack As String = String.Empty
        Try
            If rd.IsDBNull(nOrdinal) Then
                Return nDefaultValue
            Else
                Return rd.GetDouble(nOrdinal)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function DoubleScreenForNull(ByVal rd As OleDbDataReader, ByVal sField As String, ByVal nDefaultValue As Double) As Double
        Dim sNativeStack As String = String.Empty
        Try
            Return DoubleScreenForNull(rd, rd.GetOrdinal(sField), nDefaultValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Single values are read with GetFloat, the data-reader name for a single-precision number.
    ''' </summary>
    Public Function SingleScreenForNull(ByVal rd As OleDbDataReader, ByVal nOrdinal As Integer, ByVal nDefaultValue As Single) As Single
        Dim sNativeStack As String = String.Empty
        Try
            If rd.IsDBNull(nOrdinal) Then
                Return nDefaultValue
            Else
                Return rd.GetFloat(nOrdinal)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Function SingleScreenForNull(ByVal rd As OleDbDataReader, ByVal sField As String, ByVal nDefaultValue As Single) As Single
        Dim sNativeStack As String = String.Empty
        Try
            Return SingleScreenForNull(rd, rd.GetOrdinal(sField), nDefaultValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Database Vesioning"
    ''' <summary>
    ''' Reads the Number field from the first record of the Version table. A null value becomes an
    ''' empty string. An empty table makes the field read throw before the recordset is closed.
    ''' </summary>
    Public Function GetVersionNumber(ByVal db As DAO.Database) As String
        Dim rs As DAO.Recordset
        Dim sNativeStack As String = String.Empty
        Try
            rs = db.OpenRecordset("Version")
            GetVersionNumber = CType(ScreenForNull(rs.Fields("Number").Value, ""), String)
            rs.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Overwrites Number in the first record of the Version table. The Edit, assign and Update
    ''' order is required by DAO, which rejects field writes outside edit mode.
    ''' </summary>
    Public Sub SetVersionNumber(ByVal db As DAO.Database, ByVal sVersion As String)
        Dim rs As DAO.Recordset
        Dim sNativeStack As String = String.Empty
        Try
            rs = db.OpenRecordset("Version")
            rs.Edit()
            rs.Fields("Number").Value = sVersion
            rs.Update()
            rs.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Content field from the first Version record, or 0 when that column does not
    ''' exist or holds null. Checking with DAOFieldExists first lets older files without the column
    ''' read as 0 instead of raising an error.
    ''' </summary>
    Public Function GetContentNumber(ByVal db As DAO.Database) As Integer
        Dim rs As DAO.Recordset
        Dim sNativeStack As String = String.Empty
        Try
            If DAOFieldExists(db, "Version", "Content") Then
                rs = db.OpenRecordset("Version")
                GetContentNumber = CType(ScreenForNull(rs.Fields("Content").Value, 0), Integer)
                rs.Close()
            Else
                Return 0
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace() & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function
#End Region

End Module
