' Embeds a variables editor and lets the user edit TradeScope settings: template, input variables,
' outlook, price anchor, price unit, ATR period and outlook bin settings. Initialize fills the
' template list from the TradeScope folder, loads the given values into the controls and records
' them as a baseline. Picking another template runs Initialize again, with defaults or with the
' template's stored values. The host should call ValidateInput before GetValues, which reads the
' values back from the controls. Dirty compares the controls against the baseline and also reads a
' flag that the event handlers set for changes the controls can't show.
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modAITypes

Friend Class ctlTradeScope
    Inherits ZenveLor.ctlBase
#Region "Member Variables"
    Dim msProject As String
    Dim msVBABaseName As String
    Dim msUniqueID As String 'for the strategy find confirm
    Dim msStrategyPath As String
    ''' <summary>
    ''' Bin settings for the outlook measurement; cmdBins edits them in place, and GetValues hands
    ''' them back.
    ''' </summary>
    Dim mtBinSettings As TypeBinSettings
    ''' <summary>
    ''' mnOutlook, mnATRPeriods, mnScopeAnchor and mnPriceUnit hold the values from the last
    ''' Initialize call; DirtyControls compares the controls against them.
    ''' </summary>
    Dim mnOutlook As Integer
    Dim mnATRPeriods As Integer
    Dim mnScopeAnchor As CTradeScope.enuScopeAnchor
    Dim mnPriceUnit As enuPriceUnit
    ''' <summary>
    ''' Last template applied; it is still Nothing during the first Initialize, which
    ''' cmbTemplates_SelectedIndexChanged uses to ignore selection changes made while the combo is
    ''' being filled.
    ''' </summary>
    Dim msTemplate As String
    ''' <summary>
    ''' In strategy mode the anchor is fixed to the current price and the anchor options are hidden.
    ''' </summary>
    Dim mbStrategy As Boolean
    ''' <summary>
    ''' Set by handlers for template, variable and bin edits, which DirtyControls can't detect from
    ''' the text boxes and option buttons.
    ''' </summary>
    Dim mbDirty As Boolean

    ''' <summary>
    ''' Raised after a trained TradeScope database has been imported into the strategy path, so the
    ''' host can react to the changed files.
    ''' </summary>
    Friend Event TradeScopeImported()
#End Region
#Region "Dialog Functions"

    Dim WithEvents ctlAIEditor1 As New ctlAIEditor

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub InitializeNSComponents()
        'Initalize ctlAIEditor
        ctlAIEditor1.SetControlSize(lblctlAIEditor)
    End Sub

    Protected Overrides Sub TranslateForm()
        ToolTip1.SetToolTip(cmdVariableBins, TL("Edit the Binning Method for the selected Variable."))
        ToolTip1.SetToolTip(cmdBins, TL("Edit the Binning Method for the Outlook Measurement."))
    End Sub

    Friend Sub Initialize(ByVal sProject As String, ByVal sVBABaseName As String, ByVal sTemplate As String, ByVal colVariables As Collection, ByVal nOutlook As Integer, ByVal nScopeAnchor As CTradeScope.enuScopeAnchor, ByVal nPriceUnit As enuPriceUnit, ByVal nATRPeriod As Integer, ByVal tBinSettings As TypeBinSettings, ByVal bStrategy As Boolean, ByVal sStrategyPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        msProject = sProject
        msVBABaseName = sVBABaseName
        ' Keeps the text before the first underscore, e.g. "12_Scope" gives "12"; a base name with
        ' no underscore makes Substring(0, -1) throw ArgumentOutOfRangeException.
        msUniqueID = msVBABaseName.Substring(0, msVBABaseName.IndexOf("_"))
        msStrategyPath = sStrategyPath

        'Set the combo from teh assigned template
        'Collect the list of tempaltes from the appPath
        Dim sPath As String = VelnoMex.modAppUtils.AppPath & "\TradeScope\"
        ' When the TradeScope folder is missing, only "None" is offered and the remaining
        ' values are still loaded.
        If System.IO.Directory.Exists(sPath) = False Then
            cmbTemplates.Items.Clear()
            cmbTemplates.Items.Add("None")
            cmbTemplates.SelectedItem = "None"
            msTemplate = "None"
        Else
            Dim asFiles() As String = System.IO.Directory.GetFiles(sPath, "*.otd")
            Dim asTemplates() As String 'Collection of template names
            Dim bInTemplates As Boolean
            Dim i As Integer
            cmbTemplates.Items.Clear()
            cmbTemplates.Items.Add("None")
            If asFiles Is Nothing = False Then
                ReDim asTemplates(asFiles.Length - 1)
                For i = 0 To asFiles.Length - 1
                    asTemplates(i) = System.IO.Path.GetFileNameWithoutExtension(asFiles(i))
                    cmbTemplates.Items.Add(asTemplates(i))
                    ' Matching ignores case, and sTemplate takes the file's own casing so that
                    ' SelectedItem matches the combo entry exactly.
                    If String.Compare(sTemplate, asTemplates(i), True) = 0 Then
                        bInTemplates = True
                        sTemplate = asTemplates(i)
                    End If
                Next
            End If
            ' An unknown template falls back to the one named after the project, but only outside
            ' strategy mode; otherwise it falls back to "None". With no .otd files, asTemplates is
            ' an empty array and the fallback is "None".
            If bInTemplates = False Then
                'Verify the Project has an available template
                If bStrategy = False AndAlso asTemplates.Contains(sProject) Then
                    sTemplate = sProject
                Else
                    sTemplate = "None"
                End If
            End If
            ' This assignment raises cmbTemplates_SelectedIndexChanged, which exits because
            ' msTemplate is either still Nothing or already equal to the selected name.
            cmbTemplates.SelectedItem = sTemplate
            msTemplate = sTemplate
        End If

        mtBinSettings = tBinSettings
        ctlAIEditor1.Initialize(colVariables, sProject, sVBABaseName, False, modAITypes.enuAIType.enuTradeScope, False, False, True, False, Nothing)
        ctlAIEditor1.EnableCopyPaste = False
        mnOutlook = nOutlook
        txtOutlook.Text = nOutlook.ToString
        mbStrategy = bStrategy
        If mbStrategy Then
            lblDays.Text = "Days"
            optOpen.Visible = False
            optPriorClose.Visible = False
            optCurrentPrice.Visible = False
            mnScopeAnchor = CTradeScope.enuScopeAnchor.enuCurrentPrice
        Else
            mnScopeAnchor = nScopeAnchor
        End If
        Select Case mnScopeAnchor
            Case CTradeScope.enuScopeAnchor.enuPreviousClose
                optPriorClose.Checked = True
            Case CTradeScope.enuScopeAnchor.enuOpen
                optOpen.Checked = True
            Case CTradeScope.enuScopeAnchor.enuCurrentPrice
                optCurrentPrice.Checked = True
        End Select
        cmbUnit.Items.Clear()
        cmbUnit.Items.Add("ATR") 'index zero - enumeration 1
        cmbUnit.Items.Add("Percent") 'index one - enumeration 2
        cmbUnit.Items.Add("Points") 'index two - enumeration 3
        mnPriceUnit = nPriceUnit
        'Set the unit combo (ATR index 1 and enumeration 1)
        cmbUnit.SelectedIndex = nPriceUnit - 1
        mnATRPeriods = nATRPeriod
        txtPeriods.Text = nATRPeriod.ToString
        mtBinSettings = tBinSettings
        ' The fields above are now the baseline, so nothing counts as changed until the user edits
        ' something.
        mbDirty = False
    End Sub

    Friend Sub GetValues(ByRef sTemplate As String, ByRef colVariables As Collection, ByRef nOutlook As Integer, ByRef nScopeAnchor As CTradeScope.enuScopeAnchor, ByRef nPriceUnit As enuPriceUnit, ByRef nATRPeriod As Integer, ByRef tBinSettings As TypeBinSettings)
        sTemplate = cmbTemplates.SelectedItem.ToString
        ctlAIEditor1.GetValues(colVariables)
        ' Relies on an implicit string-to-integer conversion, so non-numeric text throws;
        ' ValidateInput guards this.
        nOutlook = txtOutlook.Text
        ' The first checked option wins; if none is checked, nScopeAnchor keeps whatever value the
        ' caller passed in.
        Select Case True
            Case optPriorClose.Checked = True
                nScopeAnchor = CTradeScope.enuScopeAnchor.enuPreviousClose
            Case optOpen.Checked = True
                nScopeAnchor = CTradeScope.enuScopeAnchor.enuOpen
            Case optCurrentPrice.Checked = True
                nScopeAnchor = CTradeScope.enuScopeAnchor.enuCurrentPrice
        End Select
        nPriceUnit = cmbUnit.SelectedIndex + 1
        ' Read even when txtPeriods is disabled because the unit isn't ATR.
        nATRPeriod = txtPeriods.Text
        tBinSettings = mtBinSettings
    End Sub

    Friend Function ValidateInput() As Boolean
        Dim colVariables As Collection

        ctlAIEditor1.GetValues(colVariables)
        If colVariables Is Nothing OrElse colVariables.Count < 1 Then
            MsgBox(TL("Enter Variables for analysis!"), MsgBoxStyle.Exclamation, TL("Invalid Outlook"))
            Return False
        End If
        'Validate Outlook
        If IsNumeric(txtOutlook.Text) = False OrElse CInt(txtOutlook.Text) <= 0 Then
            MsgBox(TL("Outlook must be a positive numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid Outlook"))
            Return False
        End If
        'Verify the valid bin settings
        If IsNumeric(txtPeriods.Text) = False OrElse CInt(txtPeriods.Text) <= 1 Then
            MsgBox(TL("The ATR Period must be a numeric value greater than one!"), MsgBoxStyle.Exclamation, TL("Invalid Bins"))
            Return False
        End If
        Return True
    End Function

    Private Sub cmbTemplates_SelectedIndexChanged() Handles cmbTemplates.SelectedIndexChanged
        Dim sMessage As String = String.Empty
        Try
            Dim sTemplate As String = cmbTemplates.SelectedItem.ToString
            ' Skips re-selecting the current template; this also stops the recursion when the
            ' nested Initialize below sets SelectedItem again.
            If msTemplate Is Nothing OrElse msTemplate = sTemplate Then Exit Sub
            ' Updated before Initialize runs so that the nested selection event sees the same name
            ' and exits.
            msTemplate = sTemplate
            ' "None" resets to defaults: no variables, outlook 5, ATR unit with period 5, five
            ' equal-sample bins, and the anchor set to the current price in strategy mode or the
            ' previous close otherwise.
            If String.Compare(msTemplate, "None", True) = 0 Then
                Dim tBinSettings As TypeBinSettings
                With tBinSettings
                    .nBinningMethod = modAITypes.enuBinningMethod.enuEqualSamples 'Fill up an equal number of bins
                    .nNumBinsSamples = 5
                    .fMinBin = 0
                    .fMaxBin = 100
                    .nNumBinsSize = 5
                    .sCustomBoundaries = "20, 50, 80"
                End With
                'Initialize with blank settings
                Initialize(msProject, msVBABaseName, msTemplate, New Collection, 5, IIf(mbStrategy, CTradeScope.enuScopeAnchor.enuCurrentPrice, CTradeScope.enuScopeAnchor.enuPreviousClose), enuPriceUnit.enuPriceUnitATR, 5, tBinSettings, mbStrategy, msStrategyPath, Nothing)
            Else
                'Fill the values from the related template
                Dim os As New CTradeScope(sTemplate, "", False)
                os.Initialize(False)
                os.Template = sTemplate
                Initialize(msProject, msVBABaseName, msTemplate, os.Variables, os.Outlook, os.Anchor, os.PriceUnit, os.ATRPeriod, os.BinSettings, mbStrategy, msStrategyPath, Nothing)
                ' Import is offered only in strategy mode and only for a template that is already
                ' trained; it copies into msStrategyPath under msUniqueID.
                If mbStrategy AndAlso os.Trained(True) Then
                    If MsgBox(TL("Do you want to import the TradeScope previously-run database, along with its settings?\n\nThis operation cannot be undone."), MsgBoxStyle.YesNo, TL("Import TradeScope")) = MsgBoxResult.Yes Then
                        os.ImportTrainedScope(os.Path, msStrategyPath, msUniqueID)
                        RaiseEvent TradeScopeImported()
                    End If
                End If
            End If
            ' Set after Initialize because Initialize clears mbDirty; without this the template
            ' switch would not count as a change.
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try
    End Sub

  Private Sub ctlAIEditor1_AddNewInput() Handles ctlAIEditor1.AddNewInput
    Dim sMessage As String = String.Empty
    Try
      ' Adding an input changes the variable collection, which DirtyControls doesn't compare.
      mbDirty = True
    Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMessage)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
    End Try
  End Sub

    Private Sub cmbUnit_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUnit.SelectedIndexChanged
        Dim sMessage As String = String.Empty
        Try
            ' Only the ATR unit (index 0) uses a period count.
            txtPeriods.Enabled = cmbUnit.SelectedIndex = 0
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try
    End Sub

    Private Sub cmdBins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBins.Click
        Dim sMessage As String = String.Empty
        Try
            Dim frmBinSettings As New frmBinSettings
            frmBinSettings.Initialize(mtBinSettings, True)
            ' mtBinSettings and the dirty flag change only when the dialog returns OK; Cancel
            ' leaves both untouched.
            If frmBinSettings.ShowDialog = DialogResult.OK Then
                frmBinSettings.GetValues(mtBinSettings)
                mbDirty = True
            End If
            frmBinSettings.Dispose()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try
    End Sub

    Private Sub cmdVariableBins_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVariableBins.Click
        Dim sMessage As String = String.Empty
        Try
            Dim colVariables As Collection
            Dim colNewVariables As Collection
            Dim nIndex As Integer
            Dim i As Integer
            Dim frmBinSettings As frmBinSettings
            Dim tSettings As TypeBinSettings
            'Get the selected variable
            Dim anSelected() As Integer = ctlAIEditor1.GetSelection
            ' Exactly one variable must be selected; Nothing or more than one shows a warning.
            If anSelected Is Nothing OrElse anSelected.Length > 1 Then
                MsgBox(TL("Select one Variable!"), MsgBoxStyle.Exclamation, TL("Invalid Selection"))
            Else
                'Update the settings for the selected variable
                ctlAIEditor1.GetValues(colVariables)
                ' Used directly as a Collection index, which VB Collections treat as 1-based.
                nIndex = anSelected(0)
                Dim tInput As modAIUtils.TypeInput = CType(colVariables(nIndex), modAIUtils.TypeInput)
                frmBinSettings = New frmBinSettings
                frmBinSettings.Initialize(CType(colVariables(nIndex), modAIUtils.TypeInput).tBinSettings, False)
                If frmBinSettings.ShowDialog = DialogResult.OK Then
                    frmBinSettings.GetValues(tSettings)
                    tInput.tBinSettings.SetValues(tSettings)
                    'repopulate the collection
                    colNewVariables = New Collection
                    For i = 1 To colVariables.Count
                        If i = nIndex Then
                            colNewVariables.Add(tInput)
                        Else
                            colNewVariables.Add(colVariables(i))
                        End If
                    Next
                    ctlAIEditor1.InitData(colNewVariables, True)
                    mbDirty = True
                End If
                frmBinSettings.Dispose()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMessage)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, True)
        End Try
    End Sub

    Public ReadOnly Property Dirty() As Boolean
        Get
            ' Computed on every read from the current control state rather than cached.
            Return DirtyControls()
        End Get
    End Property

    ''' <summary>
    ''' Each check keeps bDirty True once it is set, so one changed value makes the result True.
    ''' </summary>
    Private Overloads Function DirtyControls() As Boolean
        Dim bDirty As Boolean
        ' Compared numerically, so "5.0" still equals 5 and is not dirty. Non-numeric text
        ' counts as a change.
        If mbDirty = False AndAlso IsNumeric(txtOutlook.Text) AndAlso CSng(txtOutlook.Text) = mnOutlook Then
            bDirty = False
        Else
            bDirty = True
        End If
        ' The anchor is skipped in strategy mode because its options are hidden and fixed to the
        ' current price.
        If mbStrategy = False Then
            Select Case mnScopeAnchor
                Case CTradeScope.enuScopeAnchor.enuPreviousClose
                    If bDirty = False AndAlso optPriorClose.Checked Then
                        bDirty = False
                    Else
                        bDirty = True
                    End If
                Case CTradeScope.enuScopeAnchor.enuOpen
                    If bDirty = False AndAlso optOpen.Checked Then
                        bDirty = False
                    Else
                        bDirty = True
                    End If
                Case CTradeScope.enuScopeAnchor.enuCurrentPrice
                    If bDirty = False AndAlso optCurrentPrice.Checked Then
                        bDirty = False
                    Else
                        bDirty = True
                    End If
            End Select
        End If
        ' e.g. a baseline of Percent (2) expects combo index 1.
        If bDirty = False AndAlso CType(cmbUnit.SelectedIndex, Single) = (mnPriceUnit - 1) Then
            bDirty = False
        Else
            bDirty = True
        End If
        ' Compared even when the unit isn't ATR and the box is disabled.
        If bDirty = False AndAlso IsNumeric(txtPeriods.Text) AndAlso CSng(txtPeriods.Text) = mnATRPeriods Then
            bDirty = False
        Else
            bDirty = True
        End If
        Return bDirty
    End Function


#End Region
End Class
