' Supplies the chart's public properties, the handlers for its template's events, and its public
' methods for marking it dirty, moving it, adding or cancelling an alert on the active graph,
' deleting graphs and hit-testing chart areas. Most members wrap their body in a Try whose Catch
' filter, FilterNativeException, fills sNativeStack from the exception pointers so LogError can
' record both managed and native stacks. The members share mcolGraphs, matScales and the dirty
' flags mbDirty, mbDirtyGraphs, mbRender and mbDirtyScale: setters raise the flags through
' SetDirty so a later draw pass recomputes. Visible updates repeat one sequence: set
' mbDirtyGraphs, DrawGraphs, moPicture.DrawBuffer(mlGraphBuffer),
' goBrokerManager.DrawBuffers(msChartID), then moPicture.Refresh.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports VTProcess110
Imports VTVBA110

Partial Public Class CChart
    Implements ZenveLor.IGalmeLia
    Implements ZenveLor.IOTGraph
    Implements ZenveLor.IOTDataNotify
    Implements ZenveLor.IOTAnalyzeNotify
    Implements ZenveLor.IOTPicture
    Implements ZenveLor.IOTGraphManager
    Implements ZenveLor.IOTGraphNotify
    Implements System.IDisposable

#Region "Public Chart Properites"
    ''' <summary>
    ''' The getter returns mbLockAutoScale. Setting True clears every manual scale adjustment and
    ''' announces the reset. Setting False keeps the current adjustments. Either value marks the
    ''' chart dirty.
    ''' </summary>
    Public Property AutoScale() As Boolean
        Get
            ' Starts empty and is filled only by the exception filter; the Catch runs only when
            ' FilterNativeException returns True, otherwise the exception propagates to the
            ' caller.
            Dim sNativeStack As String = String.Empty
            Try
                AutoScale = mbLockAutoScale
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                ' The logged text is the managed stack trace, a blank line, a header and then the
                ' native stack gathered by the filter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bAutoScale As Boolean)
            mbLockAutoScale = bAutoScale

            ' Turning auto-scale on zeroes the five price and date scale and offset adjustments,
            ' so the next scale pass starts from no manual adjustment.
            If mbLockAutoScale Then
                mfAdjustPriceScale = 0
                mfAdjustPriceOffset = 0
                mfAdjustDateScale = 0
                mfAdjustDateOffset = 0
                mfAdjustDateOffsetLabmode = 0

                ' Listeners get ScaleAdjusted first and then ScaleAdjustReset, and only when
                ' auto-scale is switched on.
                RaiseEvent ScaleAdjusted()
                RaiseEvent ScaleAdjustReset()
            End If

            ' Runs for both True and False, so even re-setting the same value forces a re-render,
            ' with reason "AutoScale".
            SetDirty("AutoScale")
        End Set
    End Property

    ''' <summary>
    ''' A plain flag, but the setter calls SetDirty so the next draw pass picks up the change.
    ''' </summary>
    Public Property DisplayWarningMarks() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                DisplayWarningMarks = mbDisplayWarningMarks
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bDisplayWarningMarks As Boolean)
            mbDisplayWarningMarks = bDisplayWarningMarks
            SetDirty("DisplayWarningMarks")
        End Set
    End Property

    ''' <summary>
    ''' Has no exception wrapper. Assigning any value, including Nothing, marks the chart dirty with
    ''' reason "DateScaleTimeframe".
    ''' </summary>
    Friend Property DateScaleTimeframe() As ZenveLor.IPeriod
        Get
            Return moDateScaleTimeframe
        End Get
        Set(ByVal oValue As ZenveLor.IPeriod)
            moDateScaleTimeframe = oValue
            SetDirty("DateScaleTimeframe")
        End Set
    End Property

#Region "Indicator Dialog Object Properties"
    ' Gets the scale for the specified area.
    Public ReadOnly Property UserScales(ByVal nArea As enuChartArea) As ZenveLor.TypeUserScale
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' matScales is indexed directly by the area enum, so an out-of-range area throws.
                ' If the filter catches it, the property returns the default TypeUserScale.
                UserScales = matScales(nArea)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property


    ' DO NOT perform graph method during property get as they are non-reentrant
    ' and were called for every object in the collection.  Instead create a flag
    ' to call them when GraphCount is used which is the next step.
    Friend ReadOnly Property Graphs() As List(Of ZenveLor.IOTGraph)
        Get
            ' Returns the field itself, so callers that add or remove items change the chart's own
            ' graph list.
            Return mcolGraphs
        End Get
    End Property

    Public ReadOnly Property NumGraphs() As Integer
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Counts whatever is in mcolGraphs at the moment, including graphs added through
                ' the Graphs property.
                NumGraphs = mcolGraphs.Count
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Scans mcolGraphs in order and returns the first graph whose Type equals nGraphType and whose
    ''' tag, converted with CInt, equals nTag. Example: two graphs of the requested type tagged 3
    ''' and 7, with nTag 7, return the second. With no match the result is Nothing.
    ''' </summary>
    Public Function GetGraph(ByVal nGraphType As ZenveLor.enuGraphType, ByVal nTag As Integer) As ZenveLor.IOTGraph
        Dim oGraph As ZenveLor.IOTGraph

        Dim sNativeStack As String = String.Empty
        Try
            For Each oGraph In mcolGraphs
                If oGraph.Type = nGraphType Then
                    If CInt(oGraph.GetTag()) = nTag Then
                        GetGraph = oGraph
                        Exit Function
                    End If
                End If
            Next oGraph

            GetGraph = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public ReadOnly Property FirstBarDate() As Date
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The fallback date returned when moDP is missing, the periodicity is invalid or
                ' there are no records.
                FirstBarDate = #1/2/1970#
                If moDP Is Nothing Or mnPeriodicity = enuPeriodicity.enuPeriodInvalid Then Exit Property

                ' Index 0 holds the first bar, so this date is read only when at least one record
                ' exists.
                If CType(moDP, CNSDPBase).NumRec > 0 Then
                    FirstBarDate = CType(moDP, CNSDPBase).Date(0)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property LastBarDate() As Date
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Same fallback and guards as FirstBarDate.
                LastBarDate = #1/2/1970#
                If moDP Is Nothing Or mnPeriodicity = enuPeriodicity.enuPeriodInvalid Then Exit Property

                If CType(moDP, CNSDPBase).NumRec > 0 Then
                    ' The last bar sits at NumRec - 1; with 250 records it reads index 249.
                    LastBarDate = CType(moDP, CNSDPBase).Date(CType(moDP, CNSDPBase).NumRec - 1)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ' can determine Zoom Status.
    Public Property ExpandedTop() As Boolean Implements ZenveLor.IGalmeLia.ExpandedTop
        Get
            ' Unlike AutoScale, the setter only stores the flag and does not call SetDirty, so
            ' changing it does not by itself ask for a redraw.
            Dim sNativeStack As String = String.Empty
            Try
                ExpandedTop = mbExpandedTop
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bExpandedTop As Boolean)

            ' tell GcImage not to draw extra top.
            mbExpandedTop = bExpandedTop

        End Set
    End Property
    ' can determine Zoom Status.
    Public Property ExpandedSide() As Boolean Implements ZenveLor.IGalmeLia.ExpandedSide
        Get
            ' Like ExpandedTop, the setter stores the flag without marking the chart dirty.
            Dim sNativeStack As String = String.Empty
            Try
                ExpandedSide = mbExpandedSide
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal bExpandedSide As Boolean)

            ' tell GcImage not to draw extra side.
            mbExpandedSide = bExpandedSide

        End Set
    End Property
    ''' <summary>
    ''' The setter stores the tab index as given, with no range check and no dirty marking.
    ''' </summary>
    Public Property SelectedTab() As Integer Implements ZenveLor.IGalmeLia.SelectedTab
        Get
            Dim sNativeStack As String = String.Empty
            Try
                SelectedTab = mnSelectedTab
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal nSelectedTab As Integer)

            mnSelectedTab = nSelectedTab

        End Set
    End Property
#End Region

#End Region

#Region "Private Events"
    ''' <summary>
    ''' Handles the template's Apply event. It applies all template parts, raises TemplateChanged,
    ''' then repaints.
    ''' </summary>
    Private Sub moTemplate_Apply(ByVal bRender As Boolean) Handles moTemplate.Apply
        Dim sNativeStack As String = String.Empty
        Try
            ' the Template wants us to apply
            ApplyTemplate(bRender, True, CChartTemplate.enuTemplateUpdate.enuAll)

            RaiseEvent TemplateChanged()

            'Paint
            If mbRender And Not moPicture Is Nothing Then
                ' Repaints only when mbRender is set, which SetDirty does, and a picture exists.
                moPicture.Refresh()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the template's request to SavePlotsToTemplate. Errors are logged with the same True
    ''' flag as in the Apply handler.
    ''' </summary>
    Private Sub moTemplate_SavePlotsToTemplate() Handles moTemplate.SavePlotsToTemplate
        Dim sNativeStack As String = String.Empty
        Try
            SavePlotsToTemplate()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Raises mbDirty, mbDirtyGraphs and mbRender together. It does not touch mbDirtyScale, which
    ''' Move sets.
    ''' </summary>
    Public Sub SetDirty(ByVal sReason As String)
        Dim sNativeStack As String = String.Empty
        Try
            mbDirty = True

            ' Set all the other dirty flags
            mbDirtyGraphs = True
            mbRender = True

            ' set the reason (but maybe shouldn't over write th current reason ?)
            msReason = sReason
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub


    ' Provide a non-ctrl * support method version for moving charts.
    Public Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements ZenveLor.IOTGraph.Move
        ' Repositions the chart to whole-unit coordinates and records the geometry used for
        ' restoring the window.
        Dim sNativeStack As String = String.Empty
        Try
            'Can't set scales if we don't know dimensions and aren't iniitialized
            If matScales Is Nothing Then
                ' Before matScales exists there are no scales to set, so a move is ignored rather
                ' than stored.
                Exit Sub
            End If

            ' Fix truncates toward zero, so 10.7 becomes 10 and -2.5 becomes -2, keeping
            ' coordinates on whole units.
            fX = Fix(fX)
            fY = Fix(fY)
            fWidth = Fix(fWidth)
            fHeight = Fix(fHeight)

            ' Set Scales caused a problem when moving a chart
            ' (it set restrictions and didn't permit it to move down 2 inches.)
            SetChartScale(enuChartArea.enuChartAreaZMin, False, False, fX, fY, fWidth, fHeight)

            ' Only a move in Normal window state updates the saved bounds, so moves while
            ' minimized or maximized leave the last normal geometry in place.
            If (mnWindowState = FormWindowState.Normal) Then
                ' Save the values in case we need to call Restore later.
                mfNormalX = fX
                mfNormalY = fY
                mfNormalWidth = fWidth
                mfNormalHeight = fHeight
            End If

            ' Need this so the non-visible areas within the chart will be updated too.
            mbDirtyScale = True
            ' Flags scales and graphs for recomputation but not mbRender, so Move does not by
            ' itself request a repaint the way SetDirty does.
            mbDirtyGraphs = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ' Function called by CChartManager when a user clicks the Alert button.
    Public Sub SetGraphAlert()
        ' Toggles an alert on the active graph. Property 108 holds its cached alert state and the
        ' graph tag holds the alert ID.
        Dim sNativeStack As String = String.Empty

        Dim bIsMC As Boolean
        Dim bSuccess As Boolean
        Dim bInvalidSymbol As Boolean

        Try
            ' With no active graph there is nothing to add or cancel.
            If moActiveGraph Is Nothing Then
                Exit Sub
            End If

            Dim nAlertID As Integer
            Dim oSymbol As CSymbol

            With moActiveGraph
                ' not allowed on anything other that line, stick line, histogram.
                If Not IsAlertType(moActiveGraph.Type) Then Exit Sub

                '
                ' Check to see if we are adding or canceling the graph.
                '
                bIsMC = Not CBool(moActiveGraph.GetProperties(108))

                If bIsMC Then
                    ' The symbol object supplies symbol, country, exchange and type for the alert
                    ' request and is disposed on every path that reaches it.
                    oSymbol = moDP.GetSymbolObject()
                    If (moActiveGraph.Type = 2 Or moActiveGraph.Type = 4 Or moActiveGraph.Type = 5) Then
                        With oSymbol
                            nAlertID = goAlertManager.AddTrendlineAlertEx(.Symbol,
                                                   .Country,
                                                   .Exchange,
                                                   .SymType,
                                                   mnPeriodicity,
                                                   mnCompression,
                                                   goGlobals.OT_Now(),
                                                   moActiveGraph.GetProperties(IDC_CHART_ADDSIGNAL),
                                                   moActiveGraph.GetProperties(IDC_CHART_MOVECURSOR),
                                                   moActiveGraph.GetProperties(IDC_CHART_DELETE),
                                                   moActiveGraph.GetProperties(106),
                                                   0, 0,
                                                   bInvalidSymbol)
                        End With

                    Else
                        With oSymbol
                            nAlertID = goAlertManager.AddTrendlineAlertEx(.Symbol,
                                                   .Country,
                                                   .Exchange,
                                                   .SymType,
                                                   mnPeriodicity,
                                                   mnCompression,
                                                   goGlobals.OT_Now(),
                                                   moActiveGraph.GetProperties(IDC_CHART_ADDSIGNAL),
                                                   moActiveGraph.GetProperties(IDC_CHART_MOVECURSOR),
                                                   moActiveGraph.GetProperties(IDC_CHART_DELETE),
                                                   moActiveGraph.GetProperties(106),
                                                   0, 0,
                                                   bInvalidSymbol)
                        End With

                        ' Only a positive ID counts as success. In this branch a failed add
                        ' repaints and returns at once, skipping the tag update and the
                        ' ChangeGraph call at the end.
                        bSuccess = (nAlertID > 0)
                        If Not bSuccess Then
                            mbDirtyGraphs = True
                            DrawGraphs()
                            moPicture.DrawBuffer(mlGraphBuffer)
                            goBrokerManager.DrawBuffers(msChartID)
                            moPicture.Refresh()

                            ' Disposed here because the early return skips the Dispose that
                            ' follows the branch.
                            oSymbol.Dispose()
                            Exit Sub
                        End If
                    End If

                    oSymbol.Dispose()

                    ' For types 2, 4 and 5 a non-positive ID reaches this test and only resets
                    ' property 108 to False. A positive ID is stored as the tag so a later cancel
                    ' can read it back with GetTag.
                    If nAlertID > 0 Then
                        '
                        'Store the alert id for this graph.
                        '
                        moActiveGraph.SetTag(nAlertID)
                        '
                        'Locally cache the current state -- so that the button shows the
                        'correct status each time the users asks about a different graph.
                        '
                        moActiveGraph.SetProperties(108, bIsMC)
                    Else
                        '
                        'Locally cache the current state -- so that the button shows the
                        'correct status each time the users asks about a different graph.
                        '
                        moActiveGraph.SetProperties(108, False)

                    End If

                Else

                    '
                    ' Then:  We are canceling an alert.  Ask the manager to perform
                    '        the cancel for us.
                    '
                    goAlertManager.RemoveAlert(CInt(moActiveGraph.GetTag()), True)
                    ' The cancel path passes the ID stored in the tag to RemoveAlert, then sets
                    ' property 109 True and clears property 108 so the next call adds again.
                    moActiveGraph.SetProperties(109, True)
                    moActiveGraph.SetProperties(108, False)

                End If

                ' The shared redraw for add and cancel: redraw graphs into the buffer, draw the
                ' buffer to the picture and broker buffers, then refresh.
                mbDirtyGraphs = True
                DrawGraphs()
                moPicture.DrawBuffer(mlGraphBuffer)
                goBrokerManager.DrawBuffers(msChartID)

                moPicture.Refresh()
            End With
            ' Runs after both a successful add and a cancel, passing moDP's symbol identity and
            ' the changed graph on to goGraphicalObjects.
            Call goGraphicalObjects.ChangeGraph(CType(moDP, CNSDPBase).Symbol, CType(moDP, CNSDPBase).Country, CType(moDP, CNSDPBase).Exchange, CType(moDP, CNSDPBase).SymbolType, moActiveGraph, Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Private Function IsDeleteGraph() As Boolean
        ' True only while the chart is in delete graph mode.
        If mnGraphMode = enuPCDGraphMode.enuGraphModeDelete Then
            IsDeleteGraph = True
        Else
            IsDeleteGraph = False
        End If
    End Function

    Public Function DeleteGraph() As Boolean
        Dim sNativeStack As String = String.Empty
        Try
            ' Passes True to DeleteGraphInternal, whereas DeleteAllGraphs passes False.
            DeleteGraphInternal(True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ' graph objects such as pattern engine trendlines can have their graph deleted in this manner
    Public Sub DeleteGraphObj(ByVal oGraph As ZenveLor.IOTGraph)
        ' Acts only on a graph held in mcolGraphs, so a graph not in the list, or one already
        ' removed, is ignored. The graph leaves the list before Terminate and GraphDeleted run, so
        ' code called from those no longer finds it there.
        Dim sNativeStack As String = String.Empty
        Try
            If mcolGraphs.Contains(oGraph) Then
                mcolGraphs.Remove(oGraph)

                ' Graphs that also implement IOTVBAScriptNotify are unregistered from goIDE so
                ' they get no further script notifications.
                If TypeOf oGraph Is IOTVBAScriptNotify Then
                    goIDE.RemoveVBAScriptNotification(CType(oGraph, IOTVBAScriptNotify))
                End If

                ' do some last minute cleanup...
                oGraph.Terminate()
                GraphDeleted(oGraph)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Sub DeleteAllGraphs()
        ' Clears graphs, template plots, system and filter plots and the plot info table, then
        ' repaints. All of it is gated on SwitchToCustomDeleteAll returning True.
        Dim sNativeStack As String = String.Empty

        Dim nCtr As Integer
        Dim oPlot As ZenveLor.IOTSystemPlotEx

        Try
            ' Set for the whole operation. The inner Finally clears it on every way out, including
            ' the early return and exceptions.
            mbDeletingAllGraphs = True

            Try
                Dim bCustomDelete As Boolean
                bCustomDelete = SwitchToCustomDeleteAll()

                If bCustomDelete Then
                    ' Deletes through the same internal routine as DeleteGraph but with False,
                    ' then clears mbWasDeleteGraph.
                    DeleteGraphInternal(False)
                    mbWasDeleteGraph = False
                    ' When no graphs are left the plot cleanup below is skipped entirely.
                    If mcolGraphs.Count = 0 Then 'Nothing to delete
                        mbDeletingAllGraphs = False
                        Exit Sub
                    End If

                    ' Remove all of the plots with the exception of the News, Rec, Stock to speed up.
                    For Each oPlot In mcolPlots
                        'This will take too long, skipping
                        If oPlot.PlotType <> ZenveLor.enuPlotType.enuPlotTypeMeasurement And
                            oPlot.PlotType <> ZenveLor.enuPlotType.enuPlotTypeNone And
                            oPlot.PlotType <> ZenveLor.enuPlotType.enuPlotTypeFilter Then

                            ' Measurement, none and filter plot types are kept in the template;
                            ' every other plot type is removed from it.
                            RemoveTemplatePlot(oPlot)
                        End If
                    Next

                    ' Get rid of 'em.
                    moTemplate.Refresh()
                    ' The template is refreshed and saved once, after all removals, rather than
                    ' once per plot.
                    moTemplate.Save()
                    Dim Dispose As IOTSystemPlotEx

                    For Each Dispose In mcolSystemPlots.Values
                        ' Each system plot is terminated with False before the dictionary is
                        ' cleared.
                        Dispose.Terminate(False)

                    Next Dispose

                    ' for tweens
                    For Each Dispose In mcolFilterPlots.Values
                        Dispose.Terminate(False)

                    Next Dispose

                    ' Cleared only after every plot is terminated, so no terminated plot stays in
                    ' either dictionary.
                    mcolSystemPlots.Clear()
                    mcolFilterPlots.Clear()

                    ' Resets entries 1 through 32 to hidden with no plots. Entry 0, if the array
                    ' has one, is not touched.
                    For nCtr = 1 To 32
                        matPlotInfo(nCtr).bVisible = False
                        matPlotInfo(nCtr).nNumPlots = 0
                    Next nCtr

                    ' The none zone is passed as the area argument for the remaining graph
                    ' removal.
                    DeleteAllGraphsInArea(ZenveLor.enuPCDChartZone.enuChartZoneNone)

                    mbDirtyGraphs = True
                    DrawGraphs()
                    ' Cleared before painting; the Finally clears it again.
                    mbDeletingAllGraphs = False

                    moPicture.DrawBuffer(mlGraphBuffer)
                    goBrokerManager.DrawBuffers(msChartID)

                    moPicture.Refresh()
                    ' Raised only after the repaint, so handlers see the emptied chart.
                    RaiseEvent DeletedRightClickedItems()
                End If
            Finally
                mbDeletingAllGraphs = False
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Private Function UserDisabledWarningMarks() As Boolean
        Dim nPos As Integer

        ' Case-insensitive search of the command line. Example: "app.exe /nohistbar" gives
        ' position 10 and so True; a missing switch gives 0 and False.
        nPos = InStr(1, Command(), "NoHistBar", CompareMethod.Text)
        UserDisabledWarningMarks = nPos > 0
    End Function

    ''' <summary>
    ''' Hit-tests a point against an area's device rectangle, widened by a half-point margin on
    ''' every side.
    ''' </summary>
    Public Function WithinArea(ByVal nArea As enuChartArea, ByVal fX As Single, ByVal fY As Single, ByVal bIncludeBorder As Boolean) As Boolean

        Dim fAreaLeft As Single
        Dim fAreaRight As Single
        Dim fAreaTop As Single
        Dim fAreaBottom As Single
        Dim fMargin As Single

        Dim sNativeStack As String = String.Empty
        Try
            ' Check to make sure it's a valid area.
            If (nArea < LBound(matScales)) Or (nArea > UBound(matScales)) Then
                WithinArea = False

                Exit Function
            End If

            ' Half a point of tolerance, so clicks on a boundary that rounding moved slightly
            ' still count.
            fMargin = 0.5  ' allow for a 1/2 point error

            ' A zero-height or zero-width area exits here with the default False.
            If matScales(nArea).tDevScale.fHeight = 0 Or matScales(nArea).tDevScale.fWidth = 0 Then Exit Function

            fAreaLeft = matScales(nArea).tDevScale.fOriginX
            fAreaRight = fAreaLeft + matScales(nArea).tDevScale.fWidth

            ' A negative height means the rectangle extends upward from its origin, so top and
            ' bottom are swapped. Example: origin 100 and height -40 give top 60 and bottom 100.
            If (matScales(nArea).tDevScale.fHeight >= 0) Then
                fAreaTop = matScales(nArea).tDevScale.fOriginY
                fAreaBottom = fAreaTop + matScales(nArea).tDevScale.fHeight
            Else

                fAreaTop = matScales(nArea).tDevScale.fOriginY + matScales(nArea).tDevScale.fHeight
                fAreaBottom = fAreaTop - matScales(nArea).tDevScale.fHeight
            End If

            ' Both modes add the margin. With the border included, equality counts. Example: left
            ' 10 and width 100 put the right edge at 110, so x = 110.5 hits with the border but
            ' misses with strict comparison.
            If bIncludeBorder Then
                WithinArea = ((fX >= (fAreaLeft - fMargin)) And (fX <= (fAreaRight + fMargin)) And
                                (fY >= (fAreaTop - fMargin)) And (fY <= (fAreaBottom + fMargin)))
            Else
                WithinArea = ((fX > (fAreaLeft - fMargin)) And (fX < (fAreaRight + fMargin)) And
                                (fY > (fAreaTop - fMargin)) And (fY < (fAreaBottom + fMargin)))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
#End Region
End Class
