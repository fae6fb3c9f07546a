' Implements a modal dialog that opens a connection to an analytics service, lets the user choose
' a symbol, a ranking method, a timeframe, a search scope and a group size, then asks the service
' to build a group of related symbols and hands them back to the caller. GetGroup is the entry
' point: it connects, optionally loads symbol information into mSymbolInfo, fills the three
' drop-downs, shows the form, and copies the service results into a tSymbol array. The selection
' handlers keep a default group name in step through ConstructGroupName until the user types in
' the name box. Leaving the symbol box with a new symbol reloads mSymbolInfo over the same open
' connection, so m_api must stay connected while the dialog is showing; GetGroup's Finally
' disconnects it afterwards.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports TELDAREL.AnalyticsServer
<ComClass("25BE07B2-E068-4FF3-A807-84F26483EAFA", "CC5CD11C-F27E-41DA-BFE8-EF47A90708B5", "CAEA654C-96CB-4FB8-BB87-CCF4C8CCE0DF")> _
Public Class frmAddGroupForSymbol

#Region " SDK CONFIGURATION "
    ''' <summary>
    ''' Information for the current symbol. It stays Nothing until a symbol is looked up, and it
    ''' drives the search list captions and both group name builders.
    ''' </summary>
    Private mSymbolInfo As TELDAREL.AnalyticsServer.SymbolInfoResult
#End Region

    ''' <summary>
    ''' Set by the first key press in the group name box and never cleared in this class. Once it is
    ''' True, both name builders return the current text unchanged.
    ''' </summary>
    Private mbSuppressAutoConstructGroupName As Boolean
    ''' <summary>
    ''' Symbol text captured when the symbol box gains focus, so the Leave handler can skip the
    ''' lookup when the text did not change.
    ''' </summary>
    Private msEnterEditSymbol As String

    ''' <summary>
    ''' Copy of GetGroup's bETF, so the event-driven name builder can choose between the ETF format
    ''' and the industry format.
    ''' </summary>
    Private mbETF As Boolean


    ''' <summary>
    ''' Created anew by each GetGroup call. It is shared by the drop-down initializers and the
    ''' symbol Leave handler, which all run while the connection is open.
    ''' </summary>
    Private m_api As AnalyticsAPI

    ''' <summary>
    ''' Returns True and fills the ByRef outputs only after a successful build. It returns False on
    ''' a connect or lookup failure, a non-ETF symbol in ETF mode, cancel, a Nothing result, or a
    ''' build error. When the outer filter handles an exception, the error is logged and the
    ''' function ends without an explicit Return, so it yields False.
    ''' </summary>
    Public Function GetGroup(ByVal sUser As String,
                             ByVal sPassword As String,
                             ByVal bETF As Boolean,
                             ByRef sSymbol As String,
                             ByRef sGroupName As String,
                             ByRef atSymbols() As tSymbol,
                             ByRef nNumSymbols As Integer) As Boolean

        Dim sEx As String = String.Empty
        Try

            mbETF = bETF
            goMouse.Busy()

            Dim coResults As List(Of TELDAREL.ExtendedSymbolInfo)
            Dim bConnected As Boolean = False


            Try

                goProcess.ProcessMajor = TL("Connecting to TELDAREL Analytics service...")

                m_api = New AnalyticsAPI

                ' Initialize must run before Connect.
                m_api.Initialize(sUser, sPassword, Application.ProductName, Application.ProductVersion, 30)
                m_api.Connect()
                ' bConnected becomes True only after Connect returns, which tells the Catch below
                ' whether there is a connection to close.
                bConnected = True


                goProcess.ProcessMajor = TL("Successfully connected to TELDAREL Analytics service.")

                'Load up the symbol information (if any symbol passed in)
                If sSymbol <> String.Empty Then
                    goProcess.ProcessMajor = TL("Retrieving symbol information...")
                    ' When the caller passes an empty symbol, mSymbolInfo stays Nothing, and the
                    ' search list later shows its generic captions.
                    mSymbolInfo = m_api.GetSymbolInfo(sSymbol)
                    goProcess.ProcessMajor = TL("Successfully retrieved the symbol information.")
                End If


                goMouse.Done()

            Catch ex As Exception

                ' The connection Try/Finally has not been entered yet, so a connect failure
                ' returns without calling Disconnect. A failure after connecting disconnects here.
                goMouse.Done()
                If bConnected Then m_api.Disconnect()

                goProcess.ProcessMajor = ex.Message

                MsgBox(ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Connect Failure"))
                Return False

            End Try


            ' Every Return after this point, including the ETF rejection, cancel and build
            ' failures, passes through the Finally that disconnects m_api.
            Try

                ' Hide search within and the controls around it if this is an ETF group
                If bETF Then

                    lblSymbol.Text = TL("ETF Symbol")
                    Text = TL("Build ETF Group")

                    ' PROJ013546 - Verify that the symbol is supported for ETF build
                    If sSymbol <> String.Empty AndAlso mSymbolInfo.Reserved <> "ETF" Then
                        ' The ETF check needs mSymbolInfo, which is loaded only when a symbol was
                        ' passed in, so an empty symbol skips the check and the user types one in
                        ' the dialog instead.
                        MsgBox(TL("This symbol is not an ETF symbol or it is not supported by our software."), MsgBoxStyle.Exclamation, TL("No ETF Available"))
                        Return False
                    End If

                    lblSearchWithin.Visible = False
                    cmbSearchList.Visible = False
                    ' Shrinks the form by 30 pixels to close the gap left by the two hidden
                    ' controls.
                    Height -= 30

                End If

                ' The symbol is set before the drop-downs are filled, so their
                ' SelectedIndexChanged handlers can already build a default name while they are
                ' being initialized.
                txtSymbol.Text = sSymbol

                optSortDesc.Checked = True
                ' Defaults are a descending sort and 10 symbols. The drop-downs must all be filled
                ' before a name can be built, because the builders return the existing text while
                ' any of them has no selection.
                numSymbolsInGroup.Value = 10

                ' Setup the drop down for the methods
                InitializeMethods(m_api.DataColumns, bETF)

                ' Setup the drop down for the timeframes
                InitializeTimeframes()

                ' Setup the drop down for the search list
                InitializeSearchLists(-1)

                ' Construct the default group name
                If sSymbol <> String.Empty Then
                    ' Builds the default name once more now that every drop-down has a selection.
                    txtGroupName.Text = ConstructGroupName()
                End If

                ' Show dialog box
                If Me.ShowDialog <> Windows.Forms.DialogResult.OK Then
                    ' A cancelled dialog returns False, and the Finally still disconnects.
                    Return False
                End If

                goMouse.Busy()


                ' Retrieve the results
                Try

                    Dim iMethod As Short
                    Dim sMethod As String
                    Dim cTimeframe As CPeriod

                    Dim oItem As modAppUtils.ListItem

                    ' oData holds the method id as a Short. Negative ids are the built-in methods,
                    ' and other ids come from the service's data columns.
                    oItem = cmbMethod.SelectedItem
                    iMethod = DirectCast(oItem.oData, Short)
                    oItem = cmbMethod.SelectedItem
                    sMethod = oItem.sCaption

                    oItem = cmbTimeframe.SelectedItem
                    cTimeframe = CType(oItem.oData, CPeriod)

                    Dim cMethod As Char

                    ' Maps the id to the method letter sent to BuildGroup: -1 gives 'c', -2 gives
                    ' 'b', -3 gives 'r', -4 gives 'w', and any other id gives 'f'. For example,
                    ' "Highest Beta vs Symbol" stored as -2 is sent as 'b' together with -2 and
                    ' its caption.
                    If iMethod = -1 Then
                        cMethod = "c"c

                    ElseIf iMethod = -2 Then
                        cMethod = "b"c

                    ElseIf iMethod = -3 Then
                        cMethod = "r"c


                    ElseIf iMethod = -4 Then
                        cMethod = "w"c

                    Else
                        cMethod = "f"c

                    End If

                    goProcess.ProcessMajor = TL("Building the group for symbol %1...", txtSymbol.Text)


                    ' Sends the sort as 'A' or 'D' from the radio buttons, even when the sort
                    ' frame is disabled. It also sends the search list's key string ("market",
                    ' "sector", "group" or "subgroup") and the timeframe's periodicity and
                    ' compression.
                    coResults = m_api.BuildGroup(txtSymbol.Text, cMethod, iMethod, sMethod,
                                                             CInt(numSymbolsInGroup.Value),
                                                             CType(IIf(optSortAsc.Checked, "A"c, "D"c), System.Char), DirectCast(DirectCast(cmbSearchList.SelectedItem, modAppUtils.ListItem).oData, String), cTimeframe.Periodicity, cTimeframe.Compression, bETF)

                    goMouse.Done()

                    ' A Nothing result returns False without showing a message.
                    If coResults Is Nothing Then
                        Return False
                    Else
                        goProcess.ProcessMajor = TL("Group for symbol %1 successfully built.", txtSymbol.Text)
                    End If

                Catch ex As Exception
                    goMouse.Done()

                    goProcess.ProcessMajor = ex.Message

                    MsgBox(ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Build Group Failure"))
                    Return False
                End Try


                ' Returns the symbol as edited in the dialog, which may differ from the one passed
                ' in.
                sSymbol = txtSymbol.Text

                ' In ETF mode the symbol is prefixed to the name. For example, symbol "ABC" with
                ' name "Alpha (Weight)" gives "ABC -- Alpha (Weight)".
                If bETF Then

                    ' Merge the ETF symbol with the group name
                    sGroupName = txtSymbol.Text & " -- " & txtGroupName.Text

                Else

                    sGroupName = txtGroupName.Text

                End If


                ' An empty result gives ReDim atSymbols(-1), a zero-length array, and nNumSymbols
                ' stays 0.
                ReDim atSymbols(coResults.Count - 1)

                nNumSymbols = 0
                For Each oResult As TELDAREL.ExtendedSymbolInfo In coResults

                    atSymbols(nNumSymbols) = New tSymbol
                    atSymbols(nNumSymbols).sSymbol = oResult.Symbol
                    atSymbols(nNumSymbols).sCountry = oResult.Country
                    atSymbols(nNumSymbols).sExchange = oResult.Exchange

                    ' Every result is typed as a stock, whatever the service returned.
                    atSymbols(nNumSymbols).nSymbolType = enuSymbolType.enuSymbolTypeStock
                    nNumSymbols += 1
                Next

            Finally
                'Disconnect
                m_api.Disconnect()

            End Try
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
        End Try


    End Function

    ''' <summary>
    ''' Fills the timeframe drop-down from the service's list, or from a fixed list when the service
    ''' supplies none, and then selects the first entry.
    ''' </summary>
    Public Sub InitializeTimeframes()
        Dim sEx As String = String.Empty

        Try
            'put in the user timeframes users can choose from
            Dim anTimeframes() As Short
            ' The two arrays are paired by index: anCompression holds the periodicity and
            ' anTimeframes the compression. Index 0 gives daily 1, and index 2 gives minutes with
            ' 5, a 5-minute period.
            Dim anCompression() As ZenveLor.enuPeriodicity = New ZenveLor.enuPeriodicity() {enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodMinutes}

            anTimeframes = New Short() {1, 1, 5, 15, 30, 60}

            cmbTimeframe.Items.Clear()

            If (m_api.Timeframes Is Nothing) OrElse (m_api.Timeframes.Count = 0) Then

                For nTimeframe As Integer = 0 To anCompression.Length - 1


                    Dim cp As New CPeriod(anCompression(nTimeframe), anTimeframes(nTimeframe))
                    cmbTimeframe.Items.Add(New modAppUtils.ListItem(cp, cp.DescriptionNiceCaseTL))

                Next
            Else

                For Each oTimeframe As TELDAREL.TimeframeInfo In m_api.Timeframes

                    ' Converts the service's periodicity and compression values to the local enum
                    ' and Short types.
                    Dim cp As New CPeriod(CType(oTimeframe.Periodicity, enuPeriodicity), CType(oTimeframe.Compression, Short))
                    cmbTimeframe.Items.Add(New modAppUtils.ListItem(cp, cp.DescriptionNiceCaseTL))

                Next

            End If


            cmbTimeframe.SelectedIndex = 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)

        End Try
    End Sub

    ' nSelectIndex = < 0 to select the default entry. >= 0 to set the cmbSearchList.SelectedIndex to this value
    Public Sub InitializeSearchLists(ByVal nSelectIndex As Integer)
        Dim sEx As String = String.Empty

        Try
            ' The item order is fixed as 0 market, 1 sector, 2 group, 3 subgroup.
            ' ConstructIndustryGroupName matches these oData keys, and BuildGroup receives them.
            ' When symbol information is loaded, the captions show its industry names in upper
            ' case.
            cmbSearchList.Items.Clear()
            cmbSearchList.Items.Add(New modAppUtils.ListItem("market", TL("All US Stocks")))

            If mSymbolInfo Is Nothing Then
                cmbSearchList.Items.Add(New modAppUtils.ListItem("sector", TL("Same Industry Sector")))
                cmbSearchList.Items.Add(New modAppUtils.ListItem("group", TL("Same Industry Group")))
                cmbSearchList.Items.Add(New modAppUtils.ListItem("subgroup", TL("Same Industry SubGroup")))
            Else
                cmbSearchList.Items.Add(New modAppUtils.ListItem("sector", TL("Sector - %1", mSymbolInfo.IndustrySector.ToUpper)))
                cmbSearchList.Items.Add(New modAppUtils.ListItem("group", TL("Group - %1", mSymbolInfo.IndustryGroup.ToUpper)))
                cmbSearchList.Items.Add(New modAppUtils.ListItem("subgroup", TL("SubGroup - %1", mSymbolInfo.IndustrySubGroup.ToUpper)))
            End If


            ' A negative argument selects index 3, the subgroup entry. The Leave handler passes
            ' the current index so the selection survives the rebuild.
            If nSelectIndex < 0 Then nSelectIndex = 3
            cmbSearchList.SelectedIndex = nSelectIndex

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)

        End Try
    End Sub

    Public Sub InitializeMethods(ByVal oDataColumns As List(Of TELDAREL.TELDARELDataColumn), ByVal bETF As Boolean)
        Dim sEx As String = String.Empty

        Try

            ' In ETF mode "Weight" (-4) is added first and becomes the default. Otherwise "Highest
            ' Correlation to Symbol" (-1) is the default. Data columns follow under their own Ids,
            ' which the handlers treat as column methods whenever the id is 0 or more.
            cmbMethod.Items.Clear()

            'Add rank method
            If bETF Then
                cmbMethod.Items.Add(New modAppUtils.ListItem(CShort(-4), TL("Weight")))

            End If

            cmbMethod.Items.Add(New modAppUtils.ListItem(CShort(-1), TL("Highest Correlation to Symbol")))
            cmbMethod.Items.Add(New modAppUtils.ListItem(CShort(-2), TL("Highest Beta vs Symbol")))
            cmbMethod.Items.Add(New modAppUtils.ListItem(CShort(-3), TL("Highest Relative Strength vs Symbol")))


            For Each oDataColumn As TELDAREL.TELDARELDataColumn In oDataColumns
                cmbMethod.Items.Add(New modAppUtils.ListItem(oDataColumn.Id, oDataColumn.Name))
            Next

            ' Setting the index raises cmbMethod_SelectedIndexChanged, which sets the enabled
            ' state of the sort and timeframe controls.
            cmbMethod.SelectedIndex = 0


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the default name for the new search scope, unless the user has typed a name of
    ''' their own.
    ''' </summary>
    Private Sub cmbSearchList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSearchList.SelectedIndexChanged
        Dim sEx As String = String.Empty

        Try

            'Reconstruct the default group name
            If txtSymbol.Text <> String.Empty Then
                txtGroupName.Text = ConstructGroupName()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, True)

        End Try
    End Sub

    Private Sub cmbMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMethod.SelectedIndexChanged
        Dim sEx As String = String.Empty

        Try

            Dim iMethod As Short

            iMethod = DirectCast(DirectCast(cmbMethod.SelectedItem, modAppUtils.ListItem).oData, Short)

            ' The sort applies only to data column methods, and the timeframe only to the built-in
            ' negative methods. For example, choosing -1 disables sorting and enables the
            ' timeframe.
            fraSort.Enabled = (iMethod >= 0)
            lblTimeframe.Enabled = (iMethod < 0)
            cmbTimeframe.Enabled = (iMethod < 0)

            'Reconstruct the default group name
            If txtSymbol.Text <> String.Empty Then
                txtGroupName.Text = ConstructGroupName()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, True)

        End Try
    End Sub

    Private Sub cmbTimeframe_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTimeframe.SelectedIndexChanged
        Dim sEx As String = String.Empty

        Try

            'Reconstruct the default group name
            If txtSymbol.Text <> String.Empty Then
                txtGroupName.Text = ConstructGroupName()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, True)

        End Try
    End Sub

    ''' <summary>
    ''' Chooses the name format from the ETF flag saved by GetGroup.
    ''' </summary>
    Private Function ConstructGroupName() As String

        If mbETF Then
            Return ConstructETFGroupName()

        Else
            Return ConstructIndustryGroupName()

        End If

    End Function

    ''' <summary>
    ''' Builds "symbol - scope (method timeframe)". It returns the current text unchanged when the
    ''' user has typed a name, when any drop-down has no selection, or when the symbol is empty.
    ''' </summary>
    Private Function ConstructIndustryGroupName() As String
        Dim iMethod As Short
        Dim cTimeframe As CPeriod
        Dim sSearchLimit As String
        Dim sMethodAbbreviation As String

        If mbSuppressAutoConstructGroupName Then
            Return txtGroupName.Text
        End If

        If (cmbMethod.SelectedItem Is Nothing OrElse cmbTimeframe.SelectedItem Is Nothing OrElse cmbSearchList.SelectedItem Is Nothing) Then
            Return txtGroupName.Text
        End If

        If txtSymbol.Text = String.Empty Then
            Return txtGroupName.Text
        End If

        ' Data column methods use their caption, and the three built-in methods are replaced by a
        ' short word below.
        iMethod = DirectCast(DirectCast(cmbMethod.SelectedItem, modAppUtils.ListItem).oData, Short)
        sMethodAbbreviation = DirectCast(cmbMethod.SelectedItem, modAppUtils.ListItem).sCaption
        cTimeframe = CType(DirectCast(cmbTimeframe.SelectedItem, modAppUtils.ListItem).oData, CPeriod)
        sSearchLimit = DirectCast(DirectCast(cmbSearchList.SelectedItem, modAppUtils.ListItem).oData, String)

        'Handle special cases
        If iMethod = -1 Then sMethodAbbreviation = "Correlation"
        If iMethod = -2 Then sMethodAbbreviation = "Beta"
        If iMethod = -3 Then sMethodAbbreviation = "Relative Strength"
        ' A symbol the server doesn't know has no industry (the lists show their plain captions).
        If mSymbolInfo Is Nothing AndAlso sSearchLimit <> "market" Then sSearchLimit = "(N/A)"

        ' Turns the scope key into readable text. For example, symbol "ABC" with the sector key,
        ' sector "Tech" and method -1 gives "ABC - Tech (Correlation" plus the timeframe's short
        ' description and ")". A data column method named "Yield" with the market scope gives "ABC
        ' - All US Stocks (Yield)".
        Select Case sSearchLimit

            Case "market"
                sSearchLimit = "All US Stocks"

            Case "sector"
                sSearchLimit = mSymbolInfo.IndustrySector

            Case "group"
                sSearchLimit = mSymbolInfo.IndustryGroup

            Case "subgroup"
                sSearchLimit = mSymbolInfo.IndustrySubGroup

            Case Else
                sSearchLimit = "(N/A)"

        End Select


        ' The timeframe is appended only for the negative methods, matching the controls that are
        ' enabled.
        Return txtSymbol.Text & " - " & sSearchLimit & " (" & sMethodAbbreviation & TIIf(iMethod < 0, " " & cTimeframe.ShortDescriptionTL, "") & ")"

    End Function

    ''' <summary>
    ''' Builds "name (method timeframe)" from the symbol's descriptive name. It applies the same
    ''' guards as the industry builder, so the search list still needs a selection even though it
    ''' does not appear in the name.
    ''' </summary>
    Private Function ConstructETFGroupName() As String
        Dim iMethod As Short
        Dim cTimeframe As CPeriod
        Dim sMethodAbbreviation As String

        If mbSuppressAutoConstructGroupName Then
            Return txtGroupName.Text
        End If

        If (cmbMethod.SelectedItem Is Nothing OrElse cmbTimeframe.SelectedItem Is Nothing OrElse cmbSearchList.SelectedItem Is Nothing) Then
            Return txtGroupName.Text
        End If

        If txtSymbol.Text = String.Empty Then
            Return txtGroupName.Text
        End If

        iMethod = DirectCast(DirectCast(cmbMethod.SelectedItem, modAppUtils.ListItem).oData, Short)
        sMethodAbbreviation = DirectCast(cmbMethod.SelectedItem, modAppUtils.ListItem).sCaption
        cTimeframe = CType(DirectCast(cmbTimeframe.SelectedItem, modAppUtils.ListItem).oData, CPeriod)

        ' Handle special cases
        If iMethod = -1 Then sMethodAbbreviation = "Correlation"
        If iMethod = -2 Then sMethodAbbreviation = "Beta"
        If iMethod = -3 Then sMethodAbbreviation = "Relative Strength"

        ' Relies on mSymbolInfo having been loaded for the symbol, which GetGroup and the symbol
        ' Leave handler do.
        Return mSymbolInfo.Name & " (" & sMethodAbbreviation & TIIf(iMethod < 0, " " & cTimeframe.ShortDescriptionTL, "") & ")"

    End Function


    ''' <summary>
    ''' Any key press in the name box stops automatic naming. Names assigned by the code do not
    ''' raise KeyPress, so the builders never set this flag themselves.
    ''' </summary>
    Private Sub txtGroupName_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtGroupName.KeyPress
        Dim sEx As String = String.Empty

        Try

            mbSuppressAutoConstructGroupName = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, True)

        End Try
    End Sub

    Private Sub txtSymbol_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSymbol.Enter
        Dim sEx As String = String.Empty

        Try

            ' Records the text on entry so that Leave can tell whether it changed.
            msEnterEditSymbol = txtSymbol.Text

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, True)

        End Try
    End Sub

    Private Sub txtSymbol_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSymbol.Leave
        Dim sEx As String = String.Empty

        Try

            ' Looks up the symbol only when the text differs, ignoring case, from its value on
            ' entry and is not blank.
            If String.Compare(txtSymbol.Text, msEnterEditSymbol, True) <> 0 AndAlso txtSymbol.Text.Trim <> String.Empty Then

                Try

                    ' Retrieve the symbol information.
                    goMouse.Busy()
                    goProcess.ProcessMajor = TL("Retrieving symbol information...")
                    ' The lookup uses the trimmed text, but the box keeps the untrimmed text that
                    ' GetGroup later returns and builds with.
                    mSymbolInfo = m_api.GetSymbolInfo(txtSymbol.Text.Trim)
                    goProcess.ProcessMajor = TL("Successfully retrieved the symbol information.")

                    ' Update the search list label information with the new symbol
                    InitializeSearchLists(cmbSearchList.SelectedIndex)

                    ' Construct the default group name
                    txtGroupName.Text = ConstructGroupName()
                    goMouse.Done()

                Catch ex As Exception

                    goMouse.Done()
                    goProcess.ProcessMajor = ex.Message

                    ' On failure the previous mSymbolInfo is kept, because the assignment happens
                    ' only after GetSymbolInfo returns.
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Connect Failure"))

                End Try

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEx)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, True)

        End Try
    End Sub
End Class
