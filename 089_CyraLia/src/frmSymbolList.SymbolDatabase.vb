' Keeps a symbol list's outline control in step with the database table behind it. The Add button
' handler opens the symbol or commodity dialog, depending on the displayed symbol type. It passes
' the result to one of two SaveSymbolIntoListANDDB overloads. Each overload works out an outline
' group, adds the entry to otlSource, opens the list database on first use through
' InitListSymbolDB, and writes the row. Every write deletes any row with the same key and then
' inserts, so saving a symbol again replaces its row instead of adding a second one. Other
' routines read one symbol's row into ByRef variables or a structure, change a profile column's
' type by rebuilding it, and record future contracts in the Futures table.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports VelnoMex.modIniFile
Imports VelnoMex.modGlobals
Imports VelnoMex.modUtilityMain
Imports VTVotingEngine110.modVotingEngineMain
Imports ZenveLor.modMain
Imports VelnoMex.modUtility
Imports VelnoMex.modDBUtils
Imports ZenveLor.modOTError


#End Region

Partial Public Class frmSymbolList
    Inherits System.Windows.Forms.Form

#Region "MEMBER VARIBLES"
    ''' <summary>
    ''' Dialog used for stocks, futures, indexes, corp and optionable equities; after it closes with
    ''' OK, GetValues copies its entries into the SymbolList being saved.
    ''' </summary>
    Private mfrmSymbol As frmSymbol
    ''' <summary>
    ''' Dialog used for plain options and future options; GetValues fills the Commodity being saved.
    ''' </summary>
    Private mfrmCommodity As frmCommodity
    ''' <summary>
    ''' List database opened on first use by InitListSymbolDB; it stays Nothing when the country is
    ''' not usable, and the save routines then skip the database write.
    ''' </summary>
    Private mdbListSymbols As DAO.Database
    ''' <summary>
    ''' Its text picks which database InitListSymbolDB opens: the shared symbols database for US, or
    ''' a list file for CA.
    ''' </summary>
    Public WithEvents cmbCountry As System.Windows.Forms.ComboBox
#End Region

#Region "ROUTINES"
    ''' <summary>
    ''' Changes a profile column's type by moving its data through a temporary DummyColumn. The
    ''' order matters: the data is copied out before the column is dropped, and copied back only
    ''' after the column is re-added with sType.
    ''' </summary>
    Public Sub ModifyProfileDBField(ByVal sTableName As String, ByVal sFieldName As String, ByVal sType As String, ByVal bNotNull As Boolean, ByVal bAllowZeroLength As Boolean)
        Dim sSQL As String
        Dim sNative As String = String.Empty

        Try
            'We have to convert this to a temp field, delete the field, and add it back. Ugly, But what gives?
            sSQL = "ALTER TABLE " & sTableName & " ADD COLUMN DummyColumn " & sType
            goGlobals.gdbProfile.Execute(sSQL)
            sSQL = "UPDATE " & sTableName & " SET DummyColumn = [" & sFieldName & "]"
            goGlobals.gdbProfile.Execute(sSQL)
            sSQL = "ALTER TABLE " & sTableName & " DROP COLUMN [" & sFieldName & "]"
            goGlobals.gdbProfile.Execute(sSQL)
            ' TIIf appends " NOT NULL" only when bNotNull is True; otherwise the new column
            ' accepts nulls.
            sSQL = "ALTER TABLE " & sTableName & " ADD COLUMN [" & sFieldName & "] " & sType & TIIf(bNotNull = True, " NOT NULL", "")
            goGlobals.gdbProfile.Execute(sSQL)
            If bNotNull Then
                ' A NOT NULL column would reject the nulls held in DummyColumn, so each null is
                ' written back as an empty string, while other values are copied unchanged.
                sSQL = "UPDATE " & sTableName & " SET [" & sFieldName & "] = iif(DummyColumn IS NULL, '', DummyColumn)"
            Else
                sSQL = "UPDATE " & sTableName & " SET [" & sFieldName & "] = DummyColumn"
            End If
            goGlobals.gdbProfile.Execute(sSQL)
            sSQL = "ALTER TABLE " & sTableName & " DROP COLUMN DummyColumn"
            goGlobals.gdbProfile.Execute(sSQL)
            ' Refreshing TableDefs lets the next DAO call see the field that was just re-created
            ' under the old name.
            goGlobals.gdbProfile.TableDefs.Refresh()

            'Gotta force it to accept zero length now with DAO. (can't do this with ADO)
            DAOFieldAllowZero(goGlobals.gdbProfile, sTableName, sFieldName, bAllowZeroLength)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ' The Catch runs only when FilterNativeException returns True; other exceptions
            ' propagate to the caller. Caught errors are logged and not rethrown.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first row whose Symbol matches into tFuture and returns True; when no row matches,
    ''' the result stays False and tFuture is left as it was. FutureSubType goes into nType and
    ''' Commodity into sBaseSym. With no Try block, database errors reach the caller.
    ''' </summary>
    Private Function GetFutureInfoFromDBDAO(ByVal db As DAO.Database, ByVal sTable As String, _
                                            ByVal sSymbol As String, ByRef tFuture As SymbolList) As Boolean
        Dim rs As DAO.Recordset
        Dim sSQL As String

        ' The table name is bracketed and the symbol passes through SQLFixup before it is placed
        ' inside the quoted literal.
        sSQL = "SELECT * FROM [" & sTable & "] WHERE Symbol ='" & SQLFixup(sSymbol) & "'"
        rs = db.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
        If Not rs.EOF Then
            tFuture.sCountry = Trim(CType(rs.Fields("Country").Value, String))
            tFuture.sExchange = Trim(CType(rs.Fields("Exchange").Value, String))
            tFuture.nTradeSession = CType(rs.Fields("TradeSession").Value, Integer)
            tFuture.sName = Trim(CType(rs.Fields("Name").Value, String))
            tFuture.nType = CType(rs.Fields("FutureSubType").Value, Integer)
            tFuture.sBaseSym = Trim(CType(rs.Fields("Commodity").Value, String))
            tFuture.sGroup = Trim(CType(rs.Fields("NVIndustry").Value, String))
            tFuture.sSymbol = sSymbol
            GetFutureInfoFromDBDAO = True
        End If
        rs.Close()
        ' Runs whether or not a row was found, so an empty group always comes back as the
        ' localized "Misc Group".
        If Len(tFuture.sGroup) = 0 Then
            tFuture.sGroup = TL("Misc Group")
        End If
    End Function
    ''' <summary>
    ''' Same lookup as GetFutureInfoFromDBDAO, but it returns values through ByRef parameters and
    ''' reads the Type column. When no row matches, the variables keep their values and the result
    ''' is False. Errors are logged, and the function then returns False.
    ''' </summary>
    Public Function GetSymbolInfoFromDBDAO(ByVal db As DAO.Database, ByVal sTable As String, _
                            ByVal sSymbol As String, ByRef sCountry As String, ByRef sExchange As _
                            String, ByRef nType As enuSymbolType, ByRef sName As String, ByRef _
                            sBaseSymbol As String, ByRef sGroup As String, ByRef nTradeSession As Short) As Boolean
        Dim rs As DAO.Recordset
        Dim sSQL As String
        Dim sNative As String = String.Empty

        Try
            sSQL = "SELECT * FROM [" & sTable & "] WHERE Symbol ='" & SQLFixup(sSymbol) & "'"
            rs = db.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)
            If Not rs.EOF Then
                sCountry = Trim(CType(rs.Fields("Country").Value, String))
                sExchange = Trim(CType(rs.Fields("Exchange").Value, String))
                nType = CType(rs.Fields("Type").Value, Integer)
                sName = Trim(CType(rs.Fields("Name").Value, String))
                ' Plain symbol rows carry no base symbol, so any value the caller passed in is
                ' cleared.
                sBaseSymbol = ""
                nTradeSession = CType(rs.Fields("TradeSession").Value, Short)
                sGroup = Trim(CType(rs.Fields("NVIndustry").Value, String))
                GetSymbolInfoFromDBDAO = True
            End If
            rs.Close()
            If Len(sGroup) = 0 Then
                sGroup = TL("Misc Group")
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    ''' <summary>
    ''' Replaces one symbol's row in sTable. The DELETE matches on symbol, country, exchange, type
    ''' and group, and the INSERT always stores WatchList as 0. The result is True when the INSERT
    ''' affected at least one record.
    ''' </summary>
    Public Function AddSymbolToDBDAO(ByVal db As DAO.Database, ByVal sTable As String, ByVal sSymbol As String, _
                                     ByVal sCountry As String, ByVal sExchange As String, ByVal nType As _
                                     enuSymbolType, ByVal sName As String, ByVal sBaseSymbol As String, ByVal _
                                     sGroup As String, ByVal nTradeSession As Integer, ByVal sDataSource As String, ByVal sDataPath As String) As Boolean
        Dim SQL As String
        Dim sNative As String = String.Empty

        Try
            goMouse.Busy()
            'The symbollist table is keyed on Symbol, Country, Exchange, and Type.
            SQL = "DELETE FROM " & sTable & " WHERE Symbol='" & SQLFixup(sSymbol) & "' AND Country='" & SQLFixup(sCountry) & "' AND Exchange='" & SQLFixup(sExchange) & "' AND Type=" & nType & " AND NVIndustry='" & SQLFixup(sGroup) & "'"
            db.Execute(SQL)
            SQL = "INSERT INTO " & sTable & " (Symbol, Country, Exchange, Type, Name, BaseSymbol, NVIndustry, TradeSession, WatchList, DataSource, DataPath) " & _
                    "VALUES ('" & SQLFixup(sSymbol) & "', '" & SQLFixup(sCountry) & "', '" & _
                    SQLFixup(sExchange) & "', " & nType & ", '" & SQLFixup(sName) & "', '" & _
                    SQLFixup(sBaseSymbol) & "', '" & SQLFixup(sGroup) & "', " & nTradeSession & ", " & _
                             "0, '" & SQLFixup(sDataSource) & "', '" & SQLFixup(sDataPath) & "')"
            db.Execute(SQL)
            ' RecordsAffected reflects the last Execute, which is the INSERT, not the DELETE.
            AddSymbolToDBDAO = db.RecordsAffected > 0
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    Private Sub cmdAddListSymbol_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddListSymbol.Click
        Dim frmDlgResult As DialogResult
        Dim tFullCommod As Commodity
        Dim tSymbolList As SymbolList
        Dim sNative As String = String.Empty

        Try
            ' Symbols can be added only when the data source is Dalriza, compared without regard
            ' to case.
            If StrComp(msDataSource, "Dalriza", CompareMethod.Text) <> 0 Then Exit Sub

            ' Plain symbol types go through frmSymbol and the two option types through
            ' frmCommodity; any other display type does nothing.
            Select Case mnDisplayType
                Case _
                    enuSymbolType.enuSymbolTypeStock, _
                    enuSymbolType.enuSymbolTypeFuture, _
                    enuSymbolType.enuSymbolTypeIndex, _
                    enuSymbolType.enuCorp, _
                    enuSymbolType.enuSymbolTypeOptionableEquity
                    mfrmSymbol.ReSet()
                    mfrmSymbol.SymbolType = mnDisplayType
                    frmDlgResult = mfrmSymbol.ShowDialog()
                    ' Only nType is set here; SaveSymbolIntoListANDDB fills the other fields from
                    ' the dialog through GetValues.
                    tSymbolList.nType = mnDisplayType
                    If frmDlgResult = Windows.Forms.DialogResult.OK Then
                        SaveSymbolIntoListANDDB(tSymbolList, True)
                    End If
                Case _
                    enuSymbolType.enuSymbolTypeOption, _
                    enuSymbolType.enuSymbolTypeFutureOption
                    ' True only for plain options, so future options open the commodity dialog
                    ' with the flag False.
                    mfrmCommodity.Commodity = TIIf(mnDisplayType = enuSymbolType.enuSymbolTypeOption, True, False)
                    mfrmCommodity.ReSet()
                    tFullCommod.tSymbol.nType = mnDisplayType
                    frmDlgResult = mfrmCommodity.ShowDialog(Me)
                    If frmDlgResult = Windows.Forms.DialogResult.OK Then
                        SaveSymbolIntoListANDDB(tFullCommod, True)
                    End If
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a plain symbol. When bAddNew is False, the old entry is first removed from the outline
    ''' and from the table. The dialog's values are then read, the group is worked out, the outline
    ''' entry is added, the row is written, and the new entry is selected.
    ''' </summary>
    Private Sub SaveSymbolIntoListANDDB(ByVal tSymbolList As SymbolList, ByVal bAddNew As Boolean)
        Dim sGroup As String
        Dim sOutlineString As String
        Dim sTableName As String
        sTableName = GetTableName(tSymbolList.nType, tSymbolList.sSymbol)

        If bAddNew = False Then
            If tSymbolList.sGroup Is Nothing Then
                sGroup = tSymbolList.sSymbol.Substring(0, 1)
            Else
                sGroup = tSymbolList.sGroup
            End If

            ' Remove the symbol item from the group.
            RemoveSymbolFromControl()
            ' Remove from Symbols DB table.
            RemoveSymbolFromListDB(tSymbolList, sTableName)
        End If

        ' From here on, tSymbolList holds the values entered in mfrmSymbol.
        mfrmSymbol.GetValues(tSymbolList)

        'Get the first digits so that the group will be found
        If tSymbolList.sGroup Is Nothing Then
            ' With no group set, the first character of the symbol is used; for example, "IBM"
            ' goes under the group "I".
            sGroup = tSymbolList.sSymbol.Substring(0, 1)
        Else
            sGroup = tSymbolList.sGroup
        End If
        ' The symbol is left-aligned in a 10-character field before the tab, so "IBM" becomes
        ' "IBM" followed by seven spaces, which keeps names lined up in the outline.
        sOutlineString = String.Format("{0, -10}", tSymbolList.sSymbol.Trim) & vbTab & tSymbolList.sName
        ' The group that AddSymbolToControl returns replaces sGroup, and that value is what gets
        ' stored in NVIndustry.
        sGroup = AddSymbolToControl(sOutlineString, False, sGroup, otlSource)

        InitListSymbolDB()
        If mdbListSymbols IsNot Nothing Then AddSymbolToListDB(mdbListSymbols, tSymbolList, sTableName, sGroup)

        ' Runs even when the database write was skipped, since the outline entry already exists.
        FindSymbol(otlSource, tSymbolList.sSymbol, sGroup)
    End Sub

    ''' <summary>
    ''' Saves an option or future option. The group is the option's own sGroup; for other types it
    ''' is a symbol prefix. After the row is written, the tree is reloaded from the current list's
    ''' file and the new symbol is selected.
    ''' </summary>
    Private Sub SaveSymbolIntoListANDDB(ByVal tSymbolList As Commodity, ByVal bAddNew As Boolean)
        Dim sTableName As String
        Dim sOutlineString As String
        Dim sGroup As String
        Dim sFileName As String

        sTableName = GetTableName(tSymbolList.tSymbol.nType, tSymbolList.tSymbol.sSymbol)

        If bAddNew = False Then
            ' Have to calculate then same way as Add symbol.
            If tSymbolList.tSymbol.nType = enuSymbolType.enuSymbolTypeOption Then
                sGroup = tSymbolList.tSymbol.sGroup
            Else
                sGroup = tSymbolList.tSymbol.sSymbol.Substring(0, 1)
            End If

            ' Remove the symbol item from the group.
            RemoveSymbolFromControl()
            ' Remove from Symbols DB table.
            'The symbollist table is keyed on Symbol, Country, Exchange, and Type.
            RemoveSymbolFromListDB(tSymbolList.tSymbol.sSymbol)
        End If

        mfrmCommodity.GetValues(tSymbolList)

        'If this is an Option add the commodity/future to the group.
        If tSymbolList.tSymbol.nType = enuSymbolType.enuSymbolTypeOption Then
            sGroup = tSymbolList.tSymbol.sGroup
            'Get the first digits so that the group(s) will be found
        Else
            If (tSymbolList.tSymbol.sSymbol.Length > 3) Then
                ' A symbol longer than three characters is grouped by its first three, so "ABCD"
                ' goes under "ABC"; a symbol of three characters or fewer is grouped by its first
                ' character, so "ABC" goes under "A".
                sGroup = tSymbolList.tSymbol.sSymbol.Substring(0, 3)
            Else
                sGroup = tSymbolList.tSymbol.sSymbol.Substring(0, 1)
            End If
        End If
        ' PadRight(10) gives the same 10-character column as the String.Format used in the
        ' SymbolList overload.
        sOutlineString = tSymbolList.tSymbol.sSymbol.PadRight(10) & vbTab & tSymbolList.tSymbol.sName
        AddSymbolToControl(sOutlineString, False, sGroup, otlSource)

        InitListSymbolDB()
        If mdbListSymbols IsNot Nothing Then AddSymbolToListDB(mdbListSymbols, tSymbolList, sTableName, sGroup)
        ' mcolListToFile maps the list name shown in cmbList to its file. The tree is rebuilt from
        ' that file after the write so that it includes the new row.
        sFileName = mcolListToFile.Item(cmbList.Text)
        InitializeTree(sFileName, sTableName, False, otlSource)

        FindSymbol(otlSource, tSymbolList.tSymbol.sSymbol, sGroup)
    End Sub

    ''' <summary>
    ''' Shared, so it works on any DAO database that is passed in. Futures and corp rows also get
    ''' Commodity (from sBaseSym), FutureSubType (set to nType), Source 0 and an empty Contract.
    ''' TradeSession is always written as 0. The INSERT's RecordsAffected is converted to Boolean,
    ''' so any nonzero count returns True.
    ''' </summary>
    Friend Shared Function AddSymbolToListDB(ByVal dbSymbols As DAO.Database, ByVal tSymbol As SymbolList, ByVal sTableName As String, ByVal sGroup As String) As Boolean
        Dim SQL As String
        Dim sContract As String

        sContract = ""

        ' Clearing a row with the same five key values first means that saving again replaces the
        ' row rather than duplicating it.
        SQL = "DELETE FROM " & sTableName & " WHERE Symbol='" & SQLFixup(tSymbol.sSymbol) & "' AND Country='" & SQLFixup(tSymbol.sCountry) & "' AND Exchange='" & SQLFixup(tSymbol.sExchange) & "' AND Type=" & tSymbol.nType & " AND NVIndustry='" & SQLFixup(sGroup) & "'"
        dbSymbols.Execute(SQL)

        If tSymbol.nType = enuSymbolType.enuSymbolTypeFuture OrElse tSymbol.nType = enuSymbolType.enuCorp Then
            SQL = "INSERT INTO " & sTableName & " (Symbol, Country, Exchange, Type, Name, NVindustry, TradeSession, Commodity, FutureSubType, Source, Contract) " & _
                    "Values('" & SQLFixup(tSymbol.sSymbol) & "', '" & SQLFixup(tSymbol.sCountry) & "', '" & SQLFixup(tSymbol.sExchange) & "', " & tSymbol.nType & ", '" & _
                    SQLFixup(tSymbol.sName) & "', '" & SQLFixup(sGroup) & "', 0, '" & SQLFixup(tSymbol.sBaseSym) & "', " & tSymbol.nType & ", 0, '" & sContract & "')"
        Else
            SQL = "INSERT INTO " & sTableName & " (Symbol, Country, Exchange, Type, Name, NVindustry, TradeSession) " & _
                    "Values('" & SQLFixup(tSymbol.sSymbol) & "', '" & SQLFixup(tSymbol.sCountry) & "', '" & SQLFixup(tSymbol.sExchange) & "', " & tSymbol.nType & ", '" & _
                    SQLFixup(tSymbol.sName) & "', '" & SQLFixup(sGroup) & "', 0)"
        End If

        dbSymbols.Execute(SQL)
        AddSymbolToListDB = dbSymbols.RecordsAffected()
    End Function

    ''' <summary>
    ''' Same SQL as AddSymbolToListDB, run through ExecuteNonQuery on an ADO connection. It returns
    ''' True when the INSERT reports a nonzero row count.
    ''' </summary>
    Friend Shared Function AddSymbolToListDBADO(ByVal dbSymbols As VelnoMex.CADOConnection, ByVal tSymbol As SymbolList, ByVal sTableName As String, ByVal sGroup As String) As Boolean
        Dim SQL As String
        Dim sContract As String

        sContract = ""

        SQL = "DELETE FROM " & sTableName & " WHERE Symbol='" & SQLFixup(tSymbol.sSymbol) & "' AND Country='" & SQLFixup(tSymbol.sCountry) & "' AND Exchange='" & SQLFixup(tSymbol.sExchange) & "' AND Type=" & tSymbol.nType & " AND NVIndustry='" & SQLFixup(sGroup) & "'"
        dbSymbols.ExecuteNonQuery(SQL)

        If tSymbol.nType = enuSymbolType.enuSymbolTypeFuture OrElse tSymbol.nType = enuSymbolType.enuCorp Then
            SQL = "INSERT INTO " & sTableName & " (Symbol, Country, Exchange, Type, Name, NVindustry, TradeSession, Commodity, FutureSubType, Source, Contract) " & _
                    "Values('" & SQLFixup(tSymbol.sSymbol) & "', '" & SQLFixup(tSymbol.sCountry) & "', '" & SQLFixup(tSymbol.sExchange) & "', " & tSymbol.nType & ", '" & _
                    SQLFixup(tSymbol.sName) & "', '" & SQLFixup(sGroup) & "', 0, '" & SQLFixup(tSymbol.sBaseSym) & "', " & tSymbol.nType & ", 0, '" & sContract & "')"
        Else
            SQL = "INSERT INTO " & sTableName & " (Symbol, Country, Exchange, Type, Name, NVindustry, TradeSession) " & _
                    "Values('" & SQLFixup(tSymbol.sSymbol) & "', '" & SQLFixup(tSymbol.sCountry) & "', '" & SQLFixup(tSymbol.sExchange) & "', " & tSymbol.nType & ", '" & _
                    SQLFixup(tSymbol.sName) & "', '" & SQLFixup(sGroup) & "', 0)"
        End If

        AddSymbolToListDBADO = Not (dbSymbols.ExecuteNonQuery(SQL) = 0)
    End Function

    ''' <summary>
    ''' Opens the list database only once; later calls return at once. The country text must be
    ''' exactly two characters and is compared without regard to case. US reuses the shared
    ''' gdbSymbols, and CA opens the file mapped from the selected list. Any other two-letter code
    ''' leaves mdbListSymbols as Nothing.
    ''' </summary>
    Private Sub InitListSymbolDB()
        Dim sFileName As String

        If mdbListSymbols Is Nothing Then

            ' A missing or wrong-length code is logged and nothing is opened, so the caller's
            ' Nothing check skips the write.
            If cmbCountry.Text Is Nothing OrElse cmbCountry.Text.Length <> 2 Then
                Log("Country code is not right")
                Return
            ElseIf StrComp(cmbCountry.Text, "US", CompareMethod.Text) = 0 Then
                mdbListSymbols = goGlobals.gdbSymbols
            ElseIf StrComp(cmbCountry.Text, "CA", CompareMethod.Text) = 0 Then
                sFileName = mcolListToFile.Item(cmbList.Text)
                mdbListSymbols = goDBEngine().OpenDatabase(sFileName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes one future contract to the Futures table in the shared symbols database, replacing
    ''' any row with the same symbol, country, session and type. The INSERT also stores the contract
    ''' name and the expiry.
    ''' </summary>
    Private Function AddContractToListDB(ByVal tSymbol As Commodity, ByVal sContract As String, ByVal sGroup As String) As Boolean
        Dim SQL As String

        ' Unlike the other DELETEs, this one does not match on NVIndustry, so a row in any group
        ' with the same other keys is removed.
        SQL = "DELETE FROM Futures WHERE Symbol='" & SQLFixup(tSymbol.tSymbol.sSymbol) & "' AND Country='" & SQLFixup(tSymbol.tSymbol.sCountry) & "' AND Exchange='" & SQLFixup(tSymbol.sDaySession) & "' AND Type=" & tSymbol.tSymbol.nType & ""
        goGlobals.gdbSymbols.Execute(SQL)

        ' The Exchange column receives sDaySession. The expiry goes in as a Jet #...# date literal
        ' built from dFnDay in month-first invariant form.
        SQL = "INSERT INTO Futures (Symbol, Country, Exchange, Type, Name, NVindustry, TradeSession, Commodity, FutureSubType, Source, Contract, Expires) " & _
                "Values('" & SQLFixup(tSymbol.tSymbol.sSymbol) & "', '" & SQLFixup(tSymbol.tSymbol.sCountry) & "', '" & SQLFixup(tSymbol.sDaySession) & "', " & tSymbol.tSymbol.nType & ", '" & _
                SQLFixup(tSymbol.tSymbol.sName) & "', '" & SQLFixup(sGroup) & "', 0, '" & SQLFixup(tSymbol.tSymbol.sBaseSym) & "', " & tSymbol.tSymbol.nType & ", 0, '" & SQLFixup(sContract) & "',  #" & tSymbol.dFnDay.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "#)"
        goGlobals.gdbSymbols.Execute(SQL)


        ' Read after the INSERT, so the conversion to Boolean is True when the contract row was
        ' added.
        AddContractToListDB = goGlobals.gdbSymbols.RecordsAffected()
    End Function


#End Region

End Class
