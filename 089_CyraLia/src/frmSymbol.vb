Option Strict Off
Option Explicit On

Imports VelnoMex.VB6


Imports VelnoMex
Imports VelnoMex.CADOConnection
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VTExchangeMgr110.CTradePeriodMgr
Imports ZenveLor.INSCollection.INSEnumerator
Imports CyraLia.frmSymbolList

Imports System.Runtime.InteropServices.Marshal


Imports ZenveLor.modGUIControlUtils
Imports CyraLia.VTEarningsProvider.CEarningsProvider

Imports ZenveLor.CuBase
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports ZenveLor.modMain

<ComClass("1EA25421-A941-42AC-B277-45C7A942F81F", "5B312484-E78A-433C-9B0F-D3D8660BCEFA")>
Partial Public Class frmSymbol
	Inherits ZenveLor.frmBase
	
	
       ''' <summary>
       ''' The form owns this connection and closes it in frmSymbol_Closed. AddSymbolToDB borrows
       ''' it for US entries.
       ''' </summary>
       Private mConnSymDB As CADOConnection
       ''' <summary>
       ''' The country whose list mConnSymDB has open. Load and Initialize open the US list.
       ''' </summary>
       Private msSymDBCountry As String = "US"
	
	Private mbOK As Boolean
	Private mnType As enuSymbolType
	''' <summary>
	''' This is set by Initialize and InitSymbol. It lets Load show the group box for stocks.
	''' </summary>
	Private mbSourceList As Boolean
	''' <summary>
	''' When True, SetGroupName leaves txtGroup alone.
	''' </summary>
	Private mbNoCommodities As Boolean
	
       ' ************************************************
       '*
       '* Method:    frmSymbol.InitializeDB
       '*
       '* Scope:     Private
       '*
       '* Purpose:   initializes the country symbol database and loads
       '*            the combos with data from it.
       '*
       '* Inputs:    sCountry represents the alpha-2 country code for
       '*            which you want to load the symbol database.
       '*
       '* Outputs:   None
       '*
       '* Returns:   Nothing
       '*
       '* Error Handling:
       '*            None
       '*
       '* Note:      None
       '*
       '* Created:   8/5/19 - 10:23:18
       '*
       '*******************************************************************
       Private Sub InitializeDB(sCountry As String)

           ' *************************************************************************************************

           With Me
               .mConnSymDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & modAppUtils.AppPath & "\Lists\" & sCountry & "\Symbols32.vtd")
               mConnSymDB.Open()
               msSymDBCountry = sCountry
               ' An empty name makes InitializeCountry pick the country saved under
               ' General/CountryAddSymbol, or the trade period manager's default. Selecting it
               ' fills the exchanges for that country. FillExchange then replaces that list with
               ' the full exchange list.
               InitializeCountry(sInitCountry:=String.Empty)
               ' This runs after InitializeCountry, so the exchanges shown are the global list.
               ' The selection is the default exchange.
               FillExchange()
               InitializeType()
               txtSymbol.Enabled = True
           End With

           ' *************************************************************************************************
       End Sub

       '********************************************************************************

       Friend WriteOnly Property SymbolType() As enuSymbolType
           Set(Value As enuSymbolType)
               ' This must be set before the form loads, because Load uses it for the title and
               ' the initial type.
               mnType = Value
           End Set
       End Property

       '********************************************************************************
       ' Handles frmSymbol.Load event.
       '
       ' Allocate the database connectionL open the database.
       ' Initialize the country and exchange controls
       '********************************************************************************
       Private Sub frmSymbol_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load
           Dim sStackTrace As String = String.Empty

           ' Only exceptions for which FilterNativeException returns True are caught and logged
           ' here. Any others pass to the caller.
           Try

               ' Install our language translator
               TranslateForm()


               ' A connection opened before the form loaded, by Initialize or InitSymbol, is
               ' kept. Only when none exists is the US list opened.
               If (mConnSymDB Is Nothing) Then

                   mConnSymDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & AppPath & "\Lists\US\Symbols32.vtd")
                   mConnSymDB.Open()

               End If

               ' The group box is shown only when mbNoCommodities is set by InitSymbol, or below
               ' for a stock coming from a source list.
               EnableGroupCtl(mbNoCommodities)

               If (mnType = enuSymbolType.enuSymbolTypeForex) Then
                   Text = TL("Add Forex")
               ElseIf (mnType = enuSymbolType.enuSymbolTypeFuture) Then
                   Text = TL("Add Future")
               Else
                   Text = TL("Add Symbol To Database")

                   If (mnType = enuSymbolType.enuSymbolTypeStock) And (mbSourceList = True) Then
                       EnableGroupCtl(True)
                   End If

               End If

               ' This must run before FillSymbolType, whose Case Else would report INS_ALL or 0
               ' as out of range. The title above is chosen first, so these get the generic
               ' title.
               If (mnType = enuSymbolType.enuSymbolTypeInvalid) Or (mnType = 0) Then
                   mnType = enuSymbolType.enuSymbolTypeStock
               End If

               ' fill the symbol type combobox with the initial type
               FillSymbolType(nType:=mnType)

           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try
       End Sub

       ' *************************************************************************************************

       Private Sub frmSymbol_Closed(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Closed
           Dim sStackTrace As String = String.Empty

           Try
               Dim ISOCode As String = ConvertCountryToISOCountryCode(cmbCountry.Text)
               ' This is saved as an ISO code and read back by InitializeCountry the next time,
               ' so the dialog reopens on the last country used.
               goGlobals.goIni.SaveData("General", "CountryAddSymbol", ISOCode)

               ' Whichever of InitializeDB, Initialize or Load runs first opens the connection,
               ' so it is always set by the time the form closes.
               mConnSymDB.Close()
               mConnSymDB = Nothing

           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try
       End Sub

       ' *************************************************************************************************

       Private Sub cmbCountry_TextChanged(eventSender As Object, eventArgs As EventArgs) Handles cmbCountry.TextChanged
           Dim sStackTrace As String = String.Empty

           Try

               UpdateExchangeInfo()


           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try

       End Sub

       ' *************************************************************************************************

       Private Sub cmbCountry_SelectedIndexChanged(eventSender As Object, eventArgs As EventArgs) Handles cmbCountry.SelectedIndexChanged
           Dim sStackTrace As String = String.Empty

           Try

               UpdateExchangeInfo()


           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try

       End Sub

       ' *************************************************************************************************

       Private Sub cmbSymbolType_SelectedIndexChanged(eventSender As Object, eventArgs As EventArgs) Handles cmbSymbolType.SelectedIndexChanged
           Dim sStackTrace As String = String.Empty

           Try
               ' mnType follows the combo because ConvertCommodityNameToBaseSymbol reads mnType
               ' rather than the combo.
               mnType = GetSymbolType()

               If (mnType = enuSymbolType.enuSymbolTypeForex Or mnType = enuSymbolType.enuSymbolTypeFuture) Then
                   cmbBaseSymbol.Enabled = True
                   lblBaseSymbol.Enabled = True
                   ' The base list is built from the symbol text at this moment. Editing the
                   ' symbol later does not change the selection.
                   FillBaseSymbolComboBox(mnType)
               Else
                   ' Other types carry no base symbol, so the list is emptied. This keeps a stale
                   ' selection from passing ValidateData.
                   cmbBaseSymbol.ResetText()
                   cmbBaseSymbol.Items.Clear()
                   cmbBaseSymbol.Enabled = False
                   lblBaseSymbol.Enabled = False
               End If


           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try

       End Sub

       ' *************************************************************************************************

       Private Sub cmdCancel_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdCancel.Click
           Dim sStackTrace As String = String.Empty

           Try

               ' The designer gives cmdCancel DialogResult.Cancel, so ShowDialog returns Cancel
               ' and Run returns False.
               Me.Hide()


           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try

       End Sub

       ' *************************************************************************************************

       Private Sub cmdOK_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdOK.Click
           Dim sStackTrace As String = String.Empty

           Try

               If ValidateData() Then
                   ' Setting DialogResult ends ShowDialog with OK. Invalid input keeps the dialog
                   ' open.
                   Me.DialogResult = System.Windows.Forms.DialogResult.OK
                   Me.Hide()
               End If


           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try

       End Sub

       ' *************************************************************************************************

       Friend Function Initialize(tSymbol As modMain.SymbolList) As Boolean

           If mConnSymDB Is Nothing Then

               ' Initialize mConnSymDB connection data member. We always load symbols from symbols32.vtd which
               ' is always in the US folder. NOTE: GOTP.DefaultCountry is not yet updated but the form's data
               ' member mConnSymDB should not depend on GOTP anyway but work from files only without GOTP.
               mConnSymDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & AppPath & "\Lists\US\Symbols32.vtd")
               mConnSymDB.Open()

           End If


           ' This marks the entry as coming from a list, which lets Load show the group box for
           ' stocks.
           mbSourceList = True

           txtSymbol.Text = tSymbol.sSymbol
           ' set default country
           SelectCountry(tSymbol.sCountry)

           ' set default exchange
           SelectExchange(tSymbol.sExchange)

           FillSymbolType(tSymbol.nType)

           txtName.Text = tSymbol.sName
           ' This needs the base combo to be already filled. FillSymbolType above fills it
           ' through cmbSymbolType_SelectedIndexChanged, using the txtSymbol text set earlier. If
           ' the type index was already at that value, no event fires and the combo is not
           ' refilled. FindString returns -1 when nothing starts with sBaseSym, which leaves no
           ' selection.
           If (tSymbol.nType = enuSymbolType.enuSymbolTypeForex) OrElse (tSymbol.nType = enuSymbolType.enuSymbolTypeFuture) Then

               cmbBaseSymbol.SelectedIndex = cmbBaseSymbol.FindString(tSymbol.sBaseSym)
           Else
               txtGroup.Text = tSymbol.sGroup
           End If

           ' Future, forex and fund entries keep their type fixed. Only stock and index can be
           ' switched.
           cmbSymbolType.Enabled = If(tSymbol.nType = enuSymbolType.enuSymbolTypeFuture OrElse tSymbol.nType = enuSymbolType.enuSymbolTypeForex OrElse tSymbol.nType = enuSymbolType.enuSymbolTypeFund, False, True)

       End Function

       ' *************************************************************************************************

       Public Sub InitSymbol(sSymbol As String)
           Dim sStackTrace As String = String.Empty

           Try

               ' Besides skipping the commodity fill, this turns on the group box in Load. It
               ' also stops SetGroupName from overwriting the group.
               mbNoCommodities = True 'Don't Populate Commodities
               txtSymbol.Text = sSymbol
               mbSourceList = True
               'Have to call to Initialize Country Combo Box and Initialize
               'Symbol Type
               InitializeType()
               ' This replaces any open connection with the default country's list. Load then
               ' keeps it because it is no longer Nothing.
               InitializeDB(goTradePeriodMgr.DefaultCountry)

           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, False)
           End Try
       End Sub

       ' *************************************************************************************************

       Public Function Run() As Boolean
           Dim sStackTrace As String = String.Empty

           Try
               ' 20080520 -- adjusted to return actual disposition
               Run = Me.ShowDialog() = System.Windows.Forms.DialogResult.OK

           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, False)
           End Try
       End Function

       ' *************************************************************************************************

       Private Sub SelectCountry(sCountryCode As String)
           Dim sCountryName As String
           Dim nIndex As Integer

           ' Set the combo box to default to the settings country.
           sCountryName = ConvertISOCountryCodeToName(sCountryCode)

           ' FindString is a case-insensitive prefix match. An unknown code gives -1, which
           ' clears the selection so ValidateData rejects it.
           nIndex = cmbCountry.FindString(sCountryName)
           cmbCountry.SelectedIndex = nIndex
       End Sub

       ' *************************************************************************************************

       Private Sub FillSymbolType(nType As enuSymbolType)

           ' These indexes must match the insertion order in InitializeType. ValidateData also
           ' relies on 3 being Future and 4 being Forex.
           Select Case nType
               Case enuSymbolType.enuSymbolTypeFund
                   cmbSymbolType.SelectedIndex = 2
               Case enuSymbolType.enuSymbolTypeIndex
                   cmbSymbolType.SelectedIndex = 1
               Case enuSymbolType.enuSymbolTypeStock
                   cmbSymbolType.SelectedIndex = 0
               Case enuSymbolType.enuSymbolTypeFutureSpread, enuSymbolType.enuSymbolTypeFuture
                   cmbSymbolType.SelectedIndex = 3
               Case enuSymbolType.enuSymbolTypeForex, enuSymbolType.enuSymbolTypeForexBase
                   cmbSymbolType.SelectedIndex = 4
               ' Selecting -1 leaves no type, so ValidateData will refuse OK until the user picks
               ' one.
               Case Else 'if not one of the listed types
                   'then reset to none and give error msg
                   Log("The symbol Type : " & nType & " is not in the list of symbolTypes")
                   cmbSymbolType.SelectedIndex = -1
                   MsgBox(TL("This Type is not in the listed types"), MsgBoxStyle.Information, TL("Type out of range"))
           End Select

       End Sub

       ' *************************************************************************************************

       Private Sub InitializeType()

           cmbSymbolType.Items.Clear()
           cmbSymbolType.Items.Insert(0, "Stock")
           cmbSymbolType.Items.Insert(1, "Index")
           cmbSymbolType.Items.Insert(2, "Fund")
           cmbSymbolType.Items.Insert(3, "Future")
           cmbSymbolType.Items.Insert(4, "Forex")

           cmbSymbolType.SelectedIndex = 0

       End Sub

       ' *************************************************************************************************
       ' fills in the cmbCountry combo with the countries known to the
       ' trade period manager
       ' sInitCountry - passed in if you want to select a country
       '                initially in addition to filling the combo
       '*************************************************************************************************
       Private Sub InitializeCountry(sInitCountry As String)
           Dim nCountryIndex As Short
           Dim sCountry As String
           Dim sCountyCode As String

           cmbCountry.Items.Clear()

           For Each sCountyCode In goTradePeriodMgr.CountriesList.Values
               sCountry = ConvertISOCountryCodeToName(sCountyCode)
               ' cmbCountry is Sorted, so entries end up in alphabetical order, not in
               ' CountriesList order.
               cmbCountry.Items.Add(sCountry)

           Next

           If Len(sInitCountry) = 0 Then
               sCountyCode = goGlobals.goIni.LoadData("General", "CountryAddSymbol", goTradePeriodMgr.DefaultCountry)
               sInitCountry = ConvertISOCountryCodeToName(sCountyCode)
           End If

           For nCountryIndex = 0 To cmbCountry.Items.Count - 1
               ' Mode 1 is a case-insensitive text compare.
               If StrComp(cmbCountry.Items.Item(nCountryIndex), sInitCountry, 1) = 0 Then
                   cmbCountry.SelectedIndex = nCountryIndex
                   Exit Sub
               End If

           Next
           ' If the saved country is not listed, the first entry is used. An empty list makes
           ' this assignment throw.
           cmbCountry.SelectedIndex = 0

       End Sub

       ' *************************************************************************************************


#Disable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.
       Private Sub SetExchange(sExchange As String)
#Enable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.
           Dim nIndex As Short

           For nIndex = 0 To cmbExchange.Items.Count - 1
               If StrComp(cmbExchange.SelectedValue, sExchange, CompareMethod.Text) = 0 Then
                   cmbExchange.SelectedIndex = nIndex
                   Exit Sub
               End If
           Next

           ' default to first entry for cmbExchange control
           cmbExchange.SelectedIndex = 0

       End Sub

       ' *************************************************************************************************
       ' fills in the cmbExchange exchange combo box with the exchanges
       ' of the country selected in cmbCountry
       '
       ' this routine should be called every time the user changes the country
       '*************************************************************************************************
       Private Sub UpdateExchangeInfo()
           Dim exchg As String

           ' Both TextChanged and SelectedIndexChanged call this, so one country change can
           ' rebuild the list twice.
           Dim ISOCode As String = ConvertCountryToISOCountryCode(cmbCountry.Text)
           cmbExchange.Items.Clear()

           For Each exchg In CType(goTradePeriodMgr, VTExchangeMgr110.CTradePeriodMgr).ExchangesForCountry(ISOCode)
               cmbExchange.Items.Add(exchg)
           Next

           ' A country with no exchanges leaves the list empty, and this assignment then throws.
           cmbExchange.SelectedIndex = 0

       End Sub

       ' *************************************************************************************************
       'handles locating and translating controls on child forms
       ' *************************************************************************************************
       Protected Overrides Sub TranslateForm()
           Text = TL("Add Symbol To Database")
           lblSymbol.Text = TL("Symbol:")
           lblCountry.Text = TL("Country:")
           lblExchange.Text = TL("Exchange:")
           lblType.Text = TL("Type:")
           lblName.Text = TL("Name:")
           cmdOK.Text = TL("&OK")
           cmdCancel.Text = TL("&Cancel")
           lblGroup.Text = TL("Group Name:")
           ToolTip1.SetToolTip(txtGroup, TL("Set the group/sector information for this symbol"))
           ToolTip1.SetToolTip(txtSymbol, TL("Stock symbol "))
           ToolTip1.SetToolTip(txtName, TL("Name for this stock"))
           ToolTip1.SetToolTip(cmbCountry, TL("Country"))
           ToolTip1.SetToolTip(cmbExchange, TL("Exchange name"))
           ToolTip1.SetToolTip(cmbSymbolType, TL("Symbol type"))
           ToolTip1.SetToolTip(cmbBaseSymbol, TL("Base symbol name"))
       End Sub

       ' *************************************************************************************************

#Disable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.
       Private Sub FillBaseSymbolComboBox(nType As enuSymbolType)
#Enable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.

           Dim sTmp As String
           Dim nIndex As Short
           Dim vSym As Integer

           cmbBaseSymbol.Items.Clear()

           Dim rows As DataRowCollection

           'The symbol types are converted here to the matching
           'CommoditySubType values used in the Commodities table
           If nType = enuSymbolType.enuSymbolTypeFuture Then
               nType = enuSymbolType.enuSymbolTypeFutureSpread
           ElseIf nType = enuSymbolType.enuSymbolTypeForex Then
               nType = enuSymbolType.enuSymbolTypeForexBase
           Else 'no type given =
               ' Other types have no base symbol, so the combo stays empty.
               Exit Sub  'Exit sub - don't fill combo
           End If

           If (nType = enuSymbolType.enuSymbolTypeFutureSpread) Then
               ' This guesses the future's root from the symbol length. A 4-character "ABCD"
               ' gives "AB", a 3-character "ABC" gives "A", and any other length uses the whole
               ' symbol.
               If Len(txtSymbol.Text) = 4 Then
                   sTmp = Mid$(txtSymbol.Text, 1, 2)
               ElseIf Len(txtSymbol.Text) = 3 Then
                   sTmp = Mid$(txtSymbol.Text, 1, 1)
               Else
                   sTmp = txtSymbol.Text
               End If
           Else
               ' Only letters are kept: "EUR/USD" gives "EURUSD". sTmp starts as Nothing, which
               ' Len and & treat as an empty string.
               For nIndex = 1 To Len(txtSymbol.Text)
                   If Char.IsLetter(CChar(Mid$(txtSymbol.Text, nIndex, 1))) Then
                       sTmp = sTmp & Mid$(txtSymbol.Text, nIndex, 1)
                   End If
               Next nIndex
               ' Three letters other than USD are paired with USD, so "JPY" becomes "JPYUSD".
               ' "USD" alone, or fewer than three letters, falls to the raw symbol text. Six or
               ' more letters are cut to six, so "EURUSDX" becomes "EURUSD".
               If (Len(sTmp) = 3 And Not UCase(sTmp) = "USD") Then
                   sTmp = sTmp & "USD"
               ElseIf Len(sTmp) >= 6 Then
                   sTmp = Strings.Left(sTmp, 6)
               Else
                   sTmp = txtSymbol.Text
               End If
               ' sTmp gets assignd crossrate symbol value (USDJPY, etc) as above
           End If

           ' Futures are matched against individual-future commodities and forex against
           ' crossrates, per the mapping above.
           Dim sSQL As String = "SELECT [Commodity], [Name] FROM [Commodities] WHERE [CommoditySubType] = " & Format(nType, "") & " ORDER BY [Commodity] ASC"
           rows = mConnSymDB.GetDataTable(sSQL, "Commodities").Rows

           For nIndex = 0 To rows.Count - 1
               ' Each item reads "Commodity - Name", with a null Name shown as "N/A".
               ' ConvertCommodityNameToBaseSymbol cuts at the first space, so a Commodity code
               ' containing a space would be cut short when read back.
               vSym = cmbBaseSymbol.Items.Add(rows(nIndex).Item("Commodity") & " - " & ScreenForNull(rows(nIndex).Item("Name"), "N/A"))
               ' The first row whose Commodity starts with sTmp (case-insensitive) is selected,
               ' and later matches are ignored. Rows are sorted by Commodity, so the
               ' alphabetically first match wins. An empty sTmp matches every row, so the first
               ' row gets selected.
               If Len(sTmp) <= Len(rows(nIndex).Item("Commodity")) Then
                   If cmbBaseSymbol.SelectedIndex < 0 And StrComp(sTmp, Strings.Left(rows(nIndex).Item("Commodity"), Len(sTmp)), 1) = 0 Then
                       cmbBaseSymbol.SelectedIndex = vSym
                   End If
               End If

           Next
           If cmbBaseSymbol.SelectedIndex < 0 AndAlso cmbBaseSymbol.Items.Count > 0 Then cmbBaseSymbol.SelectedIndex = 0
       End Sub

       '********************************************************************************
       ' Reinit the Exchange combo; choose the active exchange for the active country
       ' 1. fill the combo from the global
       ' 2. select the TPMgr's active/default exchange
       '
       '********************************************************************************
       Private Sub FillExchange()

           cmbExchange.Items.Clear()
           Dim ens As INSCollection = goTradePeriodMgr.ExchangesList

           For Each exchg As String In ens.Values
               cmbExchange.Items.Add(exchg)
           Next

           SelectExchange(goTradePeriodMgr.DefaultExchange)

       End Sub

       ' *************************************************************************************************


#Disable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.
       Private Sub SelectExchange(sExchange As String)
#Enable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.

           ' FindString is a prefix match. No match gives -1, which clears the selection.
           cmbExchange.SelectedIndex = cmbExchange.FindString(sExchange)

       End Sub

       ' *************************************************************************************************

#Disable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.
       Friend Sub GetValues(ByRef tSymbolList As modMain.SymbolList)
#Enable Warning BC42809 ' When passing an argument to a 'ByRef' parameter, an explicit conversion is required. Add a narrowing CType conversion between the type of the argument and the type of the parameter.
           tSymbolList.sSymbol = txtSymbol.Text
           tSymbolList.sName = txtName.Text
           ' The country is stored as the ISO code of the selected name, not the display text.
           tSymbolList.sCountry = ConvertCountryToISOCountryCode(cmbCountry.Text)
           tSymbolList.sExchange = cmbExchange.Text
           tSymbolList.nType = GetSymbolType()
           tSymbolList.sGroup = txtGroup.Text.Trim
           ' The base symbol is empty unless mnType is forex or future.
           tSymbolList.sBaseSym = ConvertCommodityNameToBaseSymbol(cmbBaseSymbol.Text)
       End Sub

       ' *************************************************************************************************
       Public Sub GetValues(ByRef sSymbol As String, ByRef sBaseSymbol As String, ByRef sName As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType, ByRef sGroup As String)

           Dim sStackTrace As String = String.Empty

           Try

               sSymbol = txtSymbol.Text
               sName = txtName.Text
               sCountry = ConvertCountryToISOCountryCode(cmbCountry.Text)
               sExchange = cmbExchange.Text
               nSymbolType = GetSymbolType()
               sGroup = txtGroup.Text.Trim
               ' The base symbol is empty unless mnType is forex or future.
               sBaseSymbol = ConvertCommodityNameToBaseSymbol(cmbBaseSymbol.Text)


           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, False)
           End Try


       End Sub

       ' *************************************************************************************************

       Public Sub AddSymbolToDB(sSymbol As String, sBaseSymbol As String, sName As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, sGroup As String)
           Dim sStackTrace As String = String.Empty

           Try

               Dim dbSymbolDB As CADOConnection
               Dim sFileName As String = String.Empty

               'The country is passed into this function as the data source rather
               'than read from cmbCountry, which the user may have changed in the
               'meantime; reading it from the combo opened the wrong file.
               If sCountry Is Nothing OrElse sCountry = String.Empty Then
                   Log("frmSymbol.AddSymbolToDB: Country code is not right - " & sCountry)
                   Exit Sub
               End If

               'This is always appropriate for symbols entered or
               'looked up from frmSymbol since this ensures that stock additions
               'that are brand new to a list dont try and add to a list file
               'that doesn't exist (i.e. Lists\AR\Symbols32.vtd for an AR case)

               If StrComp(sCountry, "US", CompareMethod.Text) = 0 AndAlso mConnSymDB IsNot Nothing AndAlso StrComp(msSymDBCountry, "US", CompareMethod.Text) = 0 Then
                   dbSymbolDB = mConnSymDB
               Else
                   ' The list file must already exist under Lists\<code>; nothing here creates
                   ' it.
                   sFileName = AppPath & "\Lists\" & sCountry & "\Symbols32.vtd"
                   dbSymbolDB = New CADOConnection()
                   dbSymbolDB.Open(CADOConnection.FormatDSNJET(sFileName))
               End If

               Try
                   Dim tSymbol As New SymbolList
                   tSymbol.sSymbol = sSymbol
                   tSymbol.sCountry = sCountry
                   tSymbol.sExchange = sExchange
                   tSymbol.nType = nSymbolType
                   tSymbol.sBaseSym = sBaseSymbol
                   tSymbol.sName = sName
                   ' An empty group falls back to the first character of the symbol, for example
                   ' "MSFT" gives "M". An empty symbol then makes Substring throw.
                   tSymbol.sGroup = If(String.IsNullOrEmpty(sGroup), sSymbol.Substring(0, 1), sGroup)

                   AddSymbolToListDBADO(dbSymbolDB, tSymbol, GetTableName(nSymbolType, sSymbol), tSymbol.sGroup)
               Finally
                   ' Only a connection opened in this method is closed here. The shared mConnSymDB
                   ' stays open until the form's Closed handler.
                   If sFileName <> String.Empty Then
                       dbSymbolDB.Close()
                   End If
               End Try

           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, False)
           End Try


       End Sub

       ' *************************************************************************************************

       Private Function ConvertCommodityNameToBaseSymbol(sCommodity As String) As String
           If (mnType = enuSymbolType.enuSymbolTypeForex) Or (mnType = enuSymbolType.enuSymbolTypeFuture) Then
               ' This depends on mnType, not on the combo text. For forex or future, "EURUSD -
               ' Euro" gives "EURUSD". Text with no space makes Substring throw, and an empty
               ' base combo does so too.
               Return sCommodity.Substring(0, sCommodity.IndexOf(" "c))
           End If
           Return ""
       End Function
       Private Function ConvertBaseSymbolToCommodityName(sBaseSymbol As String, sName As String) As String
           ' This builds the same "Commodity - Name" form the base combo displays.
           Return sBaseSymbol & " - " & sName

       End Function

       ' *************************************************************************************************

       Private Function GetSymbolType() As enuSymbolType

           ' INS_ALL is returned when nothing is selected. Load maps INS_ALL back to stock.
           GetSymbolType = enuSymbolType.enuSymbolTypeInvalid

           ' This matches on the untranslated item text. Renaming or translating the items in
           ' InitializeType would make every type come back as INS_ALL.
           Select Case UCase(CStr(cmbSymbolType.SelectedItem))
               Case "STOCK" : GetSymbolType = enuSymbolType.enuSymbolTypeStock
               Case "INDEX" : GetSymbolType = enuSymbolType.enuSymbolTypeIndex
               Case "FUND" : GetSymbolType = enuSymbolType.enuSymbolTypeFund
                   'Be careful here as they are not the same comp. bc
                   'Forex and Crossrate are 11 and 12
               Case "FOREX" : GetSymbolType = enuSymbolType.enuSymbolTypeForex
               Case "FUTURE" : GetSymbolType = enuSymbolType.enuSymbolTypeFuture
           End Select

       End Function

       ' *************************************************************************************************

       Friend Sub ReSet()

           txtSymbol.Text = ""
           txtName.Text = ""
           txtGroup.Text = ""

           'initialize country
           SelectCountry("US")

           'Set changed to "US" from DefaultCountry to not confuse non-US users. (2012/05/03)
           SelectExchange(goTradePeriodMgr.DefaultExchange)

           cmbBaseSymbol.Text = ""

           'set combos to default values (the type list is filled here too: the dialog is reset before its first InitSymbol)
           InitializeType()

       End Sub

       ' *************************************************************************************************

       Private Function ValidateData() As Boolean

           ' The checks run in this order, so only the first failing field is reported. The group
           ' name is never required.
           If (txtSymbol.Text.Length = 0) Then
               MsgBox(TL("Please enter a valid symbol"), MsgBoxStyle.Exclamation, TL("Enter a valid symbol"))
               Return False

           ElseIf (txtName.Text.Length = 0) Then
               MsgBox(TL("Please enter a valid name"), MsgBoxStyle.Exclamation, TL("Enter a valid name"))
               Return False

           ElseIf (cmbCountry.SelectedIndex = -1) Then
               MsgBox(TL("Please select a country"), MsgBoxStyle.Exclamation, TL("Select Country"))
               Return False

           ElseIf (cmbSymbolType.SelectedIndex = -1) Then
               MsgBox(TL("Please select a symbol type"), MsgBoxStyle.Exclamation, TL("Select Symbol Type"))
               Return False

           ElseIf (cmbExchange.SelectedIndex < 0) Then
               MsgBox(TL("Please select a valid exchange"), MsgBoxStyle.Exclamation, TL("Select Exchange"))
               Return False

           ElseIf (cmbSymbolType.SelectedIndex = 3) OrElse (cmbSymbolType.SelectedIndex = 4) Then

               If (cmbBaseSymbol.SelectedIndex < 0) Then
                   MsgBox(TL("Please select a valid base symbol"), MsgBoxStyle.Exclamation, TL("Select base symbol"))
                   Return False
               End If


           End If

           Return True

       End Function

       ' *************************************************************************************************

       Private Sub txtSymbol_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtSymbol.KeyDown
           Dim sStackTrace As String = String.Empty

           Try
               If e.KeyCode = Keys.Enter Then

                   ' This defaults the group to the first letter of the symbol.
                   SetGroupName()

               End If

           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try
       End Sub

       ' *************************************************************************************************

       Private Sub txtSymbol_Leave(sender As Object, e As EventArgs) Handles txtSymbol.Leave
           Dim sStackTrace As String = String.Empty

           Try
               SetGroupName()

           Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sStackTrace)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStackTrace, True)
           End Try
       End Sub

       ' *************************************************************************************************

       Private Sub SetGroupName()

           ' Default to first letter of symbol
           If mbNoCommodities = False AndAlso txtSymbol.Text.Trim.Length > 0 Then
               ' Leading spaces are trimmed first, so " abc" gives "a".
               txtGroup.Text = txtSymbol.Text.Trim.Substring(0, 1)
           End If

       End Sub

       ' *************************************************************************************************

       Private Sub EnableGroupCtl(bVisible As Boolean)

           lblGroup.Visible = bVisible
           txtGroup.Visible = bVisible

       End Sub

       ' *************************************************************************************************

   End Class
