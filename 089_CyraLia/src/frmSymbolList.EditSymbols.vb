' Lets the user edit and remove symbols in the source outline (otlSource), which is backed by the
' DAO symbols database, and add futures contracts to the FocusListEdit profile list. Edit and
' remove first resolve the selected row to a record: GetSymbolFromSourceList for stocks, indexes,
' funds and futures, or GetCommodityFromSourceList and GetCommodityFromDB for commodities. Edit
' then shows a dialog and saves the record, and remove deletes the row from the database and from
' the outline. The futures menu handler stores the contract type in mnContractType and picks a
' start date. AddFutureIntoFL then walks the selected rows, builds contract symbols with
' FutureSym, writes them to the profile database and rebuilds the profile tree. mnDisplayType
' decides the branch and the table in most of these paths.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports DAO
Imports System.Runtime.InteropServices.Marshal

Partial Public Class frmSymbolList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Contract type parsed from the clicked menu id in mnuAddFutures_Click; AddFutureIntoFL reads
    ''' it to choose how each contract symbol and contract label are built, so the handler must set
    ''' it before that call.
    ''' </summary>
    Private mnContractType As Integer

    ''' <summary>
    ''' Writes one commodity or forex row into sTableName and returns True when the final insert
    ''' touched at least one row; the column set depends on tSymbol.nType.
    ''' </summary>
    Friend Shared Function AddSymbolToListDB(ByVal dbSymbols As DAO.Database, ByVal tCommodity As Commodity, ByVal sTableName As String, ByVal sGroup As String) As Boolean

        Dim sSQL As String

        ' Deleting any row with the same Commodity value first makes the insert act as a replace,
        ' so saving an edited commodity leaves a single row for that symbol.
        sSQL = "DELETE FROM " & sTableName & " WHERE Commodity='" & SQLFixup(tCommodity.tSymbol.sSymbol) & "'"
        dbSymbols.Execute(sSQL)
        If tCommodity.tSymbol.nType = enuSymbolType.enuSymbolTypeCommodity Then
            ' The commodity branch fills the full futures column set; the display-type value goes
            ' into CommoditySubType, which GetCommodityFromDB compares in check-only mode.
            ' TickSize uses "0.##########" so up to ten decimals are written without exponent
            ' notation, e.g. 0.0001 is written as 0.0001.
            sSQL = "INSERT INTO " & sTableName & " (Commodity, Country, Exchange, CommoditySubType, Name, ComGroup, ExchangeNameDay, ExchangeNameNight, BrokerRoute, PFactor, Margin, Typical, Months, ContractSize, QuotedIn, FirstNotice, LastTrading, TickSize) " & "Values(" & "'" & SQLFixup(tCommodity.tSymbol.sSymbol) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sCountry) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sExchange) & "', " & CStr(tCommodity.tSymbol.nType) & ", " & "'" & SQLFixup(tCommodity.tSymbol.sName) & "', " & "'" & SQLFixup(sGroup) & "', " & "'" & SQLFixup(tCommodity.sDaySession) & "', " & "'" & SQLFixup(tCommodity.sNigntSession) & "', " & "'" & SQLFixup(tCommodity.sBrokerRoute) & "', " & tCommodity.fPfactor & ", " & tCommodity.fMargin & ", " & tCommodity.fTypical & ", " & "'" & SQLFixup(tCommodity.sTradingMonths) & "', " & CStr(tCommodity.nContractSize) & ", " & "'" & SQLFixup(tCommodity.sQuotedIn) & "', " & "'" & SQLFixup(tCommodity.sFNDay) & "', " & "'" & SQLFixup(tCommodity.sLastTradingDay) & "', " & tCommodity.dTickSize.ToString("0.##########") & ")"
        Else
            ' For non-commodity rows, the one exchange value fills all five exchange columns,
            ' fMargin goes to leverage and nContractSize to LotSize, matching how
            ' GetCommodityFromDB reads them back. The broker route is the literal 'FOREX'.
            sSQL = "INSERT INTO " & sTableName & " (Commodity, Country, Exchange, ExchangeNameDay, ExchangeNameNight, ExchangeAll, ExchangeName, CommoditySubType, Name, Pip, TickSize, LotSize, leverage, spread, brokerroute) " & "Values(" & "'" & SQLFixup(tCommodity.tSymbol.sSymbol) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sCountry) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sExchange) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sExchange) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sExchange) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sExchange) & "', " & "'" & SQLFixup(tCommodity.tSymbol.sExchange) & "', " & CStr(tCommodity.tSymbol.nType) & ", " & "'" & SQLFixup(tCommodity.tSymbol.sName) & "', " & tCommodity.dPip.ToString("0.##########") & ", " & tCommodity.dTickSize.ToString("0.##########") & ", " & CStr(tCommodity.nContractSize) & ", " & CStr(tCommodity.fMargin) & ", " & CStr(tCommodity.nSpread) & ", " & "'FOREX'" & ")"
        End If

        dbSymbols.Execute(sSQL)

        ' RecordsAffected is an integer count converted to Boolean under Option Strict Off, so any
        ' nonzero count gives True.
        Return dbSymbols.RecordsAffected

    End Function

    ''' <summary>
    ''' Edits the selected source-list row in the matching dialog and saves it only when the dialog
    ''' returns OK.
    ''' </summary>
    Private Sub cmdEditListSymbol_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEditListSymbol.Click

        Dim tSymbol As SymbolList
        Dim tCommodity As Commodity
        Dim sNativeStack As String = String.Empty

        Try
            Dim bOK As Boolean
            Dim nIndent As Integer
            Dim OutlinePos As Short
            Dim nResponse As System.Windows.Forms.DialogResult

            OutlinePos = otlSource.ListIndex
            nIndent = otlSource.get_Indent(OutlinePos)

            ' Indent 1 rows are group headers in the outline, so only deeper rows can be edited.
            If nIndent = 1 Then
                MsgBox(TL("Please select a symbol to edit"), MsgBoxStyle.Information, TL("Select Symbol To Edit"))
                Exit Sub
            End If

            Select Case mnDisplayType
                Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeFund

                    bOK = GetSymbolFromSourceList(tSymbol)
                    mfrmSymbol.SymbolType = mnDisplayType

                    mfrmSymbol.Initialize(tSymbol)
                    nResponse = mfrmSymbol.ShowDialog
                    ' Cancelling the dialog leaves both the list and the database unchanged.
                    If nResponse <> System.Windows.Forms.DialogResult.OK Then Exit Sub

                    SaveSymbolIntoListANDDB(tSymbol, False)
                Case enuSymbolType.enuSymbolTypeCommodity, enuSymbolType.enuSymbolTypeCommodity

                    ' The flag tells the commodity dialog that it is editing a commodity; it is
                    ' True here because this branch only runs for the commodity display type.
                    mfrmCommodity.Commodity = TIIf(mnDisplayType = enuSymbolType.enuSymbolTypeCommodity, True, False)
                    bOK = GetCommodityFromSourceList(tCommodity, mnDisplayType, otlSource.ListIndex)

                    mfrmCommodity.InitForm(tCommodity)

                    nResponse = mfrmCommodity.ShowDialog
                    If nResponse <> System.Windows.Forms.DialogResult.OK Then Exit Sub

                    SaveSymbolIntoListANDDB(tCommodity, False)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves outline row nRow of otlSource to a filled Commodity by reading the row text and
    ''' looking it up in the Commodities table.
    ''' </summary>
    Private Function GetCommodityFromSourceList(ByRef tCommodity As Commodity, ByVal nType As enuSymbolType, ByVal nRow As Short) As Boolean

        Dim sSymbol As String
        Dim nIndent As Short

        sSymbol = otlSource.get_List(nRow)
        nIndent = otlSource.get_Indent(nRow)
        ' Symbol rows at indent 2 hold the symbol followed by a tab and more text; only the
        ' trimmed part before the first tab is kept, e.g. "GC" + tab + "Gold" gives "GC".
        If nIndent = 2 Then
            sSymbol = sSymbol.Substring(0, sSymbol.IndexOf(vbTab)).Trim
        End If

        GetCommodityFromSourceList = GetCommodityFromDB(sSymbol, tCommodity, nType, False)

    End Function

    ''' <summary>
    ''' Has two modes. With bCheckOnly it only tests whether sSymbol exists, and, when nType is a
    ''' valid type, whether its CommoditySubType matches. Otherwise it copies the first matching row
    ''' into tCommodity and returns True, or returns False when no row matches.
    ''' </summary>
    Private Function GetCommodityFromDB(ByVal sSymbol As String, ByRef tCommodity As Commodity, ByVal nType As enuSymbolType, ByVal bCheckOnly As Boolean) As Boolean

        Dim bOK As Boolean
        Dim sSQL As String
        Dim rsTemp As DAO.Recordset

        bOK = False
        sSQL = "SELECT * FROM Commodities WHERE Commodity" & " = '" & SQLFixup(sSymbol) & "'"

        rsTemp = goGlobals.gdbSymbols.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        If bCheckOnly Then
            If nType <> enuSymbolType.enuSymbolTypeInvalid Then
                ' A DAO recordset reports a RecordCount of zero only when no row matched, so a
                ' positive count means the symbol exists.
                If TIIf(rsTemp.RecordCount > 0, True, False) Then
                    If CInt(rsTemp.Fields("CommoditySubType").Value) <> nType Then
                        GetCommodityFromDB = False
                        Exit Function
                    End If
                Else
                    GetCommodityFromDB = False
                    Exit Function
                End If
                GetCommodityFromDB = True
                Exit Function
            Else
                ' With no type to compare against, existence alone decides the result.
                GetCommodityFromDB = TIIf(rsTemp.RecordCount > 0, True, False)
                Exit Function
            End If
        End If

        If Not rsTemp.EOF Then

            ' The type comes from the caller rather than from the row's CommoditySubType, so the
            ' same row can be read as either kind.
            tCommodity.tSymbol.nType = nType
            tCommodity.tSymbol.sSymbol = rsTemp.Fields("Commodity").Value
            tCommodity.tSymbol.sName = rsTemp.Fields("Name").Value
            tCommodity.tSymbol.sExchange = rsTemp.Fields("Exchange").Value
            tCommodity.tSymbol.sCountry = rsTemp.Fields("Country").Value

            tCommodity.sDaySession = rsTemp.Fields("ExchangeNameDay").Value
            tCommodity.sNigntSession = rsTemp.Fields("ExchangeNameNight").Value
            tCommodity.dTickSize = rsTemp.Fields("TickSize").Value

            ' Commodity rows carry the futures columns; other rows reuse the structure, with
            ' Leverage stored in fMargin and LotSize stored in nContractSize, mirroring the
            ' inserts in AddSymbolToListDB.
            If nType = enuSymbolType.enuSymbolTypeCommodity Then
                tCommodity.sBrokerRoute = rsTemp.Fields("Brokerroute").Value
                tCommodity.sFNDay = rsTemp.Fields("FirstNotice").Value
                tCommodity.tSymbol.sGroup = rsTemp.Fields("ComGroup").Value
                tCommodity.sLastTradingDay = rsTemp.Fields("LastTrading").Value
                tCommodity.sQuotedIn = rsTemp.Fields("QuotedIn").Value
                tCommodity.sTradingMonths = rsTemp.Fields("Months").Value
                tCommodity.fMargin = rsTemp.Fields("Margin").Value
                tCommodity.fPfactor = rsTemp.Fields("PFactor").Value
                tCommodity.fTypical = rsTemp.Fields("Typical").Value
                tCommodity.nContractSize = rsTemp.Fields("ContractSize").Value
            Else
                tCommodity.fMargin = rsTemp.Fields("Leverage").Value
                tCommodity.dPip = rsTemp.Fields("Pip").Value
                tCommodity.nContractSize = rsTemp.Fields("LotSize").Value
                tCommodity.nSpread = rsTemp.Fields("Spread").Value
            End If

            bOK = True

        End If

        ' The recordset is closed only on this fill path.
        rsTemp.Close()

        GetCommodityFromDB = bOK

    End Function

    '----------------------------------------------------------------
    'GetSymbolFromSourceList:
    '   Same as GetSymbolFromListOutline but for symbol source
    '   (not profile itself)
    '----------------------------------------------------------------
    Private Function GetSymbolFromSourceList(ByRef tSymbol As SymbolList) As Boolean

        Dim sSymbol As String
        Dim sExchange As String
        Dim nSession As Short
        Dim sCountry As String
        Dim bOK As Boolean
        Dim nIndent As Short
        Dim nParentIndent As Short
        Dim sSymName As String
        Dim sSymGroup As String
        Dim sBaseSymbol As String
        Dim nType As enuSymbolType
        Dim OutlinePos As Short

        Dim sTableName As String

        ' Every exit path below must call goMouse.Done to balance this Busy call.
        goMouse.Busy()

        OutlinePos = otlSource.ListIndex

        ' ListIndex -1 means nothing is selected; the function then returns its default False.
        If OutlinePos = -1 Then
            goMouse.Done()
            Exit Function
        End If
        nIndent = otlSource.get_Indent(OutlinePos)
        ' The starting indent bounds the walk: the loop goes on only through following rows that
        ' are deeper than the selected row. A selected group header therefore has its children
        ' tried one by one until one resolves.
        nParentIndent = nIndent

        Do
            sSymbol = otlSource.get_List(OutlinePos)
            If nIndent = 2 Then
                sSymbol = sSymbol.Substring(0, sSymbol.IndexOf(vbTab)).Trim
            End If
            ' Locals are cleared on each pass so values from a row that failed are not carried
            ' into the next row.
            sExchange = ""
            sCountry = ""
            nType = enuSymbolType.enuSymbolTypeInvalid
            sSymName = ""
            sSymGroup = ""

            sTableName = GetTableName(mnDisplayType, sSymbol)

            Select Case mnDisplayType
                Case enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeFuture
                    ' Futures-type rows are read straight into tSymbol from the table chosen by
                    ' GetTableName.
                    bOK = GetFutureInfoFromDBDAO(goGlobals.gdbSymbols, sTableName, sSymbol, tSymbol)
                Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeIndex
                    ' Stock and index rows are looked up through GetSymbolInfo against the list
                    ' named in cmbList. Empty fields are then filled from the trade-period
                    ' defaults.
                    bOK = GetSymbolInfo(sSymbol, Me.cmbList.Text, sCountry, sExchange, nType, sSymName, sBaseSymbol, sSymGroup, nSession)
                    If bOK Then
                        If Len(sCountry) = 0 Then
                            sCountry = goTradePeriodMgr.DefaultCountry
                        End If
                        ' "N/A" is compared case-insensitively and treated like an empty exchange.
                        If Len(sExchange) = 0 Or StrComp(sExchange, "N/A", CompareMethod.Text) = 0 Then
                            sExchange = goTradePeriodMgr.DefaultExchange
                        End If
                        ' An unset type, either Invalid or 0, falls back to Stock.
                        If nType = enuSymbolType.enuSymbolTypeInvalid Or nType = 0 Then nType = enuSymbolType.enuSymbolTypeStock
                        tSymbol.sSymbol = sSymbol
                        tSymbol.sName = sSymName
                        tSymbol.sExchange = sExchange
                        tSymbol.sCountry = sCountry
                        tSymbol.nType = nType
                        ' The group is copied only for the stock display type; other types keep
                        ' whatever tSymbol already held.
                        If mnDisplayType = enuSymbolType.enuSymbolTypeStock Then
                            tSymbol.sGroup = sSymGroup
                        End If
                    End If
            End Select

            ' The first row that resolves ends the walk and becomes the result.
            If bOK Then
                GetSymbolFromSourceList = True
                goMouse.Done()
                Exit Function
            End If

            OutlinePos = OutlinePos + 1

            ' The indent is read only while the index is inside the list. Past the end, the
            ' ListCount test in the loop condition ends the walk instead.
            If OutlinePos < otlSource.ListCount Then
                nIndent = otlSource.get_Indent(OutlinePos)
            End If

        Loop While OutlinePos < otlSource.ListCount And nIndent > nParentIndent

        GetSymbolFromSourceList = bOK

        goMouse.Done()

    End Function

    ''' <summary>
    ''' Deletes the selected symbol's database row when the lookup succeeds. The outline row is
    ''' removed either way.
    ''' </summary>
    Private Sub cmdRemoveListSym_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRemoveListSym.Click

        Dim tSymbol As SymbolList
        Dim tCommodity As Commodity
        Dim sNativeStack As String = String.Empty

        Try
            Dim bOK As Boolean

            Select Case mnDisplayType
                Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeFund
                    bOK = GetSymbolFromSourceList(tSymbol)
                    If bOK Then
                        ' The table comes from the resolved symbol's own type, not from the
                        ' display type, so a row is deleted from the table its type maps to.
                        RemoveSymbolFromListDB(tSymbol, GetTableName(tSymbol.nType, tSymbol.sSymbol))
                    End If
                    RemoveSymbolFromControl()
                Case enuSymbolType.enuSymbolTypeCommodity, enuSymbolType.enuSymbolTypeCommodity
                    bOK = GetCommodityFromSourceList(tCommodity, mnDisplayType, otlSource.ListIndex)
                    If bOK Then
                        ' Commodities are keyed by symbol alone, so the single-argument overload
                        ' is used.
                        RemoveSymbolFromListDB(tCommodity.tSymbol.sSymbol)
                    End If
                    RemoveSymbolFromControl()
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Removes the selected row from otlSource, and removes its group header when this row is the
    ''' group's only child.
    ''' </summary>
    Private Sub RemoveSymbolFromControl()

        Dim nIndent As Short
        Dim nPredecessorIndent As Short
        Dim nPredecessorPos As Short
        Dim OutlinePos As Short

        OutlinePos = otlSource.ListIndex

        If OutlinePos = -1 Then Exit Sub
        nIndent = otlSource.get_Indent(OutlinePos)
        nPredecessorPos = OutlinePos
        ' A symbol row directly under its header (the previous row has indent 1) is the group's
        ' first child. It is the only child when it is the last row, or when the next row starts
        ' another group, which is detected by that row having sub-items.
        If nIndent = 2 Then

            nPredecessorPos = OutlinePos - 1
            nPredecessorIndent = otlSource.get_Indent(nPredecessorPos)
            If nPredecessorIndent = 1 Then
                'if this symbol is the only child, the parent must be removed as well.
                If otlSource.ListCount <= OutlinePos + 1 OrElse otlSource.get_HasSubItems(OutlinePos + 1) Then
                    ' Example: rows "Metals" (indent 1), "GC" (indent 2), "Energy" (indent 1 with
                    ' sub-items). Selecting GC removes the Metals row at position 0 here; the GC
                    ' row is not removed separately.
                    otlSource.RemoveItem(nPredecessorPos)
                    If moSourceGroupList.Count > 0 Then
                        ' moSourceGroupList maps groups to outline positions; the entry whose
                        ' value is the removed header's position is dropped to keep the two in
                        ' step.
                        moSourceGroupList.RemoveAt(moSourceGroupList.IndexOfValue(nPredecessorPos))
                    End If
                    Exit Sub
                End If
            End If
        End If

        otlSource.RemoveItem(OutlinePos)

    End Sub

    ''' <summary>
    ''' Deletes a symbol keyed by Symbol, Country and Exchange together, so rows for the same ticker
    ''' on other exchanges stay. A Nothing symbol, as left by a failed lookup, deletes nothing and
    ''' returns False.
    ''' </summary>
    Private Function RemoveSymbolFromListDB(ByVal tSymbol As SymbolList, ByVal sTableName As String) As Boolean

        Dim sSQL As String

        If tSymbol.sSymbol Is Nothing Then Return False

        sSQL = "DELETE FROM " & sTableName & " WHERE Symbol = '" & SQLFixup(tSymbol.sSymbol) & "' AND Country ='" & SQLFixup(tSymbol.sCountry) & "' AND Exchange='" & SQLFixup(tSymbol.sExchange) & "'"

        goGlobals.gdbSymbols.Execute(sSQL)

        Return goGlobals.gdbSymbols.RecordsAffected

    End Function

    ''' <summary>
    ''' Commodity overload: deletes every Commodities row whose Commodity matches; a Nothing name
    ''' returns False.
    ''' </summary>
    Private Function RemoveSymbolFromListDB(ByVal sCommodity As String) As Boolean

        Dim sSQL As String

        If sCommodity Is Nothing Then Return False

        sSQL = "DELETE FROM Commodities WHERE Commodity = '" & SQLFixup(sCommodity) & "'"

        goGlobals.gdbSymbols.Execute(sSQL)

        Return goGlobals.gdbSymbols.RecordsAffected

    End Function

    ''' <summary>
    ''' Maps a symbol type to its table name and returns Nothing for types it does not list.
    ''' </summary>
    Friend Shared Function GetTableName(ByVal nType As enuSymbolType, ByVal sSymbol As String) As String

        Select Case nType
            Case enuSymbolType.enuSymbolTypeStock
                Return "STOCKS"
            Case enuSymbolType.enuSymbolTypeIndex
                Return "INDEXES"
            Case enuSymbolType.enuSymbolTypeFund
                ' Funds are split across two tables by the upper-cased first character, compared
                ' as a Char: "agthx" goes to Funds_AL and "VFINX" to Funds_MZ. Digits sort below
                ' "L" and go to Funds_AL. The symbol must have at least one character.
                Return CStr(IIf(Char.ToUpper(sSymbol.Chars(0)) <= "L"c, "Funds_AL", "Funds_MZ"))
            Case enuSymbolType.enuSymbolTypeCommodity, enuSymbolType.enuSymbolTypeCommodity
                Return "Commodities"
            Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeFund
                Return "Futures"
        End Select
        Return Nothing

    End Function

    ''' <summary>
    ''' Menu handler: turns the menu id into the contract type and start date, then hands off to
    ''' AddFutureIntoFL.
    ''' </summary>
    Private Sub mnuAddFutures_Click(ByVal sParentId As String, ByVal sId As String) Handles mnuAddFutures.Click

        Dim sNativeStack As String = String.Empty
        Dim dStartDate As Date

        Try
            Dim nPos As Integer
            Dim nMonth As Integer
            Dim nYear As Integer
            Dim sMonth As String
            Dim sVal As String

            ' The contract type is the text after the first underscore, e.g. an id "add_3" stores
            ' 3. With no underscore, IndexOf returns -1 and the whole id is parsed.
            nPos = sId.IndexOf("_"c)
            sVal = sId.Substring(nPos + 1, sId.Length - nPos - 1)
            mnContractType = Integer.Parse(sVal)

            Select Case mnContractType
                Case eContractType.ctSpecific
                    ' The prompt defaults to the current month and a two-digit year as "M/YY"; an
                    ' empty reply, which InputBox gives on Cancel, ends the handler.
                    sMonth = InputBox("Please Enter Desired Month/Year of Desired Contract" & vbCr & vbCr & "The next valid contract following the date you" & vbCr & "enter will be the date used for the new contract(s)", "Specify Contract to Add", CStr(Month(Now)) & "/" & Strings.Right(CStr(Year(Now)), 2))
                    If sMonth.Length = 0 Then Exit Sub
                    nPos = sMonth.IndexOf("/")
                    nMonth = Integer.Parse(sMonth.Substring(0, nPos))
                    ' The two-digit year is expanded to four digits by the current calendar's
                    ' two-digit-year rule. The start date is the first day of the entered month.
                    nYear = System.Globalization.CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(Integer.Parse(sMonth.Substring(nPos + 1)))
                    dStartDate = New Date(nYear, nMonth, 1)

                Case eContractType.ctNextYear
                    dStartDate = Date.Now

                ' The continuous and forex cases leave dStartDate at its default value;
                ' AddFutureIntoFL does not build a contract from the date in those cases.
                Case eContractType.ctContinous

                Case eContractType.ctForexSpecific

            End Select

            AddFutureIntoFL(dStartDate)

        Catch ex As Exception When modOTError.FilterNativeException(GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Walks moOutline from the selected row through the deeper rows after it. For each row that
    ''' resolves to a commodity it builds a contract symbol and label from mnContractType and writes
    ''' them to the FocusListEdit profile. It then rebuilds and reselects the profile tree.
    ''' </summary>
    Private Sub AddFutureIntoFL(ByVal dContract As Date)

        Dim bDBSuccess As Boolean

        Dim tCommodity As Commodity
        Dim dLastTrading As Date
        Dim oForm As frmForexContract

        Dim nOutlineType As Integer
        Dim sContract As String = ""
        Dim nOldStartDate As Date
        Dim nSymbolType As enuSymbolType
        Dim sGroupName As String
        Dim sCompany As String
        Dim sBaseSymbol As String
        Dim bOK As Boolean

        Dim nIndent, nIndexPos, nParentIndent As Short

        goMouse.Busy()
        nIndexPos = moOutline.ListIndex
        nIndent = moOutline.get_Indent(nIndexPos)
        nParentIndent = nIndent
        ' The original start date is kept because the next-year search moves dContract forward and
        ' compares each candidate against this fixed point.
        nOldStartDate = dContract
        Do

            bOK = GetCommodityFromSourceList(tCommodity, mnDisplayType, nIndexPos)

            If bOK Then
                With tCommodity
                    sBaseSymbol = .tSymbol.sSymbol
                    Select Case mnContractType
                        'C. Continuous Contract
                        Case eContractType.ctContinous
                            sGroupName = .tSymbol.sSymbol & ".."
                            sContract = "CONT"
                            'B. Next Year Contracts
                        Case eContractType.ctNextYear
                            ' Tries up to twelve steps: FutureSym moves dContract to the next
                            ' listed trading month, and CalcFND gives its first notice day. The
                            ' first contract whose first notice is at least seven days after the
                            ' start is accepted; otherwise the search moves 28 days on and
                            ' repeats.
                            For nOutlineType = 1 To 12
                                sGroupName = FutureSym(.tSymbol.sSymbol, .sTradingMonths, sContract, dContract)
                                dLastTrading = CalcFND(.sFNDay, dContract)
                                If dLastTrading >= nOldStartDate.AddDays(7) Then Exit For
                                dContract = dContract.AddDays(28)
                            Next nOutlineType

                            'A. Specific Contract
                        Case eContractType.ctSpecific
                            sGroupName = FutureSym(.tSymbol.sSymbol, .sTradingMonths, sContract, dContract)
                            dLastTrading = CalcFND(.sFNDay, dContract)
                            'in this case dStartDate includes the year!
                            sContract = CStr(dContract.Month) & "/" & dContract.Year.ToString.Substring(2, 2)
                            'D. Forex Contracts
                        Case eContractType.ctForexSpecific
                            oForm = New frmForexContract
                            ' A declined forex dialog ends the walk. If earlier rows were added,
                            ' Exit Do still refreshes the tree and count.
                            If Not oForm.GetContract(.tSymbol.sSymbol, sGroupName) Then
                                ' With no row added yet there is nothing to show.
                                If sCompany Is Nothing Then
                                    goMouse.Done()
                                    Exit Sub
                                End If
                                Exit Do
                            End If
                        Case Else
                            sGroupName = .tSymbol.sSymbol
                    End Select

                    ' A group-level row is added under its base symbol as a group (True), and
                    ' deeper rows are added under the built contract symbol; the returned company
                    ' is reused for the profile insert and for FindSymbol.
                    If nIndent = 1 Then
                        sCompany = AddSymbol(.tSymbol.sSymbol, True)
                    Else
                        sCompany = AddSymbol(sGroupName, False)
                    End If

                    If .tSymbol.sCountry.Trim.Length = 0 Then
                        .tSymbol.sCountry = goTradePeriodMgr.DefaultCountry
                    End If
                    ' OrElse guards the Trim call against a Nothing session, and "N/A" is treated
                    ' as empty and replaced by the default exchange.
                    If .sDaySession Is Nothing OrElse .sDaySession.Trim.Length = 0 Or StrComp(.sDaySession, "N/A", CompareMethod.Text) = 0 Then
                        .sDaySession = goTradePeriodMgr.DefaultExchange
                    End If
                    ' Display type -1, 0 or commodity writes the contracts as Future symbols.
                    If mnDisplayType = -1 Or mnDisplayType = 0 Then
                        nSymbolType = enuSymbolType.enuSymbolTypeFuture
                    ElseIf mnDisplayType = enuSymbolType.enuSymbolTypeCommodity Then
                        nSymbolType = enuSymbolType.enuSymbolTypeFuture
                    ElseIf mnDisplayType = enuSymbolType.enuSymbolTypeCommodity Then
                        nSymbolType = enuSymbolType.enuSymbolTypeFund
                        'use rest of symbol name as folder name, add folder.
                        If sGroupName.Length > 3 Then
                            .tSymbol.sGroup = sGroupName.Substring(0, 3)
                        Else
                            .tSymbol.sGroup = sGroupName.Substring(0, 1)
                        End If

                    End If

                    ' Every row in the walk is written; after the first successful insert
                    ' bDBSuccess stays True.
                    If Not AddSymbolToDBDAO(goGlobals.gdbProfile, "FocusListEdit", sGroupName, .tSymbol.sCountry, .sDaySession, nSymbolType, .tSymbol.sName, .tSymbol.sSymbol, sCompany, .tSymbol.nTradeSession, msDataSource, msDataPath) AndAlso Not bDBSuccess Then
                        bDBSuccess = False
                    Else
                        bDBSuccess = True
                    End If

                    ' These fields are overwritten only after AddSymbolToDBDAO, because that
                    ' insert needs the base symbol in .tSymbol.sSymbol. AddContractToListDB then
                    ' receives the contract symbol with the base kept in sBaseSym.
                    .tSymbol.sSymbol = sGroupName
                    .dFnDay = dLastTrading
                    .tSymbol.sBaseSym = sBaseSymbol
                    .tSymbol.nType = nSymbolType
                    AddContractToListDB(tCommodity, sContract, .tSymbol.sGroup)
                End With
            End If

            nIndexPos = nIndexPos + 1

            If nIndexPos < moOutline.ListCount Then
                nIndent = moOutline.get_Indent(nIndexPos)
            End If

        Loop Until nIndexPos >= moOutline.ListCount Or nIndent <= nParentIndent

        ' The profile tree is rebuilt only when at least one row reached the profile database.
        If bDBSuccess Then
            InitializeTree(msProfilePath, "FocusListEdit", False, Me.otlProfile)

        End If

        ' Selects the contract added last, using the final sGroupName and sCompany from the walk.
        Me.FindSymbol(Me.otlProfile, sGroupName, sCompany)

        UpdateNumberOfSymbols()

        mbDirty = True
        goMouse.Done()

    End Sub

    ''' <summary>
    ''' Builds a futures symbol from a base symbol, the month letter and the last digit of the year.
    ''' dContract is moved to the first listed trading month at or after its own month, and
    ''' sContract receives an "M/YY" label. Returns Nothing if an exception is logged.
    ''' </summary>
    Public Function FutureSym(ByVal sBase As String, ByVal sMonths As String, ByRef sContract As String, ByRef dContract As Date) As String

        Dim sSymbol As String = Nothing
        Dim sNativeStack As String = String.Empty

        Try
            Dim nMonth As Integer
            Dim nYear As Integer
            Dim sMonthString As String
            Dim nDay As Integer
            Dim nTemp As Integer

            With dContract
                nMonth = .Month
                nYear = .Year
                nDay = .Day
            End With

            ' "FGHJKMNQUVXZ" is the standard futures month-code sequence; the letter's position is
            ' the month number, so month 6 gives "M".
            sMonthString = Mid("FGHJKMNQUVXZ", nMonth, 1)

            ' Scans up to twelve months forward from dContract's month, wrapping to January of the
            ' next year, for the first month whose letter appears in sMonths (case-insensitive).
            ' Example: sMonths "HMUZ" and an April date give June.
            If sMonths <> "" Then
                For nTemp = 1 To 12
                    If nMonth > 12 Then
                        nMonth = 1
                        nYear = nYear + 1
                    End If
                    sMonthString = Mid("FGHJKMNQUVXZ", nMonth, 1)
                    If InStr(sMonths, sMonthString, CompareMethod.Text) > 0 Then GoTo MonthFound
                    nMonth = nMonth + 1
                Next nTemp
            End If

            ' With no month list, the month of dContract itself is used.
            nMonth = dContract.Month
            sMonthString = Mid("FGHJKMNQUVXZ", nMonth, 1)

MonthFound:
            ' The day of dContract is kept, capped at the month's last day; only the month and year move.
            dContract = DateSerial(nYear, nMonth, Math.Min(nDay, Date.DaysInMonth(nYear, nMonth)))
            sContract = Format(dContract, "short date")
            ' The label is the month number, a slash and the last two year digits; this value
            ' replaces the short-date text set on the line above.
            sContract = CStr(nMonth) & "/" & Strings.Right(CStr(nYear), 2)

            ' Example: base "ES", June, and a year ending in 6 give "ESM6"; only one year digit is
            ' kept.
            sSymbol = sBase & sMonthString & Strings.Right(CStr(Year(dContract)), 1)

        Catch ex As Exception When modOTError.FilterNativeException(GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

        Return sSymbol

    End Function

End Class
