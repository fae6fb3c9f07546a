Imports ZenveLor.modLocalize

''' <summary>
''' Lists the networks for each symbol type and remembers which tab was shown last.
''' </summary>
Friend Class ctlBlockARM2R3
    Inherits ZenveLor.ctlBase

    Private msPath As String
    Private msUniqueID As String

    Protected Overrides Sub TranslateForm()
        'Form translation
        lblStocks.Text = TL("Available Networks")
        lblFunds.Text = TL("Available Networks")
        lblFutures.Text = TL("Available Networks")
        tabStocks.Text = TL("Stocks")
        TabFutures.Text = TL("Futures")
        TabFunds.Text = TL("Funds")

        'Tooltips
        ToolTip1.SetToolTip(Me.lstNetworksStocks, TL("List of available stocks networks."))
        ToolTip1.SetToolTip(Me.lstNetworksFutures, TL("List of available futures networks."))
        ToolTip1.SetToolTip(Me.lstNetworksFunds, TL("List of available funds networks."))

    End Sub

    ''' <summary>
    ''' Saves only once Initialize has set both path and ID; Len of Nothing is 0, so an earlier call
    ''' writes nothing.
    ''' </summary>
    Friend Sub Terminate()
        'Finish processing the information submitted by the user.
        'Validate in terminate and if the validation fails, cancel.

        If (Len(msPath) > 0) And (Len(msUniqueID) > 0) Then
            'Save last active tab.
            ' These values are initially read in the Initialize method now.
            '  ARM2 R3 is the last block to initialize!
            Dim cINIUserInfo As New VelnoMex.CIni(msPath, msUniqueID)
            ' Same section and key that Initialize reads, so this tab is shown again next time.
            cINIUserInfo.SaveData("General", "LastARM2TabDisplayed", tabSymbolType.SelectedIndex)
            cINIUserInfo.Dispose()
        End If

    End Sub

    Friend Sub Initialize(ByVal sPath As String, _
                          ByVal sUniqueID As String, _
                          ByVal colStocks As ArrayList, _
                          ByVal colFutures As ArrayList, _
                          ByVal colFunds As ArrayList)

        Dim cINIUserInfo As New VelnoMex.CIni(sPath, sUniqueID)
        msPath = sPath
        msUniqueID = sUniqueID
        ' Defaults to 0, the Stocks tab, when nothing has been saved yet.
        tabSymbolType.SelectedIndex = cINIUserInfo.LoadData("General", "LastARM2TabDisplayed", 0)
        cINIUserInfo.Dispose()
        'Populate the stuff here since we won't have access to DB once the screen is started.
        lstNetworksStocks.Items.Clear()
        ' The collection is read only when authorized, so it must not be Nothing then; an empty
        ' one shows a placeholder.
        If goSecurity.AuthorizedARM2Stocks() Then
            'Add the networks.
            If colStocks.Count = 0 Then lstNetworksStocks.Items.Add(TL("No networks found!")) Else lstNetworksStocks.Items.AddRange(colStocks.ToArray)
        Else
            ' An unauthorized tab is disabled and its list holds only the message, which
            ' SelectionMode None keeps from being selected.
            tabStocks.Enabled = False
            lstNetworksStocks.Items.Add(TL("Not authorized for Stocks!"))
        End If
        lstNetworksFutures.Items.Clear()
        If goSecurity.AuthorizedARM2Futures() Then
            'Add the networks.
            If colFutures.Count = 0 Then lstNetworksFutures.Items.Add(TL("No networks found!")) Else lstNetworksFutures.Items.AddRange(colFutures.ToArray)
        Else
            TabFutures.Enabled = False
            lstNetworksFutures.Items.Add(TL("Not authorized for Futures!"))
        End If
        lstNetworksFunds.Items.Clear()
        If goSecurity.AuthorizedARM2Funds() Then
            'Add the networks.
            If colFunds.Count = 0 Then lstNetworksFunds.Items.Add(TL("No networks found!")) Else lstNetworksFunds.Items.AddRange(colFunds.ToArray)
        Else
            TabFunds.Enabled = False
            lstNetworksFunds.Items.Add(TL("Not authorized for Funds!"))
        End If
    End Sub

    Friend Sub GetValues()
    End Sub


    ''' <summary>
    ''' Validates the user's input/selection; returning True if good input, False otherwise.
    ''' </summary>
    Friend Function ValidateInput() As Boolean
        ' This block takes no input to check, so validation always passes.
        Return True
    End Function

End Class
