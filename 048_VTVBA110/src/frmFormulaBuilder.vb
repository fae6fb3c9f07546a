' Provides a formula editing dialog. The user edits formula text in an embedded editor control and
' inserts text from a building-blocks toolbox or from operator quick-insert buttons. When the host
' supplies a timeframe list, the user can also pick a symbol, a timeframe and a trading session.
' The host calls one of the Initialize overloads; they chain down to Initialize(title, userType),
' which restores settings from an INI file, and the Closing handler writes those settings back.
' msAppliedFormulaText holds the last applied text. It is compared with the editor text to enable
' Apply and to decide whether closing asks about unapplied changes. User actions reach the host
' only through the events, each carrying a FormulaBuilderEventArgs snapshot.
Imports System.Runtime.InteropServices

Imports VelnoMex
Imports VelnoMex.modAppUtils

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize

Imports Editor
Imports Editor.Document

Partial Public Class frmFormulaBuilder
    Inherits ZenveLor.frmBase

#Region "EVENT DECLARATIONS"
    ''' <summary>
    ''' Every raise site builds the arguments from the same seven values: FormulaText, Description,
    ''' IsDirty, Symbol, Timeframe, UseCurrentSessionOnly and TradingSession. Each snapshot is taken
    ''' at the moment the event is raised.
    ''' </summary>
    Public Event ApplyButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event OKButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event CancelButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event SaveToLibraryClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event SaveButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event SaveAsButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
#End Region

#Region "CLASS LEVEL VARIABLES"
    ''' <summary>
    ''' Declared WithEvents so the DocumentChanged and Changed handlers bind to whatever instance is
    ''' assigned here. AddEditorControl creates it only while the field is still Nothing.
    ''' </summary>
    Private WithEvents txtTechnicalFormulaIDE As Editor.TextEditorControl

    'FORMULA
    Private mnDeactiveFlag As Integer
    ''' <summary>
    ''' Baseline text, set by the FormulaText setter, OK and Apply. DocumentChanged compares it with
    ''' the editor text to enable Apply. Closing compares trimmed copies to decide whether to
    ''' prompt. Example: baseline "A&gt;B" and editor "A&gt;B " differ for Apply, but match after
    ''' trimming, so closing asks nothing.
    ''' </summary>
    Private msAppliedFormulaText As String
    Private msDescription As String
    ''' <summary>
    ''' Set True by every editor Changed event and by every insertion, and cleared at the end of
    ''' Initialize. The form reads it only to fill event arguments.
    ''' </summary>
    Private mbIsDirty As Boolean
    ''' <summary>
    ''' When True, Closing skips the apply-changes prompt. cmdCancel_Click sets it, and the host can
    ''' set it through SkipMessageOnClose.
    ''' </summary>
    Private mbCloseNoMessage As Boolean

    ''' <summary>
    ''' Only stored and returned through LongCondition; nothing else in this form reads it.
    ''' </summary>
    Private mbLongCondition As Boolean
    ''' <summary>
    ''' The same path goes to CIni and to ctlBuildingBlocks in both Initialize and SaveSettings, so
    ''' settings are read from and written to one location.
    ''' </summary>
    Private msINI_PATH As String
#End Region

#Region "PUBLIC PROPERTIES"
    Public Property SetApplyButton() As Boolean
        Get
            ' Every getter and handler follows this pattern. sNativeInfo is handed to
            ' FilterNativeException inside the When clause. The Catch runs only if that filter
            ' returns True; otherwise the exception keeps propagating. The log text appends
            ' sNativeInfo after the managed stack trace.
            Dim sNativeInfo As String = String.Empty
            Try
                ' Reports whether Apply is currently enabled. DocumentChanged overwrites this
                ' state whenever the document changes relative to the applied baseline.
                SetApplyButton = cmdApply.Enabled
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            ' Setters have no Try block, so a failure here reaches the caller directly.
            cmdApply.Enabled = Value
        End Set
    End Property

    Public Property LongCondition() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LongCondition = mbLongCondition
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            mbLongCondition = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the live editor text. The setter also resets the applied baseline, so newly
    ''' loaded text does not count as an unapplied change.
    ''' </summary>
    Public Property FormulaText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FormulaText = txtTechnicalFormulaIDE.Text
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As String)
            ' The baseline is assigned before the editor text. If assigning the editor text raises
            ' DocumentChanged, the comparison then sees equal strings and leaves Apply disabled.
            msAppliedFormulaText = Value
            txtTechnicalFormulaIDE.Text = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Description = msDescription
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As String)
            ' Writing the box raises txtDescription_TextChanged, which routes typed text back
            ' through this setter. This keeps msDescription and the box in step whichever side
            ' changes first.
            txtDescription.Text = Value
            msDescription = Value
        End Set
    End Property

    Public Property ShowSaveToLibraryButton() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowSaveToLibraryButton = cmdSaveToLibrary.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            cmdSaveToLibrary.Visible = Value
        End Set
    End Property

    Public Property ShowTimeframes() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowTimeframes = cmbTimeframe.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            ' The combo and its label are always shown or hidden together.
            cmbTimeframe.Visible = Value
            lblTimeframe.Visible = Value
        End Set
    End Property

    Public Property ShowSymbolButton() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowSymbolButton = cmdSymbol.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            cmdSymbol.Visible = Value
            ' When the symbol button is hidden, the timeframe label takes its left edge and the
            ' combo sits 10 pixels right of the label. Example: cmdSymbol.Left 200 and a label 60
            ' wide put the label at 200 to 260 and the combo at Left 270.
            If Not Value Then
                ' Move the timeframe controls next to...where the symbol button would have been
                lblTimeframe.Left = cmdSymbol.Left
                cmbTimeframe.Left = lblTimeframe.Right + 10
            End If
        End Set
    End Property

    Public Property ShowApplyButton() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowApplyButton = cmdApply.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            cmdApply.Visible = Value
        End Set
    End Property

    Public Property IsDirty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IsDirty = mbIsDirty
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            mbIsDirty = Value
        End Set
    End Property

#Region "CHARTPROPERTIES"
    ''' <summary>
    ''' The symbol changes only when the cmdSymbol dialog returns OK or the host assigns it. It is
    ''' passed out in every event snapshot.
    ''' </summary>
    Public Property Symbol As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Symbol = msSymbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As String)
            msSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Seeded by InitializeWithTimeframes and replaced whenever the user picks another combo entry.
    ''' </summary>
    Public Property Timeframe As CPeriod
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Timeframe = moTimeframe
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As CPeriod)
            moTimeframe = Value
        End Set
    End Property

    Dim msSymbol As String
    ''' <summary>
    ''' moTimeframes is the list offered in cmbTimeframe. When it is Nothing, Initialize hides the
    ''' settings frame and enlarges both group boxes instead.
    ''' </summary>
    Dim moTimeframes As IList(Of CPeriod)
    Dim moTimeframe As CPeriod

    ''' <summary>
    ''' Read live from the checkbox each time, so the value reflects the box at the moment an event
    ''' snapshot is built.
    ''' </summary>
    Public ReadOnly Property UseCurrentSessionOnly As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                UseCurrentSessionOnly = chkCurrentSessionOnly.Checked
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Precedence is pre-market, then post-market, then RTH. RTH is therefore also returned when no
    ''' option is checked at all.
    ''' </summary>
    Public ReadOnly Property TradingSession As enuTradingSession
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If optPreMarket.Checked Then
                    TradingSession = enuTradingSession.enuPreMarket
                    Exit Property
                ElseIf optPostMarket.Checked Then
                    TradingSession = enuTradingSession.enuPostMarket
                    Exit Property
                Else
                    TradingSession = enuTradingSession.enuRTH
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
#End Region

    Public Property SkipMessageOnClose() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SkipMessageOnClose = mbCloseNoMessage
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            mbCloseNoMessage = Value
        End Set
    End Property


#End Region

#Region "PUBLIC INITIALIZE METHODS"
    ''' <summary>
    ''' Stores the period list, the current period and the session controls before delegating,
    ''' because Initialize(title, userType) reads moTimeframes and moTimeframe to fill the combo.
    ''' The symbol button is disabled in this mode. A Nothing list yields bShowTimeframes False, and
    ''' the settings frame collapses.
    ''' </summary>
    Public Sub InitializeWithTimeframes(ByVal sFormTitle As String, _
                                        ByVal sFormulaText As String, _
                                        ByVal bShowSaveToLibraryButton As Boolean, _
                                        ByVal oTimeframes As IList(Of CPeriod), _
                                        ByVal oCurrentTimeframe As CPeriod, _
                                        ByVal bUseCurrentSessionOnly As Boolean, _
                                        ByVal nMarketSession As enuTradingSession, _
                                        ByVal enuUserType As Editor.Enums.UserType)
        Dim sNativeInfo As String = String.Empty
        Try
            moTimeframes = oTimeframes
            moTimeframe = oCurrentTimeframe
            chkCurrentSessionOnly.Visible = True
            pnlTradingSession.Visible = True
            cmdSymbol.Enabled = False
            chkCurrentSessionOnly.Checked = bUseCurrentSessionOnly
            ' Each option is checked only when nMarketSession equals its value. A value matching
            ' none leaves all three unchecked, and TradingSession then reports RTH.
            optRTH.Checked = (nMarketSession = enuTradingSession.enuRTH)
            optPreMarket.Checked = (nMarketSession = enuTradingSession.enuPreMarket)
            optPostMarket.Checked = (nMarketSession = enuTradingSession.enuPostMarket)

            ' Both paths into Initialize(title, userType) end with ShowTimeframes recomputed from
            ' moTimeframes. The flag passed here therefore matters only until that call.
            Initialize(sFormTitle, sFormulaText, bShowSaveToLibraryButton, (Not oTimeframes Is Nothing), enuUserType)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shortcut for callers without a timeframe list. It uses user type ValviRo and leaves
    ''' moTimeframes as it is, so the layout follows whatever list an earlier call stored.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String, ByVal sFormulaText As String, ByVal bShowSaveToLibraryButton As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            Initialize(sFormTitle, sFormulaText, bShowSaveToLibraryButton, False, Editor.Enums.UserType.ValviRo)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets only the title and user type. Formula text and Save To Library visibility keep their
    ''' current values.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String)
        Dim sNativeInfo As String = String.Empty
        Try
            Initialize(sFormTitle, Editor.Enums.UserType.ValviRo)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Formula text is set first, so the baseline already matches the editor before any layout work
    ''' runs.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String, ByVal sFormulaText As String, ByVal bShowSaveToLibraryButton As Boolean, ByVal bShowTimeframes As Boolean, ByVal enuUserType As Editor.Enums.UserType)
        Dim sNativeInfo As String = String.Empty
        Try
            FormulaText = sFormulaText
            ShowSaveToLibraryButton = bShowSaveToLibraryButton
            ShowTimeframes = bShowTimeframes
            Initialize(sFormTitle, enuUserType)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Every overload ends here. This method restores the window position and insert options from
    ''' the INI file, sets the title, clears the description and fills or collapses the timeframe
    ''' area. It then wires the quick-insert buttons, initializes the building-blocks control and
    ''' clears the dirty flag.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String, ByVal enuUserType As Editor.Enums.UserType)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oIni As CIni
            Dim sPreviousToolboxCategory As String
            Dim nIndex As Integer

            ' Each LoadData call passes its third argument as the default for that key. The
            ' defaults are: long names False, parameters True, code only False and category "All".
            oIni = New CIni(msINI_PATH, "INI")
            oIni.RestoreFormPosition(Me, Me.Name, Me.Location, Me.Size)
            ' Assigning these checkboxes raises their CheckedChanged handlers, which push each
            ' value into ctlBuildingBlocks. The same values are passed again explicitly to its
            ' Initialize call below.
            chkLongNames.Checked = oIni.LoadData("FormulaBuilder", "InsertLongNames", False)
            chkInsertParams.Checked = oIni.LoadData("FormulaBuilder", "InsertParams", True)
            chkCodeOnly.Checked = oIni.LoadData("FormulaBuilder", "InsertCodeOnly", False)
            sPreviousToolboxCategory = oIni.LoadData("FormulaBuilder", "ToolboxCategory", "All")

            Me.Text = sFormTitle
            ' Cleared on each initialization. Through the Description setter, this also empties
            ' txtDescription.
            Me.Description = ""
            ShowTimeframes = Not (moTimeframes Is Nothing)
            cmbTimeframe.Items.Clear()
            If Not moTimeframes Is Nothing Then
                For nIndex = 0 To moTimeframes.Count - 1
                    ' ListItem pairs each CPeriod with its translated description.
                    ' cmbTimeframe_SelectedIndexChanged unpacks oData back into moTimeframe.
                    cmbTimeframe.Items.Add(New ListItem(moTimeframes(nIndex), moTimeframes(nIndex).DescriptionTL))

                    ' Periods are matched on Periodicity and Compression rather than by reference,
                    ' so an equal period held in a different object still selects. If several
                    ' entries match, the last one wins because the loop keeps going. Each
                    ' selection raises SelectedIndexChanged, which swaps moTimeframe for the
                    ' list's own instance.
                    If Not moTimeframe Is Nothing AndAlso _
                            moTimeframe.Periodicity = moTimeframes(nIndex).Periodicity AndAlso _
                            moTimeframe.Compression = moTimeframes(nIndex).Compression Then
                        cmbTimeframe.SelectedIndex = nIndex
                    End If
                Next
                ' When nothing matched, or no current period was given, the first timeframe is
                ' selected.
                If cmbTimeframe.SelectedIndex < 0 Then
                    cmbTimeframe.SelectedIndex = 0
                End If
            Else
                ' The hidden frame's space is given to both group boxes: each moves to the frame's
                ' Top and grows by its height. Example: frame Top 10 and Height 50, box Top 70 and
                ' Height 300, gives the box Top 10 and Height 350.
                fraSettings.Visible = False
                grpTechnicalFormula.Top = fraSettings.Top
                grpTechnicalFormula.Height += fraSettings.Height
                grpFormulaBuildingBlocks.Top = fraSettings.Top
                grpFormulaBuildingBlocks.Height += fraSettings.Height

                ' Reparented to the form so its visibility no longer depends on its former
                ' container. It is then placed at cmdSymbolPos's location. Clicks on cmdSymbolPos
                ' itself are routed to cmdApply_Click.
                cmdSymbol.Parent = Me
                cmdSymbol.Left = cmdSymbolPos.Left
                cmdSymbol.Top = cmdSymbolPos.Top
            End If

            ' Paired with RemoveQuickInsertEventHandlers, which runs in Closing.
            AddQuickInsertEventHandlers()
            ctlBuildingBlocks.Initialize(sPreviousToolboxCategory, chkLongNames.Checked, chkInsertParams.Checked, msINI_PATH, True, True, True, True, enuUserType)
            ' Runs after ctlBuildingBlocks.Initialize because it reads the category that call
            ' restores.
            CheckForCodeOnly()

            ' Cleared last because setting the formula text and checkboxes earlier may raise
            ' editor change events that set it.
            mbIsDirty = False
            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region

#Region "PUBLIC METHODS"
    ''' <summary>
    ''' Switches the form to save mode. The editor takes the bounds of lblEditorSizeSaveAs, the
    ''' description is shown and Apply, OK and Save To Library are hidden. Save As becomes the
    ''' Enter-key button. Its caption decides which event cmdSaveAs_Click raises.
    ''' </summary>
    Public Sub ChangeToSaveUI(ByVal sSaveButtonText As String, ByVal sSaveToolTip As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ResizeEditorControl(txtTechnicalFormulaIDE, lblEditorSizeSaveAs)

            txtDescription.Visible = True
            cmdSaveToLibrary.Visible = False
            cmdApply.Visible = False
            cmdOK.Visible = False
            cmdSaveAs.Visible = True

            ' The caption is translated with TL before storage. cmdSaveAs_Click compares this
            ' translated caption against the literal "Save".
            cmdSaveAs.Text = TL(sSaveButtonText)
            ToolTip1.SetToolTip(cmdSaveAs, TL(sSaveToolTip))

            lblDescription.Visible = True
            Me.AcceptButton = cmdSaveAs
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns to apply mode with the editor bounds taken from lblEditorSizePrimary. Save To
    ''' Library is hidden here as well, whatever the earlier setting was.
    ''' </summary>
    Public Sub ChangeToRegularUI()
        Dim sNativeInfo As String = String.Empty
        Try
            ResizeEditorControl(txtTechnicalFormulaIDE, lblEditorSizePrimary)

            txtDescription.Visible = False
            cmdSaveToLibrary.Visible = False
            cmdApply.Visible = True
            cmdOK.Visible = True
            cmdSaveAs.Visible = False

            lblDescription.Visible = False
            Me.AcceptButton = cmdOK
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The Nothing check prevents adding a second editor if this runs twice. The control goes into
    ''' grpTechnicalFormula and takes its bounds from lblEditorSizePrimary.
    ''' </summary>
    Private Sub AddEditorControl()
        If txtTechnicalFormulaIDE Is Nothing Then
            txtTechnicalFormulaIDE = New Editor.TextEditorControl(True, VelnoMex.modAppUtils.AppPath, msLanguageDll, True, True)

            grpTechnicalFormula.Controls.Add(txtTechnicalFormulaIDE)
            InitializeEditorControl(txtTechnicalFormulaIDE, lblEditorSizePrimary)

            txtTechnicalFormulaIDE.Show()
        End If
    End Sub

    ''' <summary>
    ''' Anchored on all four sides so the editor grows with its group box. Bounds come from the
    ''' guide label, and the scroll margin is computed afterwards from those bounds.
    ''' </summary>
    Public Sub InitializeEditorControl(ByRef txtIDEControl As Editor.TextEditorControl, ByRef lblSizeGuide As Label)
        Dim sNativeInfo As String = String.Empty
        Try
            With txtIDEControl
                .Anchor = (AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right)
                .AllowDrop = True
                .IsIconBarVisible = False

                'This is the place to resize the editor control based on label size
                ResizeEditorControl(txtIDEControl, lblSizeGuide)

                .ShowVRuler = True
                .TabStop = False
                .TextEditorProperties.VerticalRulerRow = 599
                .ShowHRuler = False
                .ShowVRuler = True

                'Enable Intellisense for regular mode
                .Intellisense()

                .ShowLineNumbers = False
                .AutoScrollMargin = New System.Drawing.Size(0, 0)
                ' Uses the size just copied from the guide label. CInt rounds half to even, so a
                ' 401 by 200 editor gets margins of 200 and 100.
                .SetAutoScrollMargin(CInt(.Width / 2), CInt(.Height / 2))

            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The guide label acts as a layout placeholder. Location is copied as-is in parent
    ''' coordinates, so the label and editor need the same parent for the positions to line up.
    ''' </summary>
    Public Sub ResizeEditorControl(ByRef txtIDEControl As Editor.TextEditorControl, ByRef lblSizeGuide As Label)
        Dim sNativeInfo As String = String.Empty
        Try
            txtIDEControl.Location = lblSizeGuide.Location
            txtIDEControl.Size = lblSizeGuide.Size
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region


#Region "QUICK INSERT SUPPORT"
    ''' <summary>
    ''' All these buttons share QuickInsert, which inserts the button's own caption. The list here
    ''' must stay identical to the one in RemoveQuickInsertEventHandlers.
    ''' </summary>
    Private Sub AddQuickInsertEventHandlers()
        AddHandler cmdAdd.Click, AddressOf QuickInsert
        AddHandler cmdSubtract.Click, AddressOf QuickInsert
        AddHandler cmdMultiply.Click, AddressOf QuickInsert
        AddHandler cmdDivide.Click, AddressOf QuickInsert

        AddHandler cmdLessThan.Click, AddressOf QuickInsert
        AddHandler cmdLessThanEqual.Click, AddressOf QuickInsert
        AddHandler cmdEquals.Click, AddressOf QuickInsert
        AddHandler cmdGreaterThanEqual.Click, AddressOf QuickInsert
        AddHandler cmdGreaterThan.Click, AddressOf QuickInsert

        AddHandler cmdAND.Click, AddressOf QuickInsert
        AddHandler cmdOR.Click, AddressOf QuickInsert
    End Sub

    Private Sub RemoveQuickInsertEventHandlers()
        RemoveHandler cmdAdd.Click, AddressOf QuickInsert
        RemoveHandler cmdSubtract.Click, AddressOf QuickInsert
        RemoveHandler cmdMultiply.Click, AddressOf QuickInsert
        RemoveHandler cmdDivide.Click, AddressOf QuickInsert

        RemoveHandler cmdLessThan.Click, AddressOf QuickInsert
        RemoveHandler cmdLessThanEqual.Click, AddressOf QuickInsert
        RemoveHandler cmdEquals.Click, AddressOf QuickInsert
        RemoveHandler cmdGreaterThanEqual.Click, AddressOf QuickInsert
        RemoveHandler cmdGreaterThan.Click, AddressOf QuickInsert

        RemoveHandler cmdAND.Click, AddressOf QuickInsert
        RemoveHandler cmdOR.Click, AddressOf QuickInsert
    End Sub
#End Region

    Public Function AddBuildingBlocks(ByRef colFormulaBuildingBlocks As System.Collections.SortedList) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' A thin pass-through; the sorted list is handed on to ctlBuildingBlocks as it is.
            ctlBuildingBlocks.AddBuildingBlocks(colFormulaBuildingBlocks)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Private Sub QuickInsert(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim btnQuickInsert As Button

            ' The sender is assumed to be one of the quick-insert buttons. Changing a caption
            ' changes the text it inserts.
            btnQuickInsert = sender
            InsertBuildingBlock(btnQuickInsert.Text)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Has no Try block; failures surface in the calling handler's Catch. The text goes in at the
    ''' editor caret, focus returns to the editor so typing continues, and the form is marked dirty.
    ''' </summary>
    Private Sub InsertBuildingBlock(ByVal sInsertText As String)

        txtTechnicalFormulaIDE.InsertText(sInsertText)
        txtTechnicalFormulaIDE.Focus()
        IsDirty = True
    End Sub

    ''' <summary>
    ''' Writes back the same section and keys that Initialize reads, so renaming a key on one side
    ''' only loses that setting. The category comes from ctlBuildingBlocks, so the last viewed
    ''' category is restored next time.
    ''' </summary>
    Private Sub SaveSettings()
        Dim oIni As CIni

        oIni = New CIni(msINI_PATH, "INI")
        oIni.SaveFormPosition(Me, Me.Name)
        oIni.SaveData("FormulaBuilder", "InsertLongNames", chkLongNames.Checked)
        oIni.SaveData("FormulaBuilder", "InsertParams", chkInsertParams.Checked)
        oIni.SaveData("FormulaBuilder", "InsertCodeOnly", chkCodeOnly.Checked)
        oIni.SaveData("FormulaBuilder", "ToolboxCategory", ctlBuildingBlocks.Category)
        oIni.Dispose()

        ctlBuildingBlocks.SaveSettings(msINI_PATH)
    End Sub

    ''' <summary>
    ''' Apply is enabled only while the document text differs from the baseline. String.CompareTo
    ''' compares by the current culture, so this test is not the trimmed equality used in Closing. A
    ''' document with Nothing as its text enables Apply whenever the baseline is non-empty.
    ''' </summary>
    Private Sub txtTechnicalFormulaIDE_DocumentChanged(ByVal sender As Object, ByVal e As DocumentEventArgs) Handles txtTechnicalFormulaIDE.DocumentChanged
        Dim sNativeInfo As String = String.Empty
        Try
            If Not e.Document.TextContent Is Nothing Then
                cmdApply.Enabled = (e.Document.TextContent.CompareTo(msAppliedFormulaText) <> 0)
            Else
                cmdApply.Enabled = (msAppliedFormulaText.Length > 0)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub frmFormulaBuilder_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Dim sNativeInfo As String = String.Empty
        Try
            'Make sure the focus is set on the Editor when activating the form
            txtTechnicalFormulaIDE.Focus()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the three replies. Yes raises OKButtonClick with DialogResult OK; No raises
    ''' CancelButtonClick with DialogResult Cancel; Cancel stops the close. Only a close that
    ''' actually proceeds removes the quick-insert handlers and saves settings.
    ''' </summary>
    Private Sub frmFormulaBuilder_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim sNativeInfo As String = String.Empty
        Try
            If Not mbCloseNoMessage Then
                ' Both sides are trimmed, so edits that only add leading or trailing whitespace
                ' never trigger the prompt.
                If msAppliedFormulaText.Trim <> Me.FormulaText.Trim Then
                    Dim nResult As System.Windows.Forms.DialogResult

                    nResult = MessageBox.Show(TL("Do you want to apply changes to this formula?"), Me.Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    Select Case nResult
                        Case System.Windows.Forms.DialogResult.Yes
                            RaiseEvent OKButtonClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
                            Me.DialogResult = System.Windows.Forms.DialogResult.OK
                        Case System.Windows.Forms.DialogResult.No
                            RaiseEvent CancelButtonClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
                            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
                        Case System.Windows.Forms.DialogResult.Cancel
                            ' Setting e.Cancel keeps the form open. DialogResult None ensures a
                            ' ShowDialog caller does not receive a result for the aborted close.
                            e.Cancel = True
                            Me.DialogResult = System.Windows.Forms.DialogResult.None
                            txtTechnicalFormulaIDE.Focus()
                            Exit Sub
                    End Select
                End If
            End If

            ' Reached when closing goes ahead, whether or not the prompt was shown.
            RemoveQuickInsertEventHandlers()
            SaveSettings()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            ' KeyData equal to Keys.Tab means Tab without modifiers, so Shift+Tab is not handled
            ' here. Focus moves forward among tab stops, including nested controls, wrapping at
            ' the end. The editor is excluded so Tab there stays with the editor.
            If e.KeyData = Keys.Tab And Not Me.ActiveControl Is txtTechnicalFormulaIDE Then
                Me.SelectNextControl(Me.ActiveControl, True, True, False, True)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' The baseline is updated before the event is raised, so a later Closing sees no
            ' difference and does not prompt.
            msAppliedFormulaText = Me.FormulaText
            RaiseEvent OKButtonClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApply.Click, cmdSymbolPos.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' The event goes out first, and the baseline is updated only after the handler
            ' returns. Apply stays enabled until the next DocumentChanged recomputes it.
            RaiseEvent ApplyButtonClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
            msAppliedFormulaText = Me.FormulaText
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' The flag must be set before DialogResult. Assigning DialogResult to a modal form
            ' starts the close, and the Closing handler then skips the prompt while still saving
            ' settings.
            mbCloseNoMessage = True
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            RaiseEvent CancelButtonClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
            Me.Hide()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdSaveToLibrary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveToLibrary.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' Empty or whitespace-only formulas are refused, and focus returns to the editor so
            ' the user can type.
            If Me.FormulaText.Trim.Length = 0 Then
                MessageBox.Show("The formula text must not be empty when saving.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtTechnicalFormulaIDE.Focus()
                Exit Sub
            End If
            RaiseEvent SaveToLibraryClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Keeps msDescription equal to the visible text, so event snapshots carry what the
            ' user typed.
            Description = txtDescription.Text
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveAs.Click
        Dim sNativeInfo As String = String.Empty
        Try
            If Me.FormulaText.Trim.Length = 0 Then
                MessageBox.Show("The formula text must not be empty when saving.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtTechnicalFormulaIDE.Focus()
                Exit Sub
            End If
            ' The comparison is case-sensitive against the literal "Save". Any other caption,
            ' including a lowercase "save" or a translated word, raises SaveAsButtonClick.
            If String.Compare(cmdSaveAs.Text, "Save") <> 0 Then
                RaiseEvent SaveAsButtonClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
            Else
                RaiseEvent SaveButtonClick(Me, New FormulaBuilderEventArgs(FormulaText, Description, IsDirty, Symbol, Timeframe, UseCurrentSessionOnly, TradingSession))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


    Private Sub txtTechnicalFormulaIDE_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTechnicalFormulaIDE.Changed
        Dim sNativeInfo As String = String.Empty
        Try
            ' Any editor change marks the form dirty. Only Initialize clears the flag again.
            IsDirty = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ctlBuildingBlocks_InsertSelectedBlock(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlBuildingBlocks.InsertSelectedBlock
        Dim sNativeInfo As String = String.Empty
        Try
            ' Both this event and the Insert button insert ctlBuildingBlocks.InsertText through
            ' the same path.
            InsertBuildingBlock(ctlBuildingBlocks.InsertText)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdInsertBlock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInsertBlock.Click
        Dim sNativeInfo As String = String.Empty
        Try
            InsertBuildingBlock(ctlBuildingBlocks.InsertText)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


    Private Sub chkLongNames_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLongNames.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Each of these three checkboxes pushes its state straight into ctlBuildingBlocks.
            ' SaveSettings stores the same states under matching INI keys.
            ctlBuildingBlocks.InsertLongNames = chkLongNames.Checked
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub chkInsertParams_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInsertParams.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ctlBuildingBlocks.InsertParameters = chkInsertParams.Checked
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub chkCodeOnly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCodeOnly.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ctlBuildingBlocks.InsertCodeOnly = chkCodeOnly.Checked
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdSymbol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSymbol.Click
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oChartSymbols As frmSymbolsInput
            ' The dialog is seeded with the current symbol. Symbol is replaced only on OK, and the
            ' dialog is closed and disposed either way.
            oChartSymbols = New frmSymbolsInput(Symbol)
            If oChartSymbols.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Symbol = oChartSymbols.Symbol
            End If
            oChartSymbols.Close()
            oChartSymbols.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmbTimeframe_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbTimeframe.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Also fires while Initialize fills the combo. moTimeframe then ends up as the list's
            ' own CPeriod instance.
            moTimeframe = CType(CType(cmbTimeframe.SelectedItem, ListItem).oData, CPeriod)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ctlBuildingBlocks_CategoryChanged(ByVal sNewCategory As String) Handles ctlBuildingBlocks.CategoryChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' The code-only option depends on the category, so its visibility is re-evaluated on
            ' every category change.
            CheckForCodeOnly()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub CheckForCodeOnly()
        ' Visible only for the "Criteria Library" category, compared without regard to case. A
        ' hidden checkbox keeps its checked state and is still saved.
        chkCodeOnly.Visible = (String.Compare(ctlBuildingBlocks.Category, "Criteria Library", True) = 0)
        ctlBuildingBlocks.CheckColumnSettings()
    End Sub

    ''' <summary>
    ''' Captions and tooltips pass through TL. cmdSaveAs gets only a tooltip here; its caption is
    ''' set by ChangeToSaveUI.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        cmdOK.Text = ZenveLor.modLocalize.TL("OK")
        cmdCancel.Text = ZenveLor.modLocalize.TL("Cancel")
        cmdApply.Text = ZenveLor.modLocalize.TL("Apply")
        cmdSaveToLibrary.Text = ZenveLor.modLocalize.TL("Save To Libary")
        cmdInsertBlock.Text = ZenveLor.modLocalize.TL("Insert")
        chkCodeOnly.Text = ZenveLor.modLocalize.TL("Insert Code Only")
        chkInsertParams.Text = ZenveLor.modLocalize.TL("Insert Parameters")
        chkLongNames.Text = ZenveLor.modLocalize.TL("Insert Long Names")

        grpTechnicalFormula.Text = ZenveLor.modLocalize.TL("Formula")
        grpFormulaBuildingBlocks.Text = ZenveLor.modLocalize.TL("Insert Formula Building Blocks")

        ToolTip1.SetToolTip(cmdOK, ZenveLor.modLocalize.TL("Apply the changes to the formula and close."))
        ToolTip1.SetToolTip(cmdCancel, ZenveLor.modLocalize.TL("Cancel the changes to the formula and close."))
        ToolTip1.SetToolTip(cmdApply, ZenveLor.modLocalize.TL("Apply changes to the formula."))
        ToolTip1.SetToolTip(cmdSaveToLibrary, ZenveLor.modLocalize.TL("Save to the Criteria Library."))
        ToolTip1.SetToolTip(cmdInsertBlock, ZenveLor.modLocalize.TL("Insert the selected Building Block into the current formula."))
        ToolTip1.SetToolTip(cmdSaveAs, ZenveLor.modLocalize.TL("Save the changes to the formula."))
        ToolTip1.SetToolTip(chkCodeOnly, ZenveLor.modLocalize.TL("Check to add only the formula code instead of the named function."))
        ToolTip1.SetToolTip(chkInsertParams, ZenveLor.modLocalize.TL("Check to insert the default parameters for Formula Building Blocks."))
        ToolTip1.SetToolTip(chkLongNames, ZenveLor.modLocalize.TL("Check to insert the long name for Formula Building Blocks."))
    End Sub

    Private Sub optRTH_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optRTH.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' These handlers ignore the Checked value, so each one runs on both check and uncheck.
            ' RTH enables the session-only box, while pre-market and post-market disable it.
            chkCurrentSessionOnly.Enabled = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub optPreMarket_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPreMarket.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Current-session-only applies just to regular hours, so it is disabled while
            ' pre-market is the selected session.
            chkCurrentSessionOnly.Enabled = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub optPostMarket_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPostMarket.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Same rule as pre-market: the session-only option is disabled for post-market.
            chkCurrentSessionOnly.Enabled = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub


End Class
