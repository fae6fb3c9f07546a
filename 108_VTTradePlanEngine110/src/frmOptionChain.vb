Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' A symbol's option chain, from the option data the program has for it: for each expiration the
''' strikes with their call and put (last, bid, ask, volume, open interest, implied volatility).
''' The chosen strikes' options join the focus list: the selected group (Add Options) or a group of
''' the symbol's options (Add Option Group).
''' </summary>
Friend Class frmOptionChain

    ''' <summary>A strike of an expiration: its call and put (either may be missing).</summary>
    Friend Structure TypeChainRow
        Dim dExpiration As Date
        Dim fStrike As Single
        Dim oCall As IOptionContract
        Dim oPut As IOptionContract
    End Structure

    Private mcolRows As New List(Of TypeChainRow)
    Private mbAddToSelectedGroup As Boolean
    Private msGroup As String = ""

    Public Sub New()
        InitializeComponent()
        Dim sIcon As String = modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If File.Exists(sIcon) Then Me.Icon = New Icon(sIcon)
        For Each sColumn As String In New String() {"Last", "Bid", "Ask", "Vol", "OI", "IV", "Strike", "Last", "Bid", "Ask", "Vol", "OI", "IV"}
            lvwChain.Columns.Add(TL(sColumn), 43, HorizontalAlignment.Right)
        Next
    End Sub

    Protected Overrides Sub TranslateForm()
        lblExpiration.Text = TL("Expiration:")
        cmdClose.Text = TL("&Close")
    End Sub

    ''' <summary>
    ''' The chain of the optionable that expires on or after dDate, a row a strike and expiration:
    ''' the current chain, or without one the chain the option history holds.
    ''' </summary>
    Friend Shared Function ChainRows(ByVal oOptionable As IOptionable, ByVal dDate As Date) As List(Of TypeChainRow)
        Dim colRows As New SortedList(Of String, TypeChainRow)
        If oOptionable Is Nothing Then Return New List(Of TypeChainRow)
        For Each bCall As Boolean In New Boolean() {True, False}
            Dim colContracts As New List(Of IOptionContract)
            If oOptionable.HasChain Then
                colContracts.AddRange(oOptionable.Chain(bCall))
            Else
                ' An optionable without history has no such chain.
                Dim colHistory As SortedList(Of Date, IOptionContract()) = oOptionable.GetSortedHistChainGroupedByDate(bCall)
                If colHistory IsNot Nothing Then
                    For Each aoContracts As IOptionContract() In colHistory.Values
                        colContracts.AddRange(aoContracts)
                    Next
                End If
            End If
            For Each oContract As IOptionContract In colContracts
                Dim oOption As IOption = oContract.Contract
                If oOption Is Nothing OrElse oOption.ExpirationDate.Date < dDate.Date Then Continue For
                Dim sKey As String = oOption.ExpirationDate.ToString("yyyyMMdd") & oOption.StrikePrice.ToString("000000000.0000")
                Dim tRow As TypeChainRow
                If Not colRows.TryGetValue(sKey, tRow) Then tRow = New TypeChainRow With {.dExpiration = oOption.ExpirationDate.Date, .fStrike = oOption.StrikePrice}
                If bCall Then tRow.oCall = oContract Else tRow.oPut = oContract
                colRows(sKey) = tRow
            Next
        Next
        Return New List(Of TypeChainRow)(colRows.Values)
    End Function

    ''' <summary>A contract's last, bid, ask, volume, open interest and implied volatility (in percent).</summary>
    Friend Shared Function ContractFields(ByVal oContract As IOptionContract) As String()
        If oContract Is Nothing Then Return New String() {"", "", "", "", "", ""}
        With oContract
            Return New String() {.Last.ToString("0.00"), .Bid.ToString("0.00"), .Ask.ToString("0.00"), CStr(.Volume), CStr(.OpenInterest), (.IV * 100).ToString("0.0")}
        End With
    End Function

    ''' <summary>The symbol's chain from today on; the Add button adds to the selected group or to sGroup.</summary>
    Friend Sub Initialize(ByVal oDP As CNSDPBase, ByVal oOptionable As IOptionable, ByVal bAddToSelectedGroup As Boolean, ByVal sGroup As String, ByVal sName As String)
        Dim dLast As Date = If(oDP.NumRec > 0, oDP.Date(oDP.NumRec - 1), Today)
        mbAddToSelectedGroup = bAddToSelectedGroup
        msGroup = If(sGroup, "")
        Me.Text = TL("Option Chain - %1", oDP.Symbol)
        lblUnderlying.Text = oDP.Symbol & If(String.IsNullOrEmpty(sName), "", " - " & sName) & If(oDP.NumRec > 0, ": " & TL("last %1", oDP.Close(oDP.NumRec - 1).ToString("0.00")), "")
        cmdAdd.Text = If(bAddToSelectedGroup, TL("&Add to Group"), TL("&Add Group"))
        mcolRows = ChainRows(oOptionable, dLast)
        cboExpiration.Items.Clear()
        For Each tRow As TypeChainRow In mcolRows
            Dim sExpiration As String = tRow.dExpiration.ToShortDateString
            If Not cboExpiration.Items.Contains(sExpiration) Then cboExpiration.Items.Add(sExpiration)
        Next
        If cboExpiration.Items.Count > 0 Then
            cboExpiration.SelectedIndex = 0
            lblStatus.Text = TL("%1 strikes in %2 expirations.", CStr(mcolRows.Count), CStr(cboExpiration.Items.Count))
        Else
            lvwChain.Items.Clear()
            lblStatus.Text = TL("The program has no option chain for %1 (option data comes with an options entitlement).", oDP.Symbol)
        End If
        cmdAdd.Enabled = mcolRows.Count > 0
    End Sub

    Private Function ShownRows() As List(Of TypeChainRow)
        Return mcolRows.FindAll(Function(t) t.dExpiration.ToShortDateString = CStr(cboExpiration.SelectedItem))
    End Function

    Private Sub cboExpiration_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboExpiration.SelectedIndexChanged
        lvwChain.Items.Clear()
        For Each tRow As TypeChainRow In ShownRows()
            Dim asFields As New List(Of String)(ContractFields(tRow.oCall))
            asFields.Add(tRow.fStrike.ToString("0.00"))
            asFields.AddRange(ContractFields(tRow.oPut))
            lvwChain.Items.Add(New ListViewItem(asFields.ToArray))
        Next
    End Sub

    ''' <summary>
    ''' The calls and puts of the chosen strikes (all the expiration's without a choice) join the
    ''' focus list: the selected group, or the group the window was opened for.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        Dim colRows As List(Of TypeChainRow) = ShownRows()
        Dim nAdded As Integer
        If lvwChain.SelectedIndices.Count > 0 Then colRows = lvwChain.SelectedIndices.Cast(Of Integer).Select(Function(n) colRows(n)).ToList
        For Each tRow As TypeChainRow In colRows
            For Each oContract As IOptionContract In New IOptionContract() {tRow.oCall, tRow.oPut}
                If oContract IsNot Nothing AndAlso goOTProcessCallback.AddOptionSymbolToFocusList(oContract.Contract.Symbol, mbAddToSelectedGroup, msGroup) Then nAdded += 1
            Next
        Next
        lblStatus.Text = TL("%1 options added to the focus list.", CStr(nAdded))
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
