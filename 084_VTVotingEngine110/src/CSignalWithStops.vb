' Draws a triangular signal marker at one bar and price, lets the user place it, drag a corner or
' move it whole, and runs stop rules from the signal bar whose exits are plotted through a system
' plot. Stop choices live in two related DataTables: UpdateStops reconciles them with
' gcolAllStops, InitStops builds CStopsInfo entries, RunStops evaluates them and DrawStops plots
' them. Position is kept in user units and mirrored into device vertices by CalcDeviceCoords and
' CalcUserCoords. Settings persist as one byte blob of signal fields plus both tables. Draw and
' the mouse handlers return early until Initialize supplies a picture and data provider.
Imports ZenveLor
Imports System.IO
Imports VelnoMex.Utils
Imports VelnoMex.modSDK
Imports VelnoMex
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.InteropServices

Public Class CSignalWithStops
    Inherits CGraphBase
    Implements IOTGraphManager
    Implements IOTVBAScriptNotify

    ''' <summary>
    ''' Bundles one enabled stop instance with the parameter arrays read from its parameter rows and
    ''' the entry and exit signals RunStops last produced for it. InitStop creates each instance,
    ''' InitStops stores them in mcolStops keyed by the stop's Name, and RunStops and DrawStops walk
    ''' that list.
    ''' </summary>
    Private Class CStopsInfo

        ''' <summary>
        ''' Set once by the constructor and never replaced; RunStops pushes parameters into it and
        ''' calls CalculateExit on it, and DrawStop calls its Plot.
        ''' </summary>
        Public ReadOnly oStop As CStopBase
        ''' <summary>
        ''' Nothing until RunStops runs; each RunStops call replaces it with a fresh CSignals
        ''' holding an entry at the signal bar and one exit. DrawStop skips the stop while it is
        ''' Nothing or holds no signals.
        ''' </summary>
        Public oSignals As CSignalsExBase
        ''' <summary>
        ''' Copied from the row's Enabled column. InitStops only builds entries for rows whose
        ''' Enabled is True; RunStops and DrawStops still test this flag before using the stop.
        ''' </summary>
        Public bEnabled As Boolean
        ''' <summary>
        ''' Copied from the row's Optimize column by InitStop.
        ''' </summary>
        Public bOptimize As Boolean

        ' following members filled if bOptimize:
        Public abOptimize As Boolean()
        ''' <summary>
        ''' Minimum, maximum and increment per parameter index, read from the MinValue, MaxValue and
        ''' Increment columns; each array has exactly NumParameters elements after
        ''' InitStopParameters.
        ''' </summary>
        Public afMinParam As Single()
        Public afMaxParam As Single()
        Public afIncParam As Single()

        ' following are the default and optimized parameters:
        Public afOptParam As Single()
        ''' <summary>
        ''' Per-parameter values from the DefaultValue column; RunStops pushes these into the stop
        ''' through SetStopParams before every CalculateExit call, so they are the values the
        ''' plotted exits are computed with.
        ''' </summary>
        Public afDefParam As Single()

        Public Sub New(ByVal oStop As CStopBase)
            Me.oStop = oStop
        End Sub
    End Class

    ' Signal Version History
    ' 1 - original version released with 7.1
    ' 2 - added entry price calculation choice
    ' All future modifications to this code need to be backwards
    ' compatible with all versions of Trade
    Private Structure TypeSignalSettings
        ''' <summary>
        ''' Format version of a blob. SaveSettings always writes CURRENT_VERSION here on its own
        ''' copy, and LoadSettings upgrades the stops table when it reads VERSION_1.
        ''' </summary>
        Public nVersion As Short
        Public nSignal As enuSignals
        ''' <summary>
        ''' Signal bar as a Date, written as an OLE Automation double. GetSettings refreshes it from
        ''' mfX1, and Initialize and SetSettings turn it back into mfX1 through ConvertDateToTBO.
        ''' </summary>
        Public dX1 As Date
        ''' <summary>
        ''' Apex price; GetSettings copies mfY1 into it before saving.
        ''' </summary>
        Public fY1 As Single
        ''' <summary>
        ''' Base width in user x units (bars). CalcDeviceCoords converts it to device units and
        ''' derives the height as width × SIG_RATIO; MouseUp rounds it to a whole number.
        ''' </summary>
        Public fWidth As Single
        ''' <summary>
        ''' Periodicity and compression recorded from the data provider when Initialize prepares an
        ''' unplaced signal; IsOutdated converts dX1 with these stored values rather than the
        ''' provider's current ones.
        ''' </summary>
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short
        Public sTPExchange As String
        ''' <summary>
        ''' When True, Draw switches the picture's clipping off, because UseClip is set to Not
        ''' bNoClip.
        ''' </summary>
        Public bNoClip As Boolean
        ''' <summary>
        ''' Key this signal reports through GetTag and stores through SetTag.
        ''' </summary>
        Public nTag As Integer
        Public nChartZone As enuPCDChartZone
        Public bShowAcrossTimeframes As Boolean

        ''' <summary>
        ''' Reads the fields in exactly the order and widths ToBinary writes them: Int16 version,
        ''' Int32 signal, Double OA date, two Singles, two Int16s, a length-prefixed string, one
        ''' byte for bNoClip, Int32 tag, then Int16s for the chart zone and the across-timeframes
        ''' flag. A field added or resized must change both methods together, and the two stop
        ''' tables are read from the stream right after the last field here.
        ''' </summary>
        Public Sub FromBinary(ByVal oReader As BinaryReader)
            nVersion = oReader.ReadInt16
            nSignal = oReader.ReadInt32
            dX1 = Date.FromOADate(oReader.ReadDouble)
            fY1 = oReader.ReadSingle
            fWidth = oReader.ReadSingle
            nPeriodicity = oReader.ReadInt16
            nCompression = oReader.ReadInt16
            sTPExchange = oReader.ReadString
            ' Any nonzero byte reads back as True; ToBinary stores CByte of the flag.
            bNoClip = oReader.ReadByte
            nTag = oReader.ReadInt32
            nChartZone = oReader.ReadInt16
            ' This Boolean is kept in two bytes: CShort(True) writes -1 and any nonzero value
            ' reads back as True.
            bShowAcrossTimeframes = oReader.ReadInt16
        End Sub

        ''' <summary>
        ''' Mirror of FromBinary. Enums go through Convert so each lands in the width FromBinary
        ''' expects (Int32 for the signal, Int16 for periodicity, compression and chart zone), and
        ''' BinaryWriter prefixes the string with the length that BinaryReader.ReadString reads
        ''' first.
        ''' </summary>
        Public Sub ToBinary(ByVal oWriter As BinaryWriter)
            oWriter.Write(nVersion)
            oWriter.Write(Convert.ToInt32(nSignal))
            oWriter.Write(dX1.ToOADate())
            oWriter.Write(fY1)
            oWriter.Write(fWidth)
            oWriter.Write(Convert.ToInt16(nPeriodicity))
            oWriter.Write(Convert.ToInt16(nCompression))
            oWriter.Write(sTPExchange)
            oWriter.Write(CByte(bNoClip))
            oWriter.Write(Convert.ToInt32(nTag))
            oWriter.Write(Convert.ToInt16(nChartZone))
            oWriter.Write(CShort(bShowAcrossTimeframes))
        End Sub
    End Structure

    ''' <summary>
    ''' Half-size of the square grab handles in device units: a handle spans ±3 around its vertex,
    ''' DoSelection hit-tests with the same ±3, and 2 × BOX_DIM = 6 is the smallest base width and
    ''' apex height a drag produces.
    ''' </summary>
    Private Const BOX_DIM As Short = 3
    Private Const VERSION_1 As Short = 1
    Private Const CURRENT_VERSION As Short = 2

    ''' <summary>
    ''' Part of the marker grabbed by the last MouseDown: Point1 is the apex (mfDevX1/Y1), Point2
    ''' the left base corner, Point3 the right base corner, All the whole marker.
    ''' </summary>
    Private Enum enuSelect
        enuSelectNone
        enuSelectPoint1
        enuSelectPoint2
        enuSelectPoint3
        enuSelectAll
    End Enum

    ''' <summary>
    ''' Property IDs for GetProperties and SetProperties. Those methods mix these with enuGraphProp
    ''' IDs in one Select Case where the first matching Case wins, so an ID value shared with one of
    ''' the enuGraphProp cases goes to whichever Case comes first.
    ''' </summary>
    Public Enum enuSignalProp
        enuSignal
        enuDate1
        enuPrice1
        enuWidth
        enuNoClip
        enuReal
        enuTag
    End Enum

    ''' <summary>
    ''' Marker height divided by base width, in device units. Example: a base 20 units wide gets a
    ''' height of 24; MouseMove divides by this when the apex is dragged and multiplies by it when a
    ''' corner is dragged.
    ''' </summary>
    Private Const SIG_RATIO As Single = 1.2

    Private moPicture As IOTPicture
    ''' <summary>
    ''' Manager passed to Initialize; DrawStops asks it for the system plot that shows stop exits,
    ''' and TerminateStops and DeleteStopsPlots hand that plot back to it.
    ''' </summary>
    Private moGraphManager As IOTGraphManager

    ''' <summary>
    ''' True from a left-button MouseDown that grabbed something until MouseUp. While True, Draw
    ''' keeps the device vertices MouseMove edited instead of recalculating them, reruns the stops
    ''' every frame, and draws with the Not draw mode.
    ''' </summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Part being dragged; MouseUp resets it to None. The Selected getter reports True only while
    ''' this is not None.
    ''' </summary>
    Private mnSelect As enuSelect
    ''' <summary>
    ''' Selection flag written by the Selected setter; Draw repaints the handles while it is True,
    ''' and IsEmpty treats a selected signal as non-empty.
    ''' </summary>
    Private mbSelected As Boolean

    ''' <summary>
    ''' False until the signal has a position: the first left MouseDown in the price-scale zone
    ''' places it at the click, and SetSettings marks it True. While False, DoSelection treats any
    ''' click as hitting the whole marker.
    ''' </summary>
    Private mbRealSignal As Boolean
    ''' <summary>
    ''' Apex position in user units: mfX1 is the bar offset from ConvertDateToTBO and mfY1 the
    ''' price. These are the master values; device vertices are derived from them except during a
    ''' drag.
    ''' </summary>
    Private mfX1 As Single
    Private mfY1 As Single
    ''' <summary>
    ''' Chart zone used for clipping; MouseDown sets it from the click and falls back to the price
    ''' scale, and Draw replaces None with the price scale.
    ''' </summary>
    Private mPlotArea As enuPCDChartZone

    ''' <summary>
    ''' Device-unit vertices: 1 is the apex, 2 the left and 3 the right base corner.
    ''' CalcDeviceCoords sets mfDevY3 equal to mfDevY2 and MouseMove changes neither, so the base is
    ''' horizontal and edge 2–3 can only cross the left or right chart border.
    ''' </summary>
    Private mfDevX1 As Single
    Private mfDevY1 As Single
    Private mfDevX2 As Single
    Private mfDevY2 As Single
    Private mfDevX3 As Single
    Private mfDevY3 As Single

    ''' <summary>
    ''' Apex and width captured at MouseDown; MouseUp compares the rounded end values with these to
    ''' decide whether to raise GraphChange.
    ''' </summary>
    Private mfX1Orig As Single
    Private mfY1Orig As Single
    Private mfWidthOrig As Single

    ''' <summary>
    ''' Last mouse position in user units; a whole-marker drag moves the apex by the difference
    ''' between the new position and this one, then stores the new position here.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single

    ''' <summary>
    ''' Drawing rectangle from the latest Draw or MouseDown call.
    ''' </summary>
    Private mfOri_X As Single
    Private mfOri_Y As Single
    Private mfWidth As Single
    Private mfHeight As Single

    Private mtSettings As TypeSignalSettings

    ' stop-related stuff:
    Private mcolStops As SortedList
    ''' <summary>
    ''' System plot that receives the stop exit lines; DrawStops creates it on first use and
    ''' TerminateStops releases it.
    ''' </summary>
    Private moPlot As CSystemPlotExBase

    ''' <summary>
    ''' Stops table (one row per registered stop, keyed by Stop) and parameters table (keyed by Stop
    ''' and Parameter). mdsData comes from ConnectTables, called with the name Parameters that
    ''' InitStop passes to GetChildRows to fetch a stop's parameter rows.
    ''' </summary>
    Private mdtStops As DataTable
    Private mdtParameters As DataTable
    Private mdsData As DataSet

    ''' <summary>
    ''' Child graphs added through AddGraph, keyed by the integer tag each receives; mnGraphKey is
    ''' the next tag to hand out.
    ''' </summary>
    Private mcolGraphs As SortedList
    Private mnGraphKey As Integer

    Private Shared mbUpdateFlag As Boolean
    ''' <summary>
    ''' ID assigned by the script-notification host through VBAScriptNotifyUniqueID.
    ''' </summary>
    Private mnVBAScriptUniqueID As Integer


    ''' <summary>
    ''' Adds a child graph: gives it the next integer tag, stores it keyed by that tag, sets its
    ''' scale to the requested zone, and initializes it with this object as its graph manager plus
    ''' this signal's picture and data provider. Example: on an empty list the first child gets tag
    ''' 0 and the counter moves to 1. SortedList.Add throws on a key already present, so tags must
    ''' stay unique for the life of the list.
    ''' </summary>
    Public Sub AddGraph(ByVal oGraph As IOTGraph, ByVal nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph
        Const sPROCEDURE As String = "AddGraph"

        Dim sNativeStackTrace As String = String.Empty

        Try
            oGraph.SetTag(mnGraphKey)
            mnGraphKey += 1

            ' The key is read back from the child, so it is whatever the child reports after
            ' SetTag.
            mcolGraphs.Add(oGraph.GetTag, oGraph)
            oGraph.GraphScale = nChartZone

            oGraph.Initialize(moPicture, Me, moDP)

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            ' The When filter decides whether this handler runs; when it does, LogError receives
            ' the exception, the Err number and description, and the managed stack followed by the
            ' native stack text in sNativeStackTrace. Members below that wrap their body in Try
            ' use this same handler.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passing Nothing terminates every child, replaces the list with an empty one and restarts
    ''' tags at 0; otherwise only the given graph is terminated and removed by its tag.
    ''' SortedList.Remove leaves the list unchanged when the tag is not present.
    ''' </summary>
    Public Sub DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph
        Const sPROCEDURE As String = "DeleteGraph"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim oCurrentGraph As IOTGraph

            If oGraph Is Nothing Then
                For Each oCurrentGraph In mcolGraphs.Values
                    oCurrentGraph.Terminate()
                Next
                ' A fresh list together with the counter reset keeps new tags from colliding with
                ' old keys.
                mcolGraphs = New SortedList
                mnGraphKey = 0
            Else
                oCurrentGraph = CType(oGraph, IOTGraph)

                oCurrentGraph.Terminate()
                mcolGraphs.Remove(oCurrentGraph.GetTag)
            End If

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public ReadOnly Property OTPicture() As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            Const sPROCEDURE As String = "IOTGraphManager_OTPicture"

            Dim sNativeStackTrace As String = String.Empty

            Try
                OTPicture = moPicture
                Exit Property

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This object does not create system plots for its children: the call raises
    ''' NotImplementedException straight into its own catch filter, and when that handler takes it
    ''' the function returns Nothing. DeleteSystemPlot and the GraphMode and SelectedGraph getters
    ''' below behave the same way; their setters throw with no handler.
    ''' </summary>
    Public Function CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot
        Const sPROCEDURE As String = "IOTGraphManager_CreateSystemPlot"

        Dim sNativeStackTrace As String = String.Empty

        Try

            'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

            Throw New NotImplementedException("IOTGraphManager_CreateSystemPlot: not implemented.")

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    Public Sub DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot
        Const sPROCEDURE As String = "IOTGraphManager_DeleteSystemPlot"

        Dim sNativeStackTrace As String = String.Empty

        Try
            'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

            Throw New NotImplementedException("IOTGraphManager_DeleteSystemPlot: not implemented.")

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Property GraphMode() As enuPCDGraphMode Implements IOTGraphManager.GraphMode
        Get
            Const sPROCEDURE As String = "IOTGraphManager_GraphMode"

            Dim sNativeStackTrace As String = String.Empty

            Try
                'COMMENT: Changed with version 6.4, so if signal outlives Trade, throw 'not implemented'

                Throw New NotImplementedException("IOTGraphManager_GraphMode: not implemented.")

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
        Set(ByVal Value As enuPCDGraphMode)
            'COMMENT: Changed with version 6.4, so if signal outlives Trade, throw 'not implemented'

            Throw New NotImplementedException("IOTGraphManager_GraphMode: not implemented.")
        End Set
    End Property

    Public Property SelectedGraph() As IOTGraph Implements IOTGraphManager.SelectedGraph
        Get
            Const sPROCEDURE As String = "IOTGraphManager_SelectedGraph"

            Dim sNativeStackTrace As String = String.Empty

            Try
                'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

                Throw New NotImplementedException("IOTGraphManager_SelectedGraph: not implemented.")

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
        Set(ByVal Value As IOTGraph)
            'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

            Throw New NotImplementedException("IOTGraphManager_SelectedGraph: not implemented.")
        End Set
    End Property

    ''' <summary>
    ''' Input routed through the manager interface is not handled here: each of these five members
    ''' throws NotImplementedException with no handler, so the exception reaches the caller. Mouse
    ''' input for the marker itself arrives through the overridden MouseDown, MouseMove and MouseUp.
    ''' </summary>
    Private Function IOTGraphManager_DoubleClick(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.DoubleClick
        'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

        Throw New NotImplementedException("IOTGraphManager_DoubleClick: not implemented.")
    End Function

    Private Function IOTGraphManager_KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown
        'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

        Throw New NotImplementedException("IOTGraphManager_KeyDown: not implemented.")
    End Function

    Private Function IOTGraphManager_MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseDown
        'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

        Throw New NotImplementedException("IOTGraphManager_MouseDown: not implemented.")
    End Function

    Private Function IOTGraphManager_MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseMove
        'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

        Throw New NotImplementedException("IOTGraphManager_MouseMove: not implemented.")
    End Function

    Private Function IOTGraphManager_MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single) As Boolean Implements IOTGraphManager.MouseUp
        'COMMENT: Added with version 6.4, so if signal outlives Trade, throw 'not implemented'

        Throw New NotImplementedException("IOTGraphManager_MouseUp: not implemented.")
    End Function

    ''' <summary>
    ''' Attaches the picture, manager and data provider, then prepares the signal. An unplaced
    ''' signal gets its stop tables either from the picture's default signal settings or freshly
    ''' created, has them reconciled and loaded, and records the provider's periodicity, compression
    ''' and exchange. A placed signal converts its stored date and price into mfX1 and mfY1. Finally
    ''' a placed signal runs its stops so exits exist before the first Draw.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        Const sPROCEDURE As String = "Initialize"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim abySettings As Object

            moPicture = oPicture
            moGraphManager = oGraphManager
            moDP = oDP
            ' Without a data provider nothing can be converted or calculated; the picture and
            ' manager references are still kept.
            If moDP Is Nothing Then
                Exit Sub
            End If

            If Not mbRealSignal Then
                Dim bCreated As Boolean

                ' Default settings replace only the stop tables (see SetDefaultSettings), and
                ' bCreated stays False, so UpdateStops treats them as existing data to reconcile
                ' rather than fresh tables to fill.
                If moPicture.GetDefaultSettings(enuGraphType.enuGraphTypeSignal, abySettings) Then
                    SetDefaultSettings(CType(abySettings, Byte()))
                Else
                    ' bCreated is True only when the stops table had no columns and was just
                    ' built, which makes UpdateStops add every registered stop.
                    bCreated = CreateAllTables()
                End If

                UpdateStops(bCreated)
                ' True relates the two tables before InitStop reads the child parameter rows.
                InitStops(True)

                ' Recorded so IsOutdated can later convert dX1 with the timeframe the signal was
                ' created on.
                mtSettings.nPeriodicity = CType(moDP, CNSDPBase).Periodicity
                mtSettings.nCompression = CType(moDP, CNSDPBase).Compression
                mtSettings.sTPExchange = moDP.TradePeriodPC.Exchange
                mtSettings.bShowAcrossTimeframes = False

            ElseIf mtSettings.dX1 <> Date.FromOADate(0) Then
                ' A placed signal takes its apex from the stored date and price.
                mfX1 = ConvertDateToTBO(mtSettings.dX1)
                mfY1 = mtSettings.fY1
            Else
                ' A placed signal whose stored date is the OA date for 0 has no usable position;
                ' it is treated as unplaced so the next left click places it anew.
                mbRealSignal = False
            End If

            ' mbRealSignal may have just been cleared above, so only signals with a usable
            ' position calculate stops here.
            If mbRealSignal Then
                RunStops()
            End If

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the stops system plot, empties the active-stop list, terminates every child graph
    ''' and restarts child tags at 0.
    ''' </summary>
    Public Overrides Sub Terminate()
        Const sPROCEDURE As String = "Terminate"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim oCurrentGraph As CGraphBase

            DeleteStopsPlots()

            mcolStops.Clear()

            For Each oCurrentGraph In mcolGraphs.Values
                oCurrentGraph.Terminate()
            Next

            mnGraphKey = 0

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Display name: the class name followed by the provider's symbol, or just "CSignalWithStops: "
    ''' while no provider is attached.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROCEDURE As String = "Name"

            Dim sNativeStackTrace As String = String.Empty

            Try
                Dim oDP As CNSDPBase
                Dim sName As String

                sName = "CSignalWithStops: "
                oDP = moDP
                If Not oDP Is Nothing Then
                    sName = sName & oDP.Symbol
                End If

                Name = sName

                Exit Property

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns one property by ID, mostly from mtSettings. Date1 and Price1 reflect mtSettings,
    ''' which GetSettings refreshes from mfX1 and mfY1, so after a drag they hold the values from
    ''' the last GetSettings, SetSettings or SetProperties. Real comes from mbRealSignal rather than
    ''' the blob. An unknown ID raises ApplicationException; when the handler takes it, the function
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropID As Short) As Object
        Dim sNativeStackTrace As String = String.Empty

        Try
            Select Case nPropID
                Case enuSignalProp.enuSignal
                    GetProperties = mtSettings.nSignal
                Case enuSignalProp.enuDate1
                    GetProperties = mtSettings.dX1
                Case enuSignalProp.enuPrice1
                    GetProperties = mtSettings.fY1
                Case enuSignalProp.enuWidth
                    GetProperties = mtSettings.fWidth
                Case enuSignalProp.enuNoClip
                    GetProperties = mtSettings.bNoClip
                Case enuSignalProp.enuReal
                    GetProperties = mbRealSignal
                Case enuSignalProp.enuTag
                    GetProperties = mtSettings.nTag
                Case enuGraphProp.enuGraphPropChartZone
                    GetProperties = mtSettings.nChartZone
                Case enuGraphProp.enuGraphPropDataPeriod
                    GetProperties = mtSettings.nPeriodicity
                Case enuGraphProp.enuGraphPropDataCompression
                    GetProperties = mtSettings.nCompression
                Case enuGraphProp.enuGraphTPExchange
                    GetProperties = mtSettings.sTPExchange
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    GetProperties = mtSettings.bShowAcrossTimeframes
                Case Else
                    'COMMENT: we changed error to '... not handled'
                    Throw New ApplicationException("Invalid signal property: " & CType(nPropID, enuGraphProp).ToString)
            End Select

            Exit Function

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes one property into mtSettings or mbRealSignal. Date1 and Price1 do not move the marker
    ''' by themselves: mfX1 and mfY1 are recomputed from mtSettings only by Initialize for a placed
    ''' signal and by SetSettings. Setting Real to True before Initialize is what makes Initialize
    ''' convert dX1 instead of treating the signal as new.
    ''' </summary>
    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        Dim sNativeStackTrace As String = String.Empty

        Try
            Select Case nPropID
                Case enuSignalProp.enuSignal
                    mtSettings.nSignal = CInt(Value)
                Case enuSignalProp.enuDate1
                    mtSettings.dX1 = CDate(Value)
                Case enuSignalProp.enuPrice1
                    mtSettings.fY1 = CSng(Value)
                Case enuSignalProp.enuWidth
                    mtSettings.fWidth = CSng(Value)
                Case enuSignalProp.enuTag
                    mtSettings.nTag = CInt(Value)
                Case enuSignalProp.enuNoClip
                    mtSettings.bNoClip = CBool(Value)
                Case enuSignalProp.enuReal
                    mbRealSignal = CBool(Value)
                Case enuGraphProp.enuGraphPropChartZone
                    mtSettings.nChartZone = CInt(Value)
                Case enuGraphProp.enuGraphPropDataPeriod
                    mtSettings.nPeriodicity = CInt(Value)
                Case enuGraphProp.enuGraphPropDataCompression
                    ' Convert.ToInt16 raises OverflowException for values outside the Int16 range.
                    mtSettings.nCompression = Convert.ToInt16(Value)
                Case enuGraphProp.enuGraphTPExchange
                    'COMMENT: Added with version 6.4, assignment to exchange makes list.
                    '         However, assigning an empty string leads to 'allow all'.
                    mtSettings.sTPExchange = CStr(Value)
                Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes
                    'COMMENT: Added with version 6.4, if TRUE, then sticky
                    mtSettings.bShowAcrossTimeframes = CBool(Value)
                Case Else
                    'COMMENT: we changed error to '... not handled'
                    Throw New ApplicationException("Invalid signal property: " & CType(nPropID, enuGraphProp).ToString)
            End Select

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub


    Public Overrides Function GetTag() As Object
        Const sPROCEDURE As String = "GetTag"

        Dim sNativeStackTrace As String = String.Empty

        Try
            GetTag = mtSettings.nTag

            Exit Function

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function


    Public Overrides Sub SetTag(ByVal Value As Object)
        Const sPROCEDURE As String = "SetTag"

        Dim sNativeStackTrace As String = String.Empty

        Try
            mtSettings.nTag = CInt(Value)

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub


    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Const sPROCEDURE As String = "Type"

            Dim sNativeStackTrace As String = String.Empty

            Try
                Type = enuGraphType.enuGraphTypeSignal

                Exit Property

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Getter and setter use different state: the getter is True only while a part is grabbed
    ''' (mnSelect), while the setter stores mbSelected and paints the handles when the flag changes.
    ''' The setter has no handler and needs moPicture, because DrawSelection draws on it.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Const sPROCEDURE As String = "Selected"

            Dim sNativeStackTrace As String = String.Empty

            Try
                Selected = (mnSelect <> enuSelect.enuSelectNone)

                Exit Property

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim bChanged As Boolean

            bChanged = (mbSelected <> Value)
            mbSelected = Value

            If bChanged Then
                DrawSelection()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Serializes the signal, or returns Nothing for an empty signal. With a provider attached, the
    ''' apex is first copied back into mtSettings so the blob carries the current position rather
    ''' than the one last loaded.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()
        Const sPROCEDURE As String = "GetSettings"

        Dim sNativeStackTrace As String = String.Empty

        Try
            If IsEmpty Then
                Return Nothing
            End If

            If Not moDP Is Nothing Then
                ' ConvertTBOToDate rounds mfX1 with CInt: 120.6 becomes bar 121, and an exact half
                ' goes to the even bar.
                mtSettings.dX1 = ConvertTBOToDate(mfX1)
                mtSettings.fY1 = mfY1
            End If

            Return SaveSettings(mtSettings, mdtStops, mdtParameters)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Restores a signal from a blob. LoadSettings swaps in the stored stop tables; a blob for
    ''' another graph type leaves everything unchanged. The marker is repositioned now only if it
    ''' was already placed and a provider exists; otherwise Initialize does it later because
    ''' mbRealSignal is set True here. The tables are then reconciled, reloaded and run. Called
    ''' before Initialize, RunStops returns at once for lack of a provider and Initialize runs it
    ''' again.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal oSettings() As Byte)
        Const sPROCEDURE As String = "SetSettings"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim nType As enuGraphType
            Dim tSettings As TypeSignalSettings

            ' mdtStops and mdtParameters are passed by reference, so on success they already hold
            ' the deserialized tables.
            If Not LoadSettings(oSettings, nType, tSettings, mdtStops, mdtParameters) Then
                Exit Sub
            End If

            ConvertSettings(tSettings, mtSettings)

            ' Tests mbRealSignal before it is forced True below, so only a signal that was already
            ' placed moves to the loaded date and price now.
            If Not moDP Is Nothing And mbRealSignal Then
                mfX1 = ConvertDateToTBO(mtSettings.dX1)
                mfY1 = mtSettings.fY1
                CalcDeviceCoords()
            End If

            mbRealSignal = True

            ' And evaluates both sides, so UpdateStops always runs; GraphChange fires only when it
            ' changed the tables and a picture is attached.
            If UpdateStops(False) And Not moPicture Is Nothing Then
                moPicture.GraphChange(Me)
            End If

            InitStops(True)
            RunStops()

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Empty means a provider is attached, the signal is not selected, and either the apex bar
    ''' offset or the width is zero. With no provider it is never empty, so GetSettings still
    ''' serializes it.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Const sPROCEDURE As String = "IsEmpty"

            Dim sNativeStackTrace As String = String.Empty

            Try
                IsEmpty = ((Not moDP Is Nothing) And (Not mbSelected) And ((mfX1 = 0) Or (mtSettings.fWidth = 0)))

                Exit Property

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hit-tests without the corner handles, so only a point within 4 units of an edge or inside
    ''' the triangle counts, and on a hit releases the stops plot and refreshes the picture. An
    ''' unplaced signal always counts as hit, because DoSelection returns All for it. Returns False
    ''' when no picture or provider is attached.
    ''' </summary>
    Public Overrides Function Delete(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Const sPROCEDURE As String = "Delete"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim bChanged As Boolean
            Dim nSelect As enuSelect

            If moPicture Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            nSelect = DoSelection(x, y, fOri_X, fOri_Y, fWidth, fHeight, False)

            bChanged = (nSelect <> enuSelect.enuSelectNone)

            ' Only the stops plot is released here; the marker's own fields are left as they are.
            If bChanged Then
                DeleteStopsPlots()

                moPicture.Refresh()
            End If

            Return bChanged

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    'PURPOSE: Return picture zone of window for real symbol
    'PARAMETERS: X - X-Pos in Twips
    '            Y - Y-Pos in Twips
    '            bIncludeBorder - True includes Border
    'RETURNS: One of enuPlottingZone
    Private Function GetChartArea(ByVal X As Single, ByVal Y As Single, ByVal bIncludeBorder As Boolean) As enuPCDChartZone
        ' Returns the first zone containing the point: the price scale is checked first, then
        ' Plot1 through Plot16 in enum order, else None. MouseDown uses the result to ignore
        ' clicks outside the price-scale zone.
        Dim ii As enuPCDChartZone

        ii = enuPCDChartZone.enuChartZonePriceScale
        If moPicture.WithinArea(ii, X, Y, bIncludeBorder) Then
            Return ii
        End If

        ii = enuPCDChartZone.enuChartZonePriceScale
        If moPicture.WithinArea(ii, X, Y, bIncludeBorder) Then
            Return ii
        End If

        For ii = enuPCDChartZone.enuChartZonePlot1 To enuPCDChartZone.enuChartZonePlot16
            If moPicture.WithinArea(ii, X, Y, bIncludeBorder) Then
                Return ii
            End If
        Next ii

        Return enuPCDChartZone.enuChartZoneNone
    End Function

    'PURPOSE: Get the point where the two segments intersect
    'Note: Segment 1 is bound by the points (p1x, p1y) and (p2x, p2y)
    '      Segment 2 is bound by the points (p3x, p3y) and (p4x, p4y)
    '      If the segments intersect output into (pix, piy)
    Private Function IntersectSegments(ByRef p1X As Single, ByRef p1Y As Single, ByRef p2X As Single, ByRef p2Y As Single, ByRef p3X As Single, ByRef p3Y As Single, ByRef p4X As Single, ByRef p4Y As Single, ByRef pIX As Single, ByRef pIY As Single, ByRef bParallel As Boolean) As Boolean
        ' IntersectLines already limits both line parameters to 0..1, so a True result there is a
        ' point on both segments; the endpoint and projection checks below confirm it. A
        ' zero-length segment makes the denominator 0 in IntersectLines, which returns False
        ' before any division by fDist² here.
        Dim fDist As Single
        Dim u1 As Single
        Dim u2 As Single

        'First get the intersect point of the two lines
        If Not IntersectLines(p1X, p1Y, p2X, p2Y, p3X, p3Y, p4X, p4Y, pIX, pIY, bParallel) Then
            IntersectSegments = False
            Exit Function
        End If

        'If the intersect point lies on any of the end points.
        'Return True
        If PointOnSegment(pIX, pIY, p1X, p1Y, p2X, p2Y, 0) Then
            IntersectSegments = True
            Exit Function
        End If

        If PointOnSegment(pIX, pIY, p3X, p3Y, p4X, p4Y, 0) Then
            IntersectSegments = True
            Exit Function
        End If

        'Else we now need to check if the intersect point is inside the
        'segments

        'Check the first segment
        fDist = Me.GetDistBetweenPoints(p1X, p1Y, p2X, p2Y)
        ' Projection of the intersection onto segment 1 as a fraction of its length. Example:
        ' segment (0,0)–(10,0) and point (4,0) give (4 × 10 + 0) / 100 = 0.4, inside 0..1.
        u1 = ((pIX - p1X) * (p2X - p1X) + (pIY - p1Y) * (p2Y - p1Y)) / (fDist ^ 2)

        If (u1 < 0) Or (u1 > 1) Then
            IntersectSegments = False
            Exit Function
        End If

        'Check the second segment
        fDist = Me.GetDistBetweenPoints(p3X, p3Y, p4X, p4Y)
        u2 = ((pIX - p3X) * (p4X - p3X) + (pIY - p3Y) * (p4Y - p3Y)) / (fDist ^ 2)

        If (u2 < 0) Or (u2 > 1) Then
            IntersectSegments = False
            Exit Function
        End If

        'Else both the segments intersect at (pix, piy)
        IntersectSegments = True

    End Function

    'PURPOSE: This function returns True and the interectinng
    '         point between the two lines if the
    '         two lines intersect.
    'PARAMETERS:
    'p1x,p1y: These are the points that define the first line
    'p2x,p2y: ""
    'p3,x,p3y: These are the points that define the second line
    'p4x,p4y: ""
    'pix,piy: This is the point at which the two lines intersect
    '           The values assigned to these are undefined if the two lines
    '           are parallel
    'bParallel: This is set to True if the two lines are parallel.
    Private Function IntersectLines(ByRef p1X As Single, ByRef p1Y As Single, ByRef p2X As Single, ByRef p2Y As Single, ByRef p3X As Single, ByRef p3Y As Single, ByRef p4X As Single, ByRef p4Y As Single, ByRef pIX As Single, ByRef pIY As Single, ByRef bParallel As Boolean) As Boolean
        ' Solves both segments parametrically. denom is the cross product of the two direction
        ' vectors; zero means parallel or collinear, and collinear overlaps are reported as
        ' parallel with no point. numa and numb are the positions along segments 1 and 2. Example:
        ' (0,0)–(10,0) against (4,−5)–(4,5) gives denom 100, numa 0.4 and numb 0.5, so the point
        ' is (4,0). pIX and pIY are written only when True is returned, so a caller's slot
        ' otherwise keeps its previous value.
        Dim denom As Single
        Dim numa As Single
        Dim numb As Single

        denom = (p4Y - p3Y) * (p2X - p1X) - (p4X - p3X) * (p2Y - p1Y)
        If denom = 0 Then
            'Lines are parallel
            bParallel = True
            IntersectLines = False
            Exit Function
        End If

        'Lines are not parallel
        bParallel = False
        numa = ((p4X - p3X) * (p1Y - p3Y) - (p4Y - p3Y) * (p1X - p3X)) / denom
        numb = ((p2X - p1X) * (p1Y - p3Y) - (p2Y - p1Y) * (p1X - p3X)) / denom

        'If numa less than 0 or greater than 1 or
        'numb less than 0 or greater than 1 then the lines do not intersect
        If (numa < 0) Or (numa > 1) Or (numb < 0) Or (numb > 1) Then
            IntersectLines = False
            Exit Function
        End If

        'Else the two lines intersect
        'Set the intersect point.
        'Use the equation of the first line
        pIX = p1X + numa * (p2X - p1X)
        pIY = p1Y + numa * (p2Y - p1Y)

        IntersectLines = True
        Exit Function

    End Function


    'PURPOSE: Returns the distance between the points (fx1, fy1) and (fx2, fy2)
    Private Function GetDistBetweenPoints(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Single
        ' Euclidean distance, e.g. (0,0) to (3,4) gives 5; the Double from Sqrt is narrowed to
        ' Single.
        GetDistBetweenPoints = Math.Abs(System.Math.Sqrt((fX2 - fX1) ^ 2 + (fY2 - fY1) ^ 2))
    End Function

    'PURPOSE: Returns True if the point (fx, fy) is inside the rectangle
    '         defined by the coordinates (fX_TL, fY_TL) and (fX_BR, fY_BR)
    '         (i.e. fX_TL and fY_TL are the top left coordinates and fX_BR
    '         and fY_BR are the bottom right coordinates
    Private Function IsInArea(ByVal fX As Single, ByVal fY As Single, ByVal fX_TL As Single, ByVal fY_TL As Single, ByVal fX_BR As Single, ByVal fY_BR As Single) As Boolean
        ' Inclusive test: x must lie between fX_TL and fX_BR and y between fY_BR and fY_TL, so a
        ' point exactly on a border counts as inside.
        ' GetIntersectPointsBetweenTriangleAndChartBorder passes chart corner 0 as the first pair
        ' and corner 2 as the second.
        If ((fX_TL <= fX) And (fX <= fX_BR) And (fY_BR <= fY) And (fY <= fY_TL)) Then
            IsInArea = True
        Else
            IsInArea = False
        End If
    End Function


    'PURPOSE: Returns the coordinates of the intersect point between
    '         the top border of the chart area and line 01 (the line between
    '         the first and second point of the triangle)
    Private Function IntersectTopBorderAndLine01(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        ' Chart corners are indexed 0 origin, 1 origin plus width, 2 origin plus width and height,
        ' 3 origin plus height, as DrawClipTriangle builds them; triangle points are 0 apex, 1
        ' left base, 2 right base. Each of these helpers tests one border against one triangle
        ' edge and writes any hit into slot n of afIX/afIY without advancing n; the caller
        ' increments n only when True comes back, so a failed test leaves the slot to be
        ' overwritten.
        Dim bParallel As Boolean

        '3 = top left coord index, 2 = top right coord index
        '0 = first triangle point, 1 = second triangle point
        Return (IntersectSegments(afAreaX(3), afAreaY(3), afAreaX(2), afAreaY(2), afX(0), afY(0), afX(1), afY(1), afIX(n), afIY(n), bParallel))
    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the bottom border of the chart area and line 01 (the line between
    '         the first and second point of the triangle)
    Private Function IntersectBottomBorderAndLine01(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '1 = bottom al coord index, 0 = bottom left coord index
        '0 = first triangle point, 1 = second triangle point
        Return (IntersectSegments(afAreaX(1), afAreaY(1), afAreaX(0), afAreaY(0), afX(0), afY(0), afX(1), afY(1), afIX(n), afIY(n), bParallel))

    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the top border of the chart area and line 20 (the line between
    '         the third and first point of the triangle)
    Private Function IntersectTopBorderAndLine20(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '3 = top left coord index, 2 = top right coord index
        '2 = third triangle point, 0 = first triangle point
        Return (IntersectSegments(afAreaX(3), afAreaY(3), afAreaX(2), afAreaY(2), afX(2), afY(2), afX(0), afY(0), afIX(n), afIY(n), bParallel))
    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the bottom border of the chart area and line 20 (the line between
    '         the third and first point of the triangle)
    Private Function IntersectBottomBorderAndLine20(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '1 = bottom al coord index, 0 = bottom left coord index
        '2 = third triangle point, 0 = first triangle point
        Return (IntersectSegments(afAreaX(1), afAreaY(1), afAreaX(0), afAreaY(0), afX(2), afY(2), afX(0), afY(0), afIX(n), afIY(n), bParallel))

    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the left border of the chart area and line 01 (the line between
    '         the first and second point of the triangle)
    Private Function IntersectLeftBorderAndLine01(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '0 = left bottom index, 3 = left top index
        '0 = first triangle point, 1 = second triangle point
        Return (IntersectSegments(afAreaX(0), afAreaY(0), afAreaX(3), afAreaY(3), afX(0), afY(0), afX(1), afY(1), afIX(n), afIY(n), bParallel))

    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the right border of the chart area and line 01 (the line between
    '         the first and second point of the triangle)
    Private Function IntersectRightBorderAndLine01(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '2 = right top index, 1 = right bottom index
        '0 = first triangle point, 1 = second triangle point
        Return (IntersectSegments(afAreaX(2), afAreaY(2), afAreaX(1), afAreaY(1), afX(0), afY(0), afX(1), afY(1), afIX(n), afIY(n), bParallel))

    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the left border of the chart area and line 12 (the line between
    '         the second and third point of the triangle)
    Private Function IntersectLeftBorderAndLine12(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        ' Edge 12 is the horizontal base, so only the left and right borders have helpers for it;
        ' the top and bottom borders run parallel to it and IntersectLines would report no point.
        Dim bParallel As Boolean

        '0 = left bottom index, 3 = left top index
        '1 = second triangle point, 2 = third triangle point
        Return (IntersectSegments(afAreaX(0), afAreaY(0), afAreaX(3), afAreaY(3), afX(1), afY(1), afX(2), afY(2), afIX(n), afIY(n), bParallel))

    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the right border of the chart area and line 12 (the line between
    '         the second and third point of the triangle)
    Private Function IntersectRightBorderAndLine12(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '2 = right top index, 1 = right bottom index
        '1 = second triangle point, 2 = third triangle point
        Return (IntersectSegments(afAreaX(2), afAreaY(2), afAreaX(1), afAreaY(1), afX(1), afY(1), afX(2), afY(2), afIX(n), afIY(n), bParallel))
    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the left border of the chart area and line 20 (the line between
    '         the third and first point of the triangle)
    Private Function IntersectLeftBorderAndLine20(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '0 = left bottom index, 3 = left top index
        '2 = third triangle point, 0 = first triangle point
        Return (IntersectSegments(afAreaX(0), afAreaY(0), afAreaX(3), afAreaY(3), afX(2), afY(2), afX(0), afY(0), afIX(n), afIY(n), bParallel))
    End Function

    'PURPOSE: Returns the coordinates of the intersect point between
    '         the right border of the chart area and line 20 (the line between
    '         the third and first point of the triangle)
    Private Function IntersectRightBorderAndLine20(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByVal n As Integer) As Boolean
        Dim bParallel As Boolean

        '2 = right top index, 1 = right bottom index
        '2 = third triangle point, 0 = first triangle point
        Return (IntersectSegments(afAreaX(2), afAreaY(2), afAreaX(1), afAreaY(1), afX(2), afY(2), afX(0), afY(0), afIX(n), afIY(n), bParallel))
    End Function

    'PURPOSE: Adds the intersect point to one of the chart area points when
    '         dealing with intercept points. This takes a lot of variable parameters
    '         so to make the main extraction routine less cluttered setup a function
    Private Sub AddEndPoint(ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer)
        ' Closes the outline by copying slot 0, the first vertex, into slot n; afterwards n equals
        ' the number of points handed to Polygon, closing point included.
        afIX(n) = afIX(0)
        afIY(n) = afIY(0)
        n = n + 1

    End Sub

    'PURPOSE: Adds the upper left chart area point to the intersect collection
    Private Sub AddUpperLeftAreaPoint(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer)
        afIX(n) = afAreaX(3)
        afIY(n) = afAreaY(3)
        n = n + 1
    End Sub

    'PURPOSE: Adds the upper right chart area point to the intersect collection
    Private Sub AddUpperRightAreaPoint(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer)
        afIX(n) = afAreaX(2)
        afIY(n) = afAreaY(2)
        n = n + 1
    End Sub

    'PURPOSE: Adds the lower right chart area point to the intersect collection
    Private Sub AddLowerRightAreaPoint(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer)
        afIX(n) = afAreaX(1)
        afIY(n) = afAreaY(1)
        n = n + 1
    End Sub


    'PURPOSE: Adds the lower Left chart area point to the intersect collection
    Private Sub AddLowerLeftAreaPoint(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer)
        afIX(n) = afAreaX(0)
        afIY(n) = afAreaY(0)
        n = n + 1
    End Sub

    'PURPOSE: Called if the only triangle point inside the chart area is point 0
    Private Function GetIntersectPointsOnlyPointZeroInsideChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean


        ' Apex inside, both base corners outside. The outline starts at the apex, follows edge 01
        ' to where it leaves the chart, walks around any chart corners the triangle covers, and
        ' returns along edge 20 to its border crossing before closing. Which corners are added
        ' depends on where edge 01 leaves (left, bottom or top) and, for the left border, on
        ' whether edge 12 also crosses it or which side the apex lies on. The function returns
        ' True only after an edge-20 crossing is found.
        n = 0
        afIX(n) = afX(0)
        afIY(n) = afY(0)
        n = n + 1

        If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyPointZeroInsideChartArea = True
                    End If
                End If
            ElseIf afY(0) < afY(1) Then
                ' An apex y smaller than the left corner's y chooses corner 0 and then corner 1;
                ' otherwise the Else branch uses corners 3 and 2.
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointZeroInsideChartArea = True
                Else
                    Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyPointZeroInsideChartArea = True
                    End If
                End If
            Else
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointZeroInsideChartArea = True
                Else
                    Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyPointZeroInsideChartArea = True
                    End If
                End If
            End If
        ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointZeroInsideChartArea = True
            Else
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointZeroInsideChartArea = True
                End If
            End If
        ElseIf IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointZeroInsideChartArea = True
            Else
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointZeroInsideChartArea = True
                End If
            End If
        End If
    End Function

    'PURPOSE: Called if the only triangle point inside the chart area is point 1
    Private Function GetIntersectPointsOnlyPointOneInsideChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean

        ' Left base corner inside, apex and right corner outside. The outline starts at the left
        ' corner, follows edge 01 to the top, bottom or right border, adds the chart corner it
        ' wraps around when edge 20 does not cross that same border, and comes back along edge 12
        ' through the right border. When the function returns False nothing is drawn.
        n = 0
        afIX(n) = afX(1)
        afIY(n) = afY(1)
        n = n + 1

        If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointOneInsideChartArea = True
            Else
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointOneInsideChartArea = True
                End If
            End If
        ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointOneInsideChartArea = True
                Exit Function
            Else
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointOneInsideChartArea = True
                End If
            End If
        ElseIf IntersectRightBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointOneInsideChartArea = True
            End If
        End If
    End Function

    'PURPOSE: Called if the only triangle point inside the chart area is point 2
    Private Function GetIntersectPointsOnlyPointTwoInsideChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean
        ' Mirror of the left-corner case for the right base corner: it starts there, leaves via
        ' edge 20, wraps through corner 3 or 0 when needed, and comes back along edge 12 through
        ' the left border.
        n = 0
        afIX(n) = afX(2)
        afIY(n) = afY(2)
        n = n + 1

        If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointTwoInsideChartArea = True
            Else
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointTwoInsideChartArea = True
                End If
            End If
        ElseIf IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n)
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointTwoInsideChartArea = True
            Else
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyPointTwoInsideChartArea = True
                End If
            End If
        ElseIf IntersectLeftBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyPointTwoInsideChartArea = True
            End If
        End If
    End Function

    'PURPOSE: Called if only triangle point 0 is outside of the chart area
    Private Function GetIntersectPointsOnlyPointZeroOutsideChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean
        ' Apex outside, both base corners inside. When edge 01 crosses the top or bottom border,
        ' that crossing fills slot 0 and n becomes 1, so the two copies below take afX(1) and
        ' afX(2), the base corners, into slots 1 and 2. Edge 20's crossing then fills slot 3 and
        ' the closing copy slot 4, giving nPts 5. The result is True only when edge 20's crossing
        ' is found.
        Dim bQuadSide As Boolean

        bQuadSide = False

        n = 0
        'Add the triangle intersection points
        'with the borders not bound by the triangle
        If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
        ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1

        End If

        'Add the triangle point and the line20 intersect points
        'with the border bind by the triangle
        afIX(n) = afX(n)
        afIY(n) = afY(n)
        n = n + 1

        afIX(n) = afX(n)
        afIY(n) = afY(n)
        n = n + 1

        If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            bQuadSide = True
        ElseIf IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            bQuadSide = True
        End If

        Call AddEndPoint(afIX, afIY, n)

        GetIntersectPointsOnlyPointZeroOutsideChartArea = bQuadSide
    End Function

    'PURPOSE: Called if only triangle point 1 is outside of the chart area
    Private Function GetIntersectPointsOnlyPointOneOutsideChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean

        ' Left corner outside, apex and right corner inside. Slot 0 is the apex, slot 1 edge 01's
        ' crossing with the left or right border when found, slot 2 edge 12's crossing. With n at
        ' 3, afX(n − 1) copies point 2, the right corner, into slot 3, and the closing copy makes
        ' nPts 5. True only when edge 12's crossing is found.
        Dim bQuadSide As Boolean

        bQuadSide = False

        n = 0
        afIX(n) = afX(n)
        afIY(n) = afY(n)
        n = n + 1

        If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
        ElseIf IntersectRightBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
        End If
        If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            bQuadSide = True
        ElseIf IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            bQuadSide = True
        End If

        afIX(n) = afX(n - 1)
        afIY(n) = afY(n - 1)
        n = n + 1

        AddEndPoint(afIX, afIY, n)

        GetIntersectPointsOnlyPointOneOutsideChartArea = bQuadSide
    End Function

    'PURPOSE: Called if only triangle point 2 is outside of the chart area
    Private Function GetIntersectPointsOnlyPointTwoOutsideChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean
        ' Right corner outside. Slots 0 and 1 copy the apex and left corner (n equals the point
        ' index at each copy), slot 2 takes edge 12's crossing with a side border and slot 3 edge
        ' 20's when they are found; the closing copy makes nPts 5. True only when edge 20's
        ' crossing is found.
        Dim bQuadSide As Boolean
        bQuadSide = False

        n = 0

        afIX(n) = afX(n)
        afIY(n) = afY(n)
        n = n + 1

        afIX(n) = afX(n)
        afIY(n) = afY(n)
        n = n + 1

        If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
        ElseIf IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
        End If

        If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            bQuadSide = True
        ElseIf IntersectLeftBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            bQuadSide = True
        End If

        AddEndPoint(afIX, afIY, n)

        GetIntersectPointsOnlyPointTwoOutsideChartArea = bQuadSide
    End Function

    'PURPOSE: Called if only the Line01 outside of the chart area
    Private Function GetIntersectPointsOnlyLine01NotInChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean


        ' No vertex inside and edge 01 never crosses. Edge 20 must cross the top then the right
        ' border, and edge 12 the right then the left; corner 3 and the closing point follow. The
        ' bottom variant adds corner 0 instead. Every crossing in the chain must exist for True,
        ' otherwise GetIntersectPointsNoPointsInsideChartArea moves on to its next pattern.
        n = 0

        If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine01NotInChartArea = True
                    End If
                End If
            End If
        ElseIf IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine01NotInChartArea = True
                    End If
                End If
            End If
        End If
    End Function

    'PURPOSE: Called if only line12 is outside of the chart area
    Private Function GetIntersectPointsOnlyLine12NotInChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean
        ' No vertex inside, edges 01 and 20 cross the chart and edge 12 does not. The outline
        ' takes edge 01's two crossings, the chart corners passed between where edge 01 leaves and
        ' edge 20 enters, then edge 20's two crossings, and closes. The nested branches enumerate
        ' which pair of borders each edge crosses.
        n = 0

        If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1

                ' Edge 01 crosses the top and left borders, so the outline turns through corner 0
                ' before it can meet edge 20.
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)

                If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine12NotInChartArea = True
                    End If
                Else
                    Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                            n = n + 1
                            Call AddEndPoint(afIX, afIY, n)
                            GetIntersectPointsOnlyLine12NotInChartArea = True
                        End If
                    End If
                End If
            ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine12NotInChartArea = True
                    ElseIf IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1

                        Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)

                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine12NotInChartArea = True
                    End If
                Else
                    'Add lower right chart area point
                    afIX(n) = afAreaX(1)
                    afIY(n) = afAreaY(1)
                    n = n + 1

                    If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                            n = n + 1
                            Call AddEndPoint(afIX, afIY, n)
                            GetIntersectPointsOnlyLine12NotInChartArea = True
                        End If
                    End If
                End If
            End If
        ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)

                If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine12NotInChartArea = True
                    End If
                Else
                    'Add Upper Right chart area point
                    Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)

                    If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                            n = n + 1
                            Call AddEndPoint(afIX, afIY, n)
                            GetIntersectPointsOnlyLine12NotInChartArea = True
                        End If
                    End If
                End If
            ElseIf IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine12NotInChartArea = True
                    End If
                Else
                    'Add the upper rightchart area point
                    Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)

                    If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                            n = n + 1
                            Call AddEndPoint(afIX, afIY, n)
                            GetIntersectPointsOnlyLine12NotInChartArea = True
                        End If
                    End If
                End If
            End If
        End If
    End Function

    'PURPOSE: Called if only Line20 is outside of the chart area
    Private Function GetIntersectPointsOnlyLine20NotInChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean

        ' No vertex inside, edges 01 and 12 cross and edge 20 does not. Edge 01 must cross the top
        ' or bottom and then the left border, edge 12 the left and then the right; corner 2 in the
        ' top case or corner 1 in the bottom case completes the shape before closing.
        n = 0

        If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine20NotInChartArea = True
                    End If
                End If
            End If
        ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                        Call AddEndPoint(afIX, afIY, n)
                        GetIntersectPointsOnlyLine20NotInChartArea = True
                    End If
                End If
            End If
        End If
    End Function

    'PURPOSE: Called if only Line01 is inside the chart area
    Private Function GetIntersectPointsOnlyLine01InChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean

        ' No vertex inside and only edge 01 crosses the chart, so the triangle covers the chart up
        ' to that edge. The outline is edge 01's two crossings followed by the chart corners on
        ' the covered side in walking order, then the closing point. Example: crossings on the top
        ' and left borders add corners 0, 1 and 2, giving 2 + 3 + 1 = 6 points.
        n = 0

        If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            ElseIf IntersectRightBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            End If
        ElseIf IntersectRightBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            ElseIf IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            End If
        ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            ElseIf IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            End If
        ElseIf IntersectRightBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            ElseIf IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine01InChartArea = True
            End If
        End If
    End Function

    'PURPOSE: Called if only Line12 is inside the chart area
    Private Function GetIntersectPointsOnlyLine12InChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean
        ' Only edge 12 crosses: its left and right border crossings plus the two corners on the
        ' apex's side. Example: apex y 50 and left corner y 200 satisfy afY(0) < afY(1), so
        ' corners 2 and 3 follow the crossings before the closing point.
        If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If afY(0) < afY(1) Then
                    'Add upper right and left chart area
                    Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Else
                    Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                End If
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine12InChartArea = True
            End If
        End If
    End Function

    'PURPOSE: Called if only Line20 is inside the chart area
    Private Function GetIntersectPointsOnlyLine20InChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean
        ' Only edge 20 crosses. The pair of borders it crosses, and for the left border the apex's
        ' side, decide which chart corners complete the outline after its two crossings.
        n = 0
        If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine20InChartArea = True
            ElseIf IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine20InChartArea = True
            ElseIf IntersectLeftBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) And afY(0) >= afY(1) Then
                n = n + 1
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine20InChartArea = True
            End If
        ElseIf IntersectLeftBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If afY(0) < afY(1) Then
                If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyLine20InChartArea = True
                ElseIf IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyLine20InChartArea = True
                End If
            Else
                If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    afIX(n) = afAreaX(3)
                    afIY(n) = afAreaY(3)
                    n = n + 1
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyLine20InChartArea = True
                ElseIf IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                    Call AddEndPoint(afIX, afIY, n)
                    GetIntersectPointsOnlyLine20InChartArea = True
                End If
            End If
        ElseIf IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                'Add upper right, left and lower left chart area points
                Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine20InChartArea = True
            ElseIf IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
                Call AddEndPoint(afIX, afIY, n)
                GetIntersectPointsOnlyLine20InChartArea = True
            End If
        End If
    End Function

    'PURPOSE: Called if all the triangle lines are inside the chart area
    Private Function GetIntersectPointsAllLinesInChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean
        ' No vertex inside but every edge cuts the chart, so six border crossings form a hexagon.
        ' The apex's side picks the top or bottom border for edges 01 and 20; the sequence is edge
        ' 01 on that border and the left, edge 12 on the left and right, edge 20 on the right and
        ' back on the first border, then the closing point, so nPts is 7.
        n = 0
        If afY(0) < afY(1) Then
            If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                            n = n + 1
                            If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                                n = n + 1
                                If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                                    n = n + 1
                                    Call AddEndPoint(afIX, afIY, n)
                                    GetIntersectPointsAllLinesInChartArea = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        ElseIf IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            n = n + 1
            If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                n = n + 1
                If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                    n = n + 1
                    If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                        n = n + 1
                        If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                            n = n + 1
                            If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
                                n = n + 1
                                Call AddEndPoint(afIX, afIY, n)
                                GetIntersectPointsAllLinesInChartArea = True
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Function


    'PURPOSE: Called if no triangle points are inside the chart area and 
    '         the there is at least one intersect point between the triangle
    '         lines and the chart area borders
    Private Function GetIntersectPointsNoPointsInsideChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean

        ' Tries each no-vertex-inside pattern in a fixed order and stops at the first that
        ' completes its whole chain of crossings. Every pattern writes into the same output
        ' arrays, so only the successful one's points and count matter. Returns False when none
        ' fits, and then no polygon is drawn.
        n = 0

        If GetIntersectPointsAllLinesInChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        ElseIf GetIntersectPointsOnlyLine01NotInChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        ElseIf GetIntersectPointsOnlyLine12NotInChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        ElseIf GetIntersectPointsOnlyLine20NotInChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        ElseIf GetIntersectPointsOnlyLine01InChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        ElseIf GetIntersectPointsOnlyLine12InChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        ElseIf GetIntersectPointsOnlyLine20InChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        ElseIf GetIntersectPointsNoLinesInChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then
            Return True
        End If

    End Function

    'PURPOSE: Called if no triangle points are inside the chart area and 
    '         there are no intersect points between the triangle lines 
    Private Function GetIntersectPointsNoLinesInChartArea(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef n As Integer) As Boolean

        ' Handles the case where no edge touches any border: any crossing means another pattern
        ' applies, so it returns False. It also returns False when all three vertices lie beyond
        ' the same border line, as the triangle then misses the chart. Otherwise the whole chart
        ' area is treated as covered and its four corners plus the closing point are output, nPts
        ' 5.
        n = 0

        'Test for potential line lines with chart area border intersections
        If IntersectTopBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False
        If IntersectLeftBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False
        If IntersectRightBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False
        If IntersectBottomBorderAndLine01(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False

        If IntersectTopBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False
        If IntersectLeftBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False
        If IntersectRightBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False
        If IntersectBottomBorderAndLine20(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False

        If IntersectLeftBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False
        If IntersectRightBorderAndLine12(afAreaX, afAreaY, afX, afY, afIX, afIY, n) Then Return False

        'Test for no line no intersect condition
        If (afX(0) <= afAreaX(0)) And (afX(1) <= afAreaX(0)) And (afX(2) <= afAreaX(0)) Then
            Return False
        ElseIf (afX(0) >= afAreaX(1)) And (afX(1) >= afAreaX(1)) And (afX(2) >= afAreaX(1)) Then
            Return False
        ElseIf (afY(0) <= afAreaY(3)) And (afY(1) <= afAreaY(3)) And (afY(2) <= afAreaY(3)) Then
            Return False
        ElseIf (afY(0) >= afAreaY(0)) And (afY(1) >= afAreaY(0)) And (afY(2) >= afAreaY(0)) Then
            Return False
        End If

        Call AddLowerLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
        Call AddLowerRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
        Call AddUpperRightAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
        Call AddUpperLeftAreaPoint(afAreaX, afAreaY, afIX, afIY, n)
        Call AddEndPoint(afIX, afIY, n)

        Return True

    End Function
    'PURPOSE: Does the clipping of the three sides of the triangle if 1 or
    '         more triangle lines intersect with the border of the chart
    'PARAMETERS: afX - Array containing the Triangle x-coordinates
    '            afY - Array containing the Triangle y-coordinates
    '            afIX - Empty array that will be filled with the Poly line x-coordinates
    '            afIY - Empty array that will be filled with the Poly line y-coordinates
    '            nPts - Number of x and y-coordinate pairs found in the poly line coordinate
    '                   arrays afIX and afIY
    Private Function GetIntersectPointsBetweenTriangleAndChartBorder(ByRef afAreaX() As Single, ByRef afAreaY() As Single, ByRef afX() As Single, ByRef afY() As Single, ByRef afIX() As Single, ByRef afIY() As Single, ByRef nPts As Integer) As Boolean
        ' Classifies each triangle vertex as inside or outside the chart rectangle and dispatches
        ' to the builder for that combination; three vertices inside copy the triangle unchanged
        ' with nPts 3. When a builder returns False, DrawClipTriangle draws nothing.
        Dim n As Integer
        Dim abPtInArea(2) As Boolean
        Dim bAllPtIn As Boolean

        'See which triangle points are inside the viewing area (axis)
        For n = 0 To 2
            ' Corners 0 and 2 are opposite, so together they bound the whole rectangle.
            abPtInArea(n) = IsInArea(afX(n), afY(n), afAreaX(0), afAreaY(0), afAreaX(2), afAreaY(2))
        Next

        bAllPtIn = abPtInArea(0)
        For n = 1 To 2
            bAllPtIn = bAllPtIn And abPtInArea(n)
        Next

        If bAllPtIn Then
            For n = 0 To 2
                afIX(n) = afX(n)
                afIY(n) = afY(n)
            Next
            nPts = 3
            GetIntersectPointsBetweenTriangleAndChartBorder = True
            Exit Function
        End If

        If (abPtInArea(0) = False And abPtInArea(1) = True And abPtInArea(2) = True) Then
            GetIntersectPointsBetweenTriangleAndChartBorder = GetIntersectPointsOnlyPointZeroOutsideChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts)
            Exit Function
        ElseIf (abPtInArea(0) = True And abPtInArea(1) = False And abPtInArea(2) = True) Then
            GetIntersectPointsBetweenTriangleAndChartBorder = GetIntersectPointsOnlyPointOneOutsideChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts)
            Exit Function
        ElseIf (abPtInArea(0) = True And abPtInArea(1) = True And abPtInArea(2) = False) Then
            GetIntersectPointsBetweenTriangleAndChartBorder = GetIntersectPointsOnlyPointTwoOutsideChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts)
            Exit Function
        ElseIf (abPtInArea(0) = False And abPtInArea(1) = False And abPtInArea(2) = True) Then
            GetIntersectPointsBetweenTriangleAndChartBorder = GetIntersectPointsOnlyPointTwoInsideChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts)
            Exit Function
        ElseIf (abPtInArea(0) = False And abPtInArea(1) = True And abPtInArea(2) = False) Then
            GetIntersectPointsBetweenTriangleAndChartBorder = GetIntersectPointsOnlyPointOneInsideChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts)
            Exit Function
        ElseIf (abPtInArea(0) = True And abPtInArea(1) = False And abPtInArea(2) = False) Then
            GetIntersectPointsBetweenTriangleAndChartBorder = GetIntersectPointsOnlyPointZeroInsideChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts)
            Exit Function
        ElseIf (abPtInArea(0) = False And abPtInArea(1) = False And abPtInArea(2) = False) Then
            GetIntersectPointsBetweenTriangleAndChartBorder = GetIntersectPointsNoPointsInsideChartArea(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts)
            Exit Function
        End If
    End Function

    'PURPOSE: Gets the points of the triangle outside the chart area
    'and draws the clipped polygon
    Private Sub DrawClipTriangle(ByVal nArea As enuPCDChartZone, ByVal afX() As Single, ByVal afY() As Single, ByVal fLinecolor As Long, ByVal fFillColor As Long)
        ' Builds the chart zone rectangle from GetScaleInfo's origin and size, clips the triangle
        ' against it and draws the resulting polygon with the signal's colours. Example: origin
        ' (100,50), width 300 and height 200 give corners (100,50), (400,50), (400,250) and
        ' (100,250).
        Dim afAreaX() As Single
        Dim afAreaY() As Single
        Dim afIX() As Single
        Dim afIY() As Single
        Dim nPts As Integer
        Dim fAreaWidth As Single
        Dim fAreaHeight As Single

        ' Ten slots (0 to 9) leave room for the six-crossing hexagon plus its closing point.
        ReDim afIX(9), afIY(9)
        ReDim afAreaX(3), afAreaY(3)

        Call moPicture.GetScaleInfo(nArea, False, afAreaX(0), afAreaY(0), fAreaWidth, fAreaHeight)
        afAreaX(1) = afAreaX(0) + fAreaWidth
        afAreaY(1) = afAreaY(0)
        afAreaX(2) = afAreaX(0) + fAreaWidth
        afAreaY(2) = afAreaY(0) + fAreaHeight
        afAreaX(3) = afAreaX(0)
        afAreaY(3) = afAreaY(0) + fAreaHeight

        ' When no outline is produced, nothing is drawn for the clipped marker.
        If GetIntersectPointsBetweenTriangleAndChartBorder(afAreaX, afAreaY, afX, afY, afIX, afIY, nPts) Then

            moPicture.Polygon(afIX, afIY, nPts, GetLineColor(mtSettings.nSignal), GetFillColor(mtSettings.nSignal))
        End If

    End Sub

    'PURPOSE: Gets the distance between a given point and a given line
    'PARAMETERS:
    'x,y: Given point coordinates
    'x0,x1,y0,y1:  Given line coordinates
    Private Function DistPointToLine(ByVal x As Single, ByVal y As Single, ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single) As Single
        If ((x1 = x0) And (y1 = y0)) Then
            DistPointToLine = Math.Abs(System.Math.Sqrt(CDbl((x1 - x) * (x1 - x) + (y1 - y) * (y1 - y))))
        Else
            DistPointToLine = Math.Abs(((y0 - y1) * x + (x1 - x0) * y + (x0 * y1 - x1 * y0)) / System.Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)))
        End If
    End Function

    ''' <summary>
    ''' Paints the stops, then the marker. Outside a drag the device vertices are recomputed from
    ''' user coordinates; during a drag the ones MouseMove set are kept and the stops are rerun so
    ''' exits follow the marker. Graphics state is saved, set for the marker and restored at the
    ''' end. An unclipped marker gets a one-unit-larger outline drawn as a polyline plus a filled
    ''' polygon; a clipped one is cut against its zone and filled.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Const sPROCEDURE As String = "Draw"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim afX(3) As Single
            Dim afY(3) As Single
            Dim bClipped As Boolean
            Dim bClip As Boolean
            Dim nDrawMode As enuPCDDrawMode
            Dim nNewDrawMode As enuPCDDrawMode
            Dim nLineStyle As enuLineStyle
            Dim nBoxW As Single
            Dim nBoxH As Single
            Dim lLineColor As Integer
            Dim fOY As Single
            Dim fOX As Single

            If moPicture Is Nothing Or moDP Is Nothing Then
                Exit Sub
            End If

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            ' During a drag MouseMove owns mfDev*; recalculating here would undo the corner being
            ' dragged.
            If Not mbMouseIn Then
                CalcDeviceCoords()
            End If

            'Draw stops
            If mcolStops.Count > 0 Then
                ' Exits must follow the marker while it moves, so the stops are recalculated
                ' before each drag frame.
                If mbMouseIn Then
                    RunStops()
                End If
                DrawStops(fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
            End If

            'store graphics state
            nDrawMode = moPicture.DrawMode
            bClip = moPicture.UseClip
            nLineStyle = moPicture.LineStyle

            'set graphics state
            'COMMENT: Deleted - zero draws space between lines and relies on our scale, not VB's
            moPicture.DrawScale = 0
            moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
            ' Drag frames draw with the Not mode and all other frames with copy-pen; DrawSelection
            ' chooses its mode by the same rule.
            nNewDrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawNot, enuPCDDrawMode.enuDrawCopyPen) '7
            moPicture.DrawMode = nNewDrawMode
            moPicture.UseClip = Not mtSettings.bNoClip
            moPicture.LineWidth = 1

            If mcolStops.Count > 0 Then
                ' A full-height vertical line at the apex's x marks the signal bar whenever stops
                ' are active.
                moPicture.Line(0, mfDevX1, fOri_Y, mfDevX1, fOri_Y + fHeight, GetVerticalLineColor(mtSettings.nSignal))
            End If

            'Get actual signal spec (always Window signal on unclipped screen DCs)
            nBoxW = mfDevX3 - mfDevX2
            ' Box size in device units; the absolute value covers short signals, whose apex y is
            ' larger than the base y.
            nBoxH = System.Math.Abs(mfDevY2 - mfDevY1)
            If mPlotArea = enuPCDChartZone.enuChartZoneNone Then
                mPlotArea = enuPCDChartZone.enuChartZonePriceScale
            End If

            Call moPicture.GetScaleInfo(mPlotArea, False, fOX, fOY, Nothing, Nothing)

            ' The vertical offset passed to Clip is 0 for long signals and −nBoxH for short ones,
            ' matching CalcDeviceCoords, which puts the base at apex y plus the height for long
            ' signals and apex y minus the height for short ones.
            If SigSign(mtSettings.nSignal) > 0 Then
                bClipped = moPicture.Clip(mPlotArea, mfX1, mfY1, nBoxW, nBoxH, -nBoxW / 2, 0)
            Else
                bClipped = moPicture.Clip(mPlotArea, mfX1, mfY1, nBoxW, nBoxH, -nBoxW / 2, -nBoxH)
            End If

            If Not bClipped Then
                'Fully unclipped -- use rect coord array, draw scan line, and fill
                afX(0) = mfDevX1
                ' The outline is pushed one device unit outward from each vertex. Example for a
                ' long signal with apex (200,100), base y 124 and corners at x 190 and 210: the
                ' outline is (200,99), (189,125), (211,125) and back to (200,99). Slot 3 repeats
                ' slot 0 so PolyLine closes it with four points.
                afX(1) = mfDevX2 - 1
                afX(2) = mfDevX3 + 1
                afX(3) = afX(0)

                If SigSign(mtSettings.nSignal) > 0 Then
                    afY(0) = mfDevY1 - 1
                    afY(1) = mfDevY2 + 1
                    afY(2) = mfDevY3 + 1
                    afY(3) = afY(0)

                Else
                    afY(0) = mfDevY1 + 1
                    afY(1) = mfDevY2 - 1
                    afY(2) = mfDevY3 - 1
                    afY(3) = afY(0)
                End If

                'draw scan line OK
                If (mtSettings.nSignal = enuSignals.enuSignalsLong Or mtSettings.nSignal = enuSignals.enuSignalsShort) Then
                    ' Long and short signals outline with this constant colour; reinforcing
                    ' signals use GetLineColor.
                    lLineColor = 16777215
                Else
                    lLineColor = GetLineColor(mtSettings.nSignal)
                End If
                Call moPicture.PolyLine(afX, afY, 4, lLineColor)

                '-- draw  box inside (scan line understate
                afX(0) = mfDevX1
                afX(1) = mfDevX2
                afX(2) = mfDevX3
                afX(3) = afX(0)
                afY(0) = mfDevY1
                afY(1) = mfDevY2
                afY(2) = mfDevY3
                afY(3) = afY(0)
                moPicture.Polygon(afX, afY, 3, GetLineColor(mtSettings.nSignal), GetFillColor(mtSettings.nSignal))

            Else
                'Partially/fully clipped -- shrink array member if clipped (box and fill
                'only!) and draw Polygon.
                afX(0) = mfDevX1
                afX(1) = mfDevX2
                afX(2) = mfDevX3
                afX(3) = afX(0)
                afY(0) = mfDevY1
                afY(1) = mfDevY2
                afY(2) = mfDevY3
                afY(3) = afY(0)

                ' Clipped markers pass the exact vertices, without the one-unit outline, and only
                ' the part inside mPlotArea is filled.
                DrawClipTriangle(mPlotArea, afX, afY, GetLineColor(mtSettings.nSignal), GetFillColor(mtSettings.nSignal))
            End If

            If mbSelected Then
                'Draw selection
                DrawSelection()
            End If

            'restore graphics state
            moPicture.DrawScale = 0
            ' Restores the draw mode, clipping and line style captured earlier so later graphs
            ' draw with the picture's own settings.
            moPicture.DrawMode = nDrawMode
            moPicture.UseClip = bClip
            moPicture.LineStyle = nLineStyle

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a selection or drag. Only clicks in the price-scale zone are considered, and a drag
    ''' already in progress is finished first. The marker's own hit test runs before child graphs
    ''' see the click; a child that accepts it makes the whole marker selected. With the left button
    ''' the grabbed part and start values are recorded, and an unplaced marker is placed at the
    ''' click. Returns whether anything was hit and updates Selected, which repaints handles on
    ''' change.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Const sPROCEDURE As String = "MouseDown"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim nSelect As enuSelect
            Dim oCurrentGraph As IOTGraph

            mfOri_X = fOri_X
            mfOri_Y = fOri_Y
            mfWidth = fWidth
            mfHeight = fHeight

            If moPicture Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            'check chart area
            mPlotArea = GetChartArea(x, y, False)
            ' Any other zone resets mPlotArea to the price scale and returns False, leaving the
            ' click to other graphs.
            If mPlotArea <> enuPCDChartZone.enuChartZonePriceScale Then
                mPlotArea = enuPCDChartZone.enuChartZonePriceScale
                Exit Function
            End If

            'End mouse down event if mouse is already is
            If mbMouseIn Then
                ' Completes the earlier drag, which may raise GraphChange, before starting a new
                ' one.
                MouseUp(nButton, Shift, x, y, fOri_X, fOri_Y, fWidth, fHeight)
                mbMouseIn = False
            End If

            'Determine selection
            nSelect = DoSelection(x, y, fOri_X, fOri_Y, fWidth, fHeight, True)

            If nSelect = enuSelect.enuSelectNone Then

                ' Children are asked in tag order, and the first one that handles the click ends
                ' the search.
                For Each oCurrentGraph In mcolGraphs.Values
                    If oCurrentGraph.MouseDown(nButton, Shift, x, y, fOri_X, fOri_Y, fWidth, fHeight) Then
                        nSelect = enuSelect.enuSelectAll
                        Exit For
                    End If
                Next
            End If

            'Set mouse status
            If (nButton And enuMouseButtons.enuLeftButton) <> 0 Then

                ' The left-button test is a bit test, so a left click with other buttons also held
                ' still starts a drag; the start values captured here are what MouseUp compares
                ' against.
                mfX1Orig = mfX1
                mfY1Orig = mfY1
                mfWidthOrig = mtSettings.fWidth

                mnSelect = nSelect
                ' Only a hit starts a drag; after a miss mbMouseIn stays False and MouseMove
                ' ignores the motion.
                mbMouseIn = (mnSelect <> enuSelect.enuSelectNone)

                'Calculate user coords
                mfX = moPicture.XDevToUser(x, mlScale)
                mfY = moPicture.YDevToUser(y, mlScale)

                'Draw new line, Or move selected line end point
                If Not mbRealSignal Then
                    'Calculate user coords, draw new signal
                    mbRealSignal = True
                    mfX1 = mfX
                    mfY1 = mfY
                    ' New markers start BOX_DIM × 2 = 6 device units wide, measured as a user-unit
                    ' difference so it follows the current scale, with 1 bar as the minimum.
                    ' Example: if 6 device units span 0.4 bars the width becomes 1; if they span
                    ' 2.5 bars it stays 2.5.
                    mtSettings.fWidth = moPicture.XDevToUser(BOX_DIM * 2, mlScale) - moPicture.XDevToUser(0, mlScale)
                    If mtSettings.fWidth < 1 Then
                        mtSettings.fWidth = 1
                    End If
                End If

                CalcDeviceCoords()
            End If

            MouseDown = (nSelect <> enuSelect.enuSelectNone)

            ' Setting Selected here repaints the handles when the selection state flips, using the
            ' draw mode that matches the new mbMouseIn.
            Selected = (nSelect <> enuSelect.enuSelectNone)
            Exit Function

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Applies the drag. The mouse position is converted with the price magnet, the grabbed part is
    ''' moved within limits that keep the marker from inverting, and user coordinates are updated
    ''' from the new device vertices, or for a whole-marker move device vertices from the shifted
    ''' user coordinates. Returns True while a drag is active.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Const sPROCEDURE As String = "MouseMove"

        Dim sNativeStackTrace As String = String.Empty

        Dim fX As Single
        Dim fY As Single

        Try
            Dim fDist As Single
            Dim fSig As Single

            If moPicture Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            If mbMouseIn = False Then
                Exit Function
            End If

            MouseMove = True

            moPicture.PointDevToUser(x, y, fX, fY, moPicture.PriceMagnet, mlScale)

            Select Case mnSelect

                ' Apex drag: y is clamped to stay at least 6 device units on the apex's own side
                ' of the base (for long signals at most mfDevY2 − 6). The height then sets the
                ' base width through SIG_RATIO and the corners are re-centred under the apex.
                ' Example: base y 300 and apex dragged to y 240 give height 60, width 50 and
                ' corners at mfDevX1 ± 25.
                Case enuSelect.enuSelectPoint1  'Move middle point
                    'Limit movement to signal height
                    If SigSign(mtSettings.nSignal) < 0 Then
                        If y < mfDevY2 + BOX_DIM * 2 Then
                            y = mfDevY2 + BOX_DIM * 2
                        End If
                    Else
                        If y > mfDevY2 - BOX_DIM * 2 Then
                            y = mfDevY2 - BOX_DIM * 2
                            Call moPicture.PointDevToUser(x, y, fX, fY, moPicture.PriceMagnet, mlScale)
                        End If
                    End If

                    'Move point
                    'Calcuate height, set width to signal ratio
                    fDist = Math.Abs(mfDevY2 - y)
                    fSig = fDist / SIG_RATIO
                    If fSig < BOX_DIM * 2 Then
                        fSig = BOX_DIM * 2
                    End If

                    mfDevY1 = y
                    mfDevX2 = mfDevX1 - fSig / 2
                    mfDevX3 = mfDevX1 + fSig / 2
                    mfY1 = fY
                    CalcUserCoords()

                ' Left-corner drag: x is kept at least BOX_DIM left of the apex. The right corner
                ' stays fixed; the width is its distance from the cursor, the height 1.2 × that
                ' width, and the apex moves to the new midpoint and height. Example: right corner
                ' x 260 and cursor x 200 give width 60, height 72, apex x 230 and, for a long
                ' signal, apex y = base y − 72.
                Case enuSelect.enuSelectPoint2  'Move left point
                    'Limit movement to prevent reversal of axis.
                    If x > mfDevX1 - BOX_DIM Then
                        x = mfDevX1 - BOX_DIM
                        Call moPicture.PointDevToUser(x, y, fX, fY, moPicture.PriceMagnet, mlScale)
                    End If

                    'Move point
                    'Calcuate width set height to signal ratio
                    fSig = Math.Abs(mfDevX3 - x)
                    fDist = fSig * SIG_RATIO
                    If fSig < BOX_DIM * 2 Then
                        fSig = BOX_DIM * 2
                    End If

                    mfDevX2 = x
                    mfDevX1 = mfDevX2 + fSig / 2
                    mfDevY1 = mfDevY2 - SigSign(mtSettings.nSignal) * fDist
                    CalcUserCoords()

                ' Right-corner drag mirrors the left one: the left corner stays fixed and the apex
                ' moves to the new midpoint and height.
                Case enuSelect.enuSelectPoint3  'Move right pont
                    'Limit movement to prevent reversal of axis
                    If x < mfDevX1 + BOX_DIM Then
                        x = mfDevX1 + BOX_DIM
                        Call moPicture.PointDevToUser(x, y, fX, fY, moPicture.PriceMagnet, mlScale)
                    End If

                    fSig = Math.Abs(x - mfDevX2)
                    fDist = fSig * SIG_RATIO
                    If fSig < BOX_DIM * 2 Then
                        fSig = BOX_DIM * 2
                    End If

                    mfDevX3 = x
                    mfDevX1 = mfDevX3 - fSig / 2
                    mfDevY1 = mfDevY3 - SigSign(mtSettings.nSignal) * fDist
                    CalcUserCoords()

                ' Whole-marker move in user units by the distance since the last event. Example:
                ' last x 50 and new x 53 move the apex 3 bars right; the device vertices are then
                ' rebuilt from the new position.
                Case enuSelect.enuSelectAll  'Move signal
                    mfX1 = mfX1 + (fX - mfX)
                    mfY1 = mfY1 + (fY - mfY)
                    CalcDeviceCoords()

            End Select

            mfX = fX
            mfY = fY

            Exit Function

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Ends a drag. The apex bar offset and width are rounded to whole bars with Math.Round, where
    ''' ties go to the even value so 2.5 becomes 2; the price is left as is. GraphChange fires only
    ''' if offset, price or width differ from the values captured at MouseDown. Example: an apex at
    ''' 120 dragged to 123.4 rounds to 123 and fires; a drag rounding back to 120 with unchanged
    ''' price and width does not.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Const sPROCEDURE As String = "MouseUp"

        Dim sNativeStackTrace As String = String.Empty

        Try
            If moPicture Is Nothing Or moDP Is Nothing Then
                Exit Function
            End If

            If mbMouseIn = False Then
                Exit Function
            End If

            mfX1 = Math.Round(CDbl(mfX1))
            mtSettings.fWidth = Math.Round(CDbl(mtSettings.fWidth))

            mnSelect = enuSelect.enuSelectNone

            If mfX1Orig <> mfX1 Or mfY1Orig <> mfY1 Or mfWidthOrig <> mtSettings.fWidth Then
                'Fire graph change event
                moPicture.GraphChange(Me)
            End If

            mbMouseIn = False
            MouseUp = True
            Exit Function

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Edits the stops in a modal dialog against copies of both tables, so Cancel leaves the live
    ''' tables untouched and disposes the copies. On OK the copies become the live tables, and the
    ''' stops are reloaded, rerun and GraphChange raised when either table has pending changes. The
    ''' picture is refreshed either way.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal varParent As Object) As Boolean
        Const sPROCEDURE As String = "DoSettings"

        Dim sNativeStackTrace As String = String.Empty

        Try

            Dim dtStops As DataTable
            Dim dtParameters As DataTable
            Dim dsData As DataSet

            '-- make copies of the original tables so we can rollback changes
            '   if the user cancels the dialog
            dtStops = mdtStops.Copy()
            dtParameters = mdtParameters.Copy()
            ' The copies are related here with the name Parameters, the name InitStop passes to
            ' GetChildRows.
            dsData = CADOConnection.ConnectTables("Parameters", dtStops, "Stop", dtParameters, "Stop")

            Dim frm As New frmSignalWithStopsSettings()
            frm.Initialize(Me, moPicture, CBlockStops.enumExitExecution.ENUSTOPMARKET, _
                           enuCalculationType.enuCalculationTypeNetProfit, dtStops, dtParameters, dsData)
            Dim nResult As System.Windows.Forms.DialogResult = frm.ShowDialog()

            If nResult = Windows.Forms.DialogResult.OK Then

                mdtStops = dtStops
                mdtParameters = dtParameters
                mdsData = dsData

                'only do this if a change was made
                If Not dtStops.GetChanges() Is Nothing Or _
                   Not dtParameters.GetChanges() Is Nothing Then

                    ' Reached when either table has added, modified or deleted rows since its last
                    ' AcceptChanges; the copies were related when created, so InitStops does not
                    ' need to reconnect them.
                    InitStops(False)
                    RunStops()

                    'Fire graph change event
                    moPicture.GraphChange(Me)
                End If

            Else

                dtStops.Dispose()
                dtParameters.Dispose()
                dsData.Dispose()

            End If

            moPicture.Refresh()

            Exit Function

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the signal falls outside the given window. Its stored date must lie within
    ''' dMinX..dMaxX, its stored timeframe must be valid with compression above 0, and its bar
    ''' offset (converted with the stored periodicity and compression) and price must lie within
    ''' fX1..fX2 and fY1..fY2. Example: a date inside the range that converts to offset 512 against
    ''' a window ending at 500 is outdated.
    ''' </summary>
    Public Overrides Function IsOutdated(ByVal oDP As COTDPBase, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Const sPROCEDURE As String = "IsOutdated"

        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim fXdev1 As Single

            If (mtSettings.dX1 < dMinX) Or (mtSettings.dX1 > dMaxX) Then
                Return True
            End If

            If mtSettings.nPeriodicity = enuPeriodicity.enuPeriodInvalid Or
               mtSettings.nPeriodicity = enuPeriodicity.enuPeriodInvalid Or
               mtSettings.nCompression <= 0 Then

                Return True
            Else

                fXdev1 = oDP.ConvertDateToTBO(mtSettings.dX1, mtSettings.nPeriodicity, mtSettings.nCompression)
                If fXdev1 < fX1 Or fXdev1 > fX2 Or
                   mtSettings.fY1 < fY1 Or mtSettings.fY1 > fY2 Then

                    Return True
                Else
                    Return False
                End If

            End If

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Installs stop tables edited elsewhere. dsData must already relate the two tables, because
    ''' InitStops(False) does not connect them before InitStop reads child rows; the stops are then
    ''' rerun. No GraphChange or refresh is raised here.
    ''' </summary>
    Friend Sub SetStopsData(ByVal dtStops As DataTable, _
                            ByVal dtParameters As DataTable, _
                            ByVal dsData As DataSet)

        mdtStops = dtStops
        mdtParameters = dtParameters
        mdsData = dsData

        InitStops(False)
        RunStops()

    End Sub


#Region " advanced settings "

    ''' <summary>
    ''' Only the stop tables from the default blob are kept: they replace mdtStops and mdtParameters
    ''' by reference, while the signal fields land in a local that is discarded.
    ''' </summary>
    Private Sub SetDefaultSettings(ByVal abySettings() As Byte)
        Dim nType As enuGraphType
        Dim tSettings As TypeSignalSettings

        '-- ignore return value, on default settings, disregard
        '   result of LoadSettings()
        Call LoadSettings(abySettings, nType, tSettings, mdtStops, mdtParameters)
    End Sub

    ''' <summary>
    ''' Reads a blob written by SaveSettings: a 4-byte size, a type byte, the signal fields, then
    ''' the stops and parameters tables. A type other than signal returns False before the settings
    ''' or tables are read, so the caller's tables stay as they were. Read errors are not caught
    ''' here and reach the caller's handler; Finally still closes the reader and its stream.
    ''' </summary>
    Private Function LoadSettings(ByVal abySettings() As Byte, ByRef nType As enuGraphType, ByRef tSettings As TypeSignalSettings, ByRef dtStops As DataTable, ByRef dtParameters As DataTable) As Boolean

        Dim oStream As New MemoryStream(abySettings)
        Dim oReader As New BinaryReader(oStream)
        Try
            ' The size prefix is read past without being checked.
            oReader.ReadInt32()

            nType = oReader.ReadByte

            If nType <> enuGraphType.enuGraphTypeSignal Then
                Return False
            End If

            tSettings.FromBinary(oReader)

            ' LoadStops continues from the reader's current position, so the signal fields must be
            ' consumed first.
            LoadStops(oReader, dtStops, dtParameters)

            '-- to support backward compatibility - the first version of this graph
            '   type would not have the EntryCalcOption column in the stops table
            If tSettings.nVersion = VERSION_1 AndAlso _
               dtStops.Columns.Contains("EntryCalcOption") = False Then

                ' Version 1 blobs predate the EntryCalcOption column; it is added and every
                ' existing row receives the high/low option so InitStop can read it.
                dtStops.Columns.Add(New DataColumn("EntryCalcOption", GetType(Integer)))
                '-- prior to this version there was only one calculation method
                Dim drStop As DataRow
                For Each drStop In dtStops.Rows
                    drStop("EntryCalcOption") = INSStops.enuEntryCalcOptions.enuHighLow
                Next
            End If

            Return True

        Finally
            '-- close input stream
            oReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes the blob LoadSettings reads. The version is stamped on the by-value copy, so
    ''' mtSettings itself keeps whatever version it had.
    ''' </summary>
    Private Function SaveSettings(ByVal tSettings As TypeSignalSettings, _
                                  ByVal dtStops As DataTable, _
                                  ByVal dtParameters As DataTable) As Byte()

        'COMMENT: when both mtSettings.dX1 and mfX1 are equal to 12 AM, this signal
        '         is not yet defined by the user, it is currently being previewed in
        '         the WYG toolbox. When the user clicks on a point to define this signal
        '         at that point, SetProperties gets called several times which change
        '         these variables, resulting in a signal with dX1 equal to 12 AM,
        '         but mfX1 having an actual value. For this to be interpreted as defined,
        '         both variables must have an actual value. Let's check for that here
        '         and set mfX1 to 0 if dX1 is 12 AM. We can't do this in SetProperties,
        '         because this is also the initializing procedure of this signal, meaning
        '         that if a user loads a workspace containing this signal, mtSettings.dX1
        '         would be initialized as 12 AM and mfX1 as 0 and the signal wouldn't
        '         be shown.
        '
        '         This bug got introduced with version 7.1, not earlier.
        If IsEmpty Then Return Nothing

        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)
        Try
            '-- first 4 bytes are always size in bytes of this Byte array (per design)
            oWriter.Write(0)

            '-- write type
            oWriter.Write(CByte(enuGraphType.enuGraphTypeSignal))

            '-- current version
            tSettings.nVersion = CURRENT_VERSION

            'write settings
            tSettings.ToBinary(oWriter)


            '-- now save the stop information
            SaveStops(oWriter, dtStops, dtParameters)

            '-- write size
            oStream.Position = 0
            ' Seeks back and overwrites the 4-byte placeholder with the total length; the earlier
            ' Write(0) wrote an Int32, so both occupy the same four bytes. Example: a blob of 812
            ' bytes starts with 812 as a UInt32.
            oWriter.Write(CUInt(oStream.Length))

            ' GetBuffer returns the stream's whole internal buffer, which can be longer than the
            ' bytes written; the size prefix tells readers how many bytes belong to the blob.
            Return oStream.GetBuffer

        Finally
            '-- close output stream
            oWriter.Close()
        End Try
    End Function

    ''' <summary>
    ''' Structure assignment copies every field; the string field is shared between the copies, and
    ''' .NET strings cannot be changed in place.
    ''' </summary>
    Private Sub ConvertSettings(ByRef tSrcSettings As TypeSignalSettings, ByRef tDstSettings As TypeSignalSettings)
        tDstSettings = tSrcSettings
    End Sub

#End Region

#Region " private helper routines "

    'PURPOSE: Draw signal selection (corner boxes and center point)
    Private Sub DrawSelection()
        ' Draws a square handle reaching BOX_DIM on each side of every vertex in a colour
        ' contrasting with the background, using the same draw mode rule as Draw. Line style,
        ' width and draw mode are restored afterwards.
        Dim lOldColor As Integer
        Dim nDrawMode As enuPCDDrawMode
        Dim nLineStyle As enuLineStyle
        Dim nLineWidth As Short

        'store old state
        nDrawMode = moPicture.DrawMode
        nLineStyle = moPicture.LineStyle
        nLineWidth = moPicture.LineWidth

        'set new state
        moPicture.DrawMode = IIf(mbMouseIn, enuPCDDrawMode.enuDrawNot, enuPCDDrawMode.enuDrawCopyPen) '7
        moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
        moPicture.LineWidth = 1
        lOldColor = HighLightColor(moPicture.BackColor)
        moPicture.ForeColor = lOldColor
        moPicture.DrawScale = 0

        moPicture.Line(enuLineFlags.B, mfDevX1 - BOX_DIM, mfDevY1 - BOX_DIM, mfDevX1 + BOX_DIM, mfDevY1 + BOX_DIM, lOldColor) 'Top
        moPicture.Line(enuLineFlags.B, mfDevX2 - BOX_DIM, mfDevY2 - BOX_DIM, mfDevX2 + BOX_DIM, mfDevY2 + BOX_DIM, lOldColor) 'Left
        moPicture.Line(enuLineFlags.B, mfDevX3 - BOX_DIM, mfDevY3 - BOX_DIM, mfDevX3 + BOX_DIM, mfDevY3 + BOX_DIM, lOldColor) 'Right

        'restore old state
        moPicture.LineStyle = nLineStyle
        moPicture.LineWidth = nLineWidth
        moPicture.DrawMode = nDrawMode
    End Sub

    'PURPOSE: Sets mtSignal.Selected parameter for object
    'PARAMERERS:
    '   X and Y Coordinates in Device Units
    '   Size of Device =[fOri_X and fOri_y] to [fWidth and fHeight]
    'RETURNS:  False if object not selected
    'NOTES: Regardless of XMode, raises the error
    Private Function DoSelection(ByVal x As Single, ByVal y As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal bBoxes As Boolean) As enuSelect
        ' Unplaced signals hit as a whole. Otherwise device vertices are recomputed, then handles
        ' are tested in the order apex, left, right, each as a ±3 square and only when bBoxes is
        ' True; failing those, a point within 4 units of any edge or strictly inside the triangle
        ' selects the whole marker. Example: apex (200,100) and click (202,97) select the apex.
        Dim nSelect As enuSelect

        nSelect = enuSelect.enuSelectNone
        If mbRealSignal = False Then
            nSelect = enuSelect.enuSelectAll

        Else
            '-- convert user members into device coords
            Call CalcDeviceCoords()

            'Check the three points
            If bBoxes And Math.Abs(x - mfDevX1) <= BOX_DIM And Math.Abs(y - mfDevY1) <= BOX_DIM Then
                nSelect = enuSelect.enuSelectPoint1
            ElseIf bBoxes And Math.Abs(x - mfDevX2) <= BOX_DIM And Math.Abs(y - mfDevY2) <= BOX_DIM Then
                nSelect = enuSelect.enuSelectPoint2
            ElseIf bBoxes And Math.Abs(x - mfDevX3) <= BOX_DIM And Math.Abs(y - mfDevY3) <= BOX_DIM Then
                nSelect = enuSelect.enuSelectPoint3
            ElseIf PointOnSegment(x, y, mfDevX1, mfDevY1, mfDevX2, mfDevY2, 4) Or PointOnSegment(x, y, mfDevX2, mfDevY2, mfDevX3, mfDevY3, 4) Or PointOnSegment(x, y, mfDevX3, mfDevY3, mfDevX1, mfDevY1, 4) Or PointInsideTriangle(x, y, mfDevX1, mfDevY1, mfDevX2, mfDevY2, mfDevX3, mfDevY3) Then
                nSelect = enuSelect.enuSelectAll
            End If
        End If
        Return nSelect
    End Function

    ''' <summary>
    ''' Interior colour per signal type. RGB packs red + green × 256 + blue × 65536, and Or
    ''' &amp;HFF000000 sets the top (alpha) byte. Signal types not listed return 0.
    ''' </summary>
    Private Function GetFillColor(ByVal nSignal As enuSignals) As Integer
        Select Case nSignal
            Case enuSignals.enuSignalsLong  'Vivid green
                Return RGB(0, 192, 0) Or &HFF000000
            Case enuSignals.enuSignalsShort 'Gold
                Return moPicture.Palette(enuPCDPalette.enuPalSigExit) Or &HFF000000
            Case enuSignals.enuSignalsReinforcingLong, enuSignals.enuSignalsReinforcingShort
                Return System.Drawing.Color.White.ToArgb  'this is not consistent with the octopus, but honoring what the original code did
        End Select
    End Function

    ''' <summary>
    ''' Long and short signals take the background's colour with its 24 colour bits inverted and its
    ''' alpha byte kept. Example: background &amp;HFF202020 gives &amp;HFFDFDFDF. Reinforcing
    ''' signals use palette entries with alpha forced on; unlisted types return 0.
    ''' </summary>
    Private Function GetLineColor(ByVal nSignal As enuSignals) As Integer
        Select Case nSignal
            Case enuSignals.enuSignalsReinforcingLong    'Vivid green
                Return moPicture.Palette(enuPCDPalette.enuPalSigLong) Or &HFF000000
            Case enuSignals.enuSignalsReinforcingShort    'Gold
                Return moPicture.Palette(enuPCDPalette.enuPalSigExit) Or &HFF000000
            Case enuSignals.enuSignalsLong, enuSignals.enuSignalsShort
                Dim nAlpha As Integer = (moPicture.Palette(enuPCDPalette.enuPalBackground) And &HFF000000)
                Dim nValue As Integer = (moPicture.Palette(enuPCDPalette.enuPalBackground) And &HFFFFFF)

                Return ((Not nValue) And &HFFFFFF) Or nAlpha
        End Select
    End Function

    ''' <summary>
    ''' Colour of the vertical line Draw puts at the signal bar; long and reinforcing long share one
    ''' colour, short and reinforcing short another, and other types return 0.
    ''' </summary>
    Private Function GetVerticalLineColor(ByVal nSignal As enuSignals) As Integer
        Select Case nSignal
            Case enuSignals.enuSignalsLong, enuSignals.enuSignalsReinforcingLong   'Green
                Return RGB(0, 192, 0)
            Case enuSignals.enuSignalsShort, enuSignals.enuSignalsReinforcingShort    'Gold
                Return moPicture.Palette(enuPCDPalette.enuPalSigExit)
        End Select
    End Function

    'PURPOSE: Convert picture coordinates (mfX1, mfY1 and mWidth) members to
    '           device coordinates (mfDevX1, mfDevY1, mfDevX2, mfDevY2, mfDevX3 and mfDevY3)
    Private Sub CalcDeviceCoords()
        ' Rebuilds the three device vertices from mfX1, mfY1 and the width; if any of the three is
        ' 0 the previous device values are kept. Device width is XUserToDev(width) −
        ' XUserToDev(0), height is 1.2 × that, and SigSign puts the base at apex y plus the height
        ' for long signals and minus it for short. Example: apex (200,100) and device width 20
        ' give corners (190,124) and (210,124) for long, y 76 for short.
        Dim fBoxW As Single
        Dim fBoxH As Single

        'Make sure minimum data is available (date, time) - must initialized.
        If mtSettings.fWidth = 0 Or mfX1 = 0 Or mfY1 = 0 Then
            Exit Sub
        End If

        mfDevX1 = moPicture.XUserToDev(mfX1, mlScale)
        mfDevY1 = moPicture.YUserToDev(mfY1, mlScale)

        fBoxW = moPicture.XUserToDev(mtSettings.fWidth, mlScale) - moPicture.XUserToDev(0, mlScale)
        fBoxH = fBoxW * SIG_RATIO

        mfDevX2 = mfDevX1 - fBoxW / 2
        mfDevX3 = mfDevX1 + fBoxW / 2
        mfDevY2 = mfDevY1 + SigSign(mtSettings.nSignal) * fBoxH
        mfDevY3 = mfDevY2
    End Sub

    'PURPOSE: Convert device coordinates (mfDevX1 and mfDevY1) members to
    '           picture coordinates (mfX1, mfY1 and mWidth)
    Private Sub CalcUserCoords()

        'Make sure minimum data available (date, time) - must already be initialized.
        If mfDevX1 = 0 Or mfDevY1 = 0 Then
            Exit Sub
        End If

        ' Inverse of CalcDeviceCoords for the values that are stored, apex position and width; the
        ' early exit above keeps the previous user values when the apex device x or y is 0. Height
        ' is not kept: the next CalcDeviceCoords derives it again as width × SIG_RATIO.
        mfX1 = moPicture.XDevToUser(mfDevX1, mlScale)
        mfY1 = moPicture.YDevToUser(mfDevY1, mlScale)

        mtSettings.fWidth = Math.Abs(moPicture.XDevToUser(mfDevX3, mlScale) - moPicture.XDevToUser(mfDevX2, mlScale))
    End Sub

    'PURPOSE: Whether signal is buy or sell vector
    'RETURN: 1 for BUY and -1 for SELL
    'REMARKS: Buy/sell evaluation solely based on signal type
    Private Function SigSign(ByVal nSignal As enuSignals) As Single
        ' +1 for long and reinforcing long, −1 for every other type, exit included.
        SigSign = IIf((nSignal = enuSignals.enuSignalsLong) Or (nSignal = enuSignals.enuSignalsReinforcingLong), 1, -1)
    End Function

    ''' <summary>
    ''' Both conversions use the provider's current periodicity and compression, unlike IsOutdated,
    ''' which uses the stored ones. ConvertTBOToDate rounds the offset with CInt, to the nearest
    ''' whole value with ties to even.
    ''' </summary>
    Private Function ConvertDateToTBO(ByVal dDate As Date) As Single
        ConvertDateToTBO = moDP.ConvertDateToTBO(dDate, CType(moDP, CNSDPBase).Periodicity, CType(moDP, CNSDPBase).Compression)
    End Function

    Private Function ConvertTBOToDate(ByVal fTBO As Single) As Date
        ConvertTBOToDate = moDP.ConvertTBOToDate(CInt(fTBO), CType(moDP, CNSDPBase).Periodicity, CType(moDP, CNSDPBase).Compression)
    End Function

    ''' <summary>
    ''' Builds a contrasting handle colour. Masking with 16777215 (&amp;HFFFFFF) keeps the low 24
    ''' bits, and each byte becomes 255 if under 128 and 0 otherwise. All-zero results set the byte
    ''' named blue to 255, all-255 results set the byte named red to 64. The byte read from bits
    ''' 16–23 is written to bits 0–7 and vice versa, with alpha forced on. Example: background 0
    ''' gives &amp;HFFFFFF40; background &amp;HFFFFFF gives &amp;HFFFF0000.
    ''' </summary>
    Private Function HighLightColor(ByVal lColor As Integer) As Integer
        Dim lRed As Integer
        Dim lGreen As Integer
        Dim lBlue As Integer

        lColor = lColor And 16777215

        lRed = (lColor \ &H10000 Mod &H100)
        lGreen = (lColor \ &H100 Mod &H100)
        lBlue = (lColor \ 1 Mod &H100)

        lBlue = IIf(lBlue < 128, 255, 0)
        lGreen = IIf(lGreen < 128, 255, 0)
        lRed = IIf(lRed < 128, 255, 0)

        If (lRed = 0 And lGreen = 0 And lBlue = 0) Then
            lBlue = 255
        ElseIf (lBlue = 255 And lGreen = 255 And lRed = 255) Then
            lRed = 64
        End If

        HighLightColor = &HFF000000 + lBlue * &H10000 + lGreen * &H100 + lRed
    End Function

    'PURPOSE: Return true if point lies on a segment defined by two endpoints.
    Private Function PointOnSegment(ByVal x As Single, ByVal y As Single, ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single, ByVal fTolerance As Single) As Boolean
        ' A zero-length segment matches only its exact point. Otherwise the point must lie in the
        ' segment's bounding box widened by the tolerance and within that distance of the infinite
        ' line. Example: segment (0,0)–(10,0) with tolerance 4 accepts (5,3) at distance 3, and
        ' also (13,0), past the end but inside the widened box.
        Dim fDist As Single

        If ((x0 = x1) And (y0 = y1)) Then
            Return (x = x0 And y = y0)
        End If

        If (x >= Math.Min(x0, x1) - fTolerance And x <= Math.Max(x0, x1) + fTolerance) And (y >= Math.Min(y0, y1) - fTolerance And y <= Math.Max(y0, y1) + fTolerance) Then
            fDist = Math.Abs(((y0 - y1) * x + (x1 - x0) * y + (x0 * y1 - x1 * y0)) / System.Math.Sqrt(CDbl((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0))))
            Return (fDist <= fTolerance)
        Else
            Return False
        End If
    End Function

    'PURPOSE: Return True if point (fx, fy) is inside the triangle given by its three vertex
    Friend Function PointInsideTriangle(ByVal fX As Single, ByVal fY As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single) As Boolean

        ' Cross products tell which side of each edge the point lies on; inside means all three
        ' share one sign, whichever order the vertices run in. A point exactly on an edge gives 0
        ' and is reported outside, which DoSelection covers with PointOnSegment.
        Dim fs1 As Single = (fY - fY1) * (fX2 - fX1) - (fX - fX1) * (fY2 - fY1)
        Dim fs2 As Single = (fY - fY3) * (fX1 - fX3) - (fX - fX3) * (fY1 - fY3)
        Dim fs3 As Single = (fY - fY2) * (fX3 - fX2) - (fX - fX2) * (fY3 - fY2)
        If (fs1 * fs3 > 0 And fs3 * fs2 > 0) Then
            PointInsideTriangle = True
        Else
            PointInsideTriangle = False
        End If
    End Function

    ''' <summary>
    ''' Recalculates exits for the active stops. Long and reinforcing long enter long, everything
    ''' else short, at the bar holding the apex and at that bar's close. Each enabled stop gets its
    ''' default parameters and calculates from the next bar, with the exit bar capped at the last
    ''' record. Each enabled stop then receives a new signal set with the entry and the exit bar
    ''' left in tExitInfo after the first loop.
    ''' </summary>
    Private Sub RunStops()
        Dim nSignal As enuSignals
        Dim nRec As Integer
        Dim oStopInfo As CStopsInfo
        Dim tExitInfo As INSStops.TypeExitInfo

        If moDP Is Nothing Then Exit Sub

        If mtSettings.nSignal = enuSignals.enuSignalsLong OrElse _
           mtSettings.nSignal = enuSignals.enuSignalsReinforcingLong Then

            nSignal = enuSignals.enuSignalsLong
        Else
            nSignal = enuSignals.enuSignalsShort
        End If

        'Find index of record at x coordinate
        nRec = moDP.FindRecordByTBO(CInt(mfX1))
        ' A negative index means the apex bar is not in the data, and the previous signal sets
        ' stay. tExitInfo starts at its default, so the next line sets its exit bar to the last
        ' record index, e.g. 499 for 500 records.
        If nRec < 0 Then Exit Sub

        'Calculate each stop starting with the bar the signal occurs
        If (tExitInfo.nExitBar <= 0) Then tExitInfo.nExitBar = CType(moDP, CNSDPBase).NumRec - 1

        For Each oStopInfo In mcolStops.Values
            If oStopInfo.bEnabled Then
                ' Parameters are reapplied on every run because one stop instance serves all runs
                ' and SetStopParams also resets its line defaults.
                SetStopParams(oStopInfo.oStop, oStopInfo.afDefParam)
                ' The entry price is the close of the signal bar and the calculation starts one
                ' bar later; the first argument tells the stop whether the position is long.
                Call oStopInfo.oStop.CalculateExit(nSignal = enuSignals.enuSignalsLong, CType(moDP, CNSDPBase), _
                                                   New VTIndi110.CIndicatorLib(), nRec + 1, CType(moDP, CNSDPBase).Close(nRec), False, _
                                                   Nothing, Nothing, tExitInfo)
                ' Keeps the exit on an existing bar. Example: 500 records and a computed exit at
                ' 520 become 499.
                If tExitInfo.nExitBar >= CType(moDP, CNSDPBase).NumRec Then _
                    tExitInfo.nExitBar = CType(moDP, CNSDPBase).NumRec - 1
            End If
        Next

        'Now assign a BUY/SELL signal collection to set from nRecord to nExitBar
        'So any plot is not triggered, unless it is two bars away from nExitBar
        'The last sub-signal is the exit, so the plots will not trigger as well
        'This allows otherIndicators (ADL) and Plots to operate without artifacts (allows for now and +1 gap)
        For Each oStopInfo In mcolStops.Values
            If oStopInfo.bEnabled Then
                ' A new signal set per run means DrawStop never sees signals from an earlier
                ' position.
                oStopInfo.oSignals = New CSignals
                ' Signals are added only when the exit is not before the entry bar; otherwise the
                ' set stays empty and DrawStop skips the stop.
                If tExitInfo.nExitBar >= nRec Then
                    Call CType(oStopInfo.oSignals, CSignalsBase).AddSignal(nSignal, CType(moDP, CNSDPBase).Close(nRec), nRec)
                    Call CType(oStopInfo.oSignals, CSignalsBase).AddSignal(enuSignals.enuSignalsExit, tExitInfo.nExitBar)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies the first NumParameters values of afParam into the stop, so the array needs at least
    ''' that many elements (InitStopParameters sizes it exactly). Line colours and styles are reset
    ''' to the stop's defaults and widths to 1.
    ''' </summary>
    Private Sub SetStopParams(ByVal oStop As CStopBase, ByVal afParam As Single())
        Dim n As Integer

        For n = 0 To CType(oStop, CPlottableBase).NumParameters - 1
            CType(oStop, CPlottableBase).ParameterValue(n) = afParam(n)
        Next n

        For n = 0 To CType(oStop, CPlottableBase).NumLines - 1
            CType(oStop, CPlottableBase).LineColor(n) = CType(oStop, CPlottableBase).LineColorDefault(n)
            CType(oStop, CPlottableBase).LineStyle(n) = CType(oStop, CPlottableBase).LineStyleDefault(n)
            CType(oStop, CPlottableBase).LineWidth(n) = 1
        Next
    End Sub

    ''' <summary>
    ''' Plots every enabled stop into the system plot, creating that plot on first use and calling
    ''' Terminate(True) on it before later replots, then draws the child graphs. The Static flag,
    ''' one per instance, makes a nested call during this work return at once.
    ''' </summary>
    Private Sub DrawStops(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Static bReentry As Boolean

        If bReentry Then Exit Sub

        Try
            Dim oStopInfo As CStopsInfo
            Dim oGraph As IOTGraph

            bReentry = True

            ' Exit Sub inside Try still runs Finally, so the re-entry flag is cleared on this path
            ' too.
            If mcolStops.Count = 0 Then Exit Sub

            If moPlot Is Nothing Then
                ' create system plot
                moPlot = moGraphManager.CreateSystemPlot( _
                            moDP, _
                            CType(moDP, CNSDPBase).Periodicity, _
                            CType(moDP, CNSDPBase).Compression, _
                            "", _
                            "CSignalWithStops", _
                            enuPlotType.enuPlotTypeStops, _
                            "CSignalWithStops", _
                            Me)
                ' The new plot is set up with this object as its parent, the provider's timeframe
                ' and no chart zone, and is named after this class.
                moPlot.Terminate(False)
                moPlot.ProgID = "CSignalWithStops"
                moPlot.Initialize(Me, moDP, _
                    CType(moDP, CNSDPBase).Periodicity, _
                    CType(moDP, CNSDPBase).Compression, _
                    "", _
                enuPlotType.enuPlotTypeStops, enuPCDChartZone.enuChartZoneNone)
                moPlot.Name = "CSignalWithStops"
            Else
                moPlot.Terminate(True)
            End If

            For Each oStopInfo In mcolStops.Values
                If oStopInfo.bEnabled Then DrawStop(oStopInfo)
            Next

            ' Children are drawn after the stops with the same rectangle and record range Draw
            ' received.
            For Each oGraph In mcolGraphs.Values
                oGraph.Draw(fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
            Next

        Finally
            bReentry = False
        End Try
    End Sub

    ''' <summary>
    ''' Nothing to plot until RunStops has given this stop a non-empty signal set.
    ''' </summary>
    Private Sub DrawStop(ByRef oStopInfo As CStopsInfo)
        If oStopInfo.oSignals Is Nothing Then Exit Sub
        If oStopInfo.oSignals.NumberOfSignals = 0 Then Exit Sub

        Call oStopInfo.oStop.Plot(CType(moDP, CNSDPBase), oStopInfo.oSignals, New VTIndi110.CIndicatorLib(), moPlot, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Asks the manager to remove the stops plot if one was created.
    ''' </summary>
    Private Sub DeleteStopsPlots()
        If moPlot Is Nothing Then Exit Sub

        moGraphManager.DeleteSystemPlot(moPlot)
    End Sub

    'PURPOSE: do we need to create stops tables, parameter tables
    Private Function CreateAllTables() As Boolean
        ' Ensures both tables exist with their columns. Returns True only when the stops table was
        ' given its columns here, which UpdateStops reads as newly created and answers by adding
        ' every registered stop with its defaults.
        Dim bCreatedStops As Boolean

        If mdtStops Is Nothing Then mdtStops = New DataTable("Stops")

        If mdtStops.Columns.Count = 0 Then
            Call CreateStopsTable()
            bCreatedStops = True
        End If

        If mdtParameters Is Nothing Then mdtParameters = New DataTable("Parameters")

        If mdtParameters.Columns.Count = 0 Then
            Call CreateParametersTable()
        End If

        Return bCreatedStops

    End Function

    ''' <summary>
    ''' Six non-null columns keyed by Stop, so each stop name may appear once; adding a second row
    ''' with the same name raises a ConstraintException.
    ''' </summary>
    Private Sub CreateStopsTable()
        Dim atcTmp1(5) As DataColumn
        Dim atcTmp2(0) As DataColumn
        Dim atc() As DataColumn
        Dim atcPK() As DataColumn
        Dim i As Integer

        atcTmp1(0) = New DataColumn("Stop", GetType(String))
        atcTmp1(1) = New DataColumn("Enabled", GetType(Boolean))
        atcTmp1(2) = New DataColumn("Optimize", GetType(Boolean))
        atcTmp1(3) = New DataColumn("Unit", GetType(Integer))
        atcTmp1(4) = New DataColumn("ClosePrices", GetType(Boolean))
        atcTmp1(5) = New DataColumn("EntryCalcOption", GetType(Integer))

        atc = atcTmp1
        'create primary keys
        atcTmp2(0) = atcTmp1(0)
        atcPK = atcTmp2

        For i = 0 To atc.Length - 1
            atc(i).AllowDBNull = False
            mdtStops.Columns.Add(atc(i))
        Next

        mdtStops.PrimaryKey = atcPK

    End Sub

    ''' <summary>
    ''' Eight non-null columns keyed by Stop and Parameter together, one row per parameter index of
    ''' each stop.
    ''' </summary>
    Private Sub CreateParametersTable()
        Dim atcTmp1(7) As DataColumn
        Dim atcTmp2(1) As DataColumn
        Dim atc() As DataColumn
        Dim atcPK() As DataColumn
        Dim i As Integer

        atcTmp1(0) = New DataColumn("Stop", GetType(String))
        atcTmp1(1) = New DataColumn("Parameter", GetType(Integer))
        atcTmp1(2) = New DataColumn("ParameterName", GetType(String))
        atcTmp1(3) = New DataColumn("Optimize", GetType(Boolean))
        atcTmp1(4) = New DataColumn("MinValue", GetType(Single))
        atcTmp1(5) = New DataColumn("MaxValue", GetType(Single))
        atcTmp1(6) = New DataColumn("Increment", GetType(Single))
        atcTmp1(7) = New DataColumn("DefaultValue", GetType(Single))

        atc = atcTmp1
        'primary key
        atcTmp2(0) = atcTmp1(0)
        atcTmp2(1) = atcTmp1(1)
        atcPK = atcTmp2

        For i = 0 To atc.Length - 1
            atc(i).AllowDBNull = False
            mdtParameters.Columns.Add(atc(i))
        Next

        mdtParameters.PrimaryKey = atcPK


    End Sub

    'PURPOSE: make changes to stops, plot types and reporting
    '           name could change
    '           new names could have been added
    Private Function UpdateStops(ByVal bNewlyCreating As Boolean) As Boolean
        ' Reconciles the tables with the stops registered in gcolAllStops. For existing data it
        ' first drops stops no longer registered with their parameters, then rebuilds a stop's
        ' parameter rows when their count differs from its NumParameters. Every registered stop
        ' missing from the table is then added, disabled for existing data; for newly created
        ' tables every stop is added, enabled only for the two names compared below.
        ' Position-based stops are neither added nor count-checked. Returns True when anything
        ' changed.
        Dim drTmp() As DataRow
        Dim bUpdated As Boolean
        Dim bAdd As Boolean
        Dim dvStops As DataView
        Dim dvParameters As DataView
        Dim n As Integer
        Dim nStopRow As Integer
        Dim oStop As CStopBase
        Dim drStop As DataRow
        Dim sMsg As String
        Dim sStopName As String
        Dim sProgID As String
        Dim i As Integer
        Dim j As Integer

        '-- to coding changes, the stop names in the data may not be part
        '   of the list anymore

        If Not bNewlyCreating Then
            For i = 0 To mdtStops.Rows.Count - 1
                drStop = mdtStops.Rows(i)
                sStopName = drStop("Stop")

                If Not gcolAllStops.ContainsKey(sStopName) Then
                    Log("Deleting stop: '" & sStopName & "'")
                    ' Delete marks the row; AcceptChanges after the loop removes the marked stop
                    ' and parameter rows for good.
                    drStop.Delete()
                    drTmp = mdtParameters.Select("Stop='" & SQLFixup(sStopName) & "'")
                    For n = 0 To drTmp.Length - 1
                        drTmp(n).Delete()
                    Next
                    bUpdated = True
                End If
            Next
            mdtStops.AcceptChanges()
            mdtParameters.AcceptChanges()
        End If

        dvStops = New DataView(mdtStops)
        dvStops.Sort = "Stop"
        ' Sorted on Stop so Find below can look a name up; Find returns −1 when it is absent.
        dvStops.RowStateFilter = DataViewRowState.CurrentRows
        dvParameters = New DataView(mdtParameters)

        '-- if count of parameters in table don't match stop, re-add parameters
        If Not bNewlyCreating Then

            For nStopRow = 0 To mdtStops.Rows.Count - 1

                sStopName = mdtStops.Rows(nStopRow)("Stop")
                ' Names that are not registered were removed above, so this lookup finds every
                ' remaining row.
                sProgID = gcolAllStops(sStopName)
                oStop = CVotingEngineLib.CreateStopObject(sProgID)

                If Not oStop.PositionBased Then
                    dvParameters.RowFilter = "Stop='" & SQLFixup(sStopName) & "'"

                    ' A stop whose parameter rows are missing or extra gets all its rows rebuilt
                    ' from the stop's own current values, replacing any edited ones for that stop.
                    If dvParameters.Count <> CType(oStop, CPlottableBase).NumParameters Then
                        '-- number of parameters don't match
                        sMsg = TL("Mismatch between number of parameters (%1) in table, and in the stop (%2). Re-adding parameters for: %3", dvParameters.Count, CType(oStop, CPlottableBase).NumParameters, sStopName)
                        Log(sMsg)
                        AddStopParametersToTable(oStop, sStopName)
                        bUpdated = True
                    End If
                End If

                ' Each temporary stop object is disposed once it has been inspected.
                CType(oStop, CPlottableBase).Dispose()
            Next

        End If



        'Create new entries if any.
        For i = 0 To gcolAllStops.Count - 1

            sStopName = gcolAllStops.GetKey(i)
            sProgID = gcolAllStops.GetByIndex(i)
            oStop = CVotingEngineLib.CreateStopObject(sProgID)

            If Not oStop.PositionBased Then

                If bNewlyCreating Then
                    ' A case-insensitive comparison of the stop's Name decides which stops start
                    ' enabled in a new table.
                    bAdd = (bNewlyCreating And _
                           (StrComp(CType(oStop, CPlottableBase).Name, "Fixed Loss Stop", CompareMethod.Text) = 0 Or _
                            StrComp(CType(oStop, CPlottableBase).Name, "Eights Stop", CompareMethod.Text) = 0))
                    AddStopToTable(oStop, bAdd)
                    AddStopParametersToTable(oStop, CType(oStop, CPlottableBase).Name)
                    bUpdated = True
                Else
                    j = dvStops.Find(sStopName)

                    If j < 0 Then

                        AddStopToTable(oStop, bNewlyCreating)
                        AddStopParametersToTable(oStop, CType(oStop, CPlottableBase).Name)
                        bUpdated = True

                    End If
                End If

            End If

            CType(oStop, CPlottableBase).Dispose()

        Next

        Return bUpdated

    End Function

    ''' <summary>
    ''' Runs when scripts change or are deleted: ensures the tables exist and reconciles them with
    ''' the current registry. mcolStops is rebuilt from the result the next time InitStops runs.
    ''' </summary>
    Private Sub UpdateSingleStopsCausedByVBA()
        Dim bCreated As Boolean

        bCreated = CreateAllTables()

        UpdateStops(bCreated)
    End Sub


    ''' <summary>
    ''' Replaces any row for this stop with one built from the stop object's current unit,
    ''' close-price flag and entry calculation option, with Optimize False.
    ''' </summary>
    Private Sub AddStopToTable(ByVal oStop As CStopBase, ByVal bEnable As Boolean)
        Dim drTmp() As DataRow = mdtStops.Select("Stop='" & SQLFixup(CType(oStop, CPlottableBase).Name) & "'")
        Dim drNew As DataRow
        Dim lIdx As Integer

        'Delete any old versions of this stop
        For lIdx = 0 To drTmp.Length - 1
            drTmp(lIdx).Delete()
        Next
        drNew = mdtStops.NewRow()
        drNew("Stop") = SQLFixup(CType(oStop, CPlottableBase).Name)
        drNew("Enabled") = bEnable
        drNew("Optimize") = False
        drNew("Unit") = oStop.Unit
        drNew("ClosePrices") = oStop.UseClosePrice
        drNew("EntryCalcOption") = oStop.EntryCalcOption
        mdtStops.Rows.Add(drNew)
    End Sub

    ''' <summary>
    ''' Replaces this stop's parameter rows with one row per index 0..NumParameters−1 taken from the
    ''' stop's names, optimize flags and ranges; numeric values go through NumericToUS. Example: a
    ''' stop with 2 parameters gets rows 0 and 1.
    ''' </summary>
    Private Sub AddStopParametersToTable(ByVal oStop As CStopBase, ByVal sName As String)
        Dim lIdx As Integer
        Dim drTmp() As DataRow = mdtParameters.Select("Stop='" & SQLFixup(CType(oStop, CPlottableBase).Name) & "'")
        Dim drNew As DataRow
        Dim nParam As Integer

        'Delete any old versions of these parameters
        For lIdx = 0 To drTmp.Length - 1
            drTmp(lIdx).Delete()
        Next

        For nParam = 0 To CType(oStop, CPlottableBase).NumParameters - 1
            drNew = mdtParameters.NewRow()
            drNew("Stop") = SQLFixup(CType(oStop, CPlottableBase).Name)
            drNew("Parameter") = nParam
            drNew("ParameterName") = SQLFixup(CType(oStop, CPlottableBase).ParameterName(nParam))
            drNew("Optimize") = CType(oStop, CPlottableBase).ParameterOptimized(nParam)
            drNew("MinValue") = NumericToUS(CType(oStop, CPlottableBase).ParameterMinValue(nParam))
            drNew("MaxValue") = NumericToUS(CType(oStop, CPlottableBase).ParameterMaxValue(nParam))
            drNew("Increment") = NumericToUS(CType(oStop, CPlottableBase).ParameterIncrementValue(nParam))
            drNew("DefaultValue") = NumericToUS(CType(oStop, CPlottableBase).ParameterFixedValue(nParam))
            mdtParameters.Rows.Add(drNew)
        Next
    End Sub

    ''' <summary>
    ''' Deserializes the stops table and then the parameters table from the reader's underlying
    ''' stream, starting right after the signal fields; the order must match SaveStops.
    ''' </summary>
    Private Sub LoadStops(ByVal oReader As BinaryReader, ByRef dtStops As DataTable, ByRef dtParameters As DataTable)
        Dim obj As CBinaryDataTable
        Dim oStream As System.IO.Stream

        oStream = oReader.BaseStream()
        obj = CBinaryDataTable.Deserialize(oStream)
        dtStops = obj.DataTable

        oStream = oReader.BaseStream
        obj = CBinaryDataTable.Deserialize(oStream)
        dtParameters = obj.DataTable

    End Sub


    ''' <summary>
    ''' Serializes the stops table and then the parameters table with BinaryFormatter, each wrapped
    ''' in CBinaryDataTable, straight onto the writer's stream after the signal fields.
    ''' </summary>
    Private Sub SaveStops(ByVal oWriter As BinaryWriter, ByVal dtStops As DataTable, ByVal dtParameters As DataTable)
        Dim obj As New CBinaryDataTable(dtStops)
        Dim formatter As New Binary.BinaryFormatter

        formatter.Serialize(oWriter.BaseStream, obj)

        obj = New CBinaryDataTable(dtParameters)
        formatter.Serialize(oWriter.BaseStream, obj)

    End Sub

    ''' <summary>
    ''' Rebuilds the active stop list. The old plot is released and the list cleared, and the tables
    ''' are related first when asked. Each enabled row whose name is registered yields a configured
    ''' stop keyed by its Name; unregistered names are skipped. Two rows producing the same Name
    ''' would make SortedList.Add throw.
    ''' </summary>
    Private Sub InitStops(ByVal bConnectTables As Boolean)
        Dim idxStop As Integer
        Dim oStop As CStopBase
        Dim oStopInfo As CStopsInfo
        Dim sStopName As String
        Dim sProgID As String

        TerminateStops()

        If bConnectTables Then
            mdsData = CADOConnection.ConnectTables("Parameters", mdtStops, "Stop", mdtParameters, "Stop")
        End If

        ' Row count plus 2 is only an initial capacity; the list grows when needed.
        mcolStops = New SortedList(mdtStops.Rows.Count + 2)

        For idxStop = 0 To mdtStops.Rows.Count - 1

            ' Disabled rows produce no stop object at all, so they are neither run nor plotted.
            If CBool(mdtStops.Rows(idxStop)("Enabled")) Then
                sStopName = mdtStops.Rows(idxStop)("Stop")

                If gcolAllStops.Contains(sStopName) Then
                    sProgID = gcolAllStops(sStopName)
                    InitStop(mdtStops.Rows(idxStop), sProgID, oStop, oStopInfo)
                    mcolStops.Add(CType(oStop, CPlottableBase).Name, oStopInfo)
                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' Creates the stop from its registered ProgID, applies the row's unit, close-price flag and
    ''' entry calculation option, and loads its parameters from the related child rows.
    ''' </summary>
    Private Sub InitStop(ByVal drStop As DataRow, ByVal sProgID As String, ByRef oStop As CStopBase, ByRef oStopInfo As CStopsInfo)
        '-- create the actual stop instance
        oStop = CVotingEngineLib.CreateStopObject(sProgID)
        oStop.Unit = CInt(drStop("Unit"))
        oStop.UseClosePrice = CBool(drStop("ClosePrices"))
        oStop.EntryCalcOption = CType(drStop("EntryCalcOption"), INSStops.enuEntryCalcOptions)

        '-- initialize info helper class
        oStopInfo = New CStopsInfo(oStop)

        oStopInfo.bEnabled = CBool(drStop("Enabled"))
        oStopInfo.bOptimize = CBool(drStop("Optimize"))

        InitStopParameters(oStopInfo, drStop.GetChildRows("Parameters"))

    End Sub

    ''' <summary>
    ''' Sizes every parameter array to NumParameters and fills it from the child rows by position,
    ''' so row n must hold parameter n and at least NumParameters rows must exist; UpdateStops
    ''' rebuilds a non-position-based stop's rows when their count differs. With 0 parameters, ReDim
    ''' to −1 gives empty arrays.
    ''' </summary>
    Private Sub InitStopParameters(ByRef oStopInfo As CStopsInfo, ByVal oRows As DataRow())
        Dim nMax As Integer
        Dim n As Integer

        nMax = CType(oStopInfo.oStop, CPlottableBase).NumParameters

        ReDim oStopInfo.abOptimize(nMax - 1)
        ReDim oStopInfo.afDefParam(nMax - 1)
        ReDim oStopInfo.afOptParam(nMax - 1)
        ReDim oStopInfo.afMinParam(nMax - 1)
        ReDim oStopInfo.afMaxParam(nMax - 1)
        ReDim oStopInfo.afIncParam(nMax - 1)

        For n = 0 To nMax - 1
            oStopInfo.abOptimize(n) = CBool(oRows(n)("Optimize"))
            oStopInfo.afDefParam(n) = CSng(oRows(n)("DefaultValue"))
            oStopInfo.afMinParam(n) = CSng(oRows(n)("MinValue"))
            oStopInfo.afMaxParam(n) = CSng(oRows(n)("MaxValue"))
            oStopInfo.afIncParam(n) = CSng(oRows(n)("Increment"))
        Next

    End Sub


    ''' <summary>
    ''' Releases the stops plot through the manager and forgets it, so DrawStops creates a fresh
    ''' one, then clears the stop list if it exists.
    ''' </summary>
    Private Sub TerminateStops()

        If Not moPlot Is Nothing Then
            moGraphManager.DeleteSystemPlot(moPlot)
            moPlot = Nothing
        End If

        If mcolStops Is Nothing Then Exit Sub

        mcolStops.Clear()

    End Sub

#End Region

#Region " IOTVBAScriptNotify "
    ''' <summary>
    ''' Fixed name this object reports to the script notification host.
    ''' </summary>
    Public ReadOnly Property VBAScriptNotifyName() As String Implements IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            Const sPROCEDURE As String = "VBAScriptNotifyName"

            Dim sNativeStackTrace As String = String.Empty

            Try
                Return "CSignalWithStops"

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
    End Property

    Public Property VBAScriptNotifyUniqueID() As Integer Implements IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Const sPROCEDURE As String = "VBAScriptNotifyUniqueID"

            Dim sNativeStackTrace As String = String.Empty

            Try
                Return mnVBAScriptUniqueID

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
        Set(ByVal nVBAScriptUniqueID As Integer)
            mnVBAScriptUniqueID = nVBAScriptUniqueID
        End Set
    End Property

    Public ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Const sPROCEDURE As String = "VBAScriptNotifyPriority"

            Dim sNativeStackTrace As String = String.Empty

            Try
                'COMMENT: This must be enumNotifyPriority.enumNotifyPriority_GRAPHMANAGER
                '         so that the menu list is updated prior to this being called

                Return enumNotifyPriority.enuHighest2

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Any deleted script triggers a full table reconciliation; the type and ProgID are not
    ''' consulted.
    ''' </summary>
    Public Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String) Implements IOTVBAScriptNotify.VBAScriptDeleted
        Const sPROCEDURE As String = "VBAScriptDeleted"

        Dim sNativeStackTrace As String = String.Empty

        Try
            UpdateSingleStopsCausedByVBA()

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Changed scripts trigger the same reconciliation, whatever was changed.
    ''' </summary>
    Public Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String) Implements IOTVBAScriptNotify.VBAScriptChanged
        Const sPROCEDURE As String = "VBAScriptChanged"

        Dim sNativeStackTrace As String = String.Empty

        Try
            UpdateSingleStopsCausedByVBA()

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub VBAScriptChangedFinalCall() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall
        Const sPROCEDURE As String = "VBAScriptChangedFinalCall"

        Dim sNativeStackTrace As String = String.Empty

        Try
            'intentionally do nothing here

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub DelegatesUpdated(ByVal nType As enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated
        Const sPROCEDURE As String = "DelegatesUpdated"

        Dim sNativeStackTrace As String = String.Empty

        Try
            'COMMENT: ignore this - the derived drawing objects don't re-implement the delegates.
            '         that is only done in the base graph class in the engine project.

            Exit Sub

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStackTrace, False)
        End Try
    End Sub

#End Region

End Class
