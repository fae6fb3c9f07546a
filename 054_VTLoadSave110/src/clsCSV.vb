Option Strict Off
Option Explicit On


Imports System.IO
Imports System.Collections.Generic
Imports VelnoMex
Imports ZenveLor
Imports VTVendorUtils110
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System
Imports System.Globalization

<ComClass("95F9BAFC-19ED-4496-8028-12C09019CAB4", "AC6BC37F-FBB7-4079-A35E-E42F76599342")> Public Class CLSCSV
    Implements INSLoadSave
    Implements IDisposable

    ''' <summary>
    ''' The long and short header arrays are parallel, so the same index names the same field. The
    ''' order Date, Time, Open, High, Low, Close, Volume, OpenInt is what LoadDates and
    ''' LoadDataIntoQuoteInfo index into.
    ''' </summary>
    Private msHeaderShort() As String = {"D", "T", "O", "H", "L", "C", "V", "OI"}
    Private msHeaderLong() As String = {"Date", "Time", "Open", "High", "Low", "Close", "Volume", "OpenInt"}
    ''' <summary>
    ''' DateTime is kept apart because it replaces both Date and Time.
    ''' </summary>
    Private Shared MsHeaderDTLong() As String = {"DateTime"}
    Private msHeaderDTShort() As String = {"DT"}

    Private Enum enuFieldId
        enuDate
        enuTime
        enuDateTime
        enuOpen
        enuHigh
        enuLow
        enuClose
        enuVolume
        enuOpenInterest
        enuInvalid
    End Enum

    Private Enum enuSortOrder
        enuAsc
        enuDesc
        enuInvalid
    End Enum

    Private mnFieldCount As Integer
    Private moTradePeriodMgr As TradePeriodMgr
    Private moFrm As frmFileImportData
    Private moValidField As ArrayList
    Private mbHasHeader As Boolean
    Private moIni As CIni
    Private moSettings As CFileSettings
    Private moAdvancedSettings As CFileAdvancedSettings
    Private mbAllValidFields As Boolean
    Private mnSortOrder As enuSortOrder
    Private mbUserInterface As Boolean
    Private mbInitialized As Boolean
    Private msDetectedDateFormat As String
    Private mEN_US As CultureInfo
    Private mEN_GB As CultureInfo

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty
        Try
            If moIni IsNot Nothing Then
                moIni.Dispose()
                moIni = Nothing
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException returns True; otherwise the exception
            ' continues to the caller. The same pattern guards every public member, and after a
            ' logged error a function returns its type's default value.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function Initialize(ByVal oTradePeriodMgr As ITradePeriodMgr, ByVal oDp As IOTDPMgr, ByVal bUserInterface As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            'Create the common ini file
            moIni = New CIni(AppPath() & "\VelmeVik.vtd", "Ini")
            moTradePeriodMgr = oTradePeriodMgr
            mbUserInterface = bUserInterface
            ' ImportData is the folder where ExportToCSV writes combined files.
            If Directory.Exists(AppPath() & "\ImportData") = False Then
                Directory.CreateDirectory(AppPath() & "\ImportData")
            End If
            moFrm = New frmFileImportData
            moFrm.InitForm(oTradePeriodMgr, oDp, moIni)
            moFrm.LoadSettings()
            Dim eResult As DialogResult
            If bUserInterface = True Then
                'Show the UI
                eResult = moFrm.ShowDialog()
            Else
                ' Without UI, the saved settings are used as if the dialog had been confirmed.
                eResult = DialogResult.OK
            End If
            If eResult = DialogResult.OK Then
                mbInitialized = True
                moFrm.GetValue(moSettings)
                moAdvancedSettings = moFrm.AdvancedSettings
                If bUserInterface = True Then
                    ' Settings are saved only when the user saw and confirmed the dialog.
                    moFrm.SaveSettings()
                Else
                    ' Loads without UI always read the whole file, ignoring any saved date range.
                    moSettings.bPartialFile = False
                End If
            End If

            moFrm.Dispose()
            moIni.Dispose()

            ' True only after confirmation. A cancelled dialog leaves mbInitialized False, so
            ' later calls initialize again.
            Initialize = eResult = DialogResult.OK

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub ShowSettings()
        Dim sNativeInfo As String = String.Empty
        Dim bSave As Boolean
        Try

            Dim oFrm As frmFileImportDataAdvanced
            oFrm = New frmFileImportDataAdvanced()
            ' Settings may be opened before any load. Initializing without UI fills
            ' moAdvancedSettings from the saved values.
            If mbInitialized = False Then Initialize(goTradePeriodMgr, Nothing, False)
            oFrm.InitForm(moTradePeriodMgr.TimeZoneMgr, moAdvancedSettings)
            If oFrm.ShowDialog() = DialogResult.OK Then
                oFrm.GetValue(moAdvancedSettings, bSave)
                If bSave = True Then
                    frmFileImportData.SaveAdvancedSettings(moIni, moAdvancedSettings)
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Function ParseMultipleFile(ByRef atBars() As TypeBarInfo) As Boolean
        Dim oDirInfo As DirectoryInfo
        Dim oFile() As FileInfo
        Dim nFile As Integer
        Dim atTempBars() As TypeBarInfo


        ReDim atBars(-1)
        oDirInfo = New DirectoryInfo(moSettings.sDirectoryName)
        If oDirInfo.Exists = False Then
            Return False
        End If
        ' Every file in the folder is parsed, whatever its extension, in the order GetFiles
        ' returns them.
        oFile = oDirInfo.GetFiles("*.*")

        For nFile = 0 To oFile.Length - 1
            StatusMessage(String.Format("Parsing {0} file ({1} of {2})...", oFile(nFile).Name, nFile + 1, oFile.Length))
            ' One failing file ends the whole folder import, and nothing from earlier files is
            ' used.
            If ParseFile(oFile(nFile).FullName, atTempBars) = False Then
                Return False
            End If
            ' Each file's bars are appended after those already gathered. Sorting happens later in
            ' LoadData.
            ReDim Preserve atBars(atBars.Length + atTempBars.Length - 1)
            Array.Copy(atTempBars, 0, atBars, atBars.Length - atTempBars.Length, atTempBars.Length)
        Next

        ' An empty folder, or files with no accepted bars, returns False.
        Return atBars.Length <> 0
    End Function

    Private Function ParseFile(ByVal sFileName As String, ByRef atBarInfo() As TypeBarInfo) As Boolean
        Dim bDateFormatDetected As Boolean
        Dim adDate() As DateTime
        ' asFields is indexed by column first, then by row. asFields(column)(0) holds the header
        ' name and asFields(column)(1) holds the current line's value. Only one data row is kept
        ' at a time, so each new line overwrites slot 1. Eight columns cover every field this
        ' importer knows.
        Dim asFields(0 To 7)() As String
        Dim bHeaderOK As Boolean
        Dim dLastDate As DateTime
        Dim i As Integer
        Dim nBars As Integer
        Dim nMaxSize As Integer
        Dim nNumLines As Integer
        Dim nStartSortDir As enuSortOrder
        Dim oFile As System.IO.StreamReader
        Dim bSortOrder As Boolean
        Dim bFirstLineRead As Boolean
        Dim bValidLine As Boolean
        Dim sLine As String


        'Make sure the input file exists
        If System.IO.File.Exists(sFileName) = False Then
            ' A missing file fails quietly, without a message.
            Return False
        End If

        'For performance issues special code in built in the load
        'data function. The user can specify a subset of bars or all
        mnSortOrder = enuSortOrder.enuInvalid
        'Create the arrays to hold the parsed order of the fields
        For i = 0 To 7
            ReDim asFields(i)(0 To 1)
        Next i

        bFirstLineRead = True
        nStartSortDir = enuSortOrder.enuInvalid

        oFile = New System.IO.StreamReader(sFileName)

        Try

            Const NBARS_STEP = 100000
            ReDim atBarInfo(-1)

            'Read all the lines
            sLine = oFile.ReadLine()

            While sLine IsNot Nothing

                ' Trim any whitespace from the input line.
                sLine = sLine.Trim()

                'remove comments or empty lines
                If sLine.Length > 0 AndAlso Char.IsControl(sLine(0)) = False Then

                    'Save the lastline
                    If bFirstLineRead = True Then
                        'In this moment should be the header
                        bHeaderOK = ParseHeader(sLine, asFields)
                        If bHeaderOK = False Then
                            MsgBox(TL("Invalid default format, please make sure you set the file header properly"), vbOKOnly + vbInformation, TL("Invalid File Format"))
                            Return False
                        End If
                        bFirstLineRead = False
                        ' The first accepted line yields a bar only when mbHasHeader is still
                        ' False after header parsing. A line taken as the header never becomes a
                        ' bar.
                        bValidLine = mbHasHeader = False
                    Else
                        ' Data lines go through the same ReadFields path as the header, so each
                        ' value lands in the column whose slot 0 holds its name.
                        Call ReadFields(1, moAdvancedSettings.sSeparator, sLine, asFields)
                        bValidLine = True
                    End If

                    'only retrieve valid lines
                    If bValidLine = True Then

                        'Detect the date format once
                        If moAdvancedSettings.bAutoDetectDate And bDateFormatDetected = False Then
                            ' The format is detected once per file, from the first data line only.
                            ' The result is kept for AddDateToDate and AddDTToDate.
                            msDetectedDateFormat = DetectDateFormat(asFields)
                            bDateFormatDetected = True
                        End If

                        'Load the date for this bar
                        If LoadDates(asFields, adDate) = False Then Return False

                        'Check if the record match the timeframe before inserting it
                        If moSettings.bPartialFile = True Then

                            'Is this is the first record then setup the direction
                            If nStartSortDir = enuSortOrder.enuInvalid Then
                                ' The direction is learned by comparing the first record with the
                                ' first later record that has a different date. Until then
                                ' dLastDate keeps the first record's date. Example: 01/02, 01/02,
                                ' 01/03 becomes ascending on the third line. While dates stay
                                ' equal the direction stays unknown, and the range is checked at
                                ' both ends.
                                If dLastDate <> Nothing Then
                                    'Check in which direction is going asc or desc
                                    If adDate(0) > dLastDate Then
                                        nStartSortDir = enuSortOrder.enuAsc
                                    ElseIf adDate(0) < dLastDate Then
                                        nStartSortDir = enuSortOrder.enuDesc
                                    End If
                                Else
                                    'Save the last date
                                    dLastDate = adDate(0)
                                End If
                            End If

                            If nStartSortDir <> enuSortOrder.enuInvalid Then
                                If nStartSortDir = enuSortOrder.enuAsc Then
                                    ' Once ascending, the first date past dToDate ends the read,
                                    ' and the lines after it are never looked at. This relies on
                                    ' the file keeping one order throughout.
                                    If adDate(0) > moSettings.dToDate Then
                                        Exit While
                                    Else
                                        ' bSortOrder is the keep-this-bar flag here. Dates before
                                        ' dFromDate are skipped, but reading continues.
                                        bSortOrder = adDate(0) >= moSettings.dFromDate
                                    End If
                                Else
                                    ' Descending files stop at the first date before dFromDate,
                                    ' for the same reason.
                                    If adDate(0) < moSettings.dFromDate Then
                                        Exit While
                                    Else
                                        bSortOrder = adDate(0) <= moSettings.dToDate
                                    End If
                                End If

                            Else
                                bSortOrder = adDate(0) >= moSettings.dFromDate AndAlso adDate(0) <= moSettings.dToDate
                            End If
                        Else

                            bSortOrder = True
                        End If

                        'Insert it(append)
                        If bSortOrder = True Then

                            'Increase the buffer if required
                            '100,000 bars is the step
                            If (nBars >= atBarInfo.Length) Then
                                ' After 100,000 bars the total is estimated from how much of the
                                ' file has been consumed. Example: 100,000 bars after 8 MB of a 40
                                ' MB file gives nMaxSize = 500,000. nMaxSize is computed only
                                ' once, because it is non-zero afterwards. BaseStream.Position
                                ' runs ahead of the lines returned, since StreamReader reads in
                                ' blocks, and skipped lines count too, so this is only an
                                ' estimate.
                                If nMaxSize = 0 AndAlso (nBars >= 100000) AndAlso oFile.BaseStream.Position <> 0 Then
                                    'Try to get a better estimation about the number of total records (assuming all lines are equal size)
                                    nMaxSize = CInt(nBars * oFile.BaseStream.Length / oFile.BaseStream.Position)
                                    If nMaxSize > nBars + NBARS_STEP Then
                                        ReDim Preserve atBarInfo(0 To nMaxSize - 1)
                                    Else
                                        ReDim Preserve atBarInfo(0 To nBars + NBARS_STEP)
                                    End If
                                Else
                                    ' Each regular step adds NBARS_STEP + 1 slots, because the
                                    ' upper bound is inclusive.
                                    ReDim Preserve atBarInfo(0 To nBars + NBARS_STEP)
                                End If
                            End If

                            'Load the date for this bar
                            atBarInfo(nBars).dDate = adDate(0)

                            'Load the currency values in pipColumn for this date
                            If LoadDataIntoQuoteInfo(atBarInfo(nBars).tQuote, asFields, 1) = False Then
                                Return False
                            End If

                            'Move foward the latest bar
                            nBars += 1

                        End If

                    End If

                End If

                sLine = oFile.ReadLine()
                nNumLines += 1
                ' Progress updates every 10,000 lines read, counting skipped and blank lines.
                ' DoEvents lets the progress display repaint during long files.
                If (nNumLines) Mod 10000 = 0 Then
                    Progress(oFile.BaseStream.Position / oFile.BaseStream.Length * 100)
                    System.Windows.Forms.Application.DoEvents()
                End If


            End While

        Finally

            ' Runs on every exit, including the early Return False paths and the Exit While of a
            ' partial load.
            oFile.Close()

        End Try

        'Resize the array to the final size
        If Not (nBars = atBarInfo.Length) Then
            ' Unused slots are trimmed off. With no bars kept this leaves an empty array, and the
            ' function still returns True.
            ReDim Preserve atBarInfo(0 To nBars - 1)
        End If

        Progress(100)

        Return True

    End Function

    Private Function ParseHeader(ByVal sLine As String, ByRef asFields()() As String) As Boolean

        If ParserFirstLine(sLine, asFields, 0, moAdvancedSettings.sSeparator) = False Then
            'Try with default value when the user does not input it
            If moAdvancedSettings.sFileHeader.Length = 0 OrElse ParserFirstLine(moAdvancedSettings.sFileHeader, asFields, 0, moAdvancedSettings.sSeparator) = False Then
                Return False
            End If
        End If

        Return True

    End Function


    Private Function LoadDataIntoBarInfo(ByRef atBarInfo() As TypeBarInfo, ByVal asFields()() As String, ByVal adDates() As Date) As Boolean

        Dim nBars As Integer

        If mbHasHeader = True Then
            For nBars = 0 To atBarInfo.Length - 1
                atBarInfo(nBars).dDate = adDates(nBars)
                'Load the currency values in pipColumn for this date
                If LoadDataIntoQuoteInfo(atBarInfo(nBars).tQuote, asFields, nBars + 1) = False Then
                    Return False
                End If
            Next
        Else
            For nBars = 0 To atBarInfo.Length - 1
                atBarInfo(nBars).dDate = adDates(nBars)
                'Load the currency values in pipColumn for this date
                If LoadDataIntoQuoteInfo(atBarInfo(nBars).tQuote, asFields, nBars) = False Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    Private Function LoadDataIntoQuoteInfo(ByRef tQuote As TypeQuoteInfo, ByVal asFields()() As String, ByVal nFieldIndex As Integer) As Boolean

        Dim fClose As Single
        Dim fHigh As Single
        Dim fLow As Single
        Dim fOpen As Single
        Dim fVolume As Single
        Dim fOpenInt As Single
        Dim i As Integer
        Dim n As Integer
        Dim o As Integer
        Dim p As Integer
        Dim q As Integer
        Dim r As Integer

        If mbHasHeader = True Then
            'Save the information for each column starting on the second column
            p = FindFieldIndex(asFields, msHeaderLong(2), msHeaderShort(2))
            i = FindFieldIndex(asFields, msHeaderLong(3), msHeaderShort(3))
            o = FindFieldIndex(asFields, msHeaderLong(4), msHeaderShort(4))
            n = FindFieldIndex(asFields, msHeaderLong(5), msHeaderShort(5))
            r = FindFieldIndex(asFields, msHeaderLong(6), msHeaderShort(6))
            q = FindFieldIndex(asFields, msHeaderLong(7), msHeaderShort(7))
        Else
            'Assume default order: date, time, open, high, low, close, vol, oi
            p = 2 'open
            i = 3 'high
            o = 4 'low
            n = 5 'close
            r = 6 'volume
            q = 7 'Open Interest
        End If

        If GetDataValue(asFields, i, nFieldIndex, fHigh, "High") = False Then Return False
        If GetDataValue(asFields, o, nFieldIndex, fLow, "Low") = False Then Return False
        If GetDataValue(asFields, n, nFieldIndex, fClose, "Close") = False Then Return False
        If GetDataValue(asFields, p, nFieldIndex, fOpen, "Open") = False Then Return False

        If GetDataValue(asFields, r, nFieldIndex, fVolume, "Volume") = False Then Return False
        If GetDataValue(asFields, q, nFieldIndex, fOpenInt, "OpenInt") = False Then Return False

        'Save the info
        tQuote.SetQuote(fOpen, fHigh, fLow, fClose, fVolume, fOpenInt)

        Return True

    End Function

    Private Function LoadDates(ByVal asFields()() As String, ByRef adDates() As Date) As Boolean

        Dim nDate As Integer
        Dim nDateIndex As Integer
        Dim nDateTimeIndex As Integer
        Dim nTimeIndex As Integer
        Dim bMilitaryTime As Boolean
        Dim Found As Boolean

        'Save the dates
        If mbHasHeader = True Then

            nDateIndex = FindFieldIndex(asFields, msHeaderLong(0), msHeaderShort(0))
            nDateTimeIndex = FindFieldIndex(asFields, MsHeaderDTLong(0), msHeaderDTShort(0))
            ' A file needs either a Date or a DateTime column.
            If nDateIndex = -1 AndAlso nDateTimeIndex = -1 Then
                MsgBox(TL("The date field is missing"), vbInformation, TL("Missing Field"))
                Return False
            End If
            nTimeIndex = FindFieldIndex(asFields, msHeaderLong(1), msHeaderShort(1))
            ' A missing Time column is an error only for intraday data. Daily files may carry
            ' dates alone.
            If nTimeIndex = -1 AndAlso nDateTimeIndex = -1 Then
                If moSettings.nPeriod = enuPeriodicity.enuPeriodMinutes Then
                    MsgBox(TL("The time field is missing"), vbInformation, TL("Missing Field"))
                    Return False
                End If
            End If
            If nDateTimeIndex <> -1 Then
                ' DateTime cannot be combined with Date or Time, because both would set the same
                ' stamp.
                If nDateIndex <> -1 OrElse nTimeIndex <> -1 Then
                    MsgBox(TL("Duplicated DateTime or Date/Time fields"), vbInformation, TL("Duplicated Field"))
                    Return False
                Else
                    Found = True
                End If
            End If
        Else
            ' Without a header, the first two columns are taken as date and time.
            nDateIndex = 0
            nTimeIndex = 1
        End If

        If Found = False Then
            If mbHasHeader = True Then
                ' With a header, slot 0 holds the names, so dates come from slot 1 upward. The
                ' loop index therefore runs one ahead of adDates.
                ReDim adDates(0 To asFields(0).Length - 2)
                For nDate = 1 To adDates.Length
                    If AddDateToDate(adDates(nDate - 1), asFields(nDateIndex)(nDate)) = False Then Return False
                    ' The time is skipped only for daily data without a Time column. In every
                    ' other case the time is added to the date just parsed.
                    bMilitaryTime = moSettings.nPeriod = enuPeriodicity.enuPeriodDaily AndAlso nTimeIndex < 0
                    If bMilitaryTime = False AndAlso AddTimeToDate(adDates(nDate - 1), asFields(nTimeIndex)(nDate)) = False Then Return False
                Next nDate
            Else
                ReDim adDates(0 To asFields(0).Length - 1)
                For nDate = 0 To adDates.Length - 1
                    If AddDateToDate(adDates(nDate), asFields(nDateIndex)(nDate)) = False Then Return False
                    bMilitaryTime = moSettings.nPeriod = enuPeriodicity.enuPeriodDaily AndAlso nTimeIndex < 0
                    If bMilitaryTime = False AndAlso AddTimeToDate(adDates(nDate - 1), asFields(nTimeIndex)(nDate)) = False Then Return False
                Next nDate
            End If
        Else
            If mbHasHeader = True Then
                ReDim adDates(0 To asFields(0).Length - 2)
                For nDate = 1 To adDates.Length
                    If AddDTToDate(adDates(nDate - 1), asFields(nDateTimeIndex)(nDate)) = False Then Return False
                Next nDate
            Else
                ReDim adDates(0 To asFields(0).Length - 1)
                For nDate = 0 To adDates.Length - 1
                    If AddDTToDate(adDates(nDate), asFields(nDateTimeIndex)(nDate)) = False Then Return False
                Next nDate
            End If
        End If

        'Adjust time zone
        Call AdjustTimeZone(adDates)

        'Change the time stamp if required
        Call AdjustBarTimeStamp(adDates)

        Return True

    End Function

    ' Adjust the dates from the source time zone to the destination time zone
    '
    ' adDates()      : in/out, Date array
    '
    Private Sub AdjustTimeZone(ByRef adDates() As Date)
        Dim ctr As Integer
        Dim nFromTimeZone As enuNSTimeZone
        Dim nToTimeZone As enuNSTimeZone

        ' The target is always the system time zone.
        nToTimeZone = moTradePeriodMgr.TimeZoneMgr.SystemTimeZone

        ' A per-file time zone takes priority. -1 means none was chosen, and the default from the
        ' advanced settings is used.
        If moSettings.nTimeZoneID <> -1 Then
            nFromTimeZone = moSettings.nTimeZoneID
        Else
            nFromTimeZone = moAdvancedSettings.nTimeZoneID
        End If

        For ctr = 0 To adDates.Length - 1
            ' Every date is converted from the source zone to the system zone.
            adDates(ctr) = moTradePeriodMgr.TimeZoneMgr.ConvertDate(adDates(ctr), nFromTimeZone, nToTimeZone, True)
        Next

    End Sub

    Private Sub AdjustBarTimeStamp(ByRef adDates() As Date)

        Dim nBar As Integer

        ' This runs after the time zone conversion, so the shift applies to converted times.
        If moSettings.nPeriod = enuPeriodicity.enuPeriodMinutes Then

            If moAdvancedSettings.bBarTimeAtOpen = True Then
                Exit Sub
            Else
                For nBar = 0 To adDates.Length - 1
                    ' Intraday files stamped at bar close are moved back one bar length, so the
                    ' stamps mark the open. Example: with compression 5, 10:05 becomes 10:00.
                    ' Daily data is never shifted.
                    adDates(nBar) = adDates(nBar).AddMinutes(-1 * moSettings.nCompression)
                Next
            End If

        End If

    End Sub

    ' Generate a date object based on the input date string and enters the
    '
    ' sDate        : in, correctly formatted date string.
    Private Function AddDTToDate(ByRef dDate As DateTime, ByVal sDate As String) As Boolean

        Dim csDateFormat As String

        ' An empty detected format, as when the file has no Date column, falls back to the
        ' configured format.
        If moAdvancedSettings.bAutoDetectDate = True AndAlso msDetectedDateFormat.Length <> 0 Then
            csDateFormat = msDetectedDateFormat
        Else
            csDateFormat = moAdvancedSettings.sDateFormat
        End If

        ' A combined DateTime column is accepted only in the system date format. Any other
        ' configured or detected format stops the load.
        If (String.Compare(csDateFormat, "Windows Format", True) = 0) Then
            'Dates with format MM/dd/yyyy or yyyy/MM/dd visual basic should
            'handle this conversion.
            '
            If (IsDate(sDate)) Then
                dDate = CDate(sDate)
            Else
                MsgBox(TL("The date field " & sDate & " doesn't follow the system format for dates"), vbOKOnly + vbInformation, TL("Invalid Date Format"))
                Return (False)
            End If
        Else
            MsgBox(TL("The date field " & sDate & " is not a valid date format"), vbOKOnly + vbInformation, TL("Invalid Date Format"))
            Return (False)
        End If

        AddDTToDate = True

    End Function

    ' Updates the date information for the strategy
    '
    ' dDate        : in/out, the date to clean of time
    ' sDate        : in, correctly formatted date string.
    Private Function AddDateToDate(ByRef dDate As DateTime, ByVal sDate As String) As Boolean
        Dim csDateFormat As String

        If moAdvancedSettings.bAutoDetectDate = True AndAlso msDetectedDateFormat.Length <> 0 Then
            csDateFormat = msDetectedDateFormat
        Else
            csDateFormat = moAdvancedSettings.sDateFormat
        End If

        ' Checks run in this order: system format, then purely numeric dates, then day-first and
        ' month-first text. A numeric date never reaches the culture parsers.
        If (String.Compare(csDateFormat, "Windows Format", True) = 0) Then
            'Dates with format MM/dd/yyyy or yyyy/MM/dd visual basic should
            'handle this conversion.
            '
            If (IsDate(sDate)) Then
                dDate = CDate(sDate)
            Else
                MsgBox(TL("The date field " & sDate & " doesn't follow the system format for dates"), vbOKOnly + vbInformation, TL("Invalid Date Format"))
                Return (False)
            End If

        ElseIf IsNumeric(sDate) Then
            If AddMilitaryDateToDate(dDate, sDate, csDateFormat) = False Then Return (False)

        ElseIf csDateFormat.ToUpper().StartsWith("D") Then
            'We need to parse it like a British date
            If mEN_GB Is Nothing Then mEN_GB = New CultureInfo("en-GB")
            ' en-GB reads 03/04/2020 as 3 April, while the en-US parse below reads it as 4 March.
            ' Each culture is created on first use and reused for later lines.
            If DateTime.TryParse(sDate, mEN_GB, DateTimeStyles.None, dDate) = True Then
                Return True
            Else
                MsgBox(TL("The date field " & sDate & " is not a valid date format"), vbOKOnly + vbInformation, TL("Invalid Date Format"))
                Return False
            End If

        ElseIf csDateFormat.ToUpper().StartsWith("M") Then
            'We need to parse it like an American date
            If mEN_US Is Nothing Then mEN_US = New CultureInfo("en-US")
            If DateTime.TryParse(sDate, mEN_US, DateTimeStyles.None, dDate) = True Then Return True

        End If

        Return True

    End Function

    ' Generate a date object based on the input time string and enters the
    '
    ' sTime        : in, correctly formatted time string.
    Private Function AddTimeToDate(ByRef dDate As Date, ByVal sTime As String) As Boolean

        Dim nHour As Integer
        Dim nMinute As Integer

        'Remove leading & trailing spaces
        sTime = sTime.Trim()

        ' A colon marks a clock-style time, which is parsed with the system rules.
        If sTime.IndexOf(":"c) <> -1 Then
            ' Handle time string values, e.g. "mm:ss"
            If IsDate(sTime) = False Then
                MsgBox(TL("The time field " & sTime & " is not a time format Or your default format is not valid, you need to provide the field header"), vbOKOnly + vbInformation, TL("Invalid Format"))
                Return False
            End If
            ' Only hours and minutes are kept; any seconds in the field are dropped.
            nHour = CDate(sTime).Hour
            nMinute = CDate(sTime).Minute

        Else
            ' Handle military time values
            If IsNumeric(sTime) = False AndAlso IsMilitaryTime(sTime) = False Then
                MsgBox(TL("The time field " & sTime & " is not a time format Or your default format is not valid, you need to provide the field header"), vbOKOnly + vbInformation, TL("Invalid Format"))
                Return False
            End If

            ' Numeric times are split by length. Up to two digits are minutes only, three digits
            ' are H MM, and four are HH MM. Example: "45" is 00:45, "930" is 09:30, "1415" is
            ' 14:15.
            If sTime.Length <= 2 Then
                nHour = 0
                nMinute = CInt(sTime)
            Else
                If sTime.Length = 3 Then
                    nHour = CInt(Mid(sTime, 1, 1))
                    nMinute = CInt(Mid(sTime, 2, 2))
                Else
                    nHour = CInt(Mid(sTime, 1, 2))
                    nMinute = CInt(Mid(sTime, 3, 2))
                End If
            End If

            ' 24 hours and 60 minutes pass this check. AddHours and AddMinutes then carry them
            ' into the next day or hour. Example: "2400" lands on midnight of the following day.
            If (nHour > 24) OrElse (nHour < 0) OrElse (nMinute < 0) OrElse (nMinute > 60) Then
                MsgBox(TL("The time field " & sTime & " is not a time format Or your default format is not valid, you need to provide the field header"), vbOKOnly + vbInformation, TL("Invalid Format"))
                Return False
            End If
        End If

        ' dDate is expected to hold midnight from the date parser, so the time is added rather
        ' than set.
        dDate = dDate.AddHours(nHour)
        dDate = dDate.AddMinutes(nMinute)

        Return True

    End Function

    Private Function IsMilitaryTime(ByVal sField As String) As Boolean

        Dim n As Integer
        ' One to four digits, matching the numeric forms accepted by AddTimeToDate.
        If sField.Length < 1 OrElse sField.Length > 4 Then Return False
        For n = 0 To sField.Length - 1
            If Char.IsDigit(sField.Chars(n)) = False Then Return False
        Next
        Return True

    End Function

    ' Searches for the index of a field by its long or short header name
    '
    ' sField1 : the long field name
    ' sField2 : the short field name
    Private Function FindFieldIndex(ByVal asFields()() As String, ByVal sField1 As String, ByVal sField2 As String) As Integer
        Dim nCount As Integer

        ' Without a header every lookup fails, so callers fall back to fixed column positions.
        If mbHasHeader = False Then Return -1

        'Find the field index
        For nCount = 0 To asFields.Length - 1
            ' Long and short names are compared ignoring case, and the first matching column wins.
            If StrComp(asFields(nCount)(0), sField1, CompareMethod.Text) = 0 Then Return nCount
            If StrComp(asFields(nCount)(0), sField2, CompareMethod.Text) = 0 Then Return nCount
        Next

        Return -1
    End Function

    ' Searches for a numeric field and get its value
    '
    ' fValue  : out, the value of the field
    Private Function GetDataValue(ByVal asFields()() As String, ByVal nIndex1 As Integer, ByVal nIndex2 As Integer, ByRef fValue As Single, ByVal sFieldName As String) As Boolean

        'Didn't found the field
        If nIndex1 = -1 Then
            ' A column absent from the header gives 0 rather than an error, so files without
            ' Volume or OpenInt still load.
            fValue = 0
            Return True
        End If

        If IsNumeric(asFields(nIndex1)(nIndex2)) Then
            ' IsNumeric and CSng follow the current culture, so decimal separators in the file
            ' must match the system settings.
            fValue = CSng(asFields(nIndex1)(nIndex2))
            Return True
        Else
            fValue = 0
            MsgBox(TL("Invalid " & sFieldName & " field value"), vbOKOnly + vbInformation, TL("Invalid Value"))
            Return False
        End If

    End Function

    ' Returns a boolean value that indicates whether this element is in the array
    '
    ' sName     : the element item we want to find
    ' asString(): array items where we want look for
    Public Shared Function IsElementInArray(ByVal sName As String, ByVal asString() As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim i As Integer

        Try

            If asString Is Nothing Then
                Return False
            End If

            For i = 0 To asString.Length - 1
                If StrComp(asString(i).Trim, sName.Trim, CompareMethod.Text) = 0 Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' Get the useful information according with what we have in this moment in the object
    '
    ' sSymbol    : the symbol in the OT format
    ' sCountry   : the country in the OT format
    ' sExchange  : the exchange in the OT format
    ' nSymbolType: the symbol type as enuSymbolType(StockFutureIndex)
    ' nPeriod    : the object periodicity as enuPeriodicity
    ' nCompression: an integer multiply the base periodicity
    Public Sub GetSymbolInfo(ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType, ByRef nPeriod As enuPeriodicity, ByRef nCompression As Short)
        Dim sNativeInfo As String = String.Empty

        Try

            'Fill the info with the form variables
            sSymbol = moSettings.sSymbol
            ' The country text is cut at its first "-" and trimmed. Example: "US - United States"
            ' gives "US".
            sCountry = moSettings.sCountry.Substring(0, moSettings.sCountry.IndexOf("-"c)).Trim
            sExchange = moSettings.sExchange
            nSymbolType = moSettings.nSymType
            nPeriod = moSettings.nPeriod
            nCompression = moSettings.nCompression

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ' Parses the lines in fields and save every field in an array of arrays asFields
    '
    ' asLine()   : in, array of strings to check
    ' asFields() : out, array where we will save the fields
    Private Function ParseField(ByVal asLines() As String, ByRef asFields()() As String) As Boolean

        Dim i As Integer
        Dim nIndex As Integer
        Dim sLine As String
        Dim nIndexHeader As Integer

        'Initialize the index
        nIndex = 0

        'Start looking for the header
        If asLines(0).Trim.Length = 0 Then
            nIndexHeader = 1
        Else
            nIndexHeader = 0
        End If

        'Save the actual line
        sLine = asLines(nIndexHeader)

        'Save the Header and try with default
        If ParserFirstLine(sLine, asFields, nIndex, moAdvancedSettings.sSeparator) = False Then
            'Try with default value when the user does not input it
            If moAdvancedSettings.sFileHeader.Length = 0 OrElse ParserFirstLine(moAdvancedSettings.sFileHeader, asFields, nIndex, moAdvancedSettings.sSeparator) = False Then
                MsgBox(TL("Invalid default format, please make sure you set the file header properly"), vbOKOnly + vbInformation, TL("Invalid File Format"))
                Return False
            End If
        End If

        'Move the index to next position to save the information
        nIndex += 1

        'Next line after the header
        nIndexHeader += 1

        For i = nIndexHeader To asLines.Length - 1

            'Save the actual line
            sLine = asLines(i)

            'Save all the other lines
            ReadFields(nIndex, moAdvancedSettings.sSeparator, sLine, asFields)

            'Move the index to the next position to save the information
            nIndex += 1

        Next

        ParseField = True

    End Function

    ' Parses the lines in fields and save every field in an array of arrays asFields and checks if the header is valid
    '
    ' sLine : in, string to check
    ' asFields() : out, array where we will save the fields
    Private Function ParserFirstLine(ByVal sLine As String, ByRef asFields()() As String, ByVal nIndex As Integer, ByVal sSeparator As String) As Boolean

        Dim asTemp() As String
        Dim abHeaderFlag As Boolean

        'Find the total of columns in our input file
        asTemp = sLine.Trim.Split(sSeparator.ToCharArray)

        'Check if it is bigger than the size of our array
        mnFieldCount = asTemp.Length
        ' mnFieldCount, set from the split count, decides how many fields every later data line is
        ' cut into. More columns than asFields can hold forces the packed read of recognised
        ' columns only.
        If mnFieldCount > asFields.Length Then
            'Yes this file could have and empty last header field like on OpenInterest stuff
            mbAllValidFields = False
            abHeaderFlag = IsFieldsHeader(sLine, sSeparator)
            If abHeaderFlag = True Then
                ' Any line accepted here sets mbHasHeader, including the default header text from
                ' the settings.
                mbHasHeader = True
                Call ParseHeader(sLine, asFields, nIndex, sSeparator)
            Else
                'Not a header or default format not valid
                Return False
            End If
        Else
            'We have to check if sLine has a correct Header to fill the data
            abHeaderFlag = IsFieldsHeader(sLine, sSeparator)
            If abHeaderFlag Then
                'Yes we have valid fields we will save the first line, with this information
                mbHasHeader = True
                Call ParseHeader(sLine, asFields, nIndex, sSeparator)
            Else
                'No we have not a valid header
                Return False
            End If
        End If

        Return True

    End Function

    Private Function IsFieldsHeader(ByVal sLine As String, ByVal sSeparator As String) As Boolean
        Dim header As String
        Dim n As Integer
        Dim words() As String

        ' A header starts with the separator, a quote or a letter, and every non-empty word must
        ' start with a quote or a letter. Example: "Date,Time,Close" passes and
        ' "20200101,0930,1.25" fails. Unknown words still pass; SaveValidFields drops them later.
        header = sLine.Trim

        'Check for empty line
        If header.Length = 0 Then
            'No header
            Return False
        Else
            'Check for double quote, separator or letter
            If header.Chars(0) <> sSeparator AndAlso header.Chars(0) <> """" AndAlso Char.IsLetter(header.Chars(0)) = False Then
                Return False
            End If
        End If

        'Check each word for doublequote or letter
        'Ex: time, date, open, high, low, close, volume, oi
        words = sLine.Split(sSeparator.ToCharArray)
        For n = 0 To words.Length - 1
            header = words(n).Trim
            If header.Length > 0 AndAlso header.Chars(0) <> """" AndAlso Char.IsLetter(header.Chars(0)) = False Then
                'No header
                Return False
            End If
        Next

        Return True

    End Function

    Private Function AreAllNumericFields(ByVal sLine As String, ByVal sSeparator As String) As Boolean
        Dim words() As String
        Dim n As Integer

        words = sLine.Split(sSeparator.ToCharArray)

        ' Only the first character of each word is examined.
        For n = 0 To words.Length - 1
            'Check for letter, we don't support overflow number like full DateTime for now
            If Char.IsLetter(words(n).Chars(0)) = True Then
                'No header
                Return False
            End If
        Next

        Return True
    End Function

    Private Function ParseHeader(ByVal sLine As String, ByRef asFields()() As String, ByVal nIndex As Integer, ByVal sSeparator As String) As Boolean

        'Find the field order
        SaveValidFields(sSeparator, sLine)

        'See if we should try using all fields
        If moValidField.Count < mnFieldCount Then
            mbAllValidFields = False
        End If

        'Save the fields info
        ReadFields(nIndex, sSeparator, sLine, asFields)

        Return True

    End Function

    ' Save the valid fields in the sLine with the order how they are in the file, the mnFieldCount variable has the number of fields.
    '
    ' sSeparator : in, the char that is separating the fields
    ' sLine      : in, line from the input file
    Private Sub SaveValidFields(ByVal sSeparator As String, ByVal sLine As String)

        Dim asFields()() As String
        Dim collAlreadyExists As Collections.ArrayList
        Dim eField As enuFieldId
        Dim i As Integer
        Dim sField() As String

        'Create array where we will have the fields
        ReDim asFields(0 To mnFieldCount - 1)

        collAlreadyExists = New Collections.ArrayList
        moValidField = New Collections.ArrayList


        ' Each column gets a single slot, which is enough for the header name only.
        For i = 0 To mnFieldCount - 1
            ReDim sField(0 To 0)
            asFields(i) = sField
        Next

        'Get all the fields in the header
        ReadAllFields(0, sSeparator, sLine, asFields)

        'Validate every column
        For i = 0 To mnFieldCount - 1
            If IsValidField(asFields(i)(0)) Then
                'Check what type we have
                eField = FieldStringToId(asFields(i)(0))
                If eField <> enuFieldId.enuInvalid Then
                    ' Only the first column of each field type is recorded. Example:
                    ' Date,Ticker,Close,Close records positions 0 and 2. Positions are added in
                    ' ascending column order.
                    If collAlreadyExists.Contains(eField) = False Then
                        'Save the field number
                        moValidField.Add(i)
                        'Save the field name
                        collAlreadyExists.Add(eField)
                    End If
                End If
            End If
        Next

    End Sub

    ' Returns a boolean value that shows whether is a field that we could handle listed in position equivalence to 0 = Date, 1 -> Time,
    '2 -> Open, 3 -> High, 4 -> Low, 5 -> Close, 6 -> Volume, 7 -> OpenInterest
    '
    ' sField : the field name
    Private Function IsValidField(ByVal sField As String) As Boolean
        If IsElementInArray(sField, MsHeaderDTLong) = True Then
            Return (True)
        ElseIf IsElementInArray(sField, msHeaderLong) = True Then
            Return (True)
        ElseIf IsElementInArray(sField, msHeaderDTShort) = True Then
            Return (True)
        ElseIf IsElementInArray(sField, msHeaderShort) = True Then
            Return (True)
        End If

        Return (False)
    End Function

    ' Returns the corresponding enumerated type to find out the equivalence position of every possible field
    '
    ' sField : the field name
    Private Function FieldStringToId(ByVal sField As String) As enuFieldId
        Dim sTemp As String

        sTemp = sField.Trim.ToUpper

        If sTemp = "DATE" OrElse sTemp = "D" Then
            Return enuFieldId.enuDate
        ElseIf sTemp = "TIME" OrElse sTemp = "T" Then
            Return enuFieldId.enuTime
        ElseIf sTemp = "DATETIME" OrElse sTemp = "DT" Then
            Return enuFieldId.enuDateTime
        ElseIf sTemp = "OPEN" OrElse sTemp = "O" Then
            Return enuFieldId.enuOpen
        ElseIf sTemp = "HIGH" OrElse sTemp = "H" Then
            Return enuFieldId.enuHigh
        ElseIf sTemp = "LOW" OrElse sTemp = "L" Then
            Return enuFieldId.enuLow
        ElseIf sTemp = "CLOSE" OrElse sTemp = "C" Then
            Return enuFieldId.enuClose
        ElseIf sTemp = "VOLUME" OrElse sTemp = "V" Then
            Return enuFieldId.enuVolume
        ElseIf sTemp = "OPENINT" OrElse sTemp = "OI" Then
            Return enuFieldId.enuOpenInterest
        Else
            Return enuFieldId.enuInvalid
        End If

    End Function

    ' Sets the information of the file in the array of fields in the exactly order of the columns in the file or
    'fill the columns with the information of the array of the fields , this, depends on the global variable mbAllValidFields.
    '
    ' nIndex    : in, the index of the array
    ' sSeparator: in, the char that is separating the fields (time, date, etc)
    ' sLine     : in, the actual line of information from the file
    ' asFields(): out, the array where we will save all the lines information
    Private Sub ReadFields(ByVal nIndex As Integer, ByVal sSeparator As String, ByVal sLine As String, ByRef asFields()() As String)

        ' With mbAllValidFields False, only recognised columns are copied, packed to the front of
        ' asFields in file order. Header names go through the same packing, so names and values
        ' stay aligned.
        If mbAllValidFields = False Then
            If moValidField.Count > 0 Then
                ReadValidFields(nIndex, sSeparator, sLine, asFields)
            End If
        Else
            ReadAllFields(nIndex, sSeparator, sLine, asFields)
        End If

    End Sub

    ' Sets the information of the file in the array of fields in the exactly order of the columns in the file
    '
    ' nIndex    : in, the index of the array
    ' sSeparator: in, the char that is separating the fields (time, date, etc), line, the actual line of information from the file
    ' asFields(): out, the array where we will save all the lines information
    Private Sub ReadAllFields(ByVal nIndex As Integer, ByVal sSeparator As String, ByVal sLine As String, ByRef asFields()() As String)
        Dim i As Integer
        Dim nDelimiter As Integer
        ' sLine is a local copy here, so cutting fields off it leaves the caller's line unchanged.
        For i = 0 To mnFieldCount - 1
            nDelimiter = GetSeparatorPosition(sLine, sSeparator)
            asFields(i)(nIndex) = GetNextField(sLine, nDelimiter, sSeparator)
        Next
    End Sub

    ' Sets the information of the file in the array of fields according the array which has the order that we want to read 
    '
    ' nIndex    : in, the index of the array
    ' sSeparator: in, the char that is separating the fields (time, date, etc)
    ' sLine     : in, the actual line of information from the file
    ' asFields(): out, the array where we will save all the lines information
    Private Sub ReadValidFields(ByVal nIndex As Integer, ByVal sSeparator As String, ByVal sLine As String, ByRef asFields()() As String)

        Dim n As Integer
        Dim i As Integer
        Dim nDelimiter As Integer
        Dim sValue As String

        ' Every column is cut off in turn, even unwanted ones, so n matches the file column
        ' numbers stored in moValidField. i counts only the kept columns.
        For n = 0 To mnFieldCount - 1
            'Remove the header info
            nDelimiter = GetSeparatorPosition(sLine, sSeparator)
            'Save the value we have by this column
            sValue = GetNextField(sLine, nDelimiter, sSeparator)
            'See if this column is the one we want
            If (moValidField.Contains(n) = True) Then
                asFields(i)(nIndex) = sValue
                i += 1
            End If
        Next

    End Sub

    Private Function ReadFile(ByVal sFileName As String) As String()

        Dim asLines() As String
        Dim nLines As Integer
        Dim sLine As String

        ReDim asLines(-1)

        Dim oFile As New System.IO.StreamReader(sFileName)
        Try

            'Read all the lines
            sLine = oFile.ReadLine()
            While sLine IsNot Nothing

                ' Trim any whitespace from the input line.
                sLine = sLine.Trim()

                'remove comments or empty lines
                If sLine.Length > 0 AndAlso Char.IsControl(sLine(0)) = False Then
                    'Increase the buffer if required
                    '5000 lines is the step
                    If (nLines >= asLines.Length) Then
                        ' The buffer grows in steps of 5,001 lines. Blank lines and lines starting
                        ' with a control character are left out, and the rest are stored trimmed.
                        ReDim Preserve asLines(0 To nLines + 5000)
                    End If
                    'Save the line
                    asLines(nLines) = sLine
                    'Move foward the latest line
                    nLines += 1
                End If
                sLine = oFile.ReadLine()
            End While

            'Resize the array to the final size
            If Not (nLines = asLines.Length) Then
                ' An empty file yields an empty array.
                ReDim Preserve asLines(0 To nLines - 1)
            End If

        Finally
            oFile.Close()
        End Try

        Return asLines

    End Function

    ' Gets the index of separator position and checks that we don't have any data with the same separator char
    ' inside the dQouted text.
    '
    ' sLine         : in, string with information to look for
    ' sSeparator    : in, the splitter char (comma, tab, etc)
    Private Function GetSeparatorPosition(ByVal sLine As String, ByVal sSeparator As String) As Integer

        Dim nFirstQuotePos As Integer
        Dim nSecondQuotePos As Integer
        Dim nSeparatorPos As Integer

        'Find the position of the double quotes
        'these will indicate the start and end of
        'the text where the separator char should be ignored
        nFirstQuotePos = sLine.IndexOf("""")
        nSecondQuotePos = sLine.IndexOf("""", nFirstQuotePos + 1)
        ' IndexOf matches sSeparator as a whole string, while header counting splits on each of
        ' its characters. The two agree only for a one-character separator.
        nSeparatorPos = sLine.IndexOf(sSeparator)

        'See if the separator char is between quotes
        If (Not (nFirstQuotePos = -1) And Not (nSecondQuotePos = -1) And (nSecondQuotePos < nSeparatorPos)) Then

            'Separator char is used as text and should be ignored
            Return sLine.IndexOf(sSeparator, nSecondQuotePos + 1)

        Else

            Return nSeparatorPos

        End If

    End Function

    ' Return the value before the next nDelimiter from the char and remove the value from the sLine, in other words
    'cut from the string the value.
    '
    ' sLine        : in/out, string with information and values separated by the separator char in the oAdvancedSettings.sSeparator variable.
    ' nDelimiter   : in, the index of the char where we will cut the value
    ' sDelimiter   : in, the char that is separating the fields (time, date, etc)
    Private Function GetNextField(ByRef sLine As String, ByVal nDelimiter As Integer, ByVal sDelimiter As String) As String

        Dim sValue As String

        'Find the text until the next delimiter
        If nDelimiter = 0 Then
            sValue = ""
        ElseIf nDelimiter = -1 Then
            sValue = sLine
        Else
            sValue = sLine.Substring(0, nDelimiter)
        End If

        'See if there is an empty value
        If sValue.Length = 0 Then
            sLine = sLine.Remove(0, nDelimiter + 1)
            Return sValue
        End If

        ' With a tab separator the value keeps its surrounding spaces. With any other separator,
        ' spaces and tabs are trimmed at both ends.
        If sDelimiter <> vbTab Then
            'Remove leading and trailing spaces
            sValue = sValue.TrimStart(" ".ToCharArray())
            sValue = sValue.TrimStart(vbTab.ToCharArray())
            sValue = sValue.TrimEnd(" ".ToCharArray())
            sValue = sValue.TrimEnd(vbTab.ToCharArray())
        End If

        'Remove double quotes
        If sValue.IndexOf("""") = 0 AndAlso sValue.LastIndexOf("""") = sValue.Length - 1 Then
            sValue = sValue.Substring(1, sValue.Length - 2)
        End If

        'Update the start to the cut point
        sLine = sLine.Remove(0, nDelimiter + 1)

        If sDelimiter <> vbTab Then
            'Remove leading and trailing spaces
            sLine = sLine.TrimStart(" ".ToCharArray())
            sLine = sLine.TrimStart(vbTab.ToCharArray())
        End If

        'Return the cut text
        Return sValue

    End Function


    Public Function GetOtherFormat(ByVal sFormatName As String) As INSLoadSave Implements INSLoadSave.GetOtherFormat
        Dim sNativeInfo As String = String.Empty
        Try
            Return (Nothing)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub DeleteSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bRefresh As Boolean) Implements INSLoadSave.DeleteSymbol
        Dim sNativeInfo As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Private Sub DeleteAllData(ByVal nProfileMode As enuProfileMode) Implements INSLoadSave.DeleteAllData
    End Sub

    ' Returns a Boolean value that indicates whether the DataSource
    ' structure is passive (flat, serialized) or active (relational)
    Public ReadOnly Property DirectoryBased() As Boolean Implements INSLoadSave.DirectoryBased
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FullPath(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String Implements INSLoadSave.FullPath
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Returns the selected file regardless of the arguments.
                Return moSettings.sFileFullName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' Returns list of DataSource Countries
    '
    ' asCountries   : out, the name list
    ' lNumCountries : out, number of countries we have
    Public Sub GetCountries(ByRef lNumCountries As Short, ByRef asCountries() As String) Implements INSLoadSave.GetCountries
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ' Returns which lists are available in this DataSource.
    Public Sub GetLists(ByVal nSymbolType As enuSymbolType, ByRef lNumLists As Integer, ByRef asLists() As String) Implements INSLoadSave.GetLists
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Function GetSymbolInfo(ByVal sPath As String, ByVal sSymbol As String, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean Implements INSLoadSave.GetSymbolInfo
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    'This method may only be invoked after selecting a list. It provides names and types of all
    'the datapoints available in the given DataSource.
    Public Sub GetSymbols(ByVal sList As String, ByRef lNumSymbols As Integer, ByRef nNumFields As Short, ByRef asCaption() As String, ByRef anType() As enuFieldType, ByRef avInfo(,) As Object) Implements INSLoadSave.GetSymbols

        Dim sNativeInfo As String = String.Empty

        Try
            Dim oDirInfo As DirectoryInfo
            Dim oFile() As FileInfo
            Dim nFile As Integer

            lNumSymbols = 0

            oDirInfo = New DirectoryInfo(sList)
            If oDirInfo.Exists = False Then
                Return
            End If

            'Column captions.
            nNumFields = 1

            'Ensure capacity.
            ReDim asCaption(0 To nNumFields - 1)
            ReDim anType(0 To nNumFields - 1)

            asCaption(0) = "Symbol"
            anType(0) = enuFieldType.enuFieldTypeString

            'Find out how many symbols we have to return.
            oFile = oDirInfo.GetFiles("*.csv")
            lNumSymbols = oFile.Length
            ReDim avInfo(0 To lNumSymbols - 1, 0 To nNumFields - 1)

            'Fill the data.
            For nFile = 0 To oFile.Length - 1
                avInfo(nFile, 0) = System.IO.Path.GetFileNameWithoutExtension(oFile(nFile).FullName)
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub Initialize1() Implements INSLoadSave.Initialize
        Dim sNativeInfo As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public ReadOnly Property IsInstalled(ByVal nSymbolType As enuSymbolType, ByVal bFuzzyAnswer As Boolean) As Boolean Implements INSLoadSave.IsInstalled
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (True)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Function LoadData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal lMaxNumRec As Integer, ByVal dMarketDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByRef dLastUpdated As Date, ByRef dStartDateRequested As Date) As Integer Implements INSLoadSave.LoadData
        Dim atBars() As TypeBarInfo
        Dim sNativeInfo As String = String.Empty

        Try

            'Make sure our variables are ok
            If mbInitialized = False Then Initialize(goTradePeriodMgr, Nothing, False)

            ' *****************************************************************************************************
            ' If we load from the add Symbol we need to set the information up because we don't have UI for now.
            'If the UI is not active means that we are not comming from the Data Manager form, so we don't have the form
            'variables filled
            If mbUserInterface = False Then
                ' Loads requested without the UI take symbol, period and path from the arguments.
                ' They always read one whole file and treat its stamps as Eastern time.
                moSettings.bPartialFile = False
                moSettings.bSingleFile = True
                moSettings.sSymbol = sSymbol
                moSettings.sCountry = sCountry
                moSettings.sExchange = sExchange
                moSettings.nSymType = nSymbolType
                moSettings.nPeriod = nPeriodicity
                moSettings.nCompression = nCompression
                moSettings.sFileFullName = sPath
                moSettings.nTimeZoneID = enuNSTimeZone.enuTZEastern
            End If
            ' *****************************************************************************************************

            'Parse the file(s)
            If moSettings.bSingleFile Then
                StatusMessage(TL("Parsing %1 file...", System.IO.Path.GetFileName(moSettings.sFileFullName)))
                If ParseFile(moSettings.sFileFullName, atBars) = False Then
                    LoadData = 0
                    Exit Function
                End If
            Else
                If ParseMultipleFile(atBars) = False Then
                    LoadData = 0
                    Exit Function
                End If
            End If

            If atBars Is Nothing Then
                LoadData = 0
                Exit Function
            End If

            StatusMessage(TL("Sorting the data and eliminating duplicates..."))
            ' RemoveDuplicateDates only catches equal dates that sit next to each other, so it
            ' must run after this sort. Array.Sort is not stable, so among bars with the same date
            ' the one kept is not necessarily the last one in the file.
            Array.Sort(atBars)
            Call RemoveDuplicateDates(atBars)

            ' The export runs after sorting and duplicate removal, so the combined file has one
            ' row per date, in order.
            If moSettings.bCombineFiles = True Then
                StatusMessage(TL("Exporting data to CSV format..."))
                ExportToCSV(moSettings.sSymbol, moSettings.nPeriod, moSettings.nCompression, atBars)
            End If

            ' atBars.Length is the count after duplicate removal, and it is also the value
            ' returned.
            ConvertBarsInfoToArrays(atBars, atBars.Length, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)

            GC.Collect()
            GC.WaitForPendingFinalizers()

            StatusMessage(TL("Done."))

            LoadData = atBars.Length

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' Read only attribute.
    Public ReadOnly Property [ReadOnly]() As Boolean Implements INSLoadSave.ReadOnly
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return (True)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Sub Refresh(ByVal nSymbolType As enuSymbolType) Implements INSLoadSave.Refresh
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function SaveData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sPath As String, ByVal nProfileMode As enuProfileMode, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bAppend As Boolean, ByVal lNumRec As Integer, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single, ByRef afOpenInt() As Single, ByVal nBarsToSave As Integer, ByVal dStartDateRequested As Date) As Integer Implements INSLoadSave.SaveData
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub Terminate() Implements INSLoadSave.Terminate
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function ValidPath(ByVal sPath As String) As Boolean Implements INSLoadSave.ValidPath
        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property VendorName() As String Implements INSLoadSave.VendorName
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "CSV File"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    Public Function VendorSymbol(ByVal sOTSymbol As String, ByVal sCountry As String, ByVal sOTExchange As String, ByVal nSymbolType As enuSymbolType) As String Implements INSLoadSave.VendorSymbol
        Dim sNativeInfo As String = String.Empty

        Try
            Return sOTSymbol
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Private Sub RemoveDuplicateDates(ByRef atBars() As TypeBarInfo)

        Dim nBar As Integer
        Dim atReturnBars() As TypeBarInfo
        Dim nReturnBars As Integer

        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' The output never grows past the input length. An empty input gives an empty array.
        ReDim atReturnBars(0 To atBars.Length - 1)
        For nBar = 0 To atBars.Length - 1

            ' A repeated date replaces the bar already stored for it instead of adding a new one.
            ' Example: 09:30 A, 09:30 B, 09:31 C becomes 09:30 B, 09:31 C.
            If nBar > 0 AndAlso atBars(nBar - 1).dDate.CompareTo(atBars(nBar).dDate) = 0 Then
                'Adjacent duplicate date found
                atReturnBars(nReturnBars - 1) = atBars(nBar)
            Else
                'Non-adjacent or non-duplicate date so only adding once
                atReturnBars(nReturnBars) = atBars(nBar)
                nReturnBars += 1
            End If

        Next

        If Not atReturnBars.Length = nReturnBars Then
            'Resize the array to the actual used size
            ReDim Preserve atReturnBars(0 To nReturnBars - 1)
        End If

        'Return the array
        atBars = atReturnBars

    End Sub

    Private Sub ExportToCSV(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal atBars() As TypeBarInfo)

        Dim nBar As Integer
        Dim nResult As MsgBoxResult
        Dim oPeriod As CPeriod
        Dim oFile As System.IO.StreamWriter
        Dim sFileName As String
        Dim sLine As String

        oPeriod = CProfile.GetPeriod(nPeriodicity, nCompression)
        ' The file goes to the ImportData folder that Initialize creates. Its name holds the
        ' upper-cased symbol and the period description.
        sFileName = AppPath() & "\ImportData\" & sSymbol.ToUpper & " (" & oPeriod.Description & ").CSV"

        If System.IO.File.Exists(sFileName) Then
            nResult = MsgBoxResult.Yes
            If nResult <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            ' An existing export with the same name is replaced.
            System.IO.File.Delete(sFileName)
        End If

        oFile = System.IO.File.CreateText(sFileName)

        Try

            ' OpenInt is not written. Dates are written with DateTime.ToString in the current
            ' culture.
            sLine = "DATETIME,OPEN,HIGH,LOW,CLOSE,VOLUME"
            oFile.WriteLine(sLine)

            For nBar = 0 To atBars.Length - 1
                sLine = String.Format("{0},{1},{2},{3},{4},{5}", atBars(nBar).dDate.ToString, atBars(nBar).tQuote.fOpen.ToString, atBars(nBar).tQuote.fHigh.ToString, atBars(nBar).tQuote.fLow.ToString, atBars(nBar).tQuote.fClose.ToString, atBars(nBar).tQuote.fVolume.ToString)
                oFile.WriteLine(sLine)
            Next

        Finally
            oFile.Close()
        End Try


    End Sub

    ' Call the status message
    '
    ' sMessage: in, string with the process we are trying to execute.
    Private Sub StatusMessage(ByVal sMessage As String)
        ' Does nothing when goProcess is not set, so imports can run without a status display.
        If goProcess IsNot Nothing Then goProcess.ProcessMajor = sMessage
    End Sub

    ' Set the progress bar value in percent
    '
    ' fProgress: in, value from 0 to 100.
    Private Sub Progress(ByVal fProgress As Single)
        ' Does nothing when goProcess is not set.
        If goProcess IsNot Nothing Then goProcess.ProcessPercent = fProgress
    End Sub

    Private Function DetectDateFormat(ByVal asFields()() As String) As String
        Dim Ctr As Integer
        Dim Format As String
        Dim FieldDateSeparator As Integer
        Dim LastFormat As String
        Dim DateSeparator As String
        Dim nDate As Integer

        Ctr = FindFieldIndex(asFields, msHeaderLong(0), msHeaderShort(0))
        ' Only a separate Date column is examined. An empty result makes the date parsers use the
        ' configured format.
        If Ctr = -1 Then Return ("")

        DateSeparator = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator

        Format = ""
        LastFormat = ""

        For nDate = 1 To asFields(Ctr).Length - 1
            FieldDateSeparator = asFields(Ctr)(nDate).IndexOf(DateSeparator)
            ' A date separator after the first character marks a date for the system parser. The
            ' separator is the current culture's, for example "/" under en-US.
            If FieldDateSeparator > 0 Then
                Format = "Windows Format"
            Else
                If IsNumeric(asFields(Ctr)(nDate)) Then
                    ' Purely numeric dates are classed by length: six digits as YYMMDD, eight as
                    ' YYYYMMDD. Other lengths keep the previous result.
                    If asFields(Ctr)(nDate).Length = 6 Then
                        Format = "YYMMDD"
                    ElseIf asFields(Ctr)(nDate).Length = 8 Then
                        Format = "YYYYMMDD"
                    End If
                End If
            End If

            If LastFormat.Length > 0 AndAlso LastFormat.CompareTo(Format) <> 0 Then
                Format = ("")
                Exit For
            End If
            LastFormat = ""
        Next

        Return (Format)
    End Function

End Class
