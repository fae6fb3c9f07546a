' Lets the user browse, add and remove holiday rows per country and exchange; rows are stored in
' the Holidays table in Greenwich time and shown in the exchange's own time zone. Initialize must
' supply the trade period manager before the form loads. Load fills the countries and selects one,
' whose SelectedIndexChanged fills the exchanges, whose own handler lists the holidays, so one
' selection cascades through all three lists. msCountry and msExchange hold the current selection,
' and the time zone lookups, saving and removing read them. Adding opens a dialog seeded with
' session times, removing matches the selected text against freshly formatted rows, and mbChanges
' lets closing warn that a restart is needed.
Option Strict Off
Option Explicit On
Imports VelnoMex
Imports ZenveLor

Friend Class frmExchangeHolidayEdit
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Sentinel first entry of the exchange list; before any Holidays or ExchangeInfo query it is
	''' replaced by "*", the exchange value under which country-wide holidays are stored.
	''' </summary>
	Private Const ALL_EXCHANGES As String = "(All Exchanges)"
	''' <summary>
	''' 23 hours 59 minutes: a row whose converted start and end lie this far apart (00:00 to 23:59)
	''' is shown as a whole day, matching the 1439/1440-day offset SaveHoliday uses for the last
	''' minute.
	''' </summary>
	Private Const TRADE_DAY_MINUTES As Short = 1439
	
	''' <summary>
	''' Country selected in lstCountries; set only by that list's SelectedIndexChanged handler.
	''' </summary>
	Private msCountry As String
	''' <summary>
	''' Exchange text currently selected, possibly ALL_EXCHANGES; read by the save, remove and time
	''' zone paths.
	''' </summary>
	Private msExchange As String
	''' <summary>
	''' Set once any holiday is saved or removed and never cleared; read on close to show the
	''' restart notice.
	''' </summary>
	Private mbChanges As Boolean
	''' <summary>
	''' Supplies the default country and exchange; Nothing until Initialize runs.
	''' </summary>
	Private moTPMgr As CTradePeriodMgr

    ''' <summary>
    ''' Must run before the form is shown, because Load and GetExchangeSessionTimeInfo dereference
    ''' moTPMgr.
    ''' </summary>
    Public Sub Initialize(ByVal oTPMgr As CTradePeriodMgr)
        moTPMgr = oTPMgr
    End Sub

    Public Sub frmExchangeHolidayEdit_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim lIdx As Integer
        Dim sSql As String
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            'now set up some defaults
            cmdRemove.Enabled = False
            ' Both buttons stay disabled until the selection cascade below picks an exchange and
            ' lists its holidays.
            cmdAdd.Enabled = False

            'load list of countries
            sSql = "Select Distinct Country From ExchangeInfo"
            ' LoadList appends without clearing, which suits this list because it is filled only
            ' here; null countries arrive as empty strings.
            LoadList(lstCountries, sSql, "Country")

            'select default country and update exchanges
            If lstCountries.Items.Count > 0 Then
                For lIdx = 0 To lstCountries.Items.Count - 1
                    ' Case-insensitive match; setting SelectedIndex raises SelectedIndexChanged,
                    ' which immediately fills the exchanges and, through them, the holidays.
                    If StrComp(lstCountries.Items.Item(lIdx), moTPMgr.DefaultCountry, CompareMethod.Text) = 0 Then
                        lstCountries.SelectedIndex = lIdx
                        Exit For
                    End If
                Next lIdx
            End If

            ' Falls back to the first country when the default is absent so the cascade still
            ' runs; with no countries nothing is selected and every list stays empty.
            If lstCountries.SelectedIndex < 0 AndAlso lstCountries.Items.Count > 0 Then
                lstCountries.SelectedIndex = 0
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            ' The When filter lets this block catch only exceptions for which
            ' FilterNativeException returns True, after it has filled sOSStack with native stack
            ' details; any other exception propagates. Every handler here uses the same pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    Private Sub frmExchangeHolidayEdit_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            ' Saves and removals were already written to the database, so this flag only decides
            ' whether to show the notice.
            If mbChanges Then
                MsgBox("Changes in the holidays will become effective after restarting!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Exchange Manager")
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    Private Sub cmdAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            ' Shown modally and disposed once ShowDialog returns.
            Dim fHoliday As New frmAddHoliday
            Dim dStartTime As DateTime
            Dim dEndTime As DateTime

            ' Session times come back in exchange-local time to seed the dialog; when no Exchanges
            ' row matches, both keep their default DateTime value.
            GetExchangeSessionTimeInfo(msCountry, msExchange, dStartTime, dEndTime)
            ' The dialog receives this form along with the current selection; SaveHoliday is
            ' Public, so it can be called from outside this form.
            fHoliday.Initialize(Me, msCountry, msExchange, dStartTime, dEndTime)
            fHoliday.ShowDialog(Me)
            fHoliday.Dispose()

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            ' Closing raises Closed, which shows the restart notice when mbChanges is set.
            Me.Close()

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    Private Sub cmdRemove_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemove.Click
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            'attempt to delete holiday
            If RemoveHoliday() Then
                ' The list is reloaded and the flag set only after a row was actually deleted; the
                ' reload reselects the first remaining row or disables Remove when none are left.
                DisplayHolidays(msCountry, msExchange)
                mbChanges = True
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    Private Sub lstCountries_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstCountries.SelectedIndexChanged
        Dim lIdx As Integer
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            ' The loop only checks that some item is selected and then reads SelectedIndex; with
            ' no selection nothing runs and the exchange list keeps its old contents.
            For lIdx = 0 To lstCountries.Items.Count - 1
                If lstCountries.GetSelected(lIdx) Then
                    ' msCountry is set before DisplayExchanges so the holiday refresh it triggers
                    ' already sees the new country.
                    msCountry = lstCountries.Items.Item(lstCountries.SelectedIndex)
                    DisplayExchanges(msCountry)
                    Exit For
                End If
            Next lIdx

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    Private Sub lstExchanges_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstExchanges.SelectedIndexChanged
        Dim lIdx As Integer
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            For lIdx = 0 To lstExchanges.Items.Count - 1
                If lstExchanges.GetSelected(lIdx) Then
                    ' msExchange is set before DisplayHolidays because that method reads the field
                    ' for the time zone; Add then stays enabled for the rest of the form's life.
                    msExchange = lstExchanges.Items.Item(lstExchanges.SelectedIndex)
                    DisplayHolidays(msCountry, msExchange)
                    cmdAdd.Enabled = True
                    Exit For
                End If
            Next lIdx

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    Private Sub lstHolidays_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstHolidays.SelectedIndexChanged
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            ' Also fires when DisplayHolidays selects the first row itself.
            cmdRemove.Enabled = True

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Appends one item per row from the named column, with nulls as empty strings; callers clear
    ''' oList first where a refresh is wanted.
    ''' </summary>
    Private Sub LoadList(ByVal oList As System.Windows.Forms.ListBox, ByVal sQuery As String, ByVal sField As String)
        Dim oRST As OleDb.OleDbDataReader
        Dim lFldIdx As Integer 'index pointing to element value

        oRST = gdbExchanges.GetDataReaderEx(sQuery)
        ' The column position is looked up once by name, and each row is then read by ordinal.
        lFldIdx = oRST.GetOrdinal(sField)

        Do While oRST.Read
            oList.Items.Add(modDBUtils.StringScreenForNull(oRST, lFldIdx, ""))
        Loop

        oRST.Close()
    End Sub

    Private Sub DisplayExchanges(ByVal sCountry As String)
        Dim sSQL As String = ""

        ' The list is rebuilt with ALL_EXCHANGES at index 0, followed by the country's distinct
        ' exchange names in ascending order.
        lstExchanges.Items.Clear()
        'add the 'all exchanges' option
        lstExchanges.Items.Add(ALL_EXCHANGES)
        'select all exchanges matching selected country and set initial exchange
        sSQL = "Select Distinct [Name] From Exchanges Where [Country] = '" & SQLFixup(sCountry) & "' Order By [Name] Asc"
        LoadList(lstExchanges, sSQL, "Name")
        If lstExchanges.Items.Count > 0 Then
            ' Index 0 is ALL_EXCHANGES, so a newly chosen country first shows its country-wide
            ' holidays.
            lstExchanges.SelectedIndex = 0
        End If
    End Sub

    Private Sub DisplayHolidays(ByVal sCountry As String, ByVal sExchange As String)
        Dim oRST As OleDb.OleDbDataReader
        Dim dTempStartDate As DateTime
        Dim dTempEndDate As DateTime
        Dim sDate As String
        Dim eTimeZone As enuNSTimeZone
        Dim sSQL As String

        lstHolidays.Items.Clear()

        ' Country-wide holidays are stored under "*", so the sentinel is mapped before the query.
        If sExchange = ALL_EXCHANGES Then
            sExchange = "*"
        End If

        ' The zone comes from msCountry and msExchange rather than the parameters; for
        ' ALL_EXCHANGES it looks up the "*" row in ExchangeInfo.
        eTimeZone = GetExchangeTimeZone(msCountry, msExchange)

        sSQL = "SELECT [Start Time], [End Time] FROM Holidays WHERE [Country] = '" & SQLFixup(sCountry) & "' AND [Exchange] = '" & SQLFixup(sExchange) & "' ORDER BY [Start Time] ASC"
        oRST = gdbExchanges.GetDataReaderEx(sSQL)
        Do While oRST.Read
            ' A null time falls back to a fixed default date; both ends are converted from
            ' Greenwich to the exchange zone before they are formatted.
            dTempStartDate = modDBUtils.DateScreenForNull(oRST, "Start Time", #1/1/2970#)
            dTempStartDate = goTZManager.ConvertDate(dTempStartDate, enuNSTimeZone.enuTZGreenwich, eTimeZone, False)
            dTempEndDate = modDBUtils.DateScreenForNull(oRST, "End Time", #1/1/2970#)
            dTempEndDate = goTZManager.ConvertDate(dTempEndDate, enuNSTimeZone.enuTZGreenwich, eTimeZone, False)

            'determine if the entry covers a whole day ...
            If DateDiff(DateInterval.Minute, dTempStartDate, dTempEndDate) = TRADE_DAY_MINUTES Then
                ' Example: 3/5 00:00 to 3/5 23:59 spans 1439 minutes, so the line reads only the
                ' short date.
                sDate = (FormatDateTime(dTempStartDate, DateFormat.ShortDate))
            Else
                ' Converting a Date with a midnight time to text omits the time, so neither AM nor
                ' PM appears and " 12:00 AM" is appended; InStr returns 0 when not found, which
                ' equals False here. RemoveHoliday rebuilds these exact strings to find rows, so
                ' both must stay identical.
                If InStr(1, dTempStartDate, "AM", CompareMethod.Text) = False And InStr(1, dTempStartDate, "PM", CompareMethod.Text) = False Then
                    sDate = dTempStartDate & " 12:00 AM" & " - " & dTempEndDate
                Else
                    sDate = dTempStartDate & " - " & dTempEndDate
                End If
            End If

            'just add whatever has been returned in both cases
            lstHolidays.Items.Add(sDate)
        Loop

        oRST.Close()

        ' Selecting the first row makes Remove usable at once; an empty list disables it.
        If lstHolidays.Items.Count > 0 Then
            lstHolidays.SelectedIndex = 0
            cmdRemove.Enabled = True
        Else
            cmdRemove.Enabled = False
        End If
    End Sub

    Public Sub SaveHoliday(ByVal sCountry As String, ByVal sExchange As String, ByVal dStartDate As DateTime, ByVal dEndDate As DateTime, ByVal bPartial As Boolean)
        Dim dTempEndDate As DateTime
        Dim dTempStartDate As DateTime
        Dim bRetVal As Boolean
        Dim bExistingHols As Boolean
        Dim bNewHols As Boolean
        Dim eTimeZone As enuNSTimeZone

        ' Whether to use "*" follows msExchange, not the sExchange argument.
        If msExchange = ALL_EXCHANGES Then
            sExchange = "*"
        End If

        ' Every date passed in is treated as exchange-local and converted to Greenwich before it
        ' is stored.
        eTimeZone = GetExchangeTimeZone(msCountry, msExchange)
        ' Partial day: the given range is the part that still trades, so what is stored is
        ' midnight up to its start and its end up to the last minute of the day.
        If bPartial = True Then
            ' The round trip through a short date string drops the time, giving local midnight of
            ' the start day.
            dTempStartDate = CDate(FormatDateTime(dStartDate, DateFormat.ShortDate))
            ' 1439/1440 of a day after midnight is 23:59, the same span as TRADE_DAY_MINUTES.
            dTempEndDate = System.DateTime.FromOADate(dTempStartDate.ToOADate + 0.9993055555555556#) 'last minute of day

            'we only want the start day up to the start time
            dStartDate = System.DateTime.FromOADate(dStartDate.ToOADate - 0.0006944444444444445#)

            ' The start was already moved back by 1/1440 of a day (one minute). Example: 3/5 10:00
            ' to 15:00 local yields the pieces 00:00 to 09:59 and 15:00 to 23:59, each converted
            ' to Greenwich.
            dTempStartDate = goTZManager.ConvertDate(dTempStartDate, eTimeZone, enuNSTimeZone.enuTZGreenwich, False)
            dStartDate = goTZManager.ConvertDate(dStartDate, eTimeZone, enuNSTimeZone.enuTZGreenwich, False)
            'first save start ... to start time of that day, if start time is not at
            'the beginning of the day, e.g. 8:00 AM.
            If dStartDate > dTempStartDate Then
                ' A range starting at 00:00 becomes 23:59 of the previous day and fails the test
                ' above, so no first piece is stored. An exact duplicate is skipped and reported
                ' once after both pieces are tried.
                bRetVal = NewHoliday(sCountry, sExchange, dTempStartDate, dStartDate)
                If bRetVal = True Then
                    SaveHolidayToDB(sCountry, sExchange, dTempStartDate, dStartDate)
                    bNewHols = True
                Else
                    bExistingHols = True
                End If
            End If

            'now save end ... from end time to end of the day
            dTempEndDate = goTZManager.ConvertDate(dTempEndDate, eTimeZone, enuNSTimeZone.enuTZGreenwich, False)
            dEndDate = goTZManager.ConvertDate(dEndDate, eTimeZone, enuNSTimeZone.enuTZGreenwich, False)
            ' An end at 23:59 or later leaves no second piece; the end is not shifted, so this
            ' piece starts exactly at the given end.
            If dTempEndDate > dEndDate Then
                bRetVal = NewHoliday(sCountry, sExchange, dEndDate, dTempEndDate)
                If bRetVal = True Then
                    SaveHolidayToDB(sCountry, sExchange, dEndDate, dTempEndDate)
                    bNewHols = True
                Else
                    bExistingHols = True
                End If
            End If

            'update the flag indicating whether some update happened
            mbChanges = mbChanges Or bNewHols

            'just show a message if something was not added
            If bExistingHols Then MsgBox("Could not save partial Holiday because it already exists.", vbInformation, "Existing Holiday")
            'if something was successfully added, then display
            If bNewHols Then DisplayHolidays(sCountry, sExchange)
        Else
            ' Full range: both ends go to Greenwich unchanged and are stored as one row unless an
            ' identical row exists, and the list is reloaded only after a write.
            dStartDate = goTZManager.ConvertDate(dStartDate, eTimeZone, enuNSTimeZone.enuTZGreenwich, False)
            dEndDate = goTZManager.ConvertDate(dEndDate, eTimeZone, enuNSTimeZone.enuTZGreenwich, False)
            bRetVal = NewHoliday(sCountry, sExchange, dStartDate, dEndDate)
            If bRetVal = True Then
                SaveHolidayToDB(sCountry, sExchange, dStartDate, dEndDate)
                DisplayHolidays(sCountry, sExchange)
                mbChanges = True
            Else
                MsgBox("Could not save Holiday because it already exists.", vbInformation, "Existing Holiday")
            End If
        End If
    End Sub

    Public Function RemoveHoliday() As Boolean
        Dim dTempEndDate As DateTime
        Dim dTempStartDate As DateTime
        Dim oRST As OleDb.OleDbDataReader
        Dim dEndDate As DateTime
        Dim dStartDate As DateTime
        Dim lRecs As Integer
        Dim eTimeZone As enuNSTimeZone
        Dim sDate As String
        Dim sExchangeParam As String
        Dim sSQL As String
        Dim sSQLTemplate As String
        Dim vParameters() As Object

        'want to remove holidays that have been specified for all exchanges
        'for that country
        If msExchange = ALL_EXCHANGES Then
            sExchangeParam = "*"
        Else
            sExchangeParam = msExchange
        End If

        eTimeZone = GetExchangeTimeZone(msCountry, msExchange)

        ' The list holds only text, so rows are read in the same order and rebuilt into the same
        ' text DisplayHolidays produced.
        sSQL = "Select * From Holidays Where [Country] = '" & SQLFixup(msCountry) & "' And [Exchange] = '" & SQLFixup(sExchangeParam) & "' Order By [Start Time] ASC"
        oRST = gdbExchanges.GetDataReader(sSQL)

        Try
            Do While oRST.Read
                ' The raw Greenwich values are kept for the DELETE, and the converted ones only
                ' rebuild the display text.
                dTempStartDate = modDBUtils.DateScreenForNull(oRST, "Start Time", #1/1/2970#)
                dStartDate = goTZManager.ConvertDate(dTempStartDate, enuNSTimeZone.enuTZGreenwich, eTimeZone, False)
                dTempEndDate = modDBUtils.DateScreenForNull(oRST, "End Time", #1/1/2970#)
                dEndDate = goTZManager.ConvertDate(dTempEndDate, enuNSTimeZone.enuTZGreenwich, eTimeZone, False)

                If DateDiff(DateInterval.Minute, dStartDate, dEndDate) = TRADE_DAY_MINUTES Then
                    sDate = (FormatDateTime(dStartDate, DateFormat.ShortDate))
                Else
                    If InStr(1, dStartDate, "AM", CompareMethod.Text) = False And InStr(1, dStartDate, "PM", CompareMethod.Text) = False Then
                        sDate = dStartDate & " 12:00 AM" & " - " & dEndDate
                    Else
                        sDate = dStartDate & " - " & dEndDate
                    End If
                End If

                ' Only the first row whose text equals the selected item is deleted, and the
                ' function then returns True; if none matches, it ends with its default False and
                ' nothing is deleted.
                If sDate = CStr(lstHolidays.Items.Item(lstHolidays.SelectedIndex)) And lstHolidays.GetSelected(lstHolidays.SelectedIndex) Then
                    sSQLTemplate = "DELETE FROM [Holidays] WHERE [Country]='{0}' AND [Exchange]='{1}' AND [Start Time]=#{2}# AND [End Time]=#{3}#"
                    vParameters = New Object(3) {}
                    vParameters(0) = SQLFixup(msCountry)
                    vParameters(1) = SQLFixup(sExchangeParam)
                    ' The stored, unconverted dates are used so the WHERE clause matches the row
                    ' exactly.
                    vParameters(2) = DateFormatToUS(dTempStartDate)
                    vParameters(3) = DateFormatToUS(dTempEndDate)
                    sSQL = String.Format(sSQLTemplate, vParameters)
                    lRecs = gdbExchanges.ExecuteNonQuery(sSQL)
                    RemoveHoliday = True
                    Exit Function
                End If
            Loop
        Finally
            ' The reader is closed on every exit, including the early Exit Function.
            oRST.Close()
        End Try
    End Function

    Private Function NewHoliday(ByVal sCountry As String, ByVal sExchange As String, ByVal dStartDate As DateTime, ByVal dEndDate As DateTime) As Boolean
        Dim vData As Object
        Dim sSQL As String

        'If holiday is already present, then don't save it, otherwise save holiday
        sSQL = "SELECT [Country] FROM [Holidays] WHERE [Country] = '" & SQLFixup(sCountry) & "' AND [Exchange] = '" & SQLFixup(sExchange) & "' AND [Start Time] = #" & DateFormatToUS(dStartDate) & "# AND [End Time] = #" & DateFormatToUS(dEndDate) & "#"
        vData = gdbExchanges.ExecuteScalar(sSQL)
        ' True means no row has exactly this country, exchange, start and end; rows that only
        ' overlap are not detected, and a missing or null scalar counts as absent.
        Return If(vData IsNot Nothing AndAlso Not IsDBNull(vData), False, True)
    End Function

    Private Function GetExchangeTimeZone(ByVal sCountry As String, ByVal sExchange As String) As enuNSTimeZone
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            Dim oRST As OleDb.OleDbDataReader
            Dim sSql As String

            If sExchange = ALL_EXCHANGES Then
                sExchange = "*"
            End If


            ' "*" stands for ALL_EXCHANGES; of several matching rows, the first in descending
            ' [Time Zone] order is used.
            sSql = "SELECT [TimeZoneID] FROM [ExchangeInfo] WHERE [Country] = '" & modTradePeriodUtils.SQLFixup(sCountry) & "' AND [Name]='" & modTradePeriodUtils.SQLFixup(sExchange) & "' ORDER BY [Time Zone] DESC"
            oRST = gdbExchanges.GetDataReader(sSql)
            Try

                If oRST.Read Then
                    ' A null TimeZoneID, like a missing row below, yields Eastern.
                    Return CType(modDBUtils.Int16ScreenForNull(oRST, "TimeZoneID", CShort(enuNSTimeZone.enuTZEastern)), enuNSTimeZone)
                End If

                Return enuNSTimeZone.enuTZEastern

            Finally
                oRST.Close()
            End Try

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            ' After a caught exception no Return runs, so the function returns the enum's zero
            ' value.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Function

    Private Sub GetExchangeSessionTimeInfo(ByVal sCountry As String, ByVal sExchange As String, ByRef dStartTime As DateTime, ByRef dEndTime As DateTime)
        Dim sOSStack As String = String.Empty

        Try   ' ErrorHandler: 

            Dim eTimeZone As enuNSTimeZone
            Dim oRST As OleDb.OleDbDataReader
            Dim sSQL As String

            If sExchange = ALL_EXCHANGES Then
                'need a timezone to convert to local exchange time, so
                'take default exchange from the trade period mgr
                sCountry = moTPMgr.DefaultCountry
                sExchange = moTPMgr.DefaultExchange
            End If

            sSQL = "Select [Start Time], [End Time] From Exchanges" _
                & " Where [Country] = '" & SQLFixup(sCountry) & "'" _
                & " AND [Name] = '" & SQLFixup(sExchange) & "'"
            oRST = gdbExchanges.GetDataReaderEx(sSQL)

            ' When no Exchanges row matches, both ByRef arguments stay as the caller passed them.
            If oRST.Read Then
                ' A null time falls back to a fixed default date before conversion.
                dStartTime = modDBUtils.DateScreenForNull(oRST, "Start Time", #1/1/1970#)
                dEndTime = modDBUtils.DateScreenForNull(oRST, "End Time", #1/1/1970#)

                'move the times from data timezone (usually UTC) to exchange time
                eTimeZone = GetExchangeTimeZone(sCountry, sExchange)
                dStartTime = goTZManager.ConvertDate(dStartTime, enuNSTimeZone.enuTZGreenwich, eTimeZone, False)
                dEndTime = goTZManager.ConvertDate(dEndTime, enuNSTimeZone.enuTZGreenwich, eTimeZone, False)

                'just want the time, not the date part
                dStartTime = FormatDateTime(dStartTime, DateFormat.ShortTime)
                dEndTime = FormatDateTime(dEndTime, DateFormat.ShortTime)
            End If
            oRST.Close()

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOSStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sOSStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Inserts one holiday row with dates in UTC; [Fenvelio] is always written as 0.
    ''' </summary>
    Private Function SaveHolidayToDB(ByVal sCountry As String, ByVal sExchange As String, ByVal dStartDate As DateTime, ByVal dEndDate As DateTime) As Boolean
        Dim sSql As String

        ' Dates go through DateFormatToUS inside # delimiters, the same form NewHoliday and
        ' RemoveHoliday use, so their exact-match lookups find the rows inserted here.
        sSql = "Insert Into Holidays ([Country], [Exchange], [Start Time], [End Time], [Fenvelio])" _
            & " Values('" & SQLFixup(sCountry) & "','" & SQLFixup(sExchange) & "',#" & DateFormatToUS(dStartDate) & "#,#" & DateFormatToUS(dEndDate) & "#, 0)"
        gdbExchanges.ExecuteNonQuery(sSql)

        SaveHolidayToDB = True
    End Function
End Class
