' Turns plotting requests into CSystemPlotObj graphs. Each graph is registered with the graph
' manager under a chart zone and also kept in this object's own collection, which is used to
' hit-test, select, count and delete graphs. A public Plot method checks its guards and gathers
' price or volume scale arrays; the Full variants instead take the caller's arrays, after
' SetFullChartZone picks an area. It then hands off to a private Add helper. The helpers map
' record numbers to x positions through GetTBOInfo or GetCustomTBOInfo. When the stored timeframe
' or the child's symbol selects another DP, AdjustDP, AdjustDPBySymbol and ConvertRecord translate
' records by date. Initialize must run before plotting, and Terminate deletes the graphs and
' releases the plot area.
Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' ComClass exposes the class to COM under the fixed class and interface GUIDs given here. COM
''' clients bind to these identifiers, so existing registrations keep working only while they stay
''' unchanged.
''' </summary>
<ComClass("D66BFC0A-72A1-407D-AED6-B854FB6F4ADF", "56777952-06B7-4360-81C7-680A6381BDE5")> Public Class CSystemPlot
    Inherits ZenveLor.CSystemPlotExBase

    ''' <summary>
    ''' Set only by Initialize. While it is Nothing, every Add helper returns without drawing,
    ''' Palette returns 0 and Terminate exits early. Once set, it receives each new graph through
    ''' AddGraph and deletes them in Terminate. Through OTPicture it also supplies palette colours
    ''' and plot areas.
    ''' </summary>
    Private moGraphManager As ZenveLor.IOTGraphManager
    ''' <summary>
    ''' One-based VB Collection of every graph this object has handed to the manager, in the order
    ''' added. New creates it and Terminate swaps in an empty one, so it is never Nothing.
    ''' MouseHandled, Selected, ContainsGraph and GetGraph all walk it.
    ''' </summary>
    Private mcolGraphs As Collection
    ''' <summary>
    ''' Optional child. When it is an IZalviRo with a symbol different from moDP's, plotting
    ''' switches to that symbol's data.
    ''' </summary>
    Private moChild As Object
    ''' <summary>
    ''' Chart zone used by the Full plot methods, and for signals whose zone is
    ''' enuChartZoneSystemPlot. enuChartZoneNone means no area has been chosen yet. In that case
    ''' SetFullChartZone asks OTPicture for one, PlotPriceIndicator falls back to the price plot,
    ''' and Terminate skips the release.
    ''' </summary>
    Private mnPlotArea As ZenveLor.enuPCDChartZone
    ''' <summary>
    ''' When True, most Plot methods return before adding a graph. PlotPriceVerticalMarker,
    ''' PlotPriceEllipse and PlotPriceArrow do not read it.
    ''' </summary>
    Private mbDisabled As Boolean
    ''' <summary>
    ''' AdjustDP compares this value and mnCompression with moDP's own. When either differs, graphs
    ''' are positioned on the DP fetched with GetDP at this timeframe. GetDPEx uses the same pair
    ''' when a child symbol is swapped in.
    ''' </summary>
    Private mnPeriodicity As ZenveLor.enuPeriodicity  'found in CNSDPBase or Snapshots object upon add from plotbox
    Private mnCompression As Short                  'found in CNSDPBase or Snapshots object upon add from plotbox
    ''' <summary>
    ''' Gets a " [symbol]" suffix from AdjustCaption or AdjustDPBySymbol when the child names
    ''' another symbol. It is passed with mnPlotType to GetPlotArea, so the picture receives the
    ''' suffixed form.
    ''' </summary>
    Private msCaption As String                     'found in CNSDPBase or Snapshots object upon add from plotbox
    ''' <summary>
    ''' Together with mnPlotArea, decides in SetFullChartZone whether a new plot area must be
    ''' requested. Indicator types keep only Plot1 to Plot16; other types keep any area except None.
    ''' </summary>
    Private mnPlotType As ZenveLor.enuPlotType
    ''' <summary>
    ''' Empty after Initialize and changed only through Name. It is passed as the first argument to
    ''' every CSystemPlotObj initializer this class calls.
    ''' </summary>
    Private msPlottee As String
    ''' <summary>
    ''' Copies of the scale arrays from the previous CompareScales call. They are Nothing until the
    ''' first call, then replaced by clones of each call's input.
    ''' </summary>
    Private mafPlotMinScale() As Single
    Private mafPlotMaxScale() As Single
    ''' <summary>
    ''' The Full indicator methods call CompareScales only when both this and mbCompareScales are
    ''' True. The result is written back into mbCompareScales, so a single mismatch turns further
    ''' comparisons off until SetCompareScalesBoolean sets it again.
    ''' </summary>
    Private mbTesting As Boolean
    Private mbCompareScales As Boolean

    ''' <summary>
    ''' Stores the manager, DP, timeframe, caption, plot type and area, and clears the name; the
    ''' graph collection is not touched. AdjustCaption runs last because it reads both moDP and any
    ''' child already set. That way a child set before Initialize still gets its symbol into the
    ''' caption.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oManager As IOTGraphManager, ByVal oDP As ZenveLor.COTDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal nPlotType As enuPlotType, ByVal nPlotArea As ZenveLor.enuPCDChartZone)

        Dim sMsg As String = String.Empty

        Try
            moGraphManager = oManager

            moDP = oDP               'Set new DP to this system
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
            msCaption = sCaption
            mnPlotType = nPlotType
            ' Any name set before Initialize is cleared here, so Name must be set afterwards for
            ' graphs to carry it.
            msPlottee = ""
            mnPlotArea = nPlotArea

            AdjustCaption()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ' Reached only when FilterNativeException returns True; otherwise the catch does not
            ' apply and the exception passes to the caller. sMsg, handed to the filter, is
            ' appended after the stack trace. The same handler closes the public members, so a
            ' logged failure leaves the method returning whatever it had already assigned, or the
            ' type's default.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub


    ''' <summary>
    ''' Offers a left-button press at the given point, with the plot origin and size, to each graph
    ''' in the order added. The first graph that reports it handled the press ends the search with
    ''' True. An empty collection, or no graph taking the press, leaves the default False.
    ''' </summary>
    Public Overrides Function MouseHandled(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim sMsg As String = String.Empty
        Dim oGraph As ZenveLor.IOTGraph

        Try
            For Each oGraph In mcolGraphs
                If oGraph.MouseDown(enuMouseButtons.enuLeftButton, 0, fX, fY, fOri_X, fOri_Y, fWidth, fHeight) Then
                    MouseHandled = True
                    Exit Function
                End If
            Next oGraph

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function
    Public Overrides Sub AddGraph(ByVal oGraph As ZenveLor.IOTGraph, ByVal nZone As ZenveLor.enuPCDChartZone)
        Dim sMsg As String = String.Empty
        Try
            ' A graph built elsewhere is registered with the manager in the given zone and kept
            ' here so Terminate deletes it; Nothing is ignored. The manager call comes first, so
            ' if it throws, the graph is not kept here either.
            If Not oGraph Is Nothing Then
                moGraphManager.AddGraph(oGraph, nZone)
                mcolGraphs.Add(oGraph)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Counts only the graphs held in this object's collection, not everything the manager holds.
    ''' </summary>
    Public Overrides Function NumGraphs() As Integer
        Dim sMsg As String = String.Empty

        Try
            NumGraphs = mcolGraphs.Count

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function
    ''' <summary>
    ''' Matches by reference with Is, so an equal but distinct graph object is not found. Returns
    ''' False when the graph is absent or the collection is empty.
    ''' </summary>
    Public Overrides Function ContainsGraph(ByVal oFindGraph As ZenveLor.IOTGraph) As Boolean
        Dim sMsg As String = String.Empty
        Dim oGraph As ZenveLor.IOTGraph

        Try
            For Each oGraph In mcolGraphs
                If oGraph Is oFindGraph Then
                    ContainsGraph = True
                    Exit Function
                End If
            Next oGraph

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function
    Public Overrides Function GetGraph(ByVal lIndex As Integer) As ZenveLor.IOTGraph
        Dim sMsg As String = String.Empty

        Try
            ' Uses the Collection's one-based index. With three graphs, 1 to 3 return them in the
            ' order added, while 0 or 4 return Nothing rather than throwing.
            If lIndex >= 1 And lIndex <= mcolGraphs.Count Then
                GetGraph = CType(mcolGraphs(lIndex), ZenveLor.IOTGraph)
            Else
                GetGraph = Nothing
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function
    Public Overrides Property Name() As String
        Get
            Dim sMsg As String = String.Empty

            Try
                Name = msPlottee

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msPlottee = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the caption, including any " [symbol]" suffix added since Initialize.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            Dim sMsg As String = String.Empty

            Try
                Caption = msCaption

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property PlotType() As ZenveLor.enuPlotType
        Get
            Dim sMsg As String = String.Empty

            Try
                PlotType = mnPlotType

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
    End Property
    Public Overrides Function GetChild() As Object
        Dim sMsg As String = String.Empty

        Try
            GetChild = moChild

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function
    Public Overrides Sub SetChild(ByVal oValue As Object)
        Dim sMsg As String = String.Empty

        Try
            moChild = oValue
            AdjustCaption()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' The setter lets a caller fix the zone before plotting. SetFullChartZone keeps a value set
    ''' here unless it is None, or unless the plot type is indicator and the value lies outside
    ''' Plot1 to Plot16.
    ''' </summary>
    Public Overrides Property PlotArea() As ZenveLor.enuPCDChartZone
        Get
            Dim sMsg As String = String.Empty

            Try
                PlotArea = mnPlotArea

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
        Set(ByVal Value As ZenveLor.enuPCDChartZone)
            mnPlotArea = Value
        End Set
    End Property
    ''' <summary>
    ''' The timeframe recorded at Initialize, used by AdjustDP and GetDPEx; it can differ from
    ''' moDP's own periodicity.
    ''' </summary>
    Public Overrides ReadOnly Property Periodicity() As ZenveLor.enuPeriodicity
        Get
            Dim sMsg As String = String.Empty

            Try
                Periodicity = mnPeriodicity

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property Compression() As Short
        Get
            Dim sMsg As String = String.Empty

            Try
                Compression = mnCompression

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property GraphManager() As ZenveLor.IOTGraphManager
        Get
            Dim sMsg As String = String.Empty

            Try
                GraphManager = moGraphManager

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Toggles mbDisabled. Graphs already added stay in place; only later Plot calls are affected.
    ''' </summary>
    Public Overrides Property DisablePlotting() As Boolean
        Get
            Dim sMsg As String = String.Empty

            Try
                DisablePlotting = mbDisabled

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbDisabled = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter is True when any held graph is selected, and False for an empty collection. The
    ''' setter pushes the value to every graph and has no handler, so a failure there reaches the
    ''' caller.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Dim sMsg As String = String.Empty
            Dim oGraph As ZenveLor.IOTGraph

            Try
                For Each oGraph In mcolGraphs
                    If oGraph.Selected Then
                        Selected = True
                        Exit Property
                    End If
                Next oGraph

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim oGraph As ZenveLor.IOTGraph

            For Each oGraph In mcolGraphs
                oGraph.Selected = Value
            Next

        End Set
    End Property

    ''' <summary>
    ''' Returns 0 before Initialize supplies a manager. Otherwise the colour is the manager's
    ''' OTPicture entry for the requested palette index.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Palette(ByVal nPaletteIndex As ZenveLor.enuPCDPalette) As Integer
        Get
            Dim sMsg As String = String.Empty

            Try
                If moGraphManager Is Nothing Then
                    Palette = 0
                    Exit Property
                End If

                Palette = moGraphManager.OTPicture.Palette(nPaletteIndex)

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Undoes plotting in order. Every held graph is deleted from the manager and the collection is
    ''' replaced; with bGraphsOnly the method stops there, so the object can plot again at once.
    ''' Otherwise it also releases the plot area, disposes a disposable child and drops moDP, after
    ''' which Plot methods that check moDP add nothing. Without a manager, nothing is deleted and
    ''' the collection is kept.
    ''' </summary>
    Public Overrides Sub Terminate(ByVal bGraphsOnly As Boolean)
        Dim sMsg As String = String.Empty
        Dim oGraph As ZenveLor.IOTGraph
        Dim oGraph2 As Object

        Try
            If moGraphManager Is Nothing Then Exit Sub

            'Delete all children
            For Each oGraph In mcolGraphs
                oGraph2 = oGraph
                moGraphManager.DeleteGraph(oGraph2)
                oGraph = CType(oGraph2, ZenveLor.IOTGraph)
            Next oGraph
            ' A fresh empty collection replaces the old one after the loop, so NumGraphs reports 0
            ' and later plots start a new list.
            mcolGraphs = New Collection()

            If bGraphsOnly Then Exit Sub

            'Release Plot area
            If mnPlotArea <> ZenveLor.enuPCDChartZone.enuChartZonePricePlot And mnPlotArea <> ZenveLor.enuPCDChartZone.enuChartZoneNone And Not moGraphManager Is Nothing Then
                'When implementation of code for plotting on only part of the zone is addressed, this
                '     will require adjustment
                moGraphManager.OTPicture.ReleasePlotArea((mnPlotArea))
                ' Resetting to None stops a second Terminate from releasing the area again, and
                ' makes SetFullChartZone request a new one on the next Full plot.
                mnPlotArea = ZenveLor.enuPCDChartZone.enuChartZoneNone
            End If

            'Terminate the child, if any
            If Not moChild Is Nothing Then
                ' Only a child of type CPlottableBase is disposed; other children are left alone.
                ' moChild itself still refers to the disposed object afterwards.
                If TypeOf moChild Is CPlottableBase Then
                    CType(moChild, CPlottableBase).Dispose()
                End If
            End If

            moDP = Nothing        'Discard DP reference

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Draws a price trendline with both ends at the middle of their bars, which gives AddTrendline
    ''' no horizontal offset.
    ''' </summary>
    Public Overrides Sub PlotPriceLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
        Dim sMsg As String = String.Empty

        Try
            PlotPriceLineEx(nX1, fY1, ZenveLor.enuBarPos.enuBarPosMiddle, nX2, fY2, ZenveLor.enuBarPos.enuBarPosMiddle, lLineColor, nLineStyle, nLineWidth)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    Public Overrides Sub PlotPriceLineEx(ByVal lStartRecord As Integer, ByVal fStartValue As Single, ByVal nStartBarPos As ZenveLor.enuBarPos, ByVal lEndRecord As Integer, ByVal fEndValue As Single, ByVal nEndBarPos As ZenveLor.enuBarPos, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            ' These three guards recur across the Plot methods. Plotting disabled, no DP, or a DP
            ' with no records returns without adding anything.
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has priceline
            GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            ' Scale data comes from GetPriceScaleInformation: the price scale normally, or the
            ' swapped symbol's low and high arrays as a custom scale. bScale False tells
            ' GetTBOInfo to leave those arrays unmapped.
            AddTrendline(lStartRecord, nStartBarPos, fStartValue, lEndRecord, nEndBarPos, fEndValue, afMinScaleValue, afMaxScaleValue, False, lLineColor, nLineStyle, nLineWidth, nScale, ZenveLor.enuPCDChartZone.enuChartZonePricePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    Public Overrides Sub PlotPriceLineExEx(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)
        Dim sMsg As String = String.Empty

        Try

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a vertical marker, built from fHigh and fLow, at one record on the price plot. The x
    ''' position is the TBO of nRecord rounded to a whole number with CInt, so nRecord must index
    ''' the afTBO array returned by GetTBOInfo.
    ''' </summary>
    Public Overrides Sub PlotPriceVerticalMarker(ByVal nRecord As Integer, ByVal fHigh As Single, ByVal fLow As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj
        Dim afTBO() As Single
        Dim nNumRec As Integer
        Dim afPriceScaleMinValue() As Single
        Dim afPriceScaleMaxValue() As Single
        Dim afMinScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale
        Dim bAdjusted As Boolean
        Dim nConvertedRecord As Integer

        Try
            oSystemPlot = New CSystemPlotObj()

            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            GetPriceScaleInformation(afPriceScaleMinValue, afPriceScaleMaxValue, nScale)

            ' Stops when the DP in use, either moDP or a symbol DP for the child, is missing or
            ' has no records.
            If Not AdjustDPBySymbol(moDP, bAdjusted) Then Exit Sub
            If bAdjusted Then
                nConvertedRecord = ConvertRecord(moDP, moDP, nConvertedRecord, True)
                If nConvertedRecord < 0 Then Exit Sub
            End If

            ' A start and end of -1 request the whole range. The values and scale arrays are not
            ' remapped.
            GetTBOInfo(afTBO, -1, -1, nNumRec, afMinScaleValue, False, afPriceScaleMinValue, afPriceScaleMaxValue, False)

            If nNumRec = 0 Then Exit Sub

            oSystemPlot = New CSystemPlotObj()
            oGraph = oSystemPlot

            oSystemPlot.InitializeVerticalMarker(msPlottee, CInt(afTBO(nRecord)), fHigh, fLow, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, ZenveLor.enuPlotScale.enuPlotScalePrice, nLineStyle, nLineWidth, lLineColor, afPriceScaleMinValue, afPriceScaleMaxValue)
            ' As in every Add helper, the graph goes to the manager first and then into
            ' mcolGraphs, which is what lets Terminate delete it later.
            moGraphManager.AddGraph(oGraph, ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
            mcolGraphs.Add(oGraph)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Adds an ellipse of radius fRadius centred on record nX1 at value fY1 on the price plot.
    ''' Negative records are rejected, while a record past the data is placed by extrapolation
    ''' rather than refused.
    ''' </summary>
    Public Overrides Sub PlotPriceEllipse(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal fRadius As Single, ByVal nLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj
        Dim afTBO() As Single
        Dim nNumRec As Integer
        Dim afPriceScaleMinValue() As Single
        Dim afPriceScaleMaxValue() As Single
        Dim afMinScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale
        Dim bAdjusted As Boolean
        Dim nConvertedRecord As Integer
        Dim fTBO As Single

        Try
            oSystemPlot = New CSystemPlotObj()

            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nX1 < 0 Then Exit Sub

            GetPriceScaleInformation(afPriceScaleMinValue, afPriceScaleMaxValue, nScale)

            If Not AdjustDPBySymbol(moDP, bAdjusted) Then Exit Sub
            If bAdjusted Then
                nConvertedRecord = ConvertRecord(moDP, moDP, nConvertedRecord, True)
                If nConvertedRecord < 0 Then Exit Sub
            End If

            GetTBOInfo(afTBO, -1, -1, nNumRec, afMinScaleValue, False, afPriceScaleMinValue, afPriceScaleMaxValue, False)

            If nNumRec = 0 Then Exit Sub

            ' Past the last record, x grows by one per record. With 100 records, afTBO(99) = 250
            ' and nX1 = 102, fTBO = 250 + (102 - 100 + 1) = 253.
            If nX1 < nNumRec Then
                fTBO = afTBO(nX1)
            Else
                fTBO = afTBO(nNumRec - 1) + (nX1 - nNumRec + 1)
            End If

            oSystemPlot = New CSystemPlotObj()
            oGraph = oSystemPlot

            oSystemPlot.InitializeEllipse(msPlottee, fTBO, fY1, fRadius, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, ZenveLor.enuPlotScale.enuPlotScalePrice, nLineStyle, nLineWidth, nLineColor, afPriceScaleMinValue, afPriceScaleMaxValue)
            moGraphManager.AddGraph(oGraph, ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
            mcolGraphs.Add(oGraph)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Adds an up or down arrow, filled with nFillColor, at record nX1 and value fY1. It is
    ''' positioned with the same extrapolation as PlotPriceEllipse.
    ''' </summary>
    Public Overrides Sub PlotPriceArrow(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal bArrowUp As Boolean, ByVal nFillColor As Integer)

        Dim sMsg As String = String.Empty
        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj
        Dim afTBO() As Single
        Dim nNumRec As Integer
        Dim afPriceScaleMinValue() As Single
        Dim afPriceScaleMaxValue() As Single
        Dim afMinScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale
        Dim bAdjusted As Boolean
        Dim nConvertedRecord As Integer
        Dim fTBO As Single

        Try
            oSystemPlot = New CSystemPlotObj()

            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nX1 < 0 Then Exit Sub

            GetPriceScaleInformation(afPriceScaleMinValue, afPriceScaleMaxValue, nScale)

            If Not AdjustDPBySymbol(moDP, bAdjusted) Then Exit Sub
            If bAdjusted Then
                nConvertedRecord = ConvertRecord(moDP, moDP, nConvertedRecord, True)
                If nConvertedRecord < 0 Then Exit Sub
            End If

            GetTBOInfo(afTBO, -1, -1, nNumRec, afMinScaleValue, False, afPriceScaleMinValue, afPriceScaleMaxValue, False)

            If nNumRec = 0 Then Exit Sub

            ' Same rule as in PlotPriceEllipse for records beyond the data.
            If nX1 < nNumRec Then
                fTBO = afTBO(nX1)
            Else
                fTBO = afTBO(nNumRec - 1) + (nX1 - nNumRec + 1)
            End If

            oSystemPlot = New CSystemPlotObj()
            oGraph = oSystemPlot

            oSystemPlot.InitializeArrow(msPlottee, fTBO, fY1, bArrowUp, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, ZenveLor.enuPlotScale.enuPlotScalePrice, nFillColor, afPriceScaleMinValue, afPriceScaleMaxValue)
            moGraphManager.AddGraph(oGraph, ZenveLor.enuPCDChartZone.enuChartZonePricePlot)
            mcolGraphs.Add(oGraph)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Draws a rectangle from lStartRec to lEndRec between fLowValue and fHighValue on the price
    ''' plot. AddEngulfRect widens it by one x unit on each side.
    ''' </summary>
    Public Overrides Sub PlotPriceEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has priceline
            GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddEngulfRect(lStartRec, lEndRec, fHighValue, fLowValue, afMinScaleValue, afMaxScaleValue, False, lLineColor, nLineStyle, nLineWidth, nScale, ZenveLor.enuPCDChartZone.enuChartZonePricePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Volume counterpart of PlotPriceLine: volume scale data, the volume zone, and both ends at
    ''' mid-bar.
    ''' </summary>
    Public Overrides Sub PlotVolumeLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)


        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has Volume
            GetVolumeScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddTrendline(nX1, ZenveLor.enuBarPos.enuBarPosMiddle, fY1, nX2, ZenveLor.enuBarPos.enuBarPosMiddle, fY2, afMinScaleValue, afMaxScaleValue, False, lLineColor, nLineStyle, nLineWidth, nScale, ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Draws a line on this system's own area against caller-supplied scale arrays. bScale True
    ''' lets GetTBOInfo remap those arrays when the DP is adjusted. SetFullChartZone must run before
    ''' AddTrendline reads mnPlotArea.
    ''' </summary>
    Public Overrides Sub PlotFullLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            SetFullChartZone()

            ' When both ends coincide, the segment is stretched across its bar from the left edge
            ' to the right edge. For example, nX1 = nX2 = 10 with afTBO(10) = 10 gives x from 9.5
            ' to 10.5.
            If nX1 = nX2 AndAlso fY1 = fY2 Then
                AddTrendline(nX1, ZenveLor.enuBarPos.enuBarPosLeft, fY1, nX2, ZenveLor.enuBarPos.enuBarPosRight, fY2, afScaleMinValue, afScaleMaxValue, True, lLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)
            Else
                AddTrendline(nX1, ZenveLor.enuBarPos.enuBarPosMiddle, fY1, nX2, ZenveLor.enuBarPos.enuBarPosMiddle, fY2, afScaleMinValue, afScaleMaxValue, True, lLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Plots calculated values from nStartRecord to nEndRecord in mnPlotArea, or on the price plot
    ''' when no area is set. An empty or reversed range is ignored.
    ''' </summary>
    Public Overrides Sub PlotPriceIndicator(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nPlotArea As ZenveLor.enuPCDChartZone
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nStartRecord > nEndRecord Then Exit Sub

            ' IIf evaluates both branches; each is a constant here. The price zone gets the price
            ' scale, and any other zone gets a custom scale.
            nPlotArea = CType(IIf(mnPlotArea = ZenveLor.enuPCDChartZone.enuChartZoneNone, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, mnPlotArea), ZenveLor.enuPCDChartZone)
            nScale = CType(IIf(nPlotArea = ZenveLor.enuPCDChartZone.enuChartZonePricePlot, ZenveLor.enuPlotScale.enuPlotScalePrice, ZenveLor.enuPlotScale.enuPlotScaleCustom), ZenveLor.enuPlotScale)
            ' On the price plot, GetPriceScaleInformation may still switch nScale to custom when
            ' the child's symbol differs. Other zones use moDP's low and high arrays as the
            ' per-record scale bounds.
            If nScale = ZenveLor.enuPlotScale.enuPlotScalePrice Then
                GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
                AddCalculatedLine(nStartRecord, nEndRecord, afValues, afMinScaleValue, afMaxScaleValue, False, lLineColor, nLineStyle, nLineWidth, nScale, nPlotArea)
            Else
                AddCalculatedLine(nStartRecord, nEndRecord, afValues, moDP.ArrLow, moDP.ArrHigh, False, lLineColor, nLineStyle, nLineWidth, nScale, nPlotArea)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Draws several polylines at once on the price plot. afX and afY are indexed by line then
    ''' point, and anNumPoints gives each line's point count. AddMultiPolyLine rewrites afX in
    ''' place, so the caller's array comes back holding x positions instead of record numbers.
    ''' </summary>
    Public Overrides Sub PlotPriceMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has priceline
            GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddMultiPolyLine(afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth, afMinScaleValue, afMaxScaleValue, False, nScale, ZenveLor.enuPCDChartZone.enuChartZonePricePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Volume-zone counterpart of PlotPriceIndicator, using volume scale data. The zone is fixed
    ''' rather than taken from mnPlotArea.
    ''' </summary>
    Public Overrides Sub PlotVolumeIndicator(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nStartRecord > nEndRecord Then Exit Sub

            'make sure OTData has priceline
            GetVolumeScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddCalculatedLine(nStartRecord, nEndRecord, afValues, afMinScaleValue, afMaxScaleValue, False, lLineColor, nLineStyle, nLineWidth, nScale, ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try


    End Sub
    ''' <summary>
    ''' Plots calculated values on this system's own area against caller-supplied scale arrays. The
    ''' arrays are passed ByRef down to GetTBOInfo, so when the DP is adjusted the caller's
    ''' variables end up holding the remapped arrays.
    ''' </summary>
    Public Overrides Sub PlotFullIndicator(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nStartRecord > nEndRecord Then Exit Sub

            'Testing only
            If mbTesting And mbCompareScales Then
                ' Runs before SetFullChartZone and the plot, so the comparison sees the scale
                ' arrays exactly as the caller passed them.
                mbCompareScales = CompareScales(afScaleMinValue, afScaleMaxValue, nEndRecord)
            End If

            SetFullChartZone()

            AddCalculatedLine(nStartRecord, nEndRecord, afValues, afScaleMinValue, afScaleMaxValue, True, lLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Same as PlotFullIndicator, with one colour per value. The arrays arrive ByVal, so a remapped
    ''' array replaces only the local parameter, not the caller's variable.
    ''' </summary>
    Public Overrides Sub PlotFullIndicatorWithColors(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByVal afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)

        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nStartRecord > nEndRecord Then Exit Sub

            'Testing only
            If mbTesting And mbCompareScales Then
                mbCompareScales = CompareScales(afScaleMinValue, afScaleMaxValue, nEndRecord)
            End If


            SetFullChartZone()

            AddCalculatedLine(nStartRecord, nEndRecord, afValues, afScaleMinValue, afScaleMaxValue, True, alLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Full-area version of PlotPriceMultiPolyLine. Caller-supplied scales are remapped when the DP
    ''' is adjusted.
    ''' </summary>
    Public Overrides Sub PlotFullMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)

        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            SetFullChartZone()
            AddMultiPolyLine(afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth, afMinScaleValue, afMaxScaleValue, True, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Plots a line through arbitrary records, given in anRecords with one value each.
    ''' GetCustomTBOInfo compacts anRecords and afValues in place when records are dropped or
    ''' converted, so the caller's arrays may come back changed.
    ''' </summary>
    Public Overrides Sub PlotPricePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has priceline
            GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddPolyLine(anRecords, afValues, nNumRec, lLineColor, nLineStyle, nLineWidth, nScale, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, afMinScaleValue, afMaxScaleValue, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Same as PlotPricePolyLine, with per-point colours.
    ''' </summary>
    Public Overrides Sub PlotPricePolyLineWithColors(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has priceline
            GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddPolyLine(anRecords, afValues, nNumRec, alLineColor, nLineStyle, nLineWidth, nScale, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, afMinScaleValue, afMaxScaleValue, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Volume-zone polyline whose scale arrays come from GetVolumeScaleInformation.
    ''' </summary>
    Public Overrides Sub PlotVolumePolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has priceline
            GetVolumeScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddPolyLine(anRecords, afValues, nNumRec, lLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleVolume, ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot, afMinScaleValue, afMaxScaleValue, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a line through arbitrary records on this system's own area. AddCustomLine builds it as
    ''' a calculated line over the compacted points.
    ''' </summary>
    Public Overrides Sub PlotFullPolyLine(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            SetFullChartZone()
            AddCustomLine(anRecords, afValues, nNumRec, afScaleMinValue, afScaleMaxValue, True, lLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Colour version; passes bHeatMap False explicitly to reach the colour-array overload.
    ''' </summary>
    Public Overrides Sub PlotFullPolyLineWithColors(ByVal anRecords() As Integer, ByVal afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)

        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            SetFullChartZone()
            AddCustomLine(anRecords, afValues, nNumRec, afScaleMinValue, afScaleMaxValue, True, alLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Draws one band at fValue across lStartRecord to lEndRecord as a heat map, with one entry per
    ''' record. Equal start and end give a single record, and a start one past the end gives none,
    ''' so nothing is added.
    ''' </summary>
    Public Overrides Sub PlotFullHeatmap(ByVal fValue As Single, ByVal fMinValue As Single, ByVal fMaxValue As Single, ByVal nNumLines As Integer, ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByRef alLineColor() As Integer)


        Dim sMsg As String = String.Empty
        Dim lNumRecords As Integer
        Dim anRecords() As Integer
        Dim afValues() As Single
        Dim afMinValues() As Single
        Dim afMaxValues() As Single
        Dim i As Integer

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            SetFullChartZone()

            lNumRecords = lEndRecord - lStartRecord + 1

            ReDim anRecords(lNumRecords - 1)
            ReDim afValues(lNumRecords - 1)
            ReDim afMinValues(lNumRecords - 1)
            ReDim afMaxValues(lNumRecords - 1)

            For i = 0 To lNumRecords - 1
                anRecords(i) = lStartRecord + i
                afValues(i) = fValue
                ' Each scale bound is padded by half a band. With fMinValue 0, fMaxValue 10 and
                ' nNumLines 5, the padding is 10 / 10 = 1, so the scale runs from -1 to 11.
                afMinValues(i) = fMinValue - (fMaxValue - fMinValue) / (nNumLines * 2)
                afMaxValues(i) = fMaxValue + (fMaxValue - fMinValue) / (nNumLines * 2)
            Next

            ' The heat-map graph receives style 0 and the band count in the width argument.
            ' bHeatMap True makes AddCustomLine mark the graph as a heat map after initializing
            ' it.
            AddCustomLine(anRecords, afValues, lNumRecords, afMinValues, afMaxValues, True, alLineColor, 0, CShort(nNumLines), ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a scale with caller-given ticks, labels and colour to the scale zone that matches this
    ''' system's area. SetFullChartZone runs first because GetPlotScaleArea maps the current
    ''' mnPlotArea.
    ''' </summary>
    Public Overrides Sub PlotFullScaleCustom(ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bDefaultLabels As Boolean, ByVal lColor As Integer)

        Dim sMsg As String = String.Empty
        Dim lColorScaleText As Integer

        Try
            If moGraphManager Is Nothing Then Exit Sub
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            SetFullChartZone()
            ' The scale text colour always comes from the palette, even though the line colour is
            ' the caller's.
            lColorScaleText = moGraphManager.OTPicture.Palette(ZenveLor.enuPCDPalette.enuPalScaleText)
            AddScale(GetPlotScaleArea(mnPlotArea), lColor, lColorScaleText, nNumTicks, afValues, asText, afMinScaleValue, afMaxScaleValue, bDefaultLabels)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a scale with no ticks or labels supplied, requesting default labels, in the palette's
    ''' scale and scale-text colours.
    ''' </summary>
    Public Overrides Sub PlotFullScaleAuto(ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        Dim sMsg As String = String.Empty
        Dim afValues() As Single
        Dim asText() As String
        Dim nNumRecords As Integer
        Dim lColor As Integer
        Dim lColorScaleText As Integer

        Try
            If moGraphManager Is Nothing Then Exit Sub
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            nNumRecords = moDP.NumRec
            lColor = moGraphManager.OTPicture.Palette(ZenveLor.enuPCDPalette.enuPalScale)
            lColorScaleText = moGraphManager.OTPicture.Palette(ZenveLor.enuPCDPalette.enuPalScaleText)
            SetFullChartZone()
            AddScale(GetPlotScaleArea(mnPlotArea), lColor, lColorScaleText, 0, afValues, asText, afMinScaleValue, afMaxScaleValue, True)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Plots buy and sell markers from oSignals on the price plot; only signals whose zone resolves
    ''' to the price plot are drawn. A Nothing oSignals is ignored.
    ''' </summary>
    Public Overrides Sub PlotPriceSignals(ByVal oSignals As ZenveLor.CSignalsExBase)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If oSignals Is Nothing Then Exit Sub

            'make sure OTData has priceline
            GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddSignals(oSignals, afMinScaleValue, afMaxScaleValue, False, nScale, ZenveLor.enuPCDChartZone.enuChartZonePricePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Volume-zone version of PlotPriceSignals.
    ''' </summary>
    Public Overrides Sub PlotVolumeSignals(ByVal oSignals As ZenveLor.CSignalsExBase)
        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If oSignals Is Nothing Then Exit Sub

            'make sure OTData has Volume
            GetVolumeScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddSignals(oSignals, afMinScaleValue, afMaxScaleValue, False, nScale, ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Plots signals on this system's own area with caller-supplied scales. Signals tagged
    ''' enuChartZoneSystemPlot resolve to that area in AddSignals.
    ''' </summary>
    Public Overrides Sub PlotFullSignals(ByVal oSignals As ZenveLor.CSignalsExBase, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)

        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If oSignals Is Nothing Then Exit Sub

            SetFullChartZone()
            AddSignals(oSignals, afMinScaleValue, afMaxScaleValue, True, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Places text at record lRecord and value fValue on the price plot. The size, colour, font and
    ''' format are passed through to the graph.
    ''' </summary>
    Public Overloads Overrides Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lColor As Object, ByRef oFont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddText(lRecord, fValue, sText, afMinScaleValue, afMaxScaleValue, False, nScale, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, fWidth, fHeight, lColor, oFont, nFormat)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Short form that uses zero size, no colour or font, and left-top format, the same defaults
    ''' AddText declares.
    ''' </summary>
    Public Overloads Overrides Sub PlotPriceText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
        Dim sMsg As String = String.Empty

        Try
            PlotPriceText(lRecord, fValue, sText, 0, 0, Nothing, Nothing, ZenveLor.enuTextFormat.enuTextFormatLeftTop)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Volume-zone version of the full PlotPriceText overload.
    ''' </summary>
    Public Overloads Overrides Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lColor As Object, ByRef oFont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            GetVolumeScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddText(lRecord, fValue, sText, afMinScaleValue, afMaxScaleValue, False, nScale, ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot, fWidth, fHeight, lColor, oFont, nFormat)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Short form of PlotVolumeText with the same defaults as the price version.
    ''' </summary>
    Public Overloads Overrides Sub PlotVolumeText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String)
        Dim sMsg As String = String.Empty

        Try
            PlotVolumeText(lRecord, fValue, sText, 0, 0, Nothing, Nothing, ZenveLor.enuTextFormat.enuTextFormatLeftTop)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Text on this system's own area against caller-supplied scales.
    ''' </summary>
    Public Overloads Overrides Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lColor As Object, ByRef oFont As Object, ByVal nFormat As ZenveLor.enuTextFormat)
        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            SetFullChartZone()
            AddText(lRecord, fValue, sText, afScaleMinValue, afScaleMaxValue, True, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea, fWidth, fHeight, lColor, oFont, nFormat)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Short form of PlotFullText with zero size, no colour or font, and left-top format.
    ''' </summary>
    Public Overloads Overrides Sub PlotFullText(ByVal lRecord As Integer, ByVal fValue As Single, ByVal sText As String, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)
        Dim sMsg As String = String.Empty

        Try
            PlotFullText(lRecord, fValue, sText, afScaleMinValue, afScaleMaxValue, 0, 0, Nothing, Nothing, ZenveLor.enuTextFormat.enuTextFormatLeftTop)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a histogram of afValues from lStartRecord to lEndRecord around the baseline fLevel on
    ''' this system's own area. A reversed range is ignored.
    ''' </summary>
    Public Overrides Sub PlotFullHistogram(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByVal lLineColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByRef afScaleMinValue() As Single, ByRef afScaleMaxValue() As Single)

        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If lStartRecord > lEndRecord Then Exit Sub

            SetFullChartZone()

            AddCalculatedHistogram(lStartRecord, lEndRecord, fLevel, afValues, afScaleMinValue, afScaleMaxValue, True, lLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Colour-array version of PlotFullHistogram. Its arrays are ByVal, so remapping does not reach
    ''' the caller's variables.
    ''' </summary>
    Public Overrides Sub PlotFullHistogramWithColors(ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal fLevel As Single, ByVal afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single)

        Dim sMsg As String = String.Empty

        Try
            If mbDisabled Then Exit Sub
            If moDP Is Nothing Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If lStartRecord > lEndRecord Then Exit Sub

            SetFullChartZone()

            AddCalculatedHistogram(lStartRecord, lEndRecord, fLevel, afValues, afScaleMinValue, afScaleMaxValue, True, alLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleCustom, mnPlotArea)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Builds afTBO, the x position for each of moDP's records, and nNumRec, how many entries
    ''' callers may use. Without adjustment it copies oDP's TBO array. With adjustment, oDP's
    ''' records are converted exactly to moDP indexes, and their TBO, value and scale entries are
    ''' stored at those indexes. Gaps are then filled from the left, and the values and scale arrays
    ''' are replaced by the remapped ones. A start or end of -1 means the first or last record.
    ''' </summary>
    Private Sub GetTBOInfo(ByRef afTBO() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef nNumRec As Integer, ByRef afValues() As Single, ByVal bValues As Boolean, ByRef afMinScaleValues() As Single, ByRef afMaxScaleValues() As Single, ByVal bScaleValues As Boolean)

        Dim afNewValues() As Single = Nothing
        Dim afNewMinValues() As Single = Nothing
        Dim afNewMaxValues() As Single = Nothing
        Dim nArraySize As Integer
        Dim oDP As ZenveLor.COTDPBase
        Dim lPrevConvRec As Integer
        Dim nDPRec As Integer
        Dim nConvRecord As Integer
        Dim bAdjusted As Boolean

        nNumRec = 0

        ' If AdjustDP fails, nNumRec stays 0 and every caller treats that as nothing to draw.
        If Not AdjustDP(oDP, bAdjusted) Then Exit Sub
        nNumRec = oDP.NumRec

        If nNumRec = 0 Then Exit Sub

        If bAdjusted Then
            'if bAdjusted then numrecs are not same so must convert
            If nEndRec < 0 Then nEndRec = moDP.NumRec - 1
            If nStartRec < 0 Then nStartRec = 0

            ' The arrays span indexes 0 to nEndRec + 1.
            ReDim afTBO(nEndRec + 1)
            If bValues Then
                ReDim afNewValues(nEndRec + 1)
                ' When values are remapped, the source count is capped at the values array length
                ' so afValues(nDPRec) stays in range; the scale arrays cap it the same way.
                ' bValues True requires a non-Nothing afValues.
                nArraySize = afValues.Length
                If nNumRec > nArraySize Then nNumRec = nArraySize
            End If
            If bScaleValues Then
                ReDim afNewMinValues(nEndRec + 1)
                ReDim afNewMaxValues(nEndRec + 1)
                nArraySize = afMinScaleValues.Length
                If nNumRec > nArraySize Then nNumRec = nArraySize
                nArraySize = afMaxScaleValues.Length
                If nNumRec > nArraySize Then nNumRec = nArraySize
            End If

            'create arrays that do not have weekend interval and are only for data that passes start and end rec
            For nDPRec = 0 To nNumRec - 1
                ' Only exact date matches are used. A record without one converts to -1 and fails
                ' the range test.
                nConvRecord = ConvertRecord(oDP, moDP, nDPRec, True)
                ' A converted index is kept only if it is inside the requested range and strictly
                ' greater than lPrevConvRec, which then advances to it. So when several source
                ' records map to the same moDP record, the first one wins.
                If nConvRecord >= nStartRec And nConvRecord <= nEndRec And nConvRecord > lPrevConvRec Then
                    afTBO(nConvRecord) = moDP.TBO(nConvRecord)
                    If bValues Then afNewValues(nConvRecord) = afValues(nDPRec)
                    If bScaleValues Then
                        afNewMinValues(nConvRecord) = afMinScaleValues(nDPRec)
                        afNewMaxValues(nConvRecord) = afMaxScaleValues(nDPRec)
                    End If
                    lPrevConvRec = nConvRecord
                End If
            Next nDPRec

            'copy new arrays back to original array
            If bValues Then afValues = CType(afNewValues.Clone(), Single())
            If bScaleValues Then
                afMinScaleValues = CType(afNewMinValues.Clone(), Single())
                afMaxScaleValues = CType(afNewMaxValues.Clone(), Single())
            End If

            'update tbo array to handle any weekend array
            For nDPRec = 0 To nEndRec
                ' An entry still 0 had no source record, so it copies its left neighbour and a run
                ' of gaps repeats the last real x and value. A gap at index 0 becomes -1 instead,
                ' with Single.MinValue in the value and scale arrays. Example: kept indexes 3 and
                ' 5 with nEndRec 6 give afTBO(0 to 2) = -1, afTBO(4) = afTBO(3) and afTBO(6) =
                ' afTBO(5).
                If afTBO(nDPRec) = 0 Then
                    'there is no data for this record because there is a weekend interval that
                    '   needs to be added to tbo array, so reconstruct tbo array assuming that
                    '   every non weekend interval is sequential
                    If nDPRec > 0 Then
                        afTBO(nDPRec) = afTBO(nDPRec - 1)
                        If bValues Then afValues(nDPRec) = afValues(nDPRec - 1)
                        If bScaleValues Then
                            afMinScaleValues(nDPRec) = afMinScaleValues(nDPRec - 1)
                            afMaxScaleValues(nDPRec) = afMaxScaleValues(nDPRec - 1)
                        End If
                    Else
                        afTBO(nDPRec) = -1
                        If bValues Then afValues(nDPRec) = Single.MinValue
                        If bScaleValues Then
                            afMinScaleValues(nDPRec) = Single.MinValue
                            afMaxScaleValues(nDPRec) = Single.MinValue
                        End If
                    End If
                End If
            Next nDPRec

            ' Every index up to nEndRec is now filled, so the count becomes nEndRec + 1.
            nNumRec = nEndRec + 1
        Else
            'return the original dp's tbo array
            ReDim afTBO(nNumRec - 1)
            ' Array.Copy copies exactly nNumRec entries, the length of the new array.
            Array.Copy(oDP.ArrTBO, afTBO, afTBO.Length)
            '   Add one record if plotting to subsequent future (one end rec that is past nNumRec)
            If nEndRec + 1 > nNumRec Then
                ReDim Preserve afTBO(nEndRec + 1)
                For nDPRec = nNumRec To nEndRec + 1
                    afTBO(nDPRec) = afTBO(nDPRec - 1) + 1
                Next nDPRec
                nNumRec = nEndRec + 1
            End If
        End If


    End Sub
    ''' <summary>
    ''' Like GetTBOInfo, but for a list of arbitrary record numbers. afTBO gets one x position per
    ''' kept record and nNumTBO counts them. When some are dropped, nNumRecNo is lowered to match
    ''' and the values and scale arrays are shortened to that length, or set to Nothing when none
    ''' remain. A record number is dropped when it is not below oDP's record count or, with
    ''' adjustment, has no exact date match in moDP.
    ''' </summary>
    Private Sub GetCustomTBOInfo(ByRef anRecNo() As Integer, ByRef nNumRecNo As Integer, ByRef afTBO() As Single, ByRef nNumTBO As Integer, ByRef afValues() As Single, ByVal bValues As Boolean, ByRef afMinScaleValues() As Single, ByRef afMaxScaleValues() As Single, ByVal bScaleValues As Boolean)

        Dim i As Integer
        Dim nMax As Integer
        Dim oDP As ZenveLor.COTDPBase
        Dim nConvRecord As Integer
        Dim bAdjusted As Boolean
        Dim anRecordPointer() As Object

        If Not AdjustDP(oDP, bAdjusted) Then Exit Sub
        nMax = oDP.NumRec
        ' afTBO is sized for every requested record and is not shrunk afterwards. Callers rely on
        ' nNumTBO or the lowered nNumRecNo instead.
        ReDim afTBO(nNumRecNo - 1)
        nNumTBO = 0

        If bAdjusted Then
            ReDim anRecordPointer(nNumRecNo - 1)

            'eliminate any anRecNo as invalid if corresponding rec does not exist in oDP
            For i = 0 To nNumRecNo - 1
                If anRecNo(i) < nMax Then
                    nConvRecord = ConvertRecord(oDP, moDP, anRecNo(i), True)
                    If nConvRecord >= 0 Then
                        ' Kept entries are packed to the front in place. With anRecNo {3, 250, 7},
                        ' a 200-record oDP, and 3 and 7 converting to 12 and 28, anRecNo starts
                        ' {12, 28, ...}, afValues(1) takes afValues(2), and the count becomes 2.
                        anRecNo(nNumTBO) = nConvRecord
                        afTBO(nNumTBO) = moDP.TBO(nConvRecord)
                        If bValues Then afValues(nNumTBO) = afValues(i)
                        If bScaleValues Then
                            afMinScaleValues(nNumTBO) = afMinScaleValues(i)
                            afMaxScaleValues(nNumTBO) = afMaxScaleValues(i)
                        End If
                        nNumTBO += 1
                    End If
                End If
            Next i
        Else
            'just get the tbos and remove any invalid anRecNo entry
            For i = 0 To nNumRecNo - 1
                ' Without adjustment the record numbers already index oDP, so only the upper bound
                ' is checked.
                If anRecNo(i) < nMax Then
                    afTBO(nNumTBO) = oDP.TBO(anRecNo(i))
                    nNumTBO += 1
                End If
            Next i
        End If

        'resize arrays if some records are invalid
        If nNumRecNo <> nNumTBO Then
            ' ReDim Preserve keeps the first nNumRecNo entries, which are the packed ones.
            nNumRecNo = nNumTBO
            If bValues Then
                If nNumRecNo > 0 Then
                    ReDim Preserve afValues(nNumRecNo - 1)
                Else
                    afValues = Nothing
                End If
            End If
            If bScaleValues Then
                If nNumRecNo > 0 Then
                    ReDim Preserve afMinScaleValues(nNumRecNo - 1)
                    ReDim Preserve afMaxScaleValues(nNumRecNo - 1)
                Else
                    afMinScaleValues = Nothing
                    afMaxScaleValues = Nothing
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the x position for a record. With bConfirm, lRecordNumber belongs to the DP at the
    ''' given periodicity and compression. Its date is looked up in the DP at this object's stored
    ''' timeframe, and that record's afTBO entry is returned, or -1 when the date is absent. Without
    ''' bConfirm, lRecordNumber indexes afTBO directly.
    ''' </summary>
    Private Function GetSignalTBO(ByVal lRecordNumber As Integer, ByVal bConfirm As Boolean, ByVal nPeriodicity As System.Int16, ByVal nCompression As System.Int16, ByRef afTBO() As Single) As Single

        Dim oInterDP As ZenveLor.COTDPBase
        Dim oDP As ZenveLor.COTDPBase
        Dim nRecordNumber As Integer

        If bConfirm Then
            oDP = moDP.GetDP(ZenveLor.enuDPConfirmation.enuDPConfirmationTimeFrame, mnPeriodicity, mnCompression)
            oInterDP = moDP.GetDP(ZenveLor.enuDPConfirmation.enuDPConfirmationTimeFrame, CType(nPeriodicity, ZenveLor.enuPeriodicity), nCompression)
            nRecordNumber = oDP.FindRecordByDate(oInterDP.Date(lRecordNumber))
            If nRecordNumber >= 0 Then
                GetSignalTBO = afTBO(nRecordNumber)
            Else
                GetSignalTBO = -1
            End If
        Else
            GetSignalTBO = afTBO(lRecordNumber)
        End If

    End Function

    ''' <summary>
    ''' Builds the rectangle graph. Unlike the other Add helpers, it catches every exception itself
    ''' and logs the record range and count, so a failure does not reach the public caller's
    ''' handler.
    ''' </summary>
    Private Sub AddEngulfRect(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal fHighValue As Single, ByVal fLowValue As Single, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)


        Dim afTBO() As Single
        Dim nNumRec As Integer
        Dim oSystemPlot As CSystemPlotObj
        Dim fX1 As Single
        Dim fX2 As Single

        Try
            If moGraphManager Is Nothing Then Exit Sub
            ' The interval is converted first, so the TBO lookup below works in moDP record
            ' numbers.
            If Not AdjustInterval(lStartRec, lEndRec) Then Exit Sub
            GetTBOInfo(afTBO, lStartRec, lEndRec, nNumRec, Nothing, False, afMinScaleValue, afMaxScaleValue, bScale)
            If nNumRec = 0 Then Exit Sub

            oSystemPlot = New CSystemPlotObj()

            ' Ends past the data are extrapolated one x unit per record, as in PlotPriceEllipse.
            If lStartRec < nNumRec Then
                fX1 = afTBO(lStartRec)
            Else
                fX1 = afTBO(nNumRec - 1) + (lStartRec - nNumRec + 1)
            End If

            If lEndRec < nNumRec Then
                fX2 = afTBO(lEndRec)
            Else
                fX2 = afTBO(nNumRec - 1) + (lEndRec - nNumRec + 1)
            End If

            ' The rectangle is widened by one x unit on each side. Records 10 to 12 with TBO
            ' values 10 and 12 span x from 9 to 13.
            oSystemPlot.InitializeEngulfRect(msPlottee, nNumRec, fX1 - 1, fX2 + 1, fHighValue, fLowValue, nZone, nScale, lColor, nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)
            moGraphManager.AddGraph(oSystemPlot, nZone)
            mcolGraphs.Add(oSystemPlot)

        Catch ex As System.Exception
            ZenveLor.modOTError.Log("AddEngulfRect: " & lStartRec & "; " & lEndRec & "; " & nNumRec)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a straight line between two record/value pairs. Each end may sit at the left edge,
    ''' middle or right edge of its bar, half an x unit apart. There is no handler here, so
    ''' exceptions surface in the calling Plot method's handler.
    ''' </summary>
    Private Sub AddTrendline(ByVal nX1 As Integer, ByVal nX1BarPos As ZenveLor.enuBarPos, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal nX2BarPos As ZenveLor.enuBarPos, ByVal fY2 As Single, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)


        Dim afTBO() As Single
        Dim bAdjusted As Boolean
        Dim fX1 As Single
        Dim fX2 As Single
        Dim nNumRec As Integer
        Dim nX1Adjust As Single
        Dim nX2Adjust As Single
        Dim oDP As ZenveLor.COTDPBase

        If moGraphManager Is Nothing Then Exit Sub
        If Not AdjustDPBySymbol(oDP, bAdjusted) Then Exit Sub

        If bAdjusted Then
            ' With adjustment each end is converted exactly. An end with no match is pinned to
            ' record 0 rather than dropping the line.
            nX1 = ConvertRecord(oDP, moDP, nX1, True)
            If nX1 < 0 Then nX1 = 0
            nX2 = ConvertRecord(oDP, moDP, nX2, True)
            If nX2 < 0 Then nX2 = 0
            If nX1 = nX2 Then
                'no graph if converted recs are same due to property change
                Exit Sub
            End If
        End If

        ' A bar position outside these three cases leaves the offset at 0, the same as middle.
        Select Case nX1BarPos
            Case ZenveLor.enuBarPos.enuBarPosLeft : nX1Adjust = -0.5F
            Case ZenveLor.enuBarPos.enuBarPosMiddle : nX1Adjust = 0
            Case ZenveLor.enuBarPos.enuBarPosRight : nX1Adjust = 0.5F
        End Select
        Select Case nX2BarPos
            Case ZenveLor.enuBarPos.enuBarPosLeft : nX2Adjust = -0.5F
            Case ZenveLor.enuBarPos.enuBarPosMiddle : nX2Adjust = 0
            Case ZenveLor.enuBarPos.enuBarPosRight : nX2Adjust = 0.5F
        End Select

        ' The whole range is fetched because either end may fall anywhere, including past the
        ' data.
        GetTBOInfo(afTBO, -1, -1, nNumRec, Nothing, False, afMinScaleValue, afMaxScaleValue, bScale)

        If nNumRec = 0 Then Exit Sub

        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj

        oSystemPlot = New CSystemPlotObj()
        oGraph = oSystemPlot

        ' Example: with 100 records, afTBO(99) = 99 and nX2 = 104 at the right edge, fX2 = 99 +
        ' (104 - 100 + 1) + 0.5 = 104.5.
        If nX1 < nNumRec Then
            fX1 = afTBO(nX1) + nX1Adjust
        Else
            fX1 = afTBO(nNumRec - 1) + (nX1 - nNumRec + 1) + nX1Adjust
        End If
        If nX2 < nNumRec Then
            fX2 = afTBO(nX2) + nX2Adjust
        Else
            fX2 = afTBO(nNumRec - 1) + (nX2 - nNumRec + 1) + nX2Adjust
        End If

        oSystemPlot.InitializeTrendline(msPlottee, nNumRec, fX1, fX2, fY1, fY2, nZone, nScale, lColor, nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)

        moGraphManager.AddGraph(oGraph, nZone)
        mcolGraphs.Add(oGraph)
    End Sub
    ''' <summary>
    ''' Wraps the single colour in a one-element array and defers to the colour-array overload.
    ''' AddCustomLine, AddPolyLine and AddCalculatedHistogram follow the same pattern.
    ''' </summary>
    Private Sub AddCalculatedLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef afValues() As Single, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)

        Dim alColor(0) As Integer

        alColor(0) = lColor

        AddCalculatedLine(nStartRec, nEndRec, afValues, afMinScaleValue, afMaxScaleValue, bScale, alColor, nLineStyle, nLineWidth, nScale, nZone)

    End Sub
    ''' <summary>
    ''' Builds a calculated line over a record range. AdjustInterval first maps the range into
    ''' moDP's records. GetTBOInfo then remaps afValues, and the scale arrays when bScale is True,
    ''' to the same indexes. The graph therefore receives x positions, values and bounds that line
    ''' up.
    ''' </summary>
    Private Sub AddCalculatedLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef afValues() As Single, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal alColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)

        Dim afTBO() As Single
        Dim nNumRec As Integer

        If moGraphManager Is Nothing Then Exit Sub
        ' A range that cannot be mapped adds nothing.
        If Not AdjustInterval(nStartRec, nEndRec) Then Exit Sub
        GetTBOInfo(afTBO, nStartRec, nEndRec, nNumRec, afValues, True, afMinScaleValue, afMaxScaleValue, bScale)

        If nNumRec = 0 Then Exit Sub

        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj

        oSystemPlot = New CSystemPlotObj()
        oGraph = oSystemPlot

        ' nStartRec and nEndRec here hold the converted values, because AdjustInterval takes them
        ' ByRef.
        oSystemPlot.InitializeCalculatedWithColors(msPlottee, nStartRec, nEndRec, afTBO, afValues, nZone, nScale, alColor, nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)

        moGraphManager.AddGraph(oGraph, nZone)
        mcolGraphs.Add(oGraph)

    End Sub
    Private Sub AddCustomLine(ByRef anRecNo() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)

        Dim alColor(0) As Integer

        alColor(0) = lColor

        AddCustomLine(anRecNo, afValues, nNumRec, afMinScaleValue, afMaxScaleValue, bScale, alColor, nLineStyle, nLineWidth, nScale, nZone, False)

    End Sub

    ''' <summary>
    ''' Builds a calculated line through arbitrary records. nNumRec is ByVal, so GetCustomTBOInfo
    ''' lowers only this local copy. The graph then gets indexes 0 to that count minus one into the
    ''' packed afTBO and afValues.
    ''' </summary>
    Private Sub AddCustomLine(ByRef anRecNo() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal alColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone, ByVal bHeatMap As Boolean)

        Dim afTBO() As Single
        Dim nNumTBO As Integer

        If moGraphManager Is Nothing Then Exit Sub
        If nNumRec <= 0 Then Exit Sub

        GetCustomTBOInfo(anRecNo, nNumRec, afTBO, nNumTBO, afValues, True, afMinScaleValue, afMaxScaleValue, bScale)

        If nNumTBO = 0 Then Exit Sub

        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj

        oSystemPlot = New CSystemPlotObj()
        oGraph = oSystemPlot

        oSystemPlot.InitializeCalculatedWithColors(msPlottee, 0, nNumRec - 1, afTBO, afValues, nZone, nScale, alColor, nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)

        ' The heat-map type is set after the initializer has run, on what is otherwise an ordinary
        ' calculated-line graph.
        If bHeatMap Then
            oSystemPlot.PlotObjType = CSystemPlotObj.enuPlotObjType.enuHeatMap
        End If

        moGraphManager.AddGraph(oGraph, nZone)
        mcolGraphs.Add(oGraph)
    End Sub
    Private Sub AddPolyLine(ByRef anRecNo() As Integer, ByRef afValues() As Single, ByVal nNumPoints As Integer, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean)

        Dim alColor(0) As Integer

        alColor(0) = lColor

        AddPolyLine(anRecNo, afValues, nNumPoints, alColor, nLineStyle, nLineWidth, nScale, nZone, afMinScaleValue, afMaxScaleValue, bScale)

    End Sub
    ''' <summary>
    ''' Builds a polyline through arbitrary records. The endpoints given to the graph are the first
    ''' and last entries of anRecNo after GetCustomTBOInfo has packed and converted them, and
    ''' nNumPoints is the lowered local count.
    ''' </summary>
    Private Sub AddPolyLine(ByRef anRecNo() As Integer, ByRef afValues() As Single, ByVal nNumPoints As Integer, ByVal alColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean)

        Dim afTBO() As Single
        Dim nNumTBO As Integer

        If moGraphManager Is Nothing Then Exit Sub
        If nNumPoints <= 0 Then Exit Sub

        GetCustomTBOInfo(anRecNo, nNumPoints, afTBO, nNumTBO, afValues, True, afMinScaleValue, afMaxScaleValue, bScale)

        If nNumTBO = 0 Then Exit Sub

        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj

        oSystemPlot = New CSystemPlotObj()
        oGraph = oSystemPlot

        oSystemPlot.InitializePolylineWithColors(msPlottee, anRecNo(0), anRecNo(nNumPoints - 1), afTBO, afValues, nNumPoints, nZone, nScale, alColor, nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)

        moGraphManager.AddGraph(oGraph, nZone)
        mcolGraphs.Add(oGraph)
    End Sub
    ''' <summary>
    ''' Places text at one record. With adjustment, lRec is converted exactly, and text for a record
    ''' with no match is dropped. The x position is the record's TBO rounded by CInt, and lRec must
    ''' index the array GetTBOInfo returns.
    ''' </summary>
    Private Sub AddText(ByVal lRec As Integer, ByVal fY As Single, ByVal sText As String, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone, Optional ByVal fWidth As Single = 0, Optional ByVal fHeight As Single = 0, Optional ByVal lColor As Object = Nothing, Optional ByRef oFont As Object = Nothing, Optional ByVal nFormat As ZenveLor.enuTextFormat = ZenveLor.enuTextFormat.enuTextFormatLeftTop)

        Dim afTBO() As Single
        Dim bAdjusted As Boolean
        Dim nNumRec As Integer
        Dim oDP As ZenveLor.COTDPBase

        If moGraphManager Is Nothing Then Exit Sub
        If Not AdjustDPBySymbol(oDP, bAdjusted) Then Exit Sub

        If bAdjusted Then
            'if bAdjusted then numrecs are not same so must convert
            lRec = ConvertRecord(oDP, moDP, lRec, True)
            If lRec < 0 Then Exit Sub
        End If

        GetTBOInfo(afTBO, -1, -1, nNumRec, Nothing, False, afMinScaleValue, afMaxScaleValue, bScale)
        If nNumRec = 0 Then Exit Sub

        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj

        oSystemPlot = New CSystemPlotObj()
        oGraph = oSystemPlot

        oSystemPlot.InitializeText(msPlottee, CInt(afTBO(lRec)), fY, sText, nZone, nScale, afMinScaleValue, afMaxScaleValue, fWidth, fHeight, lColor, oFont, nFormat)

        moGraphManager.AddGraph(oGraph, nZone)
        mcolGraphs.Add(oGraph)
    End Sub

    ''' <summary>
    ''' Builds a scale graph in the given scale zone. It does not consult the DP or the record
    ''' mapping, so callers make their own checks; only a missing manager stops it.
    ''' </summary>
    Private Sub AddScale(ByVal nZone As ZenveLor.enuPCDChartZone, ByVal lColor As Integer, ByVal lColorScaleText As Integer, ByVal nNumTicks As Short, ByRef afValues() As Single, ByRef asText() As String, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bDefaultLabels As Boolean)

        If moGraphManager Is Nothing Then Exit Sub

        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj

        oSystemPlot = New CSystemPlotObj()
        oGraph = oSystemPlot

        oSystemPlot.InitializeScale(msPlottee, nZone, lColor, lColorScaleText, nNumTicks, afValues, asText, afMinScaleValue, afMaxScaleValue, bDefaultLabels)

        moGraphManager.AddGraph(oGraph, nZone)
        mcolGraphs.Add(oGraph)
    End Sub
    ''' <summary>
    ''' Collects the signals that belong to nZone into parallel x, y and type arrays and adds them
    ''' as one graph; nothing is added when none qualify. The record, signal, value and zone arrays
    ''' are cloned from oSignals. Each must hold at least NumberOfSignals entries, or the method
    ''' returns.
    ''' </summary>
    Private Sub AddSignals(ByVal oSignals As ZenveLor.CSignalsExBase, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)

        Dim afTBO() As Single
        Dim afHighValues() As Single
        Dim afLowValues() As Single
        Dim afX() As Single
        Dim afY() As Single
        Dim anSignalData() As ZenveLor.enuSignals
        Dim nCount As Integer
        Dim nI As Integer
        Dim anRecNo() As Integer
        Dim fValue() As Single
        Dim anSignals() As ZenveLor.enuSignals
        Dim anSignalsZone() As ZenveLor.enuPCDChartZone
        Dim bDpAdjusted As Boolean
        Dim nRecNo As Integer
        Dim nNumSignals As Integer
        Dim nNumRec As Integer
        Dim oDataDP As ZenveLor.COTDPBase
        Dim nPlotArea As ZenveLor.enuPCDChartZone

        ' A count below 1 ends the method at once. The output arrays below are sized to that
        ' count.
        nNumSignals = oSignals.NumberOfSignals
        If nNumSignals < 1 Then Exit Sub
        ReDim afX(nNumSignals - 1)
        ReDim afY(nNumSignals - 1)
        ReDim anSignalData(nNumSignals - 1)

        anRecNo = CType(oSignals.ArrRecordNumbers.Clone(), Integer())
        anSignals = CType(oSignals.ArrSignals.Clone(), ZenveLor.enuSignals())
        fValue = CType(oSignals.ArrPlotAtValues.Clone(), Single())
        anSignalsZone = CType(oSignals.ArrZone.Clone(), ZenveLor.enuPCDChartZone())

        If anRecNo Is Nothing Then Exit Sub
        If anRecNo.Length < nNumSignals Then Exit Sub

        If anSignals Is Nothing Then Exit Sub
        If anSignals.Length < nNumSignals Then Exit Sub

        If fValue Is Nothing Then Exit Sub
        If fValue.Length < nNumSignals Then Exit Sub

        If anSignalsZone Is Nothing Then Exit Sub
        If anSignalsZone.Length < nNumSignals Then Exit Sub

        ' x positions come from moDP's full range, so record numbers must be in moDP's numbering
        ' by the time they index afTBO.
        GetTBOInfo(afTBO, -1, -1, nNumRec, Nothing, False, afMinScaleValue, afMaxScaleValue, bScale)
        If nNumRec = 0 Then Exit Sub

        'get the locally stored tbo array if dp is different
        If Not AdjustDP(oDataDP, bDpAdjusted) Then Exit Sub

        ' In the volume zone both lists point at the volume array. Elsewhere, buy signals read the
        ' bar low and sell signals the bar high. As AddFilteredSignal shows, only the price zone
        ' uses these as y.
        If nZone = ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot Then
            afHighValues = moDP.ArrVolume 'y value for sell signals in volume
            afLowValues = moDP.ArrVolume 'y value for buy signals in volume
        Else
            afHighValues = moDP.ArrHigh 'y value for sell signals in price
            afLowValues = moDP.ArrLow 'y value for buy signals in price
        End If

        'now add the filtered signals
        For nI = 0 To nNumSignals - 1
            ' A signal tagged enuChartZoneSystemPlot belongs to this system's own area. For
            ' example, with mnPlotArea Plot3, it is drawn when nZone is Plot3.
            nPlotArea = CType(IIf(anSignalsZone(nI) = enuPCDChartZone.enuChartZoneSystemPlot, mnPlotArea, anSignalsZone(nI)), ZenveLor.enuPCDChartZone)
            If nPlotArea = nZone Then
                ' With adjustment, the record is converted without requiring an exact date match.
                ' A -1 result means no counterpart, and the signal is skipped.
                If bDpAdjusted Then
                    'adjust record number because date span could be different between this TimeView and local one
                    nRecNo = ConvertRecord(oDataDP, moDP, anRecNo(nI), False)
                Else
                    nRecNo = anRecNo(nI)
                End If
                'if bconvert = false then convert record will return -1 if no corresponding dp exists in the local dp
                If nRecNo >= 0 Then
                    'this corresponds to the signal type
                    If CInt(anSignals(nI)) And CInt(ZenveLor.enuSignals.enuSignalsLong) Then
                        AddFilteredSignal(afTBO(nRecNo), afLowValues(nRecNo), fValue(nI), nZone, ZenveLor.enuSignals.enuSignalsLong, nCount, anSignalData, afX, afY)
                    ElseIf CInt(anSignals(nI)) And CInt(ZenveLor.enuSignals.enuSignalsShort) Then
                        AddFilteredSignal(afTBO(nRecNo), afHighValues(nRecNo), fValue(nI), nZone, ZenveLor.enuSignals.enuSignalsShort, nCount, anSignalData, afX, afY)
                    End If
                End If
            End If
        Next nI

        'if there are signals in this zone then add them
        If nCount > 0 Then
            Dim oGraph As ZenveLor.IOTGraph
            Dim oSystemPlot As CSystemPlotObj

            oSystemPlot = New CSystemPlotObj()
            oGraph = oSystemPlot

            oSystemPlot.InitializeSignals(msPlottee, nCount, anSignalData, afX, afY, nZone, nScale, afMinScaleValue, afMaxScaleValue)

            moGraphManager.AddGraph(oGraph, nZone)
            mcolGraphs.Add(oGraph)
        End If

    End Sub
    ''' <summary>
    ''' Appends one signal at index nNumFilteredSignals and advances the count. The arrays are sized
    ''' for all signals and this runs at most once per signal, so the count never exceeds their
    ''' length. On the price plot y is the bar value passed in; in any other zone y is the signal's
    ''' own plot-at value and the bar value is not used.
    ''' </summary>
    Private Sub AddFilteredSignal(ByVal fTBO As Single, ByVal fYValue As Single, ByVal fPlotAt As Single, ByVal nZone As ZenveLor.enuPCDChartZone, ByVal nSignal As ZenveLor.enuSignals, ByRef nNumFilteredSignals As Integer, ByRef anFilteredSignals() As ZenveLor.enuSignals, ByRef afX() As Single, ByRef afY() As Single)


        afX(nNumFilteredSignals) = fTBO
        'set plotat as appropriate
        If nZone = ZenveLor.enuPCDChartZone.enuChartZonePricePlot Then
            afY(nNumFilteredSignals) = fYValue
        Else
            afY(nNumFilteredSignals) = fPlotAt
        End If
        anFilteredSignals(nNumFilteredSignals) = nSignal
        nNumFilteredSignals += 1

    End Sub

    Private Sub AddCalculatedHistogram(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)

        Dim alColor(0) As Integer

        alColor(0) = lColor

        Me.AddCalculatedHistogram(nStartRec, nEndRec, fLevel, afValues, afMinScaleValue, afMaxScaleValue, bScale, alColor, nLineStyle, nLineWidth, nScale, nZone)


    End Sub
    ''' <summary>
    ''' Same flow as AddCalculatedLine, with fLevel passed to the graph as the histogram baseline.
    ''' </summary>
    Private Sub AddCalculatedHistogram(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fLevel As Single, ByRef afValues() As Single, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal alColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)

        Dim afTBO() As Single
        Dim nNumRec As Integer

        If moGraphManager Is Nothing Then Exit Sub
        If Not AdjustInterval(nStartRec, nEndRec) Then Exit Sub
        GetTBOInfo(afTBO, nStartRec, nEndRec, nNumRec, afValues, True, afMinScaleValue, afMaxScaleValue, bScale)

        If nNumRec = 0 Then Exit Sub

        Dim oGraph As ZenveLor.IOTGraph
        Dim oSystemPlot As CSystemPlotObj

        oSystemPlot = New CSystemPlotObj()
        oGraph = oSystemPlot

        oSystemPlot.InitializeHistogramWithColors(msPlottee, nStartRec, nEndRec, fLevel, afTBO, afValues, nZone, nScale, alColor, nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)

        moGraphManager.AddGraph(oGraph, nZone)
        mcolGraphs.Add(oGraph)
    End Sub
    ''' <summary>
    ''' Converts each line's x coordinates from record numbers into x positions, in place. Without
    ''' adjustment, every point maps through afTBO directly. With adjustment, a line is kept only if
    ''' its first and last points convert exactly and at least two of its points convert to a record
    ''' above 0. Kept lines are packed to the front of afX, and nNumLines shrinks to their count.
    ''' </summary>
    Private Sub AddMultiPolyLine(ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bScale As Boolean, ByVal nScale As ZenveLor.enuPlotScale, ByVal nZone As ZenveLor.enuPCDChartZone)

        Dim afTBO() As Single
        Dim anConvRecPtFrom() As Integer
        Dim anConvRecPtTo() As Integer
        Dim bAdjusted As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim nNewLines As Integer
        Dim nGoodPoints As Integer
        Dim oDP As ZenveLor.COTDPBase
        Dim nConvRec As Integer
        Dim nNumRec As Integer

        If moGraphManager Is Nothing Then Exit Sub
        GetTBOInfo(afTBO, -1, -1, nNumRec, Nothing, False, afMinScaleValue, afMaxScaleValue, bScale)
        If nNumRec = 0 Then Exit Sub

        If Not AdjustDP(oDP, bAdjusted) Then Exit Sub

        ReDim anConvRecPtTo(nNumLines - 1)
        ReDim anConvRecPtFrom(nNumLines - 1)

        If bAdjusted Then
            'convert each pt of data to the appropriate index in the dp and
            '    get the appropriate tbo, updating section size for any invalid data
            For i = 0 To nNumLines - 1
                ' anConvRecPtTo receives the first point's converted record and anConvRecPtFrom
                ' the last point's; the graph gets both arrays.
                anConvRecPtTo(i) = ConvertRecord(oDP, moDP, CInt(afX(i, 0)), True)
                anConvRecPtFrom(i) = ConvertRecord(oDP, moDP, CInt(afX(i, anNumPoints(i) - 1)), True)
                If anConvRecPtTo(i) >= 0 And anConvRecPtFrom(i) >= 0 Then
                    nGoodPoints = 0
                    For j = 0 To anNumPoints(i) - 1
                        'should be at least 2 good records
                        nConvRec = ConvertRecord(oDP, moDP, CInt(afX(i, j)), True)
                        ' Points that convert to record 0 or to -1 are skipped. Survivors are
                        ' written to row nNewLines from column 0, which can overwrite the current
                        ' row or an earlier dropped one.
                        If nConvRec > 0 Then
                            afX(nNewLines, nGoodPoints) = afTBO(nConvRec)
                            nGoodPoints += 1
                        End If
                    Next j
                    ' A line with fewer than two survivors is dropped, and its row is reused by
                    ' the next kept line.
                    If nGoodPoints >= 2 Then
                        anConvRecPtTo(nNewLines) = anConvRecPtTo(i)
                        anConvRecPtFrom(nNewLines) = anConvRecPtFrom(i)
                        nNewLines += 1
                    End If
                End If
            Next i
            'if no valid data then return
            If nNewLines = 0 Then Exit Sub
            'resize arrays to reflect any dels that were not in dp
            If nNewLines <> nNumLines Then
                ' ReDim Preserve keeps the packed first nNewLines endpoint entries.
                nNumLines = nNewLines
                ReDim Preserve anConvRecPtTo(nNumLines - 1)
                ReDim Preserve anConvRecPtFrom(nNumLines - 1)
            End If
        Else
            'get the tbos
            For i = 0 To nNumLines - 1
                ' Record numbers are stored as Singles and rounded by CInt before indexing; for
                ' example, 12.0 becomes index 12 and its x becomes afTBO(12).
                anConvRecPtTo(i) = CInt(afX(i, 0))
                anConvRecPtFrom(i) = CInt(afX(i, anNumPoints(i) - 1))
                For j = 0 To anNumPoints(i) - 1
                    afX(i, j) = afTBO(CInt(afX(i, j)))
                Next j
            Next i

        End If

        Dim oGraph2 As ZenveLor.IOTGraph
        Dim oSystemPlot2 As CSystemPlotObj

        oSystemPlot2 = New CSystemPlotObj()
        oGraph2 = oSystemPlot2
        oSystemPlot2.InitializeMultiPolyLine(msPlottee, nZone, nScale, anConvRecPtTo, anConvRecPtFrom, afX, afY, anBox, anNumPoints, anStyleIndex, nNumLines, alLineColor, anLineStyle, anLineWidth, afMinScaleValue, afMaxScaleValue)

        moGraphManager.AddGraph(oGraph2, nZone)
        mcolGraphs.Add(oGraph2)
    End Sub
    ''' <summary>
    ''' Chooses the area for Full plots only when needed. A new area is requested when none is set,
    ''' or when the plot type is indicator and the area is not one of Plot1 to Plot16. So an
    ''' indicator sitting on the price plot gets its own area, while another type keeps any area
    ''' except None. The range test relies on Plot1 to Plot16 being numbered consecutively, and the
    ''' call needs a manager.
    ''' </summary>
    Private Sub SetFullChartZone()
        'Set the full chart area if it has not yet been set
        'Do not reset Full if being called from custom plot; preserve custom plot area
        If ((mnPlotType = enuPlotType.enuPlotTypeIndicator) And (mnPlotArea < enuPCDChartZone.enuChartZonePlot1 Or mnPlotArea > enuPCDChartZone.enuChartZonePlot16)) Or mnPlotArea = ZenveLor.enuPCDChartZone.enuChartZoneNone Then
            mnPlotArea = moGraphManager.OTPicture.GetPlotArea(msCaption, mnPlotType)
        End If
    End Sub
    ''' <summary>
    ''' Maps a plot zone to its scale zone: price and volume plots to their scales, and Plot1 to
    ''' Plot16 to PlotScale1 to PlotScale16. Any other zone, including None, maps to PlotScale1.
    ''' </summary>
    Private Function GetPlotScaleArea(ByVal nPlotArea As ZenveLor.enuPCDChartZone) As ZenveLor.enuPCDChartZone

        Select Case nPlotArea
            Case enuPCDChartZone.enuChartZonePricePlot : GetPlotScaleArea = enuPCDChartZone.enuChartZonePriceScale
            Case enuPCDChartZone.enuChartZoneVolumePlot : GetPlotScaleArea = enuPCDChartZone.enuChartZoneVolumeScale
            Case enuPCDChartZone.enuChartZonePlot1 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale1
            Case enuPCDChartZone.enuChartZonePlot2 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale2
            Case enuPCDChartZone.enuChartZonePlot3 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale3
            Case enuPCDChartZone.enuChartZonePlot4 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale4
            Case enuPCDChartZone.enuChartZonePlot5 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale5
            Case enuPCDChartZone.enuChartZonePlot6 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale6
            Case enuPCDChartZone.enuChartZonePlot7 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale7
            Case enuPCDChartZone.enuChartZonePlot8 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale8
            Case enuPCDChartZone.enuChartZonePlot9 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale9
            Case enuPCDChartZone.enuChartZonePlot10 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale10
            Case enuPCDChartZone.enuChartZonePlot11 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale11
            Case enuPCDChartZone.enuChartZonePlot12 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale12
            Case enuPCDChartZone.enuChartZonePlot13 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale13
            Case enuPCDChartZone.enuChartZonePlot14 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale14
            Case enuPCDChartZone.enuChartZonePlot15 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale15
            Case enuPCDChartZone.enuChartZonePlot16 : GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale16
            Case Else
                GetPlotScaleArea = enuPCDChartZone.enuChartZonePlotScale1
        End Select

    End Function
    ''' <summary>
    ''' Finds the record in oDPTo that matches record nRecFrom of oDPFrom by trade date.
    ''' Out-of-range input returns -1. When both DPs hold the same date at that index, the index is
    ''' returned directly. Otherwise the date is searched in oDPTo, and when the timeframes differ,
    ''' dates are rebuilt through TradePeriodPC of the side with the greater periodicity or
    ''' compression before comparing. With bExactMatch a failure returns -1; without it, a second
    ''' date search supplies the answer.
    ''' </summary>
    Public Function ConvertRecord(ByVal oDPFrom As ZenveLor.COTDPBase, ByVal oDPTo As ZenveLor.COTDPBase, ByVal nRecFrom As Integer, ByVal bExactMatch As Boolean) As Integer

        Dim sMsg As String = String.Empty
        Dim dPrevTrDate As Date 'used only if Exact match not required
        Dim dtTrDate As Date
        Dim nRecNo As Integer

        Try
            'if record # out of range, return -1 (this omission caused hidden errors)
            If nRecFrom < 0 Or nRecFrom >= oDPFrom.NumRec Then
                ConvertRecord = -1
                Exit Function
            End If

            dtTrDate = oDPFrom.Date(nRecFrom)

            'if same rec no in new DP has same date, then use it!
            If nRecFrom < oDPTo.NumRec Then
                ' Example: when both DPs hold the same dates in the same order, record 42 returns
                ' 42 without a search.
                If oDPTo.Date(nRecFrom) = dtTrDate Then
                    ConvertRecord = nRecFrom
                    Exit Function
                End If
            End If

            nRecNo = oDPTo.FindRecordByDate(dtTrDate)

            'if rec no not found, then date not present
            If nRecNo < 0 Then
                ConvertRecord = -1
                Exit Function
            End If

            'get trade date of the converted record
            dPrevTrDate = oDPTo.Date(nRecNo)

            'if found record is of higher periodicity than original, then 
            '   see if there is an exact match with that record number at the higher periodicity
            If oDPFrom.Periodicity > oDPTo.Periodicity Or (oDPFrom.Periodicity = oDPTo.Periodicity And oDPFrom.Compression > oDPTo.Compression) Then
                'higher periodicity, use orig trade date to make new date
                dtTrDate = oDPFrom.TradePeriodPC.MakeTradeDate(dPrevTrDate)

                'if this date matches orig date then return record
                If dtTrDate = oDPFrom.Date(nRecFrom) Then
                    ' oDPFrom's TradePeriodPC rebuilds a trade date from the found record's date,
                    ' and the found record is accepted when that equals the original date.
                    ' dtTrDate keeps the rebuilt date either way for the later tests.
                    ConvertRecord = nRecNo
                    Exit Function
                End If
            ElseIf oDPTo.Periodicity > oDPFrom.Periodicity Or (oDPTo.Periodicity = oDPFrom.Periodicity And oDPTo.Compression > oDPFrom.Compression) Then
                'if this date matches orig date then return record
                dPrevTrDate = oDPTo.TradePeriodPC.MakeTradeDate(dtTrDate)
                ' Mirror case: oDPTo's TradePeriodPC rebuilds a date from the original. The found
                ' record is accepted when it holds exactly that date, and dPrevTrDate keeps the
                ' rebuilt date for the test below.
                If dPrevTrDate = oDPTo.Date(nRecNo) Then
                    ConvertRecord = nRecNo
                    Exit Function
                End If
            End If

            'if dates are same ( because of trade date being in middle of sop)
            '   then we are done
            If dPrevTrDate = dtTrDate Then
                ' Reached when the timeframes are equal or neither rebuilt date matched.
                ConvertRecord = nRecNo
                Exit Function
            End If

            'there was no exact match
            If bExactMatch Then
                'exact match is needed so return -1
                ConvertRecord = -1
                Exit Function
            Else
                'return last record whose date is less than the original
                ConvertRecord = oDPTo.FindRecordByDate(dtTrDate)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function
    ''' <summary>
    ''' Picks the DP that the incoming record numbers refer to. That is the child's symbol DP if
    ''' AdjustDPBySymbol swaps one in, refetched with GetDP at the stored timeframe when moDP's own
    ''' periodicity or compression differs from it. bAdjusted is True when either step changed the
    ''' DP. The result is False when the chosen DP is missing or empty.
    ''' </summary>
    Private Function AdjustDP(ByRef oDP As ZenveLor.COTDPBase, ByRef bAdjusted As Boolean) As Boolean

        oDP = moDP

        'get the seed dp
        bAdjusted = False
        If Not AdjustDPBySymbol(oDP, bAdjusted) Then Exit Function

        ' The test reads moDP, not the symbol DP, so a symbol DP is refetched only when moDP's
        ' timeframe differs from the stored one.
        If moDP.Periodicity <> mnPeriodicity Or moDP.Compression <> mnCompression Then
            oDP = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, mnPeriodicity, mnCompression)
            bAdjusted = True
        End If

        If oDP Is Nothing Then Exit Function
        If oDP.NumRec = 0 Then Exit Function

        AdjustDP = True

    End Function
    ''' <summary>
    ''' Swaps in the child's symbol DP when the child is an IZalviRo with a non-blank symbol
    ''' that differs from moDP's. Returns False for a missing or empty DP.
    ''' </summary>
    Private Function AdjustDPBySymbol(ByRef oDP As ZenveLor.COTDPBase, ByRef bAdjusted As Boolean) As Boolean

        Dim oChild As ZenveLor.IZalviRo

        oDP = moDP
        bAdjusted = False

        If Not moChild Is Nothing Then
            If TypeOf moChild Is ZenveLor.IZalviRo Then
                oChild = CType(moChild, ZenveLor.IZalviRo)
                ' A blank or all-space symbol leaves moDP in use.
                If Trim(oChild.Symbol) <> "" Then
                    ' StrComp with CompareMethod.Text ignores case, so symbols that differ only in
                    ' letter case count as the same and no swap happens.
                    If StrComp(moDP.Symbol, oChild.Symbol, CompareMethod.Text) <> 0 Then
                        ' The swapped DP is requested at the stored timeframe, so it can differ
                        ' from moDP in both symbol and timeframe.
                        oDP = oDP.GetDPEx(oChild.Symbol, oChild.Country, oChild.Exchange, oChild.SymbolType, mnPeriodicity, mnCompression)
                        bAdjusted = True
                        ' The EndsWith test keeps repeated calls from stacking the suffix: a
                        ' caption already ending in " [ABC]" is left alone.
                        If Not msCaption.EndsWith(" [" & oChild.Symbol & "]") Then msCaption = msCaption & " [" & oChild.Symbol & "]"
                    End If
                End If
            End If
        End If

        If oDP Is Nothing Then Exit Function
        If oDP.NumRec = 0 Then Exit Function

        AdjustDPBySymbol = True

    End Function
    ''' <summary>
    ''' Moves a record range into moDP's numbering when AdjustDP reports an adjusted DP, using
    ''' non-exact conversion. A start with no counterpart becomes 0. An end with no counterpart, or
    ''' a start beyond the end, gives False, and callers add nothing. Without adjustment the range
    ''' passes through unchanged, and the result is True whenever AdjustDP succeeds.
    ''' </summary>
    Private Function AdjustInterval(ByRef lStartRec As Integer, ByRef lEndRec As Integer) As Boolean
        Dim bAdjusted As Boolean
        Dim oDP As ZenveLor.COTDPBase

        If Not AdjustDP(oDP, bAdjusted) Then Exit Function

        If bAdjusted Then
            lStartRec = ConvertRecord(oDP, moDP, lStartRec, False)
            If lStartRec < 0 Then lStartRec = 0
            lEndRec = ConvertRecord(oDP, moDP, lEndRec, False)
            If lStartRec < 0 Or lEndRec < 0 Or lStartRec > lEndRec Then
                AdjustInterval = False
                Exit Function
            End If
        End If

        AdjustInterval = True

    End Function
    ''' <summary>
    ''' Appends " [symbol]" to the caption when the child is an IZalviRo naming a non-blank symbol
    ''' that differs from moDP's, ignoring case. It needs both moChild and moDP to be set.
    ''' </summary>
    Private Sub AdjustCaption()

        If moChild Is Nothing Or moDP Is Nothing Then Exit Sub

        Dim oChild As ZenveLor.IZalviRo

        If TypeOf moChild Is ZenveLor.IZalviRo Then
            oChild = CType(moChild, ZenveLor.IZalviRo)
            If Trim(oChild.Symbol) <> "" Then
                If StrComp(moDP.Symbol, oChild.Symbol, CompareMethod.Text) <> 0 Then
                    msCaption = msCaption & " [" & oChild.Symbol & "]"
                End If
            End If
        End If


    End Sub
    ''' <summary>
    ''' Defaults to the price scale with no arrays. When the child's symbol swaps in another DP,
    ''' that DP's low and high arrays become per-record scale bounds and the scale switches to
    ''' custom.
    ''' </summary>
    Private Sub GetPriceScaleInformation(ByRef afMin() As Single, ByRef afMax() As Single, ByRef nPlotScale As ZenveLor.enuPlotScale)

        Dim oDP As ZenveLor.COTDPBase
        Dim bAdjusted As Boolean

        nPlotScale = ZenveLor.enuPlotScale.enuPlotScalePrice
        afMin = Nothing
        afMax = Nothing
        If Not AdjustDPBySymbol(oDP, bAdjusted) Then Exit Sub
        If Not bAdjusted Then Exit Sub

        afMin = oDP.ArrLow
        afMax = oDP.ArrHigh
        nPlotScale = ZenveLor.enuPlotScale.enuPlotScaleCustom

    End Sub
    ''' <summary>
    ''' Volume version of GetPriceScaleInformation: the other symbol's volume array serves as both
    ''' the lower and the upper bound.
    ''' </summary>
    Private Sub GetVolumeScaleInformation(ByRef afMin() As Single, ByRef afMax() As Single, ByRef nPlotScale As ZenveLor.enuPlotScale)

        Dim oDP As ZenveLor.COTDPBase
        Dim bAdjusted As Boolean

        nPlotScale = ZenveLor.enuPlotScale.enuPlotScaleVolume
        afMin = Nothing
        afMax = Nothing
        If Not AdjustDPBySymbol(oDP, bAdjusted) Then Exit Sub
        If Not bAdjusted Then Exit Sub

        afMin = oDP.ArrVolume
        afMax = oDP.ArrVolume
        nPlotScale = ZenveLor.enuPlotScale.enuPlotScaleCustom

    End Sub
    ''' <summary>
    ''' Together with SetCompareScalesBoolean, enables the scale comparison in the Full indicator
    ''' methods.
    ''' </summary>
    Public Property Testing() As Boolean
        Get
            Dim sMsg As String = String.Empty

            Try
                Testing = mbTesting

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbTesting = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads or re-arms mbCompareScales. CompareScales overwrites it after each comparison, so it
    ''' must be set again after a mismatch.
    ''' </summary>
    Public Property SetCompareScalesBoolean() As Boolean
        Get
            Dim sMsg As String = String.Empty

            Try
                SetCompareScalesBoolean = mbCompareScales

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbCompareScales = Value
        End Set
    End Property

    ''' <summary>
    ''' Compares the given scale arrays with the copies kept from the previous call, at indexes 0
    ''' through nNumRecords inclusive, and returns False if any entry differs. The first call has
    ''' nothing stored and returns True. Either way, the given arrays are then cloned and stored for
    ''' the next call. Example: a second call whose min array differs only at index 5 returns False.
    ''' </summary>
    Public Function CompareScales(ByVal afScaleMinValue() As Single, ByVal afScaleMaxValue() As Single, ByVal nNumRecords As Integer) As Boolean

        Dim sMsg As String = String.Empty
        Dim nCtr As Integer

        Try
            CompareScales = True

            'testing only
            If Not mafPlotMinScale Is Nothing Then

                For nCtr = 0 To nNumRecords
                    If afScaleMinValue(nCtr) <> mafPlotMinScale(nCtr) Then CompareScales = False
                Next nCtr

                For nCtr = 0 To nNumRecords
                    If afScaleMaxValue(nCtr) <> mafPlotMaxScale(nCtr) Then CompareScales = False
                Next nCtr

            End If

            ReDim mafPlotMinScale(nNumRecords)
            ReDim mafPlotMaxScale(nNumRecords)

            ' A Nothing input clears the stored copy, so the next call skips the comparison and
            ' returns True.
            If afScaleMinValue Is Nothing Then
                mafPlotMinScale = Nothing
            Else
                mafPlotMinScale = CType(afScaleMinValue.Clone, Single())
            End If

            If afScaleMaxValue Is Nothing Then
                mafPlotMaxScale = Nothing
            Else
                mafPlotMaxScale = CType(afScaleMaxValue.Clone, Single())
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Function

    ''' <summary>
    ''' Colour-array version of PlotPriceIndicator, with the same zone choice, the same scale choice
    ''' and one colour per value.
    ''' </summary>
    Public Overrides Sub PlotPriceIndicatorWithColors(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByRef afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nPlotArea As ZenveLor.enuPCDChartZone
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nStartRecord > nEndRecord Then Exit Sub

            nPlotArea = CType(IIf(mnPlotArea = ZenveLor.enuPCDChartZone.enuChartZoneNone, ZenveLor.enuPCDChartZone.enuChartZonePricePlot, mnPlotArea), ZenveLor.enuPCDChartZone)
            nScale = CType(IIf(nPlotArea = ZenveLor.enuPCDChartZone.enuChartZonePricePlot, ZenveLor.enuPlotScale.enuPlotScalePrice, ZenveLor.enuPlotScale.enuPlotScaleCustom), ZenveLor.enuPlotScale)
            If nScale = ZenveLor.enuPlotScale.enuPlotScalePrice Then
                GetPriceScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
                AddCalculatedLine(nStartRecord, nEndRecord, afValues, afMinScaleValue, afMaxScaleValue, False, alLineColor, nLineStyle, nLineWidth, nScale, nPlotArea)
            Else
                AddCalculatedLine(nStartRecord, nEndRecord, afValues, moDP.ArrLow, moDP.ArrHigh, False, alLineColor, nLineStyle, nLineWidth, nScale, nPlotArea)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try

    End Sub
    ''' <summary>
    ''' Colour-array version of PlotVolumeIndicator.
    ''' </summary>
    Public Overrides Sub PlotVolumeIndicatorWithColors(ByVal nStartRecord As Integer, ByVal nEndRecord As Integer, ByRef afValues() As Single, ByVal alLineColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub
            If nStartRecord > nEndRecord Then Exit Sub

            'make sure OTData has priceline
            GetVolumeScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddCalculatedLine(nStartRecord, nEndRecord, afValues, afMinScaleValue, afMaxScaleValue, False, alLineColor, nLineStyle, nLineWidth, nScale, ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub

    ''' <summary>
    ''' Colour-array version of PlotVolumePolyLine.
    ''' </summary>
    Public Overrides Sub PlotVolumePolyLineWithColors(ByRef anRecords() As Integer, ByRef afValues() As Single, ByVal nNumRec As Integer, ByVal alLineColor() As Integer, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short)

        Dim sMsg As String = String.Empty
        Dim afMinScaleValue() As Single
        Dim afMaxScaleValue() As Single
        Dim nScale As ZenveLor.enuPlotScale

        Try
            If mbDisabled Then Exit Sub
            If moDP.NumRec = 0 Then Exit Sub

            'make sure OTData has priceline
            GetVolumeScaleInformation(afMinScaleValue, afMaxScaleValue, nScale)
            AddPolyLine(anRecords, afValues, nNumRec, alLineColor, nLineStyle, nLineWidth, ZenveLor.enuPlotScale.enuPlotScaleVolume, ZenveLor.enuPCDChartZone.enuChartZoneVolumePlot, afMinScaleValue, afMaxScaleValue, False)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Sub


    ''' <summary>
    ''' The collection exists from construction, so NumGraphs, MouseHandled and the other collection
    ''' members work before Initialize. Everything else stays at its default until Initialize runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mcolGraphs = New Collection()
    End Sub

End Class
