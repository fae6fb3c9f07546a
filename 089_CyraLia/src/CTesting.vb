' Runs self-tests of the charting user interface, its translated forms and the measurement
' objects. Every check adds to the caller's ByRef lNumTests and lNumFailed totals, and when
' bErrorOnFailure is set it also throws. The chart-options test collects a dotted key for every
' named control on the form. For each testable control it uses a pair of delegates: one sets a
' value, the form is closed so the value is saved into the template, and a reopened form must show
' the value again. Entry points that change a shared chart template serialize it into a CIni first
' and restore it in Finally. Exceptions are handled only when FilterNativeException accepts them,
' and are then logged with the native information.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports VTProcess110
Imports VTIndi110
Imports VTGraphs110

''' <summary>
''' Exposed to COM with a fixed class ID and interface ID. Each public test method takes the
''' caller's running test and failure counters ByRef and only ever adds to them.
''' </summary>
<ComClass("ED6C4E57-30A7-4A2F-B9BD-34C53C4C2464", "E846A6DD-6B28-4589-A261-E2454B6D43E2")> _
Public Class CTesting

    ''' <summary>
    ''' Setter for one round of TestChartOptionsControl. nIndex picks the value for that round, oFrm
    ''' lets colour and grid setters refresh the form's tabs, and nType tells the grid setter which
    ''' column to read.
    ''' </summary>
    Private Delegate Sub DelegateSetValueFunc(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
    ''' <summary>
    ''' Checker paired with a setter. It gets only the control found again on the reopened form, and
    ''' returns True when that control shows the value the setter wrote for the same nIndex.
    ''' </summary>
    Private Delegate Function DelegateCompareValueFunc(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean

    ''' <summary>
    ''' Fills four name-to-ProgID lists and runs the edit-properties form test over each. The
    ''' indicator and cloud lists are opened with parameter editing on, the pattern and community
    ''' lists with it off, and line-style editing is on for all four.
    ''' </summary>
    Public Sub TestEditPropertiesForAllPlots(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
        ' Passed to the exception filter, then appended to the stack text in the log.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim colIndicators As SortedList
            Dim colPatterns As SortedList
            Dim colCommunity As SortedList
            Dim colCloud As SortedList

            'Indicators, Systems
            goVotingEngineLib.GetSDKCollections(colPatterns, colIndicators, colCloud)
            'Patterns
            goPatternMgr.GetSDKCollections(colCommunity)

            TestEditPropertiesForPlotCollection(bErrorOnFailure, lNumTests, lNumFailed, colIndicators, True, True)
            TestEditPropertiesForPlotCollection(bErrorOnFailure, lNumTests, lNumFailed, colCloud, True, True)
            TestEditPropertiesForPlotCollection(bErrorOnFailure, lNumTests, lNumFailed, colPatterns, False, True)
            TestEditPropertiesForPlotCollection(bErrorOnFailure, lNumTests, lNumFailed, colCommunity, False, True)

            ' Clears the status text that TestEditPropertiesForPlotCollection set for each plot.
            goProcess.ProcessMajor = ""

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Only exceptions that FilterNativeException accepts are handled here. Any other
            ' exception, including the one thrown for a failed plot when bErrorOnFailure is set,
            ' passes on to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    ''' <summary>
    ''' Each entry of colPlots is one test. The value is a ProgID used to create a throwaway
    ''' plottable, and the key is the display name used in the status and log text. A failure is
    ''' counted only when frmPlottable.Initialize throws, and the plottable and form are disposed
    ''' after each entry that does not end in a rethrow.
    ''' </summary>
    Private Sub TestEditPropertiesForPlotCollection(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByVal colPlots As SortedList, ByVal bEditParameters As Boolean, ByVal bEditLineStyles As Boolean)
        Dim lID As Integer
        Dim sID As String
        Dim sProgID As String
        Dim oPlottable As CPlottableBase
        Dim frmPlottableSettings As frmPlottable


        For lID = 0 To colPlots.Count - 1
            lNumTests = lNumTests + 1

            sProgID = CStr(colPlots.GetByIndex(lID)) 'ProgID of plottable
            sID = CStr(colPlots.GetKey(lID)) 'Name of plottable
            goProcess.ProcessMajor = "Testing: Edit plot properties: " & sID

            'now use the ProgID to create a temporary plottable
            oPlottable = CVotingEngineLib.CreatePlottableObject(sProgID)

            frmPlottableSettings = New frmPlottable
            Try
                ' The same flag is passed for both parameter arguments, so here the two are always
                ' on or off together.
                frmPlottableSettings.Initialize(oPlottable, bEditParameters, bEditParameters, bEditLineStyles, gcolAllIndicatorObjects)
            Catch oException As Exception
                Log("TestEditPropertiesForPlotCollection: errors on: " & sID & " (" & sProgID & ")")
                lNumFailed = lNumFailed + 1
                If bErrorOnFailure Then
                    ' The original exception is kept as the inner exception, so its details reach
                    ' the log.
                    Throw New SystemException("TestEditPropertiesForPlotCollection: errors on: " & sID, oException)
                End If
            End Try
            oPlottable.Dispose()

            frmPlottableSettings.Dispose()
        Next lID

    End Sub

    ''' <summary>
    ''' Drives frmChartOptions against the named template. It first runs the clone/save check on a
    ''' new template and takes a snapshot of the current one. It then opens the form, visits every
    ''' tab, collects the dotted keys of all named controls and seeds the colour labels. Finally it
    ''' runs TestChartOptionsControl for each testable control type. Because the form saves every
    ''' change into sTemplate, the Finally block puts back the default-template name and the
    ''' template content.
    ''' </summary>
    Public Sub TestChartOptions(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByVal sTemplate As String)
        Dim sNativeInfo As String = String.Empty
        Dim asChartControls() As String
        Dim asIgnoreList() As String
        Dim nNumControls As Integer
        Dim bVELVOTRO As Boolean
        Dim lID As Integer
        Dim oTemplateBefore As CIni = Nothing
        Dim sDefaultBefore As String = Nothing
        Try
            Dim oFrm As frmChartOptions
            Dim oControl As Control


            'Create an array with all controls that have to be tested
            ReDim asIgnoreList(0)
            ' Matched against the full dotted key, so only a control with exactly this path, a
            ' direct child of the form, is skipped.
            asIgnoreList(0) = "cmbTemplates"

            'Add test for Cloning and Saving templates
            Dim oTemplate As New CChartTemplate
            ' Runs the clone and load/save round trips on a newly built template before any form
            ' touches the real one. This adds two tests.
            TestTemplateCloneSave(oTemplate, bErrorOnFailure, lNumTests, lNumFailed)

            ' The template as it was, to restore at the end (the options form saves each change).
            sDefaultBefore = goChartTemplateMgr.DefaultTemplate
            oTemplateBefore = New CIni
            ' The template is serialized before the form is created, so the restore in Finally
            ' gets the content as it was on entry.
            goChartTemplateMgr.GetTemplate(sTemplate, False).SaveEx(oTemplateBefore)

            oFrm = New frmChartOptions
            oFrm.Init(goChartTemplateMgr, _
                      goChartTemplateMgr.GetTemplate(sTemplate, False), _
                      AppPath() & "\OT.otd", _
                      CChartTemplateMgr.enuTemplateCategory.enuDefault, _
                      enuMode.Test)

            'if the following test fails, we've either changed the way the charting option
            'frm is composed or we never really completed this test.
            If oFrm.tabsMain.Controls.Count <> 7 Then
                ' A changed tab count counts as a failure without raising lNumTests.
                lNumFailed = lNumFailed + 1
                If bErrorOnFailure Then
                    Throw New Exception("TestChartOptionsControls: Incomplete test! Number of tabs changed")
                End If
            End If

            'Show all pages (a tab is normally only visible when selected)
            For lID = 0 To oFrm.tabsMain.TabCount - 1
                oFrm.tabsMain.SelectedIndex = lID
            Next


            ' Fills asChartControls with dotted keys and sets nNumControls to how many were added.
            ' Both start empty, and AddControls grows the array.
            Call AddControls(oFrm.Controls, "", asChartControls, nNumControls)

            ' Only the filled slots are sorted. A parent's key is a prefix of its children's keys,
            ' so each parent sorts ahead of its children, and the test order does not depend on
            ' the designer's control order.
            System.Array.Sort(asChartControls, 0, nNumControls)

            'We update the colors ourselves for performance. When the color scheme is set to
            '"Rainbow", we would create 104 color pickers et al. if we didn't do this, during
            'initialize, handling each color change. That causes us to wait for a long time 
            'when opening the chart options for several plots (eg with an indicator with many 
            'lines - or just many indicators). Now, we set the color scheme to None so that 
            'the chart options is filled in only with the default colors based on our selection
            'in the color scheme combo.
            oFrm.cmbColorScheme.Text = oFrm.enuChartColorSchemeToString(enuChartColorScheme.enuChartColorSchemeNormal)
            ' Gives each colour label a distinct opaque colour before the tests. For index lID the
            ' value is &HFF000000 + lID*256 + lID*65536, so red and green both equal lID and blue
            ' is 0. For example, lID = 2 gives alpha FF, red 02, green 02, blue 00. Only labels
            ' whose name contains "Color" qualify, and the colour-scheme label is excluded.
            For lID = 0 To nNumControls - 1
                oControl = Me.GetControl(oFrm.Controls, asChartControls(lID))
                If TypeOf oControl Is Label Then
                    If InStr(CType(oControl, Label).Name, "Color", CompareMethod.Text) > 0 _
                    AndAlso InStr(CType(oControl, Label).Name, "lblColorScheme", CompareMethod.Text) = 0 Then
                        CType(oControl, Label).BackColor = Color.FromArgb(&HFF000000 + (lID * 256) + ((lID * 256) * 256))
                    End If
                End If
            Next lID
            'Now just update the color tab AFTER we manually set the color label backcolor
            oFrm.UpdateColorsTab()

            For lID = 0 To nNumControls - 1
                oControl = Me.GetControl(oFrm.Controls, asChartControls(lID))
                ' Statistics combos are recognised by a tabStatistics segment in their key. They
                ' use the stats setter, which never selects item 0, and they get an empty ignore
                ' list.
                If InStr(asChartControls(lID), "tabStatistics", CompareMethod.Text) > 0 And TypeOf oControl Is ComboBox Then
                    ' Only the first statistics combo runs through all its items. bVELVOTRO then
                    ' limits each later one to 3 rounds.
                    Call TestChartOptionsControl(bErrorOnFailure, lNumTests, lNumFailed, sTemplate, asChartControls(lID), New String() {}, False, CInt(IIf(bVELVOTRO, 3, CType(oControl, ComboBox).Items.Count)), AddressOf SetValueFuncComboBoxRTStats, AddressOf CompareValueFuncComboBoxRTSTats, enuPlotType.enuPlotTypeNone, oFrm, oControl)
                    bVELVOTRO = True
                ElseIf TypeOf oControl Is ComboBox Then
                    ' One round per item, so with nIndex Mod Items.Count each item is selected and
                    ' checked once. A combo with no items gets zero rounds.
                    Call TestChartOptionsControl(bErrorOnFailure, lNumTests, lNumFailed, sTemplate, asChartControls(lID), asIgnoreList, False, CType(oControl, ComboBox).Items.Count, AddressOf SetValueFuncComboBox, AddressOf CompareValueFuncComboBox, enuPlotType.enuPlotTypeNone, oFrm, oControl)
                ElseIf TypeOf oControl Is CheckBox Then
                    ' Two rounds: checked, then unchecked.
                    Call TestChartOptionsControl(bErrorOnFailure, lNumTests, lNumFailed, sTemplate, asChartControls(lID), asIgnoreList, False, 2, AddressOf SetValueFuncCheckBox, AddressOf CompareValueFuncCheckBox, enuPlotType.enuPlotTypeNone, oFrm, oControl)
                ElseIf TypeOf oControl Is Label Then
                    If InStr(CType(oControl, Label).Name, "Color", CompareMethod.Text) > 0 _
                    AndAlso InStr(CType(oControl, Label).Name, "lblColorScheme", CompareMethod.Text) = 0 Then
                        ' Three rounds, writing the colours for nIndex 0, 1 and 2 by the same
                        ' formula as the seeding loop above.
                        Call TestChartOptionsControl(bErrorOnFailure, lNumTests, lNumFailed, sTemplate, asChartControls(lID), asIgnoreList, False, 3, AddressOf SetValueFuncColorLabel, AddressOf CompareValueFuncColorLabel, enuPlotType.enuPlotTypeNone, oFrm, oControl)
                    End If
                ElseIf ((TypeOf oControl Is TabPage) _
                     OrElse (TypeOf oControl Is GroupBox)) Then
                ElseIf TypeOf oControl Is C1.Win.C1TrueDBGrid.C1TrueDBGrid AndAlso oControl Is oFrm.tdbIndicators Then
                    ' The grid's bound row count becomes the round count. The grid setter uses
                    ' view row nIndex \ 2 twice, enabled on the even round and disabled on the odd
                    ' one. bShowAllTabs is True here, so every reopened form has all its tabs
                    ' visited.
                    nNumControls = CType(oFrm.tdbIndicators.DataSource, DataTable).Rows.Count
                    Call TestChartOptionsControl(bErrorOnFailure, lNumTests, lNumFailed, sTemplate, asChartControls(lID), asIgnoreList, True, nNumControls, AddressOf SetValueFuncGrid, AddressOf CompareValueFuncGrid, enuPlotType.enuPlotTypeIndicator, oFrm, oControl)
                ElseIf TypeOf oControl Is C1.Win.C1TrueDBGrid.C1TrueDBGrid AndAlso oControl Is oFrm.tdbSystems Then
                    nNumControls = CType(oFrm.tdbSystems.DataSource, DataTable).Rows.Count
                    ' Same procedure for the systems grid. enuPlotTypeFilter makes the setter and
                    ' checker read the System column.
                    Call TestChartOptionsControl(bErrorOnFailure, lNumTests, lNumFailed, sTemplate, asChartControls(lID), asIgnoreList, True, nNumControls, AddressOf SetValueFuncGrid, AddressOf CompareValueFuncGrid, enuPlotType.enuPlotTypeFilter, oFrm, oControl)
                Else
                    ' Any other named control type is only logged and not counted as a test.
                    Call Log("TestChartOptions control '" & asChartControls(lID) & "' not tested.")
                End If
            Next lID

            ' oFrm is the form last created inside TestChartOptionsControl, because that method
            ' replaces the caller's form ByRef on every round.
            oFrm.Dispose()

            goProcess.ProcessMajor = ""

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when FilterNativeException accepts the exception. Otherwise the
            ' exception goes to the caller, and the Finally block below still runs.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            'Now restore the template and the default one (also when a check stopped the test)
            If Not oTemplateBefore Is Nothing Then
                ' The default-template name is put back before the template content is reloaded
                ' and saved. No restore happens if the snapshot was never taken.
                goChartTemplateMgr.DefaultTemplate = sDefaultBefore
                RestoreTemplate(goChartTemplateMgr.GetTemplate(sTemplate, False), oTemplateBefore)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens the chart options on oTemplate and calls TestDuplicateIndicator five times, expecting
    ''' each call to leave one more plot in the template. Any shortfall counts as failures: with 10
    ''' plots before and 13 after, 5 - 3 = 2 failures, and growth of five or more gives none. The
    ''' template is restored from its snapshot in Finally.
    ''' </summary>
    Public Sub TestDuplicatePlots(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByRef oTemplate As CChartTemplate)
        Dim sNativeInfo As String = String.Empty
        Dim oTemplateBefore As CIni = Nothing
        Try
            Dim colPlots As CPlotTemplateCollectionCore
            Dim lID As Integer
            Dim lNumPlotsStart As Integer
            Dim lNumPlotsEnd As Integer
            Dim oChartOptionsFrm As frmChartOptions
            Dim lNumOption As Integer

            ' The template as it was, put back at the end (the duplicates are the test's own).
            oTemplateBefore = New CIni
            oTemplate.SaveEx(oTemplateBefore)

            colPlots = New CPlotTemplateCollectionCore
            oTemplate.GetPlots(colPlots)
            ' Plot count taken before any form work; it is the base for the growth check.
            lNumPlotsStart = colPlots.Count
            colPlots.Dispose()

            'Now show the tab with Indicators
            'Create an instance of Chartoptions form
            oChartOptionsFrm = New frmChartOptions
            oChartOptionsFrm.Init(goChartTemplateMgr, oTemplate, AppPath() & "\OT.otd", CChartTemplateMgr.enuTemplateCategory.enuDefault, enuMode.Test)
            ' Every tab is selected once before switching to the indicators tab, as in
            ' TestChartOptions.
            For lID = 0 To oChartOptionsFrm.tabsMain.TabCount - 1
                oChartOptionsFrm.tabsMain.SelectedIndex = lID
            Next
            oChartOptionsFrm.tabsMain.SelectedIndex = 3 'Indicators

            Dim lNumDupFailed As Integer = 0

            For lNumOption = 0 To 4
                ' We test with uncheck and check an indicator several times
                oChartOptionsFrm.TestDuplicateIndicator()
            Next

            ' After the loop the counter is 5. It is added to lNumTests, and failures are added to
            ' lNumFailed below, so the caller's running totals are kept.
            lNumTests = lNumTests + lNumOption


            oTemplate.GetPlots(colPlots)
            lNumPlotsEnd = colPlots.Count
            colPlots.Dispose()
            oChartOptionsFrm.Dispose()


            'Check if there are no new plots created
            lNumDupFailed = lNumOption - (lNumPlotsEnd - lNumPlotsStart)

            If lNumDupFailed > 0 Then
                lNumFailed = lNumFailed + lNumDupFailed
                If bErrorOnFailure Then
                    Throw New Exception("TestDuplicatePlots: Failed number: " & lNumDupFailed.ToString)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            ' Restores only when the snapshot exists, so a failure before or inside SaveEx leaves
            ' the template as it is.
            If Not oTemplateBefore Is Nothing Then RestoreTemplate(oTemplate, oTemplateBefore)
        End Try
    End Sub

    ''' <summary>The template as it was before a test (its saved copy), kept in its file and shown again.</summary>
    Private Shared Sub RestoreTemplate(ByVal oTemplate As CChartTemplate, ByVal oSaved As CIni)
        ' Loads first and then saves, so the file holds the snapshot's content; Refresh then
        ' updates what is shown.
        oTemplate.Load(oSaved)
        oTemplate.Save()
        oTemplate.Refresh()
    End Sub

    ''' <summary>
    ''' Runs nCount rounds for the control at dotted key sKey, skipping any round in which the
    ''' control is disabled. Each round calls funcSetValue and closes and disposes the form so the
    ''' change is saved into sTemplate. It then rechecks clone and load/save on a copy, opens a new
    ''' form, finds the control again by key and calls funcCompareValue. lNumTests rises once per
    ''' control, plus two per round from TestTemplateCloneSave.
    ''' </summary>
    Private Sub TestChartOptionsControl(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByVal sTemplate As String, ByVal sKey As String, ByVal asIgnoreList() As String, ByVal bShowAllTabs As Boolean, ByVal nCount As Integer, ByVal funcSetValue As DelegateSetValueFunc, ByVal funcCompareValue As DelegateCompareValueFunc, ByVal nType As enuPlotType, ByRef oFrm As frmChartOptions, ByRef oControl As Control)
        Dim lID As Integer
        Dim i As Integer
        Dim oTemplateTest As CChartTemplate

        'Ignore certain controls
        For lID = 0 To asIgnoreList.Length - 1
            ' Case-insensitive match on the whole key.
            If (StrComp(sKey, asIgnoreList(lID), CompareMethod.Text) = 0) Then
                Exit Sub
            End If
        Next lID

        'Show all Tabs
        If bShowAllTabs Then
            ' Applied only when the caller asks; the same sweep is repeated on each reopened form.
            For i = 0 To oFrm.tabsMain.TabCount - 1
                oFrm.tabsMain.SelectedIndex = i
            Next i
        End If

        lNumTests = lNumTests + 1
        goProcess.ProcessMajor = "Testing: " & sKey

        For lID = 0 To nCount - 1
            If oControl.Enabled Then
                Call funcSetValue(lID, oControl, oFrm, nType)

                ' The value reaches the template only through the form, so the form is closed and
                ' disposed before the template is read back.
                oFrm.Close()
                oFrm.Dispose()

                ' A clone of the freshly saved template is checked, so each changed setting also
                ' goes through Clone and Load/Save.
                oTemplateTest = goChartTemplateMgr.GetTemplate(sTemplate, False).Clone
                Call TestTemplateCloneSave(oTemplateTest, bErrorOnFailure, lNumTests, lNumFailed)


                'genrate the form with the new template
                oFrm = New frmChartOptions
                oFrm.Init(goChartTemplateMgr, goChartTemplateMgr.GetTemplate(sTemplate, False), CStr(AppPath() & "\OT.otd"), CChartTemplateMgr.enuTemplateCategory.enuDefault, enuMode.Test)
                If bShowAllTabs Then
                    For i = 0 To oFrm.tabsMain.TabCount - 1
                        oFrm.tabsMain.SelectedIndex = i
                    Next
                End If

                ' The old control belonged to the disposed form, so it is looked up again by its
                ' dotted key on the new one. Because oControl is ByRef, the caller sees this new
                ' control too.
                oControl = Me.GetControl(oFrm.Controls, sKey)

                If Not (funcCompareValue(lID, oControl, nType)) Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then
                        Throw New Exception("TestChartOptionsControls: Control Load/Save failed: " & oControl.Name)
                    End If
                End If
            End If
        Next lID
    End Sub

    ''' <summary>
    ''' Makes two checks on oTemplate, each counted as a test. First, its clone must serialize to
    ''' the same CIni content as the original. Second, content saved by the original, loaded into a
    ''' new template and saved again must match the first save. A non-zero CompareTo marks a
    ''' difference.
    ''' </summary>
    Private Sub TestTemplateCloneSave(ByVal oTemplate As CChartTemplate, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
        Dim iniT1 As CIni 'Template 1
        Dim iniT2 As CIni 'Template 2
        Dim oTemplate2 As CChartTemplate

        'Test cloning
        Dim oTemplate1 As New CChartTemplate
        ' First clone template 1 to template 2
        lNumTests = lNumTests + 1

        iniT1 = New CIni
        iniT2 = New CIni

        oTemplate2 = oTemplate.Clone
        oTemplate.SaveEx(iniT1)
        oTemplate2.SaveEx(iniT2)

        'compare the two queues (this isn't a perfect compare, but is probably
        'sufficient for this test module)
        If iniT1.CompareTo(iniT2) <> 0 Then
            'there are differences
            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then
                Throw New Exception("TestTemplateCloneSave: Template.Clone is incomplete")
            End If
        End If

        'Now test saving to and from ini files
        lNumTests = lNumTests + 1

        iniT1 = New CIni
        iniT2 = New CIni

        oTemplate.SaveEx(iniT1)
        ' oTemplate1 was created new at the top and is used only for this round trip.
        oTemplate1.Load(iniT1)
        oTemplate1.SaveEx(iniT2)

        'compare the two queues (this isn't a perfect compare, but is probably
        'sufficient for this test module)
        If iniT1.CompareTo(iniT2) <> 0 Then
            'there are differences
            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then
                Throw New Exception("TestTemplateCloneSave: Template.Load/Save is incomplete")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the translation check on nine forms, creating, testing and disposing each one before
    ''' the next.
    ''' </summary>
    Public Sub TestFormTranslation(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oFrm As ZenveLor.frmBase

            oFrm = New frmCDKeys
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmConfirmReplace
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmDataPeriodsAdd
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmImportSettings
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmManageTemplates
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmPlottableSettings
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmTimeframes
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmStrategyNew
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

            oFrm = New frmToDoList
            TestTranslation(bErrorOnFailure, lNumTests, lNumFailed, oFrm)
            oFrm.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a marker text into every control that has text and lets the form's own
    ''' TestTranslation rewrite its texts. Any checked control still showing the marker counts as
    ''' untranslated. The name prefix starts with the form's name, for the path in the log.
    ''' </summary>
    Private Sub TestTranslation(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByVal oFrm As frmBase)
        Call TestTranslationSetText("zzz9823749823", oFrm)

        ' Now call the Translate function  (automatically generated & edited)
        oFrm.TestTranslation()

        Call TestTranslationTestText("zzz9823749823", oFrm, oFrm.Name & ".", bErrorOnFailure, lNumTests, lNumFailed)

    End Sub


    ''' <summary>
    ''' Recurses through all child controls. A control whose Text is empty keeps it and never gets
    ''' the marker, so it cannot fail the later check.
    ''' </summary>
    Private Sub TestTranslationSetText(ByVal sRandomText As String, ByVal oControl As Control)

        ' Don't test on labels with an empty name (like from picture boxes)
        If oControl.Text.Length > 0 Then
            oControl.Text = sRandomText
        End If

        For Each oControl In oControl.Controls
            Call TestTranslationSetText(sRandomText, oControl)
        Next oControl

    End Sub

    ''' <summary>
    ''' Each control outside the listed types counts as one test and fails when its Text still
    ''' equals the marker. The recursion sits outside the type check, so children of skipped types
    ''' such as panels and tab controls are still checked. sName grows into the dotted path used in
    ''' the log line, but the thrown message carries only the control's own name.
    ''' </summary>
    Private Sub TestTranslationTestText(ByVal sRandomText As String, ByVal oControl As Control, ByVal sName As String, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

        If Not ((TypeOf oControl Is TextBox) _
            OrElse (TypeOf oControl Is Panel) _
            OrElse (TypeOf oControl Is PictureBox) _
            OrElse (TypeOf oControl Is HScrollBar) _
            OrElse (TypeOf oControl Is VScrollBar) _
            OrElse (TypeOf oControl Is ComboBox) _
            OrElse (TypeOf oControl Is TabControl) _
            OrElse (TypeOf oControl Is C1.Win.C1TrueDBGrid.C1TrueDBGrid)) Then

            lNumTests = lNumTests + 1
            If oControl.Text = sRandomText Then
                'there are differences
                Call Log("TestTranslation: " & "Control(" & sName & oControl.Name & ")" & " not translated")
                lNumFailed = lNumFailed + 1
                If bErrorOnFailure Then
                    Throw New Exception("TestTranslation: " & "Control(" & oControl.Name & ")" & " not translated")
                End If
            End If
        End If


        For Each oControl In oControl.Controls
            Call TestTranslationTestText(sRandomText, oControl, sName & oControl.Name & ".", bErrorOnFailure, lNumTests, lNumFailed)
        Next oControl

    End Sub

    ''' <summary>
    ''' Round 0 checks the box and any later round clears it; with two rounds, both states go
    ''' through a save and reload.
    ''' </summary>
    Private Sub SetValueFuncCheckBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        CType(oControl, CheckBox).Checked = (nIndex = 0)
    End Sub

    ''' <summary>
    ''' True when the reloaded box has the state that round nIndex set.
    ''' </summary>
    Private Function CompareValueFuncCheckBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        CompareValueFuncCheckBox = (CType(oControl, CheckBox).Checked = (nIndex = 0))
    End Function

    ''' <summary>
    ''' Always checks the button, whatever nIndex is.
    ''' </summary>
    Private Sub SetValueFuncRadioButton(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        CType(oControl, RadioButton).Checked = True
    End Sub

    ''' <summary>
    ''' Passes whenever the reloaded button is checked.
    ''' </summary>
    Private Function CompareValueFuncRadioButton(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        CompareValueFuncRadioButton = CType(oControl, RadioButton).Checked
    End Function

    ''' <summary>
    ''' Round 0 writes "1" and any other round writes "2".
    ''' </summary>
    Private Sub SetValueFuncIntegerTextBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        CType(oControl, TextBox).Text = CStr(IIf(nIndex = 0, 1, 2))
    End Sub

    Private Function CompareValueFuncIntegerTextBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        CompareValueFuncIntegerTextBox = (CType(oControl, TextBox).Text = CStr(IIf(nIndex = 0, 1, 2)))
    End Function

    ''' <summary>
    ''' A fixed base date moved forward nIndex days, turned into text by CStr in the current
    ''' culture's format. The checker builds the text the same way, so setter and checker must run
    ''' under the same culture.
    ''' </summary>
    Private Sub SetValueFuncDateTextBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        CType(oControl, TextBox).Text = CStr(#1/1/2006#.AddDays(nIndex))
    End Sub

    Private Function CompareValueFuncDateTextBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        CompareValueFuncDateTextBox = (CType(oControl, TextBox).Text = CStr(#1/1/2006#.AddDays(nIndex)))
    End Function

    ''' <summary>
    ''' Wraps with Mod, so an nIndex past the last item starts again at item 0; with 3 items, nIndex
    ''' 4 selects item 1.
    ''' </summary>
    Private Sub SetValueFuncComboBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        CType(oControl, ComboBox).SelectedIndex = nIndex Mod CType(oControl, ComboBox).Items.Count
    End Sub

    Private Function CompareValueFuncComboBox(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        CompareValueFuncComboBox = (CType(oControl, ComboBox).SelectedIndex = (nIndex Mod CType(oControl, ComboBox).Items.Count))
    End Function

    ''' <summary>
    ''' Item 0 is never chosen. Round 0 maps to item 1 and later rounds use nIndex, so rounds 0 and
    ''' 1 both select item 1 and round 2 selects item 2.
    ''' </summary>
    Private Sub SetValueFuncComboBoxRTStats(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        CType(oControl, ComboBox).SelectedIndex = CInt(IIf(nIndex > 0, nIndex, 1))
    End Sub

    ''' <summary>
    ''' Uses the same mapping as the setter, so round 0 expects item 1.
    ''' </summary>
    Private Function CompareValueFuncComboBoxRTSTats(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        CompareValueFuncComboBoxRTSTats = (CType(oControl, ComboBox).SelectedIndex = CInt(IIf(nIndex > 0, nIndex, 1)))
    End Function

    ''' <summary>
    ''' Sets the colour scheme back to the normal scheme first, as TestChartOptions does before
    ''' seeding, then writes the round's colour. For example, nIndex 1 gives &amp;HFF010100: red 01,
    ''' green 01, blue 00.
    ''' </summary>
    Private Sub SetValueFuncColorLabel(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        With CType(oFrm, frmChartOptions)
            .cmbColorScheme.Text = .enuChartColorSchemeToString(enuChartColorScheme.enuChartColorSchemeNormal)
            CType(oControl, Label).BackColor = Color.FromArgb(&HFF000000 + (nIndex * 256) + ((nIndex * 256) * 256))

            ' Called after the BackColor change, in the same order as in TestChartOptions.
            .UpdateColorsTab()
        End With
    End Sub

    Private Function CompareValueFuncColorLabel(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        ' The comparison is made on the Integer from ToArgb, so alpha must match as well as the
        ' colour.
        CompareValueFuncColorLabel = (CType(oControl, Label).BackColor.ToArgb = &HFF000000 + (nIndex * 256) + ((nIndex * 256) * 256))
    End Function

    ''' <summary>
    ''' Picks the data row for round nIndex and sets its Enabled cell. The ProgID-sorted view gives
    ''' row nIndex \ 2; even rounds enable and odd rounds disable, so nIndex 4 and 5 turn view row 2
    ''' on and then off. Other plot types return without any change.
    ''' </summary>
    Private Sub SetValueFuncGrid(ByVal nIndex As Integer, ByVal oControl As Control, ByVal oFrm As Form, ByVal nType As enuPlotType)
        Dim tdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Dim oTable As DataTable
        Dim oView As DataView
        Dim sType As String
        Dim sProgID As String
        Dim lRow As Integer

        Select Case nType
            Case enuPlotType.enuPlotTypeIndicator
                sType = "Indicator"
            Case enuPlotType.enuPlotTypeFilter
                sType = "System"
            Case Else
                Exit Sub
        End Select

        tdbGrid = CType(oControl, C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        oTable = CType(tdbGrid.DataSource, DataTable)
        oView = New DataView(oTable, "", "ProgID ASC", DataViewRowState.CurrentRows)

        ' The view only fixes the order. The value read from the Indicator or System column is
        ' searched for below, which turns it into a position in the table's own row order for the
        ' bookmark.
        sProgID = CStr(oView.Item(nIndex \ 2).Item(sType))

        'Find the row
        For lRow = 0 To oTable.Rows.Count - 1
            If CStr(oTable.Rows.Item(lRow).Item(sType)) = sProgID Then
                Exit For
            End If
        Next lRow

        tdbGrid.Bookmark = lRow
        ' Edit mode is opened around the write to the Enabled column and closed again afterwards.
        tdbGrid.EditActive = True
        tdbGrid.Columns.Item("Enabled").Value = (nIndex Mod 2 = 0)
        tdbGrid.EditActive = False
        'Have to select the current bookmark, othertwise the selection
        'is lost when tdbGrid.EditActive is ser to False
        tdbGrid.SelectedRows.Clear()
        tdbGrid.SelectedRows.Add(lRow)

        Select Case nType
            Case enuPlotType.enuPlotTypeIndicator
                ' Refreshes the matching tab after the grid edit, before the form is closed.
                CType(oFrm, frmChartOptions).UpdateIndicatorsTab()
            Case enuPlotType.enuPlotTypeFilter
                CType(oFrm, frmChartOptions).UpdateSystemsTab()
        End Select

    End Sub

    ''' <summary>
    ''' Finds the row by the same rule as SetValueFuncGrid and expects Enabled to be True on even
    ''' rounds and False on odd ones. For an unknown plot type the function exits with its default
    ''' result, False.
    ''' </summary>
    Private Function CompareValueFuncGrid(ByVal nIndex As Integer, ByVal oControl As Control, ByVal nType As enuPlotType) As Boolean
        Dim tdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Dim oTable As DataTable
        Dim oView As DataView
        Dim sType As String
        Dim sProgID As String
        Dim lRow As Integer

        Select Case nType
            Case enuPlotType.enuPlotTypeIndicator
                sType = "Indicator"
            Case enuPlotType.enuPlotTypeFilter
                sType = "System"
            Case Else
                Exit Function
        End Select

        tdbGrid = CType(oControl, C1.Win.C1TrueDBGrid.C1TrueDBGrid)
        oTable = CType(tdbGrid.DataSource, DataTable)
        oView = New DataView(oTable, "", "ProgID ASC", DataViewRowState.CurrentRows)

        sProgID = CStr(oView.Item(nIndex \ 2).Item(sType))

        'Find the row
        For lRow = 0 To oTable.Rows.Count - 1
            If CStr(oTable.Rows.Item(lRow).Item(sType)) = sProgID Then
                Exit For
            End If
        Next lRow

        tdbGrid.Bookmark = lRow
        'Now test if enabled value is correct
        'return value
        CompareValueFuncGrid = (CBool(tdbGrid.Columns.Item("Enabled").Value) = (nIndex Mod 2 = 0))

    End Function

    ''' <summary>
    ''' Follows a dotted key one segment per level. The part before the first dot must name a direct
    ''' child of colControls, and the rest is looked up among that child's controls. Names must
    ''' match exactly and the first match wins; a missing segment at any level gives Nothing.
    ''' </summary>
    Private Function GetControl(ByVal colControls As Control.ControlCollection, ByVal sKey As String) As Control
        Dim lID As Integer
        Dim pos As Integer
        Dim sName As String

        pos = sKey.IndexOf(".")

        If pos < 0 Then
            sName = sKey
            sKey = ""
            For lID = 0 To colControls.Count - 1
                If colControls.Item(lID).Name = sName Then
                    GetControl = colControls.Item(lID)
                    Exit Function
                End If
            Next lID
        Else
            sName = sKey.Substring(0, pos)
            sKey = sKey.Substring(pos + 1)
            For lID = 0 To colControls.Count - 1
                If colControls.Item(lID).Name = sName Then
                    GetControl = Me.GetControl(colControls.Item(lID).Controls, sKey)
                    Exit Function
                End If
            Next lID
        End If

        GetControl = Nothing
    End Function

    ''' <summary>
    ''' Walks colControls depth first, appending sKey plus each control's name, then recurses with
    ''' that name and a dot as the new prefix. Unnamed controls are skipped together with everything
    ''' under them, so their children never get a key.
    ''' </summary>
    Private Sub AddControls(ByVal colControls As Control.ControlCollection, ByVal sKey As String, ByRef asID() As String, ByRef nNumControls As Integer)
        Dim oControl As Control

        For Each oControl In colControls
            If oControl.Name.Length > 0 Then 'The control have to have a name
                ' Grows the array by one slot per control; nNumControls is both the next free slot
                ' and the running count.
                ReDim Preserve asID(nNumControls)
                asID(nNumControls) = sKey & oControl.Name
                nNumControls = nNumControls + 1
                Call AddControls(oControl.Controls, sKey & oControl.Name & ".", asID, nNumControls)
            End If
        Next oControl
    End Sub


    ''' <summary>
    ''' Creates one measurement for each ProgID from goTransform. A creation that returns Nothing
    ''' counts as a failure; each created measurement goes through TestMeasurement and is then
    ''' disposed.
    ''' </summary>
    Public Sub TestMeasurements(ByVal oTestOT As IOTTesting, ByVal oSignalWatch As IOTSignalWatch, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sAllProgIds() As String
            Dim lID As Integer
            Dim oMeasure As CMeasurementBase

            sAllProgIds = goTransform.GetAllProgIDs

            For lID = 0 To UBound(sAllProgIds)
                lNumTests = lNumTests + 1

                oMeasure = goTransform.CreateMeasurement(sAllProgIds(lID))
                If oMeasure Is Nothing Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then
                        Throw New Exception("TestMeasurement: Can't create measurement: " & sAllProgIds(lID))
                    End If
                End If
                goProcess.DoEvents(False)

                If oMeasure IsNot Nothing Then
                    Call TestMeasurement(oMeasure, oTestOT, oSignalWatch, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)

                    oMeasure.Dispose()
                End If
            Next lID

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each of two dataset kinds (lID 0 and 1), the test does four things. It checks Transform
    ''' against TransformAll on many datasets, runs Transform and Plot on every bar, and checks that
    ''' Transform with its flag False yields no maximum. It then renders the world at a range of
    ''' date offsets. bSuccess records whether any round had both calls return True.
    ''' </summary>
    Public Sub TestMeasurement(ByVal oMeasure As CMeasurementBase, ByVal oTestOT As IOTTesting, ByVal oSignalWatch As IOTSignalWatch, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
        Dim sNativeInfo As String = String.Empty
        Dim afVals() As Single
        Dim bSuccess As Boolean
        Dim bStatus As Boolean
        Dim fMaxValue As Single
        Dim fMinValue As Single
        Try
            Dim lID As Integer
            Dim oIndiLib As New CIndicatorLib
            Dim oSystemPlot As New CSystemPlot
            Dim oDP As CNSDPBase
            Dim oDPCopy As CNSDPBase
            Dim lStartDataset As Integer
            Dim lStep As Integer

            ' Short runs step by 50. The 0 to 500 loop then makes 11 datasets (0, 50, ..., 500)
            ' instead of 501, and the offset loop renders only offsets 0 and 300.
            lStep = TIIf(bShortRun, 50, 1)

            goMouse.Busy()
            goProcess.ProcessMajor = "Testing: " & oMeasure.Name

            goUserInterface.Render()

            For lID = 0 To 1
                goProcess.DoEvents(False)


                ' A new data object is made for each dataset kind, and CreateDataSet refills it on
                ' every round.
                oDP = New CDP

                lNumTests = lNumTests + 1
                'create a dataset and fill with zeros. The signal is right (false), since this is
                'the same for all signals. We indicate that we don't want to add local maxima.

                ' Extensive test
                For lStartDataset = 0 To 500 Step lStep

                    oTestOT.CreateDataSet(lID, CType(oDP, IOTDP), lStartDataset, enuPeriodicity.enuPeriodDaily, 1, True)

                    'Transform should return the correct result!
                    bStatus = oMeasure.Transform(oDP, oIndiLib, oDP.NumRec - 1, True, Now, fMinValue, fMaxValue) _
                        And oMeasure.TransformAll(oDP, oIndiLib, afVals)

                    'Set to true and stay true.
                    bSuccess = (bSuccess Or bStatus)

                    ' And does not short-circuit, so both calls always run. The size, agreement
                    ' and NaN checks run only when both returned True.
                    If bStatus Then 'if not OK then test does not work

                        If afVals.Length <> oDP.NumRec Then
                            lNumFailed = lNumFailed + 1
                            Call Log("TestMeasurement: " & oMeasure.Name & "; TransformAll returns wrong size for afValues!")
                            If bErrorOnFailure Then
                                Throw New Exception("TestMeasurement: " & oMeasure.Name & "; TransformAll returns wrong size for afValues!")
                            End If

                        End If
                        ' The last TransformAll value must lie within 1% of the Transform result,
                        ' relative to that result. fMinValue 10 allows 9.9 to 10.1, so 10.05
                        ' passes and 10.2 fails. A zero result skips the check, which avoids
                        ' dividing by zero.
                        If fMinValue <> 0 AndAlso (Math.Abs(afVals(oDP.NumRec - 1) - fMinValue) / Math.Abs(fMinValue) > 0.01) Then
                            lNumFailed = lNumFailed + 1
                            Call Log("TestMeasurement: " & oMeasure.Name & "; TransformAll and Transform return different values!")
                            If bErrorOnFailure Then
                                Throw New Exception("TestMeasurement: " & oMeasure.Name & "; TransformAll and Transform return different values!")
                            End If

                        End If

                        If Single.IsNaN(fMinValue) OrElse Single.IsInfinity(fMinValue) Then
                            lNumFailed = lNumFailed + 1
                            Call Log("TestMeasurement: " & oMeasure.Name & "; Transform returned NaN, or Infinity!")
                            If bErrorOnFailure Then
                                Throw New Exception("TestMeasurement: " & oMeasure.Name & "; Transform returned NaN, or Infinity!")
                            End If

                        End If
                    End If

                Next lStartDataset

                goProcess.DoEvents(False)

                lNumTests = lNumTests + 1
                'dataset creation and plotting
                oTestOT.CreateDataSet(lID, CType(oDP, IOTDP), 500, enuPeriodicity.enuPeriodDaily, 1, True)
                ' Transform runs at every bar index of the dataset; its return value is not
                ' checked here.
                For lStartDataset = 0 To oDP.NumRec - 1
                    oMeasure.Transform(oDP, oIndiLib, lStartDataset, True, Now, fMinValue, fMaxValue)
                Next lStartDataset

                'Now test plotting
                lNumTests = lNumTests + 1
                'create the dataset by starting a new system measurement. At this point it's also
                'enough (and necessary) to add local maxima
                oTestOT.CreateDataSet(lID, CType(oDP, IOTDP), 500, enuPeriodicity.enuPeriodDaily, 1, True)
                'Now call plot, which fills oSystemPlot
                For lStartDataset = 0 To oDP.NumRec - 1
                    ' Each index plots a copy made from oDP for that index into the one
                    ' oSystemPlot shared by every call.
                    oDPCopy = CType(CType(oDP, COTDPBase).Copy(lStartDataset), CNSDPBase)
                    oMeasure.Plot(oDPCopy, oIndiLib, oSystemPlot)
                Next lStartDataset


                'turn off the object. The reason for this is that we don't understand why the Minimum for
                'the RSI indicator is calculated for the last 5 values, whereas the Maximum is done
                'over the last 6 values. Initially we turned off the objects before the Transform,
                'but then that transform takes place 5 times to often. By introducing the bValue boolean
                'we could avoid those extra transforms. Now, only the last 5 transforms are done to allow
                'for the calculation of the True Range. For the Transform* measurements, the True Range
                'is also calculated on the last values, but this is done within calculating the ATR.
                fMinValue = 0
                ' Both values are zeroed so that only the next call can make fMaxValue non-zero.
                ' Called with the flag False at NumRec - 5, any non-zero maximum counts as a
                ' failure.
                fMaxValue = 0
                oMeasure.Transform(oDP, oIndiLib, oDP.NumRec - 5, False, Now, fMinValue, fMaxValue)

                If fMaxValue <> 0 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then
                        Throw New Exception("TestMeasurement: " & oMeasure.Name & "; Max value calculated while it should not!")
                    End If
                End If

                ' Opens a fixed profile from the application folder before the measurement is
                ' wired into goTransform.
                oSignalWatch.OpenProfile(AppPath() & "\Profiles\Dalriza300.vtp", True, False)


                ' The measurement under test is assigned to all five transformation slots, so
                ' every rendered property comes from it.
                goTransform.TransformationHeight = oMeasure
                goTransform.TransformationRadius = oMeasure
                goTransform.TransformationBodyColor = oMeasure
                goTransform.TransformationRoofColor = oMeasure
                goTransform.TransformationClockLeading = oMeasure
                lNumTests = lNumTests + 1

                goProcess.DoEvents(False)

                For lStartDataset = 0 To 300 Step lStep
                    ' Only offsets below 10 and above 290 are rendered. A full run renders 0 to 9
                    ' and 291 to 300 (20 frames); a short run renders 0 and 300.
                    If lStartDataset < 10 Or lStartDataset > 290 Then
                        ' Offset 0 turns the offset off. Any other value turns it on, with a date
                        ' lStartDataset bars before Now found through the default country and
                        ' exchange in goTransform's periodicity and compression.
                        goTransform.OffsetEnabled = (lStartDataset <> 0)
                        goTransform.OffsetDate = goTradePeriodMgr.DateBarsAfter(goTradePeriodMgr.DefaultCountry, goTradePeriodMgr.DefaultExchange, Now, -lStartDataset, goTransform.Periodicity, goTransform.Compression)
                        ' Each frame runs Transform, then UpdateWorld, then Render, in that order.
                        goWorld.Transform()
                        goWorld.UpdateWorld(True)

                        goUserInterface.Render()
                    End If


                Next lStartDataset

            Next lID

            ' bSuccess starts False and is only ever OR-ed, so this branch runs when no round on
            ' either dataset kind had both calls return True.
            If Not (bSuccess) Then
                'If this works with so many profiles, it's OK..but if not
                'OK either if it is the difference measure..
                'Quite special and of minor importance. Unfortunately the difference measure for
                'price gaps does not work with same time anomalities in a dataset.
                If StrComp(oMeasure.Name, "Net Percent (Session)", CompareMethod.Text) <> 0 Then
                    lNumFailed = lNumFailed + 1
                    Call Log("TestMeasurement: " & oMeasure.Name & " never returned OK for Transform and TransformALL!")
                    If bErrorOnFailure Then
                        Throw New Exception("TestMeasurement: " & oMeasure.Name & " never returned OK for Transform and TransformALL!")
                    End If
                End If
            End If

            ' Ends the busy state that goMouse.Busy set at the start.
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

End Class
