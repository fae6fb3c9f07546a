' Holds one chart overlay whose kind (text, signals, calculated series, polylines, histograms,
' trendlines, boxes, a value scale, multi-line shapes, vertical markers, ellipses or arrows) is
' set by the last Initialize* routine called; that routine copies the caller's arrays and style
' into fields. Initialize must supply the drawing surface before Draw has any effect. Draw sets
' the pen, then DrawPlotObj gets a coordinate scale from SetCurrentScale and dispatches on mnType.
' A scale this object creates is held in mlDrawScale and destroyed on the next draw or in
' Terminate. Mouse handlers hit-test against the last draw's scale and set mbSelected, which adds
' selection marks.
Option Compare Text
Option Strict Off
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex.modGraphUtils

''' <summary>
''' ComClassAttribute exposes the class to COM under these fixed class and interface identifiers, so
''' COM clients bind to them; changing either value breaks clients already registered against the
''' old ones.
''' </summary>
<ComClass("B585FF47-EF53-4BF7-AA51-2C3E9BA750E5", "4C02DBC7-F67B-4C8C-822C-FC1DECC1641A")> _
Public Class CSystemPlotObj
    Inherits ZenveLor.CGraphBase

    ''' <summary>
    ''' One value-scale label built by GetScaleLabels and AddLabel, positioned by CalcLabel and
    ''' drawn by DrawFullScale.
    ''' </summary>
    Private Structure TypeLabel
        ''' <summary>
        ''' Value in the scale's user units at which the label and its optional grid line sit;
        ''' AddLabel keeps the array sorted ascending on this field and refuses duplicates of it.
        ''' </summary>
        Dim fValue As Single
        ''' <summary>
        ''' Text shown; when AddLabel receives an empty string it stores FormatNumber_Renamed of
        ''' fValue here instead.
        ''' </summary>
        Dim sLabel As String
        ''' <summary>
        ''' Colour of the horizontal grid line drawn across the plot area for this label; the label
        ''' text itself uses mlColorScaleText.
        ''' </summary>
        Dim lColor As Integer
        ''' <summary>
        ''' True when DrawFullScale should also draw a grid line; GetScaleLabels clears it for
        ''' labels lying exactly at the scale minimum or maximum.
        ''' </summary>
        Dim bLine As Boolean
        ''' <summary>
        ''' Alignment chosen by CalcLabel: vertically centred normally, top- or bottom-anchored when
        ''' the label would stick out of the scale.
        ''' </summary>
        Dim nFormat As ZenveLor.enuTextFormat
        ''' <summary>
        ''' Device-pixel extent of the label, filled by CalcLabel; GetScaleLabels compares these
        ''' between neighbours to drop labels that would overlap.
        ''' </summary>
        Dim fTop As Single
        Dim fBottom As Single
    End Structure

    ''' <summary>
    ''' Fraction of the min-to-max range added above and below when a scale is created, so extreme
    ''' values don't sit on the zone edge; for min 90 and max 110 the pad is 0.2 and the scale spans
    ''' 89.8 to 110.2.
    ''' </summary>
    Private Const SCALEADJUST As Single = 0.01
    ''' <summary>
    ''' The most negative Single value, used as a no-value marker: histogram bars skip it and
    ''' GetLineValue reports False when the value found equals it.
    ''' </summary>
    Private Const FLRVALUE As Single = -3.4028235E+38

    ''' <summary>
    ''' Drawing surface passed to Initialize and released in Terminate; Draw exits and
    ''' MouseSelection reports no hit while it is Nothing.
    ''' </summary>
    Private moPicture As ZenveLor.IOTPicture
    Private msName As String
    ''' <summary>
    ''' Kinds of overlay; each Initialize* routine sets one of these, and the *WithColors variants
    ''' set the plain kind first (through the routine they call) and then overwrite it. No routine
    ''' here assigns enuHeatMap; it can only arrive through PlotObjType, yet DrawPlotObj and
    ''' MouseSelection handle it alongside the calculated kinds.
    ''' </summary>
    Friend Enum enuPlotObjType
        enuText = 0
        enuSignal = 1
        enuCalculated = 2
        enuCalculatedWithColors = 3
        enuHeatMap = 4
        enuPolyline = 5
        enuPolylineWithColors = 6
        enuTrendline = 7
        enuScale = 8
        enuHistogram = 9
        enuHistogramWithColors = 10
        enuEngulfRect = 11
        enuMultiPolyLine = 12
        enuVerticalMarker = 13
        enuEllipse = 14
        enuArrow = 15
    End Enum
    ''' <summary>
    ''' Current kind; DrawPlotObj, MouseSelection and GetLineValue all branch on it, so it must
    ''' match whichever arrays were last filled.
    ''' </summary>
    Private mnType As enuPlotObjType

    ''' <summary>
    ''' Chart zone in which this object's own scale is created and, for arrows and signals, whether
    ''' the price-plot pixel offsets are applied.
    ''' </summary>
    Private mnGraphZone As ZenveLor.enuPCDChartZone
    ''' <summary>
    ''' Price and volume values make SetCurrentScale reuse the chart's existing scale for that plot;
    ''' any other value makes it build a private scale from the min/max arrays.
    ''' </summary>
    Private mnPlotScale As ZenveLor.enuPlotScale

    ''' <summary>
    ''' Line colour for single-colour kinds and the outline argument for arrows; DrawArrow forces
    ''' its top byte on each draw.
    ''' </summary>
    Private mlColor As Integer
    ''' <summary>
    ''' Colour of the label text drawn by DrawFullScale; set only by InitializeScale.
    ''' </summary>
    Private mlColorScaleText As Integer
    Private mnLineStyle As ZenveLor.enuLineStyle
    Private mnLineWidth As Short
    Private msText As String

    ''' <summary>
    ''' Nonzero only while a scale created by SetCurrentScale exists; that is the only scale this
    ''' object ever destroys, so a reused price or volume scale in mlCurrentScale is left alone.
    ''' </summary>
    Private mlDrawScale As Integer       ' Scale used for remembering previous scale for terminate
    ''' <summary>
    ''' Scale every coordinate conversion in drawing and hit testing goes through; hit tests
    ''' therefore use whatever scale the most recent Draw left here, which is 0 before any draw.
    ''' </summary>
    Private mlCurrentScale As Integer    ' Scale used for drawing

    ''' <summary>
    ''' Opaque value for callers, stored and returned unchanged by SetTag and GetTag.
    ''' </summary>
    Private mvTag As Object
    ''' <summary>
    ''' Record count given to InitializeTrendline; Draw skips a trendline when the view ends at or
    ''' past this count.
    ''' </summary>
    Private mnNumRec As Integer
    ''' <summary>
    ''' Shared coordinate slots reused by kinds: text and vertical markers keep their record in
    ''' mfX1, trendlines and boxes keep both ends in mfX1..mfY2, ellipses and arrows keep their
    ''' centre or tip in mfX1 and mfY1.
    ''' </summary>
    Private mfX1 As Single
    Private mfX2 As Single
    Private mfY1 As Single
    Private mfY2 As Single
    ''' <summary>
    ''' Ellipse radius in device pixels; it is turned into user units on every draw and hit test, so
    ''' the ellipse keeps its pixel size when zooming.
    ''' </summary>
    Private mfRadius As Single

    ''' <summary>
    ''' Number of entries of manSignals, mafX2 and mafY2 that the signal branch draws.
    ''' </summary>
    Private mnNumSignals As Integer
    Private manSignals() As ZenveLor.enuSignals
    ''' <summary>
    ''' Multi-polyline coordinates, one row per line and one column per point; only the first
    ''' manNumPoints(row) columns of a row are read.
    ''' </summary>
    Private mafX(,) As Single
    Private mafY(,) As Single
    ''' <summary>
    ''' X positions for signals, calculated series, histograms and polylines; calculated and
    ''' histogram kinds hold only their own slice, indexed by record minus mnStartRec.
    ''' </summary>
    Private mafX2() As Single
    Private mafY2() As Single

    Private mafTBO() As Single
    ''' <summary>
    ''' Absolute record range the object covers; DrawPlotObj and DrawMultiPolyLine exit when the
    ''' view lies wholly outside it, and record-to-index conversions subtract mnStartRec.
    ''' </summary>
    Private mnStartRec As Integer
    Private mnEndRec As Integer
    Private mnNumPoints As Integer
    ''' <summary>
    ''' Base value histogram bars start from; bars and selection marks are skipped when it equals
    ''' FLRVALUE or is NaN.
    ''' </summary>
    Private mfLevel As Single
    ''' <summary>
    ''' Lets assembly code read or overwrite the kind; setting it does not reload any arrays, so the
    ''' new kind must fit the data already stored.
    ''' </summary>
    Friend Property PlotObjType() As enuPlotObjType
        Get
            PlotObjType = mnType
        End Get
        Set(ByVal Value As enuPlotObjType)
            mnType = Value
        End Set
    End Property
    ''' <summary>
    ''' Y values paired with mafX2 for calculated, histogram and polyline kinds; GetLineValue reads
    ''' it for every kind except trendline and multi-polyline.
    ''' </summary>
    Private mafValue() As Single
    Private mnDirection As ZenveLor.enuPatternDirection
    ''' <summary>
    ''' Chooses which way DrawArrow and CloseToArrow build the arrow from the tip at mfY1.
    ''' </summary>
    Private mbArrowUp As Boolean
    ''' <summary>
    ''' Text size, colour, font and alignment, passed unchanged to the picture's Text call for text
    ''' objects.
    ''' </summary>
    Private mfWidth As Single
    Private mfHeight As Single
    Private mvColor As Object
    Private mvFont As Object
    Private mnFormat As ZenveLor.enuTextFormat

    ''' <summary>
    ''' Count of entries DrawFullScale reads from mafLabels and masLabels; both arrays must hold at
    ''' least this many.
    ''' </summary>
    Private mnNumLabels As Short
    Private mafLabels() As Single
    ''' <summary>
    ''' Per-label text; an empty entry makes GetScaleLabels format the number from mafLabels
    ''' instead.
    ''' </summary>
    Private masLabels() As String
    ''' <summary>
    ''' When True, GetScaleLabels also adds labels at the scale minimum, maximum and, if the range
    ''' crosses it, zero.
    ''' </summary>
    Private mbDefLabels As Boolean

    Private manStartRec() As Integer
    Private manEndRec() As Integer
    ''' <summary>
    ''' Per multi-polyline line: 0 draws a two-point line, bit 1 a rectangle and bit 2 an X across
    ''' the same two corners; a value of 3 draws both.
    ''' </summary>
    Private manBox() As Integer
    ''' <summary>
    ''' Point count of each multi-polyline line; exactly 2 means line or box according to manBox,
    ''' any other count draws a polyline.
    ''' </summary>
    Private manNumPoints() As Integer
    ''' <summary>
    ''' Per-line index into malColor, manLineStyle and manLineWidth, so several lines can share one
    ''' style entry.
    ''' </summary>
    Private manStyleIndex() As Short
    Private mnNumLines As Integer
    ''' <summary>
    ''' Per-point colours for the *WithColors kinds, indexed by record minus mnStartRec, or
    ''' per-style colours for multi-polylines indexed through manStyleIndex.
    ''' </summary>
    Private malColor() As Integer
    Private manLineStyle() As ZenveLor.enuLineStyle
    Private manLineWidth() As Short
    ''' <summary>
    ''' Per-record low and high values indexed by absolute record; DetermineMinAndMaxValues scans
    ''' them to size this object's scale for the records in view.
    ''' </summary>
    Private mafMinScaleValue() As Single
    Private mafMaxScaleValue() As Single

    ''' <summary>
    ''' Set by MouseDown and MouseUp on a hit; while True the drawing branches add small boxes at
    ''' sampled points.
    ''' </summary>
    Private mbSelected As Boolean

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeText
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize text
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeText(ByVal sName As String, ByVal lRec As Integer, ByVal fValue As Single, ByVal sText As String, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, Optional ByVal fWidth As Single = 0, Optional ByVal fHeight As Single = 0, Optional ByVal vColor As Object = Nothing, Optional ByRef vFont As Object = Nothing, Optional ByVal nFormat As ZenveLor.enuTextFormat = enuTextFormat.enuTextFormatLeft)
        ' Stores a text label anchored at record lRec and value fValue. The min/max arrays are
        ' copied with Clone (a shallow array copy), so later changes by the caller don't alter
        ' this object; a Nothing array stays Nothing.
        Const sPROCEDURE As String = "InitializeText"
        Dim sErrStack As String = String.Empty
        ' The Catch below uses a When filter: only exceptions FilterNativeException accepts are
        ' caught and logged, with sErrStack filled in by the filter; any other exception passes on
        ' to the caller. Every public member here follows this pattern.
        Try
            msName = sName
            mnType = enuPlotObjType.enuText
            ' The record number goes into the X slot and is drawn in the current scale's x units.
            mfX1 = lRec
            mfY1 = fValue
            msText = sText
            mnGraphZone = nGraphZone
            mnPlotScale = nPlotScale
            mfWidth = fWidth
            mfHeight = fHeight
            mvColor = vColor
            mvFont = vFont
            mnFormat = nFormat
            ' Each array is cloned instead of kept by reference, with Nothing preserved; the same
            ' pattern repeats in every Initialize* routine.
            If afMinScaleValue Is Nothing Then
                mafMinScaleValue = Nothing
            Else
                mafMinScaleValue = afMinScaleValue.Clone
            End If
            If afMaxScaleValue Is Nothing Then
                mafMaxScaleValue = Nothing
            Else
                mafMaxScaleValue = afMaxScaleValue.Clone
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeSignals
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize signals
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeSignals(ByVal sName As String, ByVal nNumSignals As Integer, ByRef anSignals() As ZenveLor.enuSignals, ByRef afX() As Single, ByRef afY() As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Stores nNumSignals signals with their x/y positions. The three signal arrays are cloned
        ' without a Nothing check, so passing Nothing raises an error that goes to the filtered
        ' Catch.
        Const sPROCEDURE As String = "InitializeSignals"
        Dim sErrStack As String = String.Empty
        Try
            msName = sName
            mnType = enuPlotObjType.enuSignal
            mnGraphZone = nGraphZone
            mnPlotScale = nPlotScale
            ' Draw reads entries 0 to nNumSignals - 1 of all three arrays, so each must hold at
            ' least that many.
            mnNumSignals = nNumSignals
            manSignals = anSignals.Clone
            mafX2 = afX.Clone
            mafY2 = afY.Clone
            If afMinScaleValue Is Nothing Then
                mafMinScaleValue = Nothing
            Else
                mafMinScaleValue = afMinScaleValue.Clone
            End If
            If afMaxScaleValue Is Nothing Then
                mafMaxScaleValue = Nothing
            Else
                mafMaxScaleValue = afMaxScaleValue.Clone
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeCalculatedWithColors
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize calculated with colors
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeCalculatedWithColors(ByVal sName As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef afX() As Single, ByRef afValue() As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal alColor() As Integer, ByVal nLineStyle As enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Routes to InitializeCalculated with the first colour, then, for multi-colour input,
        ' keeps per-record colours and switches the kind. An empty colour array matches neither
        ' branch and leaves the object unchanged.
        Const sPROCEDURE As String = "InitializeCalculatedWithColors"
        Dim sErrStack As String = String.Empty
        Try
            'If there are more than 1 color points are individually colored.
            If alColor.Length > 1 Then
                ' alColor is indexed by absolute record, so it must reach nEndRec; the slice is
                ' rebased to start at 0.
                Dim i As Integer
                ' Example: nStartRec 10 and nEndRec 12 give malColor(0..2) = alColor(10),
                ' alColor(11), alColor(12).
                ReDim malColor(nEndRec - nStartRec)
                For i = nStartRec To nEndRec
                    malColor(i - nStartRec) = alColor(i)
                Next i
                ' InitializeCalculated sets mnType to the plain calculated kind, so the overwrite
                ' on the next line must come after this call.
                Call InitializeCalculated(sName, nStartRec, nEndRec, afX, afValue, nGraphZone, nPlotScale, alColor(0), nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)
                mnType = enuPlotObjType.enuCalculatedWithColors
            ElseIf alColor.Length = 1 Then
                ' A single colour gives an ordinary calculated series drawn with that colour.
                Call InitializeCalculated(sName, nStartRec, nEndRec, afX, afValue, nGraphZone, nPlotScale, alColor(0), nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeCalculated
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize calculated
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeCalculated(ByVal sName As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef afX() As Single, ByRef afValue() As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Copies the slice nStartRec..nEndRec of the caller's x and value arrays, which are
        ' indexed by absolute record, into zero-based fields, and stores style and scale data.
        Const sPROCEDURE As String = "InitializeCalculated"
        Dim sErrStack As String = String.Empty
        Try
            Dim i As Integer
            ' The inner handler logs the name and record range of the failing object, then
            ' rethrows to the outer filtered handler.
            Try
                msName = sName
                mnType = enuPlotObjType.enuCalculated
                mnStartRec = nStartRec
                mnEndRec = nEndRec
                ' Example: records 100..150 give 51-element arrays, with mafX2(0) = afX(100) and
                ' mafX2(50) = afX(150).
                ReDim mafX2(nEndRec - nStartRec), mafValue(nEndRec - nStartRec)
                ReDim mafMinScaleValue(nEndRec), mafMaxScaleValue(nEndRec)
                ' Both source arrays must hold index nEndRec or the loop raises an error caught by
                ' the inner handler.
                For i = nStartRec To nEndRec
                    mafX2(i - nStartRec) = afX(i)
                    mafValue(i - nStartRec) = afValue(i)
                Next i
                ' This assignment replaces the arrays dimensioned two lines above, so the min/max
                ' arrays end up as the caller's clone or Nothing.
                If afMinScaleValue Is Nothing Then
                    mafMinScaleValue = Nothing
                Else
                    mafMinScaleValue = afMinScaleValue.Clone
                End If
                If afMaxScaleValue Is Nothing Then
                    mafMaxScaleValue = Nothing
                Else
                    mafMaxScaleValue = afMaxScaleValue.Clone
                End If
                ' nLineStyle comes in as a system plot type and is stored into the line-style
                ' field without conversion; Draw later assigns it to the picture's LineStyle.
                mnGraphZone = nGraphZone
                mnPlotScale = nPlotScale
                mnLineStyle = nLineStyle
                mnLineWidth = nLineWidth
                mlColor = lColor
            Catch ex As System.Exception
                Log("Plottee: '" & sName & "'; StartRec: " & nStartRec & "; EndRec: " & nEndRec)
                Throw ex
            End Try

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializePolyline
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize polyline
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializePolyline(ByVal sName As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef afX() As Single, ByRef afValue() As Single, ByVal nNumPoints As Integer, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Unlike InitializeCalculated, the x and value arrays are cloned whole, not sliced;
        ' nNumPoints decides how many of their points are drawn and hit-tested.
        Const sPROCEDURE As String = "InitializePolyline"
        Dim sErrStack As String = String.Empty
        Try
            Try
                msName = sName
                mnType = enuPlotObjType.enuPolyline
                mnStartRec = nStartRec
                mnEndRec = nEndRec
                ' GetLineValue runs a binary search over this array, so interpolation only works
                ' when its x values ascend.
                mafX2 = afX.Clone
                mafValue = afValue.Clone
                ' Draw passes this count to PolyLine; CloseToPolyline tests the segments between
                ' points 0 and nNumPoints - 1.
                mnNumPoints = nNumPoints
                mnGraphZone = nGraphZone
                mnPlotScale = nPlotScale
                mnLineStyle = nLineStyle
                mnLineWidth = nLineWidth
                mlColor = lColor
                If afMinScaleValue Is Nothing Then
                    mafMinScaleValue = Nothing
                Else
                    mafMinScaleValue = afMinScaleValue.Clone
                End If
                If afMaxScaleValue Is Nothing Then
                    mafMaxScaleValue = Nothing
                Else
                    mafMaxScaleValue = afMaxScaleValue.Clone
                End If
            Catch ex As System.Exception
                Log("Plottee: '" & sName & "'; StartRec: " & nStartRec & "; EndRec: " & nEndRec)
                Throw ex
            End Try

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializePolylineWithColors
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize polyline with colors
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializePolylineWithColors(ByVal sName As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef afX() As Single, ByRef afValue() As Single, ByVal nNumPoints As Integer, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal alColor() As Integer, ByVal nLineStyle As ZenveLor.enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Same pattern as InitializeCalculatedWithColors, but routed to InitializePolyline; an
        ' empty colour array leaves the object unchanged.
        Const sPROCEDURE As String = "InitializePolylineWithColors"
        Dim sErrStack As String = String.Empty
        Try
            'If there are more than 1 color points are individually colored.
            If alColor.Length > 1 Then
                Dim i As Integer
                ' Colours are taken from absolute records nStartRec..nEndRec, so alColor must
                ' reach nEndRec.
                ReDim malColor(nEndRec - nStartRec)
                For i = nStartRec To nEndRec
                    malColor(i - nStartRec) = alColor(i)
                Next i
                ' InitializePolyline resets the kind, so the overwrite below must follow it.
                Call InitializePolyline(sName, nStartRec, nEndRec, afX, afValue, nNumPoints, nGraphZone, nPlotScale, alColor(0), nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)
                mnType = enuPlotObjType.enuPolylineWithColors
            ElseIf alColor.Length = 1 Then
                ' A single colour gives a plain polyline.
                Call InitializePolyline(sName, nStartRec, nEndRec, afX, afValue, nNumPoints, nGraphZone, nPlotScale, alColor(0), nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeVerticalMarker
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize vertical marker
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeVerticalMarker(ByVal sName As String, ByVal nRec As Integer, ByVal fY1 As Single, ByVal fY2 As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal lColor As Integer, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Stores a vertical line from fY1 to fY2 at nRec. The record value goes into mfX1, which
        ' Draw passes both to FindRecordByTBO and as the marker's x.
        Const sPROCEDURE As String = "InitializeVerticalMarker"
        Dim sErrStack As String = String.Empty
        Try
            msName = sName
            mnType = enuPlotObjType.enuVerticalMarker
            ' Draw draws the marker only when FindRecordByTBO(mfX1) is at or before the last
            ' record in view.
            mfX1 = nRec
            mfY1 = fY1
            mfY2 = fY2
            mnGraphZone = nGraphZone
            mnPlotScale = nPlotScale
            mnLineStyle = nLineStyle
            mnLineWidth = nLineWidth
            mlColor = lColor
            If afMinScaleValue Is Nothing Then
                mafMinScaleValue = Nothing
            Else
                mafMinScaleValue = afMinScaleValue.Clone
            End If
            If afMaxScaleValue Is Nothing Then
                mafMaxScaleValue = Nothing
            Else
                mafMaxScaleValue = afMaxScaleValue.Clone
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try

    End Sub


    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeEllipse
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize ellipse
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeEllipse(ByVal sName As String, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fRadius As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal nLineStyle As ZenveLor.enuLineStyle, ByVal nLineWidth As Short, ByVal nColor As Integer, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Stores a circle centre in user units and a radius in device pixels; Draw and
        ' CloseToEllipse rebuild the bounding box from them on each call.
        Const sPROCEDURE As String = "InitializeEllipse"
        Dim sErrStack As String = String.Empty
        Try
            msName = sName
            mnType = enuPlotObjType.enuEllipse
            mfX1 = fX1
            mfY1 = fY1
            ' Draw converts the radius to user units through the current scale for each axis, so
            ' the shape stays fixed in pixels while the axes rescale.
            mfRadius = fRadius
            mnGraphZone = nGraphZone
            mnPlotScale = nPlotScale
            mnLineStyle = nLineStyle
            mnLineWidth = nLineWidth
            mlColor = nColor

            If afMinScaleValue Is Nothing Then
                mafMinScaleValue = Nothing
            Else
                mafMinScaleValue = afMinScaleValue.Clone
            End If
            If afMaxScaleValue Is Nothing Then
                mafMaxScaleValue = Nothing
            Else
                mafMaxScaleValue = afMaxScaleValue.Clone
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub
    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeArrow
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize arrow
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeArrow(ByVal sName As String, ByVal fX1 As Single, ByVal fY1 As Single, ByVal bArrowUp As Boolean, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal nFillColor As Integer, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Stores the tip of an up or down arrow. nFillColor is kept in mlColor and passed as the
        ' last Polygon argument; the other Polygon colour argument is picked in DrawArrow from the
        ' picture's background.
        Const sPROCEDURE As String = "InitializeArrow"
        Dim sErrStack As String = String.Empty
        Try
            msName = sName
            mnType = enuPlotObjType.enuArrow
            mfX1 = fX1
            mfY1 = fY1
            ' DrawArrow and CloseToArrow build the head and shaft away from the tip in the
            ' direction this flag selects.
            mbArrowUp = bArrowUp
            mnGraphZone = nGraphZone
            mnPlotScale = nPlotScale
            ' DrawArrow ORs the top byte into this field on every draw, so it changes after the
            ' first draw.
            mlColor = nFillColor

            If afMinScaleValue Is Nothing Then
                mafMinScaleValue = Nothing
            Else
                mafMinScaleValue = afMinScaleValue.Clone
            End If
            If afMaxScaleValue Is Nothing Then
                mafMaxScaleValue = Nothing
            Else
                mafMaxScaleValue = afMaxScaleValue.Clone
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub
    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeTrendline
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize trendline
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeTrendline(ByVal sName As String, ByVal nNumRec As Integer, ByVal fX1 As Single, ByVal fX2 As Single, ByVal fY1 As Single, ByVal fY2 As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Stores a straight segment from (fX1, fY1) to (fX2, fY2), whose x values are passed to
        ' FindRecordByTBO in Draw and interpolated directly by GetLineValue.
        Const sPROCEDURE As String = "InitializeTrendline"
        Dim sErrStack As String = String.Empty
        Try
            msName = sName
            mnType = enuPlotObjType.enuTrendline
            ' Draw's trendline guard uses this count: with nNumRec 500, any view whose last record
            ' is 500 or higher draws nothing.
            mnNumRec = nNumRec
            mfX1 = fX1
            mfX2 = fX2
            mfY1 = fY1
            mfY2 = fY2
            mnGraphZone = nGraphZone
            mnPlotScale = nPlotScale
            mnLineStyle = nLineStyle
            mnLineWidth = nLineWidth
            mlColor = lColor
            If afMinScaleValue Is Nothing Then
                mafMinScaleValue = Nothing
            Else
                mafMinScaleValue = afMinScaleValue.Clone
            End If
            If afMaxScaleValue Is Nothing Then
                mafMaxScaleValue = Nothing
            Else
                mafMaxScaleValue = afMaxScaleValue.Clone
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeEngulfRect
    ' DateTime  : 3/4/2009
    ' Purpose   : Initialize Engulf Rectangle
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeEngulfRect(ByVal sName As String, ByVal nNumRec As Integer, ByVal fX1 As Single, ByVal fX2 As Single, ByVal fY1 As Single, ByVal fY2 As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Stores the same corner data as a trendline, but Draw shows it as a box inset by three
        ' pixels on each side; it is never hit by the mouse.
        Const sPROCEDURE As String = "InitializeEngulfRect"
        Dim sErrStack As String = String.Empty
        Try
            msName = sName
            mnType = enuPlotObjType.enuEngulfRect
            mnNumRec = nNumRec
            ' The two corners are drawn only when both have Y inside ±1E20 and both x values map
            ' to records at or before the view end.
            mfX1 = fX1
            mfX2 = fX2
            mfY1 = fY1
            mfY2 = fY2
            mnGraphZone = nGraphZone
            mnPlotScale = nPlotScale
            mnLineStyle = nLineStyle
            mnLineWidth = nLineWidth
            mlColor = lColor
            If afMinScaleValue Is Nothing Then
                mafMinScaleValue = Nothing
            Else
                mafMinScaleValue = afMinScaleValue.Clone
            End If
            If afMaxScaleValue Is Nothing Then
                mafMaxScaleValue = Nothing
            Else
                mafMaxScaleValue = afMaxScaleValue.Clone
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeHistogramWithColors
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize histogram with colors
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeHistogramWithColors(ByVal sName As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fLevel As Single, ByRef afX() As Single, ByRef afValue() As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal alColor() As Integer, ByVal nLineStyle As ZenveLor.enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Routes to InitializeHistogram with the first colour, keeping per-bar colours and the
        ' coloured kind when more than one colour is given; an empty array changes nothing.
        Const sPROCEDURE As String = "InitializeHistogramWithColors"
        Dim sErrStack As String = String.Empty
        Try
            'If there are more than 1 color, the points are individually colored.
            If alColor.Length > 1 Then
                Dim i As Integer
                ' Bar colours are taken from absolute records and rebased; DrawPlotObj reads
                ' malColor(i) for bar i, so the array must cover the whole slice.
                ReDim malColor(nEndRec - nStartRec)
                For i = nStartRec To nEndRec
                    malColor(i - nStartRec) = alColor(i)
                Next i
                ' The kind must be overwritten after this call because InitializeHistogram sets
                ' the plain histogram kind.
                Call InitializeHistogram(sName, nStartRec, nEndRec, fLevel, afX, afValue, nGraphZone, nPlotScale, alColor(0), nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)
                mnType = enuPlotObjType.enuHistogramWithColors
            ElseIf alColor.Length = 1 Then
                Call InitializeHistogram(sName, nStartRec, nEndRec, fLevel, afX, afValue, nGraphZone, nPlotScale, alColor(0), nLineStyle, nLineWidth, afMinScaleValue, afMaxScaleValue)
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeHistogram
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize histogram
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeHistogram(ByVal sName As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal fLevel As Single, ByRef afX() As Single, ByRef afValue() As Single, ByVal nGraphZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByVal lColor As Integer, ByVal nLineStyle As ZenveLor.enuSystemPlotType, ByVal nLineWidth As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Copies the record slice nStartRec..nEndRec of x and value data like InitializeCalculated
        ' and also keeps the bar base fLevel.
        Const sPROCEDURE As String = "InitializeHistogram"
        Dim sErrStack As String = String.Empty
        Try
            Dim i As Integer
            Try
                msName = sName
                mnType = enuPlotObjType.enuHistogram
                mnStartRec = nStartRec
                mnEndRec = nEndRec
                ' Every bar runs from this level to its value; FLRVALUE or NaN here suppresses all
                ' bars and selection marks.
                mfLevel = fLevel
                ' Example: records 20..29 give 10-element arrays, and bar i uses afX(20 + i) and
                ' afValue(20 + i).
                ReDim mafX2(nEndRec - nStartRec), mafValue(nEndRec - nStartRec)
                ReDim mafMinScaleValue(nEndRec), mafMaxScaleValue(nEndRec)
                ' afX and afValue must reach index nEndRec, otherwise the inner handler logs the
                ' range and rethrows.
                For i = nStartRec To nEndRec
                    mafX2(i - nStartRec) = afX(i)
                    mafValue(i - nStartRec) = afValue(i)
                Next i
                mnGraphZone = nGraphZone
                mnPlotScale = nPlotScale
                mnLineStyle = nLineStyle
                mnLineWidth = nLineWidth
                mlColor = lColor
                If afMinScaleValue Is Nothing Then
                    mafMinScaleValue = Nothing
                Else
                    mafMinScaleValue = afMinScaleValue.Clone
                End If
                If afMaxScaleValue Is Nothing Then
                    mafMaxScaleValue = Nothing
                Else
                    mafMaxScaleValue = afMaxScaleValue.Clone
                End If
            Catch ex As System.Exception
                Log("Plottee: '" & sName & "'; StartRec: " & nStartRec & "; EndRec: " & nEndRec)
                Throw ex
            End Try

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeScale
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize scale
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeScale(ByVal sName As String, ByVal nZone As ZenveLor.enuPCDChartZone, ByVal lColorLines As Integer, ByVal lColorScaleText As Integer, ByVal nNumLabels As Short, ByRef afLabels() As Single, ByRef asLabels() As String, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal bDefLabels As Boolean)
        'Initialization of plot scale plot object
        Const sPROCEDURE As String = "InitializeScale"
        ' Stores a value scale drawn along a scale zone. Unlike the other routines, both min/max
        ' arrays are required: UBound and Clone are called on them without a Nothing check.
        Dim sErrStack As String = String.Empty
        Try
            ' The scale covers records from 0 up to the shorter of the two min/max arrays, so
            ' DrawFullScale never indexes past either.
            mnStartRec = 0
            ' Example: UBounds 99 and 120 give mnEndRec 99.
            mnEndRec = IIf(UBound(afMinScaleValue) < UBound(afMaxScaleValue), UBound(afMinScaleValue), UBound(afMaxScaleValue))
            msName = sName
            mnType = enuPlotObjType.enuScale
            mnGraphZone = nZone
            mlColor = lColorLines
            mlColorScaleText = lColorScaleText
            mnNumLabels = nNumLabels
            ' Label arrays may be Nothing; then mnNumLabels must be 0, since GetScaleLabels
            ' indexes them up to mnNumLabels - 1.
            If afLabels Is Nothing Then
                mafLabels = Nothing
            Else
                mafLabels = afLabels.Clone
            End If
            If asLabels Is Nothing Then
                masLabels = Nothing
            Else
                masLabels = asLabels.Clone
            End If
            ' Cloned without a Nothing check; the UBound call above would already have failed on
            ' Nothing.
            mafMinScaleValue = afMinScaleValue.Clone
            mafMaxScaleValue = afMaxScaleValue.Clone
            ' Controls whether GetScaleLabels adds labels at the scale minimum, maximum and zero.
            mbDefLabels = bDefLabels

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : InitializeMultiPolyLine
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Initialize multi-PolyLine
    '---------------------------------------------------------------------------------------
    '
    Public Sub InitializeMultiPolyLine(ByVal sName As String, ByVal nZone As ZenveLor.enuPCDChartZone, ByVal nPlotScale As ZenveLor.enuPlotScale, ByRef anStartRec() As Integer, ByRef anEndRec() As Integer, ByRef afX(,) As Single, ByRef afY(,) As Single, ByRef anBox() As Integer, ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByVal nNumLines As Integer, ByRef alLineColor() As Integer, ByRef anLineStyle() As ZenveLor.enuLineStyle, ByRef anLineWidth() As Short, ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single)
        ' Stores nNumLines shapes, each a line, box, X or polyline, with styles shared through an
        ' index table, and derives the overall record range from the per-line start and end
        ' records.
        Const sPROCEDURE As String = "InitializeMultiPolyLine"
        Dim sErrStack As String = String.Empty
        Try
            Dim i As Integer
            Try
                ' The inner handler logs the object name and rethrows to the outer filtered
                ' handler.
                mnType = enuPlotObjType.enuMultiPolyLine
                msName = sName
                mnGraphZone = nZone
                mnPlotScale = nPlotScale
                'Initialize the start and end recs for the object
                mnStartRec = 1000000
                ' Starting values before the scan; with nNumLines 0 the range stays 1000000..-1,
                ' and DrawMultiPolyLine exits for any view with a start record above -1.
                mnEndRec = -1
                ' Start and end entries both count toward both ends of the range, so reversed
                ' pairs still widen it. Example: starts {5, 20} and ends {15, 8} give mnStartRec 5
                ' and mnEndRec 20.
                For i = 0 To nNumLines - 1
                    If anStartRec(i) < mnStartRec Then
                        mnStartRec = anStartRec(i)
                    End If
                    If anEndRec(i) < mnStartRec Then
                        mnStartRec = anEndRec(i)
                    End If
                    If anStartRec(i) > mnEndRec Then
                        mnEndRec = anStartRec(i)
                    End If
                    If anEndRec(i) > mnEndRec Then
                        mnEndRec = anEndRec(i)
                    End If
                Next i
                ' 2-D arrays are cloned whole; rows beyond nNumLines are kept but never read.
                mafX = afX.Clone
                mafY = afY.Clone
                ' manBox, manNumPoints and manStyleIndex are read per line index, so each must
                ' hold at least nNumLines entries.
                manBox = anBox.Clone
                manNumPoints = anNumPoints.Clone
                ' Style indices pick entries of the style, width and colour arrays cloned below,
                ' so every index must be valid in all three.
                manStyleIndex = anStyleIndex.Clone
                mnNumLines = nNumLines
                mnGraphZone = nZone
                mnPlotScale = nPlotScale
                manLineStyle = anLineStyle.Clone
                manLineWidth = anLineWidth.Clone
                ' For multi-polylines malColor holds per-style colours, not per-record colours.
                malColor = alLineColor.Clone
                If afMinScaleValue Is Nothing Then
                    mafMinScaleValue = Nothing
                Else
                    mafMinScaleValue = afMinScaleValue.Clone
                End If
                If afMaxScaleValue Is Nothing Then
                    mafMaxScaleValue = Nothing
                Else
                    mafMaxScaleValue = afMaxScaleValue.Clone
                End If
            Catch ex As System.Exception
                Log("Plottee: '" & sName)
                Throw ex
            End Try

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : Name
    ' DateTime  : 10/11/04 16:33
    ' Purpose   : Name
    '---------------------------------------------------------------------------------------
    '
    Public Overrides ReadOnly Property Name() As System.String
        Get
            ' Returns the name given to the last Initialize* call; Nothing before any of them ran.
            Const sPROCEDURE As String = "Name"
            Dim sErrStack As String = String.Empty
            Try
                Name = msName

            Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
            End Try
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : IsEmpty
    ' DateTime  : 10/11/04 16:34
    ' Purpose   : IsEmpty
    '---------------------------------------------------------------------------------------
    '
    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            ' Always reports the object as holding content, whatever was initialised.
            Const sPROCEDURE As String = "IsEmpty"
            Dim sErrStack As String = String.Empty
            Try
                IsEmpty = False

            Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
            End Try
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : Type
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Returns the type of graph as a member of the enumeration enuGraphType
    '             see comments under that name.
    '---------------------------------------------------------------------------------------
    '
    Public Overrides ReadOnly Property [Type]() As enuGraphType
        Get
            ' Every instance reports the system graph type.
            Const sPROCEDURE As String = "Type"
            Dim sErrStack As String = String.Empty
            Try
                [Type] = enuGraphType.enuGraphTypeSystem

            Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
            End Try
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : GraphScale
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Graph scale
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Property GraphScale() As Integer
        Get
            ' Reads the scale left by the last draw: the reused price or volume scale, a scale
            ' created by SetCurrentScale, or 0 when the last scale could not be built or nothing
            ' was drawn yet.
            Const sPROCEDURE As String = "GraphScale"
            Dim sErrStack As String = String.Empty
            Try
                ' The setter below is empty, so assignments to GraphScale have no effect.
                GraphScale = mlCurrentScale

            Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : GetTag
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Get tag
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Function GetTag() As Object
        ' Returns the value last stored by SetTag, Nothing if none.
        Const sPROCEDURE As String = "GetTag"
        Dim sErrStack As String = String.Empty
        Try
            GetTag = mvTag

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : SetTag
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Set tag
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Sub SetTag(ByVal Value As Object)
        ' Stores any object, Nothing included, for later retrieval by GetTag.
        Const sPROCEDURE As String = "SetTag"
        Dim sErrStack As String = String.Empty
        Try
            mvTag = Value

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : Selected
    ' DateTime  : 10/11/04 16:34
    ' Purpose   : Selected
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Property Selected() As Boolean
        Get
            ' Reads the flag that MouseDown and MouseUp set; assigning it directly also controls
            ' whether selection marks are drawn.
            Const sPROCEDURE As String = "Selected"
            Dim sErrStack As String = String.Empty
            Try
                Selected = mbSelected

            Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The setter has no error handling and only stores the flag; the effect shows on the
            ' next Draw.
            mbSelected = Value
        End Set
    End Property

    '---------------------------------------------------------------------------------------
    ' Procedure : GetProperties
    ' DateTime  : 10/11/04 16:35
    ' Purpose   : GetProperties
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        ' No properties are exposed; every id returns Nothing.
        Const sPROCEDURE As String = "GetProperties"
        Dim sErrStack As String = String.Empty
        Try
            GetProperties = Nothing

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Function
    '---------------------------------------------------------------------------------------
    ' Procedure : SetProperties
    ' DateTime  : 10/11/04 16:35
    ' Purpose   : SetProperties
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        ' Accepts any property id and value and ignores them.
        Const sPROCEDURE As String = "SetProperties"
        Dim sErrStack As String = String.Empty
        Try

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : GetSettings
    ' DateTime  : 10/11/04 16:35
    ' Purpose   : GetSettings
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Function GetSettings() As Byte()
        ' Returns Nothing, so this object contributes no saved settings.
        Const sPROCEDURE As String = "GetSettings"
        Dim sErrStack As String = String.Empty
        Try
            GetSettings = Nothing

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : SetSettings
    ' DateTime  : 10/11/04 16:35
    ' Purpose   : SetSettings
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Sub SetSettings(ByVal Value() As Byte)
        ' Ignores incoming settings; the object is rebuilt only through the Initialize* routines.
        Const sPROCEDURE As String = "SetSetings"
        Dim sErrStack As String = String.Empty
        Try

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : Draw
    ' DateTime  : 10/11/04 16:20
    ' Purpose   : Draw
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        ' Entry point for drawing. The origin and size arguments are not used here; placement
        ' comes entirely from the scales the picture provides or that SetCurrentScale creates.
        Const sPROCEDURE As String = "Draw"
        Dim sErrStack As String = String.Empty
        Try
            ' Without a picture from Initialize nothing is drawn, which also protects the
            ' moPicture calls in DrawPlotObj.
            If moPicture Is Nothing Then Exit Sub
            ' Trendlines carry their own record count; a view ending at or past it is skipped.
            ' Example: mnNumRec 300 and nEndRec 300 draws nothing, nEndRec 299 draws.
            If mnType = enuPlotObjType.enuTrendline Then
                If nEndRec > mnNumRec - 1 Then Exit Sub
            End If
            ' The pen is reset before each draw; DrawPlotObj may change the width again for heat
            ' maps and per line for multi-polylines, and DrawSelection restores what it changes.
            moPicture.DrawMode = ZenveLor.enuPCDDrawMode.enuDrawCopyPen
            moPicture.LineWidth = mnLineWidth
            moPicture.LineStyle = mnLineStyle
            ' The start and end records are the view range; DrawPlotObj clips them to the object's
            ' own range where the kind needs it.
            Call DrawPlotObj(nStartRec, nEndRec)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : DrawPlotObj
    ' DateTime  : 10/14/04 13:16
    ' Purpose   : Draw plot object
    '---------------------------------------------------------------------------------------
    '
    Private Sub DrawPlotObj(ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        'New start, new color
        Dim lColor As Integer
        ' Copy of the single line colour used by the calculated, histogram and trendline branches.
        lColor = mlColor
        'Check if the start and end recs in the view is within the object,
        'otherwise there will be problem with the window not in the scale
        'since the scale will not be calculated
        If mnType = enuPlotObjType.enuCalculated Or mnType = enuPlotObjType.enuCalculatedWithColors Or
            mnType = enuPlotObjType.enuHeatMap Or mnType = enuPlotObjType.enuHistogram Or
            mnType = enuPlotObjType.enuHistogramWithColors Then
            ' Series kinds whose data is a record slice: a view wholly outside the slice exits
            ' before any scale is built. Example: slice 100..150 with view 120..200 clips the end
            ' to 150; view 160..200 exits.
            If nStartRec > mnEndRec Or nEndRec < mnStartRec Then Exit Sub
            If nEndRec > mnEndRec Then nEndRec = mnEndRec
        End If
        'Destroy scale for drawing, scale that was created (for drawing) before the object is drawn again

        If mlDrawScale Then
            ' The scale created on the previous draw is destroyed before a new one is made, so at
            ' most one private scale exists at a time.
            moPicture.DestroyScale(mlDrawScale)
            mlDrawScale = 0
        End If

        ' Exits when no usable scale could be made, so nothing is drawn with a stale or zero
        ' scale.
        If Not SetCurrentScale(nStartRec, nEndRec) Then Exit Sub

        ' Set draw scale
        moPicture.DrawScale = mlCurrentScale

        ' Loop counter shared by the branches below.
        Dim i As Integer

        ' Drawing is dispatched by kind; each branch uses mlCurrentScale, now set as the picture's
        ' draw scale.
        Select Case mnType
            Case enuPlotObjType.enuText 'Draw text
                'Draw the plot object, a text string. The 'X' begins at Item 0, 'Y' is in value.
                moPicture.Text(msText, mfX1, mfY1, mfWidth, mfHeight, mvColor, mvFont, mnFormat)

            ' Signals in the price plot are pushed away from their value by the user-unit height
            ' of 10 pixels, computed as YDevToUser(0) minus YDevToUser(10); long signals get it
            ' subtracted and all other signals added. Outside the price plot the offset stays 0.
            Case enuPlotObjType.enuSignal 'Draw signals
                Dim fSignalOffset As Single
                If mnGraphZone = enuPCDChartZone.enuChartZonePricePlot Then
                    fSignalOffset = moPicture.YDevToUser(0, mlCurrentScale) - moPicture.YDevToUser(10, mlCurrentScale)
                End If
                ' Reads entries 0 to mnNumSignals - 1 of the three signal arrays.
                For i = 0 To mnNumSignals - 1
                    moPicture.DrawSignal(manSignals(i), mafX2(i), mafY2(i) + IIf(manSignals(i) = enuSignals.enuSignalsLong, -fSignalOffset, fSignalOffset))
                Next i

            ' PolyLine is given the points from the slice start up to the clipped view end, not
            ' from the view start. Example: slice 100..150 and view 120..140 pass 41 points,
            ' indices 0..40.
            Case enuPlotObjType.enuCalculated 'Draw Calculated
                moPicture.PolyLine(mafX2, mafValue, nEndRec - mnStartRec + 1, lColor)
                If mbSelected Then
                    ' Marks are spread at about a fifth of the visible record span, walking back
                    ' from the last drawn point. Example: view 120..140 gives step 4 and marks at
                    ' indices 40, 36, ..., 0. The division yields a Double that is rounded into
                    ' the Integer.
                    Dim nStep As Integer = (nEndRec - nStartRec) / 5
                    ' A step of 0, for views of a few records, would make the For loop below never
                    ' advance, so it is raised to 1.
                    nStep = IIf(nStep <= 0, 1, nStep)
                    For i = nEndRec - mnStartRec To 0 Step -nStep
                        DrawSelection(mafX2(i), mafValue(i))
                    Next i
                End If

            ' Heat maps share the coloured-series drawing, with the pen width recomputed first.
            Case enuPlotObjType.enuCalculatedWithColors, enuPlotObjType.enuHeatMap
                'Reset the line width to that of the original before being modified by the vt engine (for  drawing.)
                If mnType = enuPlotObjType.enuHeatMap Then
                    Dim fXMinScale As Single
                    With moPicture
                        ' Only the sixth value GetScaleInfo returns is used; it feeds the width
                        ' calculation below.
                        .GetScaleInfo(mlCurrentScale, False, 0, 0, 0, fXMinScale)
                    End With
                    Dim lLineWidth As Single
                    ' The absolute value is divided by the stored line width, rounded, and 1 is
                    ' added. Example: 12 and width 4 give 3 + 1 = 4.
                    lLineWidth = CInt(Math.Abs(fXMinScale) / mnLineWidth) + 1
                    ' Keeps the pen at least one unit wide.
                    If lLineWidth < 1 Then lLineWidth = 1
                    moPicture.LineWidth = lLineWidth
                End If
                'Draw progressively the selection of calculated points to be drawn
                moPicture.PolyLineWithColors(mafX2, mafValue, nEndRec - mnStartRec + 1, malColor)
                ' Marks use the same sampling as the single-colour calculated branch; the colours
                ' come from malColor at the same indices PolyLineWithColors used.
                If mbSelected Then
                    Dim nStep As Integer = (nEndRec - nStartRec) / 5
                    nStep = IIf(nStep <= 0, 1, nStep)
                    For i = nEndRec - mnStartRec To 0 Step -nStep
                        DrawSelection(mafX2(i), mafValue(i))
                    Next i
                End If

            ' Polylines check the view against their stored record range here, since the earlier
            ' range check covers only the slice kinds.
            Case enuPlotObjType.enuPolyline
                'Make sure polyline lies within the current view
                If nStartRec > mnEndRec Or nEndRec < mnStartRec Then
                    Exit Sub
                End If

                If nEndRec > mnEndRec Then
                    nEndRec = mnEndRec
                End If
                ' The whole polyline of mnNumPoints points is drawn whatever the view range; the
                ' clipped end record is not used by this call.
                moPicture.PolyLine(mafX2, mafValue, mnNumPoints, mlColor)
                If mbSelected Then
                    ' Marks are spread over roughly eleven sections of the point list. Example: 50
                    ' points give step 4 and marks at points 49, 45, ..., 1.
                    Dim nStep As Integer = mnNumPoints / 11
                    nStep = IIf(nStep <= 0, 1, nStep)
                    For i = mnNumPoints - 1 To 0 Step -nStep
                        DrawSelection(mafX2(i), mafValue(i))
                    Next i
                End If

            ' Same as the plain polyline, with the per-point colours in malColor.
            Case enuPlotObjType.enuPolylineWithColors
                'Make sure polyline lies within the current view
                If nStartRec > mnEndRec Or nEndRec < mnStartRec Then
                    Exit Sub
                End If

                If nEndRec > mnEndRec Then
                    nEndRec = mnEndRec
                End If
                ' malColor must hold at least mnNumPoints colours, one per point drawn.
                moPicture.PolyLineWithColors(mafX2, mafValue, mnNumPoints, malColor)
                If mbSelected Then
                    ' Selection marks follow the same sampling as the single-colour polyline.
                    Dim nStep As Integer = mnNumPoints / 11
                    nStep = IIf(nStep <= 0, 1, nStep)
                    For i = mnNumPoints - 1 To 0 Step -nStep
                        DrawSelection(mafX2(i), mafValue(i))
                    Next i
                End If

            ' Trendlines are only drawn when both Y values are inside ±1E20, which excludes
            ' FLRVALUE and other out-of-range markers.
            Case enuPlotObjType.enuTrendline 'Draw Trendline
                If mfY1 > -1.0E+20 And mfY1 < 1.0E+20 And mfY2 > -1.0E+20 And mfY2 < 1.0E+20 Then
                    'Make sure trendline lies in the StartRec to EndRec (view) range
                    If moDP.FindRecordByTBO(mfX2) <= nEndRec AndAlso
                        moDP.FindRecordByTBO(mfX1) <= nEndRec Then
                        ' Flag 0 draws a plain segment between the two stored ends; the engulfing
                        ' box below uses the B flag for a rectangle.
                        moPicture.Line(0, mfX1, mfY1, mfX2, mfY2, lColor)
                    End If
                End If

            ' Boxes use the same validity and view checks as trendlines.
            Case enuPlotObjType.enuEngulfRect
                If mfY1 > -1.0E+20 And mfY1 < 1.0E+20 And mfY2 > -1.0E+20 And mfY2 < 1.0E+20 Then
                    'Make sure trendline lies in the StartRec to EndRec (view) range
                    If moDP.FindRecordByTBO(mfX2) <= nEndRec AndAlso
                        moDP.FindRecordByTBO(mfX1) <= nEndRec Then
                        ' Each edge moves inward by the user-unit size of 3 pixels: x1 is
                        ' increased, x2 decreased, y1 decreased and y2 increased, so the box sits
                        ' inside the given corners when x1 < x2 and y1 > y2.
                        Dim fTempX1 As Single = mfX1 + (moPicture.XDevToUser(3, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
                        Dim fTempX2 As Single = mfX2 - (moPicture.XDevToUser(3, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
                        Dim fTempY1 As Single = mfY1 - (moPicture.YDevToUser(3, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
                        Dim fTempY2 As Single = mfY2 + (moPicture.YDevToUser(3, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
                        ' The B flag draws the rectangle outline through the two corners.
                        moPicture.Line(enuLineFlags.B, fTempX1, fTempY1,
                                    fTempX2, fTempY2, mlColor)
                    End If
                End If
            ' One vertical bar per record from the slice start to the clipped view end, each
            ' running from mfLevel to the value.
            Case enuPlotObjType.enuHistogram
                'Draw histogram
                For i = 0 To nEndRec - mnStartRec
                    ' A bar is skipped when either end is FLRVALUE or NaN; other bars are still
                    ' drawn.
                    If mafValue(i) <> FLRVALUE AndAlso Not Single.IsNaN(mafValue(i)) AndAlso
                        mfLevel <> FLRVALUE AndAlso Not Single.IsNaN(mfLevel) Then
                        moPicture.Line(0, mafX2(i), mfLevel, mafX2(i), mafValue(i), lColor)
                    End If
                Next i
                ' Selection marks sit on the base level, sampled like the calculated series.
                If mbSelected Then
                    Dim nStep As Integer = (nEndRec - nStartRec) / 5
                    nStep = IIf(nStep <= 0, 1, nStep)
                    ' Guards the loop below against a negative start index when the view ends
                    ' before the slice begins.
                    If nEndRec - mnStartRec < 0 Then Exit Sub

                    For i = nEndRec - mnStartRec To 0 Step -nStep
                        DrawSelection(mafX2(i), mfLevel)
                    Next i
                End If

            ' Same as the plain histogram, but each bar uses its own colour from malColor.
            Case enuPlotObjType.enuHistogramWithColors
                'Draw histogram
                For i = 0 To nEndRec - mnStartRec
                    'NOT plotting points with value = -3.4028235E+38
                    If mafValue(i) <> FLRVALUE AndAlso Not Single.IsNaN(mafValue(i)) AndAlso
                       mfLevel <> FLRVALUE AndAlso Not Single.IsNaN(mfLevel) Then
                        ' malColor(i) matches bar i because both were rebased to the slice start.
                        moPicture.Line(0, mafX2(i), mfLevel, mafX2(i), mafValue(i), malColor(i))
                    End If
                Next i
                If mbSelected Then
                    Dim nStep As Integer = (nEndRec - nStartRec) / 5
                    nStep = IIf(nStep <= 0, 1, nStep)

                    ' Same guard against a negative start index as the plain histogram.
                    If nEndRec - mnStartRec < 0 Then Exit Sub

                    For i = nEndRec - mnStartRec To 0 Step -nStep
                        DrawSelection(mafX2(i), mfLevel)
                    Next i
                End If
            Case enuPlotObjType.enuMultiPolyLine 'Draw multi polyline object
                ' Multi-polylines check the view against their own range and set pen style per
                ' line.
                Call DrawMultiPolyLine(nStartRec, nEndRec)
            Case enuPlotObjType.enuScale
                ' The value scale builds and destroys its own scales instead of using
                ' mlCurrentScale.
                Call DrawFullScale(nStartRec, nEndRec)

            Case enuPlotObjType.enuVerticalMarker
                ' The marker is drawn only when its record is at or before the view end.
                If moDP.FindRecordByTBO(mfX1) <= nEndRec Then
                    moPicture.VerticalMarker(0, mfX1, mfY1, mfX1, mfY2, mlColor)
                End If
            Case enuPlotObjType.enuEllipse
                ' Only the centre's Y is checked against ±1E20; the X is not checked.
                If mfY1 > -1.0E+20 And mfY1 < 1.0E+20 Then
                    ' Bounding box corners are the centre plus and minus the radius, each
                    ' converted from pixels to user units per axis.
                    Dim fTempX1 As Single = mfX1 + (moPicture.XDevToUser(mfRadius, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
                    Dim fTempX2 As Single = mfX1 - (moPicture.XDevToUser(mfRadius, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
                    Dim fTempY1 As Single = mfY1 - (moPicture.YDevToUser(mfRadius, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
                    Dim fTempY2 As Single = mfY1 + (moPicture.YDevToUser(mfRadius, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
                    ' The trailing zeros are passed unchanged for every ellipse.
                    moPicture.Ellipse(fTempX1, fTempY1, fTempX2, fTempY2, mlColor, 0, 0, 0, 0)
                End If
            Case enuPlotObjType.enuArrow
                ' DrawArrow does its own visibility checks against the picture's visible TBO
                ' range.
                Call DrawArrow()
        End Select

    End Sub


    '---------------------------------------------------------------------------------------
    ' Procedure : DrawMultiPolyLine
    ' DateTime  : 10/14/04 13:16
    ' Purpose   : Draw multi-polyline
    '---------------------------------------------------------------------------------------
    '
    Private Sub DrawMultiPolyLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        ' The whole shape set is skipped when the view lies outside the record range found in
        ' InitializeMultiPolyLine.
        If nStartRec > mnEndRec Or nEndRec < mnStartRec Then Exit Sub

        Dim i As Integer
        ' Every line gets its pen from the shared style tables through manStyleIndex before it is
        ' drawn.
        For i = 0 To mnNumLines - 1
            'Set line style, line width and color for drawing each line
            moPicture.LineStyle = manLineStyle(manStyleIndex(i))
            moPicture.LineWidth = manLineWidth(manStyleIndex(i))
            Dim lColor As Integer = malColor(manStyleIndex(i))
            ' Two-point lines can also be boxes or Xs, selected by bits in manBox.
            If manNumPoints(i) = 2 Then 'can be line or box
                If manBox(i) = 0 Then 'draw a line
                    ' Plain lines, like trendlines, are drawn only when their first point maps to
                    ' a record at or before the view end; boxes and polylines have no such check.
                    If moDP.FindRecordByTBO(mafX(i, 0)) <= nEndRec Then
                        moPicture.Line(0, mafX(i, 0), mafY(i, 0), mafX(i, 1), mafY(i, 1), lColor)
                    End If
                Else 'can be a rectangle, triangle, etc. box = 1-3, 4-6 or 7
                    ' Bit 1 draws a rectangle through the two points as opposite corners.
                    If (manBox(i) And 1) <> 0 Then 'draw a rectangle
                        moPicture.Line(enuLineFlags.B, mafX(i, 0), mafY(i, 0), mafX(i, 1), mafY(i, 1), lColor)
                    End If
                    ' Bit 2 draws both diagonals of the same rectangle, giving an X.
                    If (manBox(i) And 2) <> 0 Then 'draw an x
                        moPicture.Line(0, mafX(i, 0), mafY(i, 0), mafX(i, 1), mafY(i, 1), lColor)
                        moPicture.Line(0, mafX(i, 0), mafY(i, 1), mafX(i, 1), mafY(i, 0), lColor)
                    End If
                End If

            Else
                'More than two points
                Dim afX() As Single, afY() As Single
                ' The 2-D row is copied into 1-D arrays of exactly the point count for the
                ' PolyLine call.
                ReDim afX(manNumPoints(i) - 1), afY(manNumPoints(i) - 1)
                Dim j As Integer
                For j = 0 To manNumPoints(i) - 1
                    afX(j) = mafX(i, j)
                    afY(j) = mafY(i, j)
                Next j

                ' Polylines with one point, or zero points, also arrive here.
                moPicture.PolyLine(afX, afY, manNumPoints(i), lColor)


            End If
        Next i


        'Draw selection mark
        If mbSelected Then
            ' Selection marks alternate between each sampled line's last point and its first,
            ' starting with the last.
            Dim nToggle As Boolean
            Dim nStep As Integer = (mnNumLines - 1) / 10
            nStep = IIf(nStep <= 0, 1, nStep)
            Dim nPointOnLine As Integer
            For i = mnNumLines - 1 To 0 Step -nStep
                ' IIf evaluates both arms, so manNumPoints(i) is read whichever end is chosen.
                nPointOnLine = IIf(nToggle, 0, manNumPoints(i) - 1)
                DrawSelection(mafX(i, nPointOnLine), mafY(i, nPointOnLine))
                nToggle = Not (nToggle)
            Next i
        End If

    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : DrawFullScale
    ' DateTime  : 10/14/04 13:16
    ' Purpose   : Draw full scale
    '---------------------------------------------------------------------------------------
    '
    Private Sub DrawFullScale(ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        ' Draw full scale on in top of the graph
        Dim fMaxScale As Single, fMinScale As Single
        ' Padding added above and below the value range, as in SetCurrentScale.
        Dim fRange As Single

        ' Labels and the scale handle are only needed during this call.
        Dim tLabels() As TypeLabel, nScale As Integer
        ' No scale is drawn when the view lies outside records 0..mnEndRec set by InitializeScale.
        If nStartRec > mnEndRec Or nEndRec < mnStartRec Then Exit Sub

        ' Finds the lowest and highest of both min/max arrays over the view's records.
        Call DetermineMinAndMaxValues(mafMinScaleValue, mafMaxScaleValue, nStartRec, nEndRec, fMinScale, fMaxScale)
        ' Example: min 90 and max 110 give a pad of 0.2.
        fRange = SCALEADJUST * (fMaxScale - fMinScale)

        ' A range at or beyond ±1E20 means no usable values were found, and nothing is drawn.
        If fMinScale > -1.0E+20 And fMinScale < 1.0E+20 And fMaxScale > -1.0E+20 And fMaxScale < 1.0E+20 Then
            With moPicture
                Dim fTop As Single, fBottom As Single
                Dim fPosX As Single
                Dim i As Integer, nNumLabels As Integer
                Dim nScaleParent As Integer
                ' Grid lines are drawn at width 0.
                .LineWidth = 0
                ' Temporary scale in the scale zone spanning x 0..1. The vertical arguments are
                ' the padded top and the negative padded span; with min 90 and max 110 they are
                ' 110.2 and -20.4.
                nScale = .CreateScale(mnGraphZone, 0, fMaxScale + fRange, 1, fMinScale - fRange - (fMaxScale + fRange))
                ' Device y of the unpadded max and min bound where CalcLabel may place labels.
                fTop = .YUserToDev(fMaxScale, nScale)
                fBottom = .YUserToDev(fMinScale, nScale)
                ' Label x is the left edge (0) or right edge (1) of the 0..1 scale, matching the
                ' side the price scale is on.
                fPosX = IIf(.PriceScalePosition = enuPriceScalePosition.enuPriceScaleLeft, 0, 1)
                'Create parent scale, when the comparison graphs are merged the comparison scale should use
                'the parent scale of the main graph. The parent scale is the scale that is used to draw the plot area
                'this scale is used in the numbers between the main graph and the comparison graphs
                nScaleParent = .CreateScale(GetPlotArea(mnGraphZone), 0, fMaxScale + fRange, 1, fMinScale - fRange - (fMaxScale + fRange))
                ' GetScaleLabels resets DrawScale to 0 while measuring labels.
                .DrawScale = nScale
                ' Returns the number of labels kept after sorting and removing overlapping ones.
                nNumLabels = GetScaleLabels(fMinScale, fMaxScale, fTop, fBottom, nScale, tLabels)
                For i = 0 To nNumLabels - 1
                    ' DrawScale is set again each time because drawing a grid line switches it to
                    ' the parent scale.
                    .DrawScale = nScale
                    ' Each label's own alignment is combined with the top-left format flag.
                    .Text(tLabels(i).sLabel, fPosX, tLabels(i).fValue, 0, 0, mlColorScaleText, Nothing, tLabels(i).nFormat Or enuTextFormat.enuTextFormatLeftTop)
                    ' Grid lines are drawn in the plot area's scale across its full x range 0..1,
                    ' at the same value as the label.
                    If tLabels(i).bLine Then 'Draw line
                        .DrawScale = nScaleParent
                        ' The grid line uses the label's lColor rather than the text colour.
                        moPicture.Line(0, 0, tLabels(i).fValue, 1, tLabels(i).fValue, tLabels(i).lColor)
                    End If
                Next i
                ' Both temporary scales are destroyed before returning, so nothing is kept in
                ' mlDrawScale for the scale kind.
                .DestroyScale(nScale)
                .DestroyScale(nScaleParent)
            End With
        End If
    End Sub


    '---------------------------------------------------------------------------------------
    ' Procedure : DrawArrow
    ' DateTime  : 10/14/04 13:16
    ' Purpose   : Draw arrow
    '---------------------------------------------------------------------------------------
    '
    Private Sub DrawArrow()

        ' The arrow is skipped when its x lies outside the picture's visible TBO range or its
        ' value is out of range.
        If mfX1 < moPicture.LeftTBO Then Exit Sub
        If mfX1 > moPicture.RightTBO Then Exit Sub
        If Not (mfY1 > -1.0E+20 AndAlso mfY1 < 1.0E+20) Then Exit Sub

        ' Pixel sizes: half-width of the head, half-width of the shaft, and shaft length;
        ' CloseToArrow repeats these numbers as literals, so both must change together.
        Const nFIGURE_WIDTH As Short = 6
        Const nBOX_WIDTH As Short = 2
        Const nBOX_HEIGHT As Short = 7

        ' Work values in user units first, then converted to device units below.
        Dim fX1 As Single
        Dim fX2 As Single, fY2 As Single, fX3 As Single, fY3 As Single
        Dim fX4 As Single, fY4 As Single, fX5 As Single
        Dim fYOffset As Single

        ' Polygon vertices in device units.
        Dim afY() As Single, afX() As Single
        Dim lFillColor As Integer

        ' A background colour above zero gives fill 0, anything else gives &HFFFFFF.
        If (moPicture.BackColor Or &H0) > 0 Then
            lFillColor = &H0
        Else
            lFillColor = &HFFFFFF
        End If
        'Make the fill color have opaque painting in the event signatures are being used.
        lFillColor = lFillColor Or &HFF000000

        ' The top byte is forced on each draw; repeating the OR leaves the value unchanged after
        ' the first time.
        mlColor = mlColor Or &HFF000000  'Add an alpha value to make it fully opaque to signatures [but NOT necessarily to other color composites.]
        'offset for gap between point and the arrow
        If mnGraphZone = enuPCDChartZone.enuChartZonePricePlot Then
            ' In the price plot the arrow starts 14 pixels away from its value, converted to user
            ' units; elsewhere the tip sits on the value.
            fYOffset = moPicture.YDevToUser(14, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale)
        End If

        Dim fBOX_HEIGHT As Single
        ' Shaft length of 7 pixels in user units.
        fBOX_HEIGHT = moPicture.YDevToUser(nBOX_HEIGHT, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale)
        ' fX2 and fX3 bound the head, fX4 and fX5 the shaft, each side of the tip x.
        fX2 = mfX1 - (moPicture.XDevToUser(nFIGURE_WIDTH, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
        fX3 = mfX1 + (moPicture.XDevToUser(nFIGURE_WIDTH, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
        ' The shaft half-width is 2 pixels in user units.
        fX4 = mfX1 - (moPicture.XDevToUser(nBOX_WIDTH, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
        fX5 = mfX1 + (moPicture.XDevToUser(nBOX_WIDTH, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))

        ' The same sequence of offsets is applied in either direction: the tip fY2 leaves the
        ' value by the gap, the head base fY3 lies 6 pixels further, and the shaft end fY4 lies 7
        ' pixels beyond that.
        If mbArrowUp Then
            fY2 = mfY1 + fYOffset
            fY3 = fY2 + (moPicture.YDevToUser(nFIGURE_WIDTH, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
            fY4 = fY3 + fBOX_HEIGHT
        Else
            ' Mirror of the branch above, with each offset subtracted.
            fY2 = mfY1 - fYOffset
            fY3 = fY2 - (moPicture.YDevToUser(nFIGURE_WIDTH, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
            fY4 = fY3 - fBOX_HEIGHT
        End If

        'Convert all the user values to device values
        fX2 = moPicture.XUserToDev(fX2, mlCurrentScale)
        ' Every vertex is converted to device units through the current scale before the Polygon
        ' call.
        fX3 = moPicture.XUserToDev(fX3, mlCurrentScale)
        fX1 = moPicture.XUserToDev(mfX1, mlCurrentScale)
        fY2 = moPicture.YUserToDev(fY2, mlCurrentScale)
        fY3 = moPicture.YUserToDev(fY3, mlCurrentScale)
        fX4 = moPicture.XUserToDev(fX4, mlCurrentScale)
        fX5 = moPicture.XUserToDev(fX5, mlCurrentScale)
        fY4 = moPicture.YUserToDev(fY4, mlCurrentScale)

        ' Seven vertices: head left, tip, head right, then the shaft's four corners back to the
        ' head base.
        ReDim afX(6), afY(6)
        ' Vertices are listed clockwise from the head's left corner so the outline closes back at
        ' the head base.
        afX(0) = fX2 : afY(0) = fY3 'Left upper Big Arrow
        afX(1) = fX1 : afY(1) = fY2 'Top of big arrow
        afX(2) = fX3 : afY(2) = fY3 'Right of big arrow
        afX(3) = fX5 : afY(3) = fY3 'Outer point of smaller rectangle base
        afX(4) = fX5 : afY(4) = fY4 'Outer upper right point of smaller rectangle
        afX(5) = fX4 : afY(5) = fY4 'Outer upper left point of smaller rectangle
        afX(6) = fX4 : afY(6) = fY3 'Inner point of smaller rectangle base

        'Draw arrow object
        moPicture.Polygon(afX, afY, afX.Length, lFillColor, mlColor)

    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : DrawSelection
    ' DateTime  : 10/14/04 13:16
    ' Purpose   : Draw selection mark on polyline, trendline, vertical bar etc.
    '---------------------------------------------------------------------------------------
    '
    Private Sub DrawSelection(ByVal fUserX As Single, ByVal fUserY As Single)
        ' Only values inside ±1E20 get a mark.
        If Not (fUserY < -1.0E+20 Or fUserY > 1.0E+20) Then
            Dim nOriDrawMode As ZenveLor.enuPCDDrawMode
            Dim nOriLineStyle As ZenveLor.enuLineStyle
            Dim nOriLineWidth As Short
            Dim fDevX As Single, fDevY As Single

            ' Pen state is saved and restored so the marks don't change the pen the object's own
            ' drawing uses.
            nOriDrawMode = moPicture.DrawMode
            nOriLineStyle = moPicture.LineStyle
            nOriLineWidth = moPicture.LineWidth
            ' Marks always use a thin solid outline, whatever the object's style.
            moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
            moPicture.LineWidth = 1
            ' DrawScale is set to 0 and not restored; each caller only draws further marks
            ' afterwards, and the next DrawPlotObj sets the scale again.
            moPicture.DrawScale = 0
            ' The point is converted to pixels so the mark can be a fixed 6-by-6 pixel box around
            ' it.
            fDevX = moPicture.XUserToDev(fUserX, mlCurrentScale)
            fDevY = moPicture.YUserToDev(fUserY, mlCurrentScale)

            'Draw the selection mark
            moPicture.Line(enuLineFlags.B, fDevX - 3, fDevY - 3, fDevX + 3, fDevY + 3, HighLightColor(moPicture.BackColor))
            ' The draw mode is restored along with style and width.
            moPicture.LineStyle = nOriLineStyle
            moPicture.LineWidth = nOriLineWidth
            moPicture.DrawMode = nOriDrawMode
        Else
            Exit Sub
        End If
    End Sub
    '---------------------------------------------------------------------------------------
    ' Procedure : DetermineMinAndMaxValues
    ' DateTime  : 10/14/04 13:16
    ' Purpose   : Determine min and max values
    '---------------------------------------------------------------------------------------
    '
    Private Sub DetermineMinAndMaxValues(ByRef afMinScaleValue() As Single, ByRef afMaxScaleValue() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef fMin As Single, ByRef fMax As Single)
        ' Scans the low and high arrays over nStartRec..nEndRec, clamped to both arrays, and
        ' returns the smallest and largest valid value of either. On an early exit fMin and fMax
        ' keep whatever the caller passed in.
        Dim i As Integer
        Dim nArrayMinSize As Integer
        Dim nArrayMaxSize As Integer
        ' Arrays with one element (UBound 0) are treated as empty, and a start beyond either array
        ' exits without a result.
        Try
            ' UBound on a Nothing array raises an error, which the handler below logs and
            ' rethrows.
            nArrayMinSize = UBound(afMinScaleValue)
            nArrayMaxSize = UBound(afMaxScaleValue)
            'When the array has 0 elements the min and max values for the scale would be changed to FLRVALUE, this
            'is not desired since the object has no values
            If nArrayMinSize = 0 Or nArrayMaxSize = 0 Then Exit Sub
            'When the array start rec is bigger than the end rec there is no scale
            If nStartRec > nArrayMinSize Or nStartRec > nArrayMaxSize Then Exit Sub
            ' The end is clamped to the shorter array. Example: UBounds 99 and 120 with nEndRec
            ' 150 give nEndRec 99.
            If nEndRec > nArrayMinSize Or nEndRec > nArrayMaxSize Then
                nEndRec = IIf(nArrayMinSize < nArrayMaxSize, nArrayMinSize, nArrayMaxSize)
            End If
            ' Seeds come from the start record; an out-of-range low seed is set to +1E20 and an
            ' out-of-range high seed to -1E20, so any valid value replaces them.
            fMin = afMinScaleValue(nStartRec)
            If fMin < -1.0E+20 Then fMin = 1.0E+20
            fMax = afMaxScaleValue(nStartRec)
            If fMax > 1.0E+20 Then fMax = -1.0E+20

            ' Later records count from both arrays toward both results, so a high value can lower
            ' fMin and a low value can raise fMax.
            For i = nStartRec + 1 To nEndRec
                ' Values at or beyond ±1E20, FLRVALUE among them, are ignored. Example: lows {5,
                ' 3, FLRVALUE} and highs {8, 9, 7} over records 0..2 give fMin 3 and fMax 9.
                If afMinScaleValue(i) > -1.0E+20 And afMinScaleValue(i) < 1.0E+20 Then
                    If afMinScaleValue(i) < fMin Then
                        fMin = afMinScaleValue(i)
                    End If
                    If afMinScaleValue(i) > fMax Then
                        fMax = afMinScaleValue(i)
                    End If
                End If
                If afMaxScaleValue(i) > -1.0E+20 And afMaxScaleValue(i) < 1.0E+20 Then
                    If afMaxScaleValue(i) < fMin Then
                        fMin = afMaxScaleValue(i)
                    End If
                    If afMaxScaleValue(i) > fMax Then
                        fMax = afMaxScaleValue(i)
                    End If
                End If
            Next i

        Catch ex As System.Exception
            ' The log line records the object name, range and array bounds before rethrowing to
            ' the caller's handler.
            Log("Plottee: '" & msName & "'; StartRec: " & nStartRec & "; EndRec: " & nEndRec & "; UBound(afMin..): " & UBound(afMinScaleValue) & "; UBound(afmax..): " & UBound(afMaxScaleValue))
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Maps a scale zone to the plot zone it labels; DrawFullScale draws grid lines there so they
    ''' cross the plot.
    ''' </summary>
    Private Function GetPlotArea(ByVal nPlotScaleArea As ZenveLor.enuPCDChartZone) As ZenveLor.enuPCDChartZone
        'Returns the plot area for the plot scale area
        Select Case nPlotScaleArea
            Case enuPCDChartZone.enuChartZonePriceScale
                GetPlotArea = enuPCDChartZone.enuChartZonePricePlot
            Case enuPCDChartZone.enuChartZoneVolumeScale
                GetPlotArea = enuPCDChartZone.enuChartZoneVolumePlot
            Case enuPCDChartZone.enuChartZonePlotScale1
                GetPlotArea = enuPCDChartZone.enuChartZonePlot1
            Case enuPCDChartZone.enuChartZonePlotScale2
                GetPlotArea = enuPCDChartZone.enuChartZonePlot2
            Case enuPCDChartZone.enuChartZonePlotScale3
                GetPlotArea = enuPCDChartZone.enuChartZonePlot3
            Case enuPCDChartZone.enuChartZonePlotScale4
                GetPlotArea = enuPCDChartZone.enuChartZonePlot4
            Case enuPCDChartZone.enuChartZonePlotScale5
                GetPlotArea = enuPCDChartZone.enuChartZonePlot5
            Case enuPCDChartZone.enuChartZonePlotScale6
                GetPlotArea = enuPCDChartZone.enuChartZonePlot6
            Case enuPCDChartZone.enuChartZonePlotScale7
                GetPlotArea = enuPCDChartZone.enuChartZonePlot7
            Case enuPCDChartZone.enuChartZonePlotScale8
                GetPlotArea = enuPCDChartZone.enuChartZonePlot8
            Case enuPCDChartZone.enuChartZonePlotScale9
                GetPlotArea = enuPCDChartZone.enuChartZonePlot9
            Case enuPCDChartZone.enuChartZonePlotScale10
                GetPlotArea = enuPCDChartZone.enuChartZonePlot10
            Case enuPCDChartZone.enuChartZonePlotScale11
                GetPlotArea = enuPCDChartZone.enuChartZonePlot11
            Case enuPCDChartZone.enuChartZonePlotScale12
                GetPlotArea = enuPCDChartZone.enuChartZonePlot12
            Case enuPCDChartZone.enuChartZonePlotScale13
                GetPlotArea = enuPCDChartZone.enuChartZonePlot13
            Case enuPCDChartZone.enuChartZonePlotScale14
                GetPlotArea = enuPCDChartZone.enuChartZonePlot14
            Case enuPCDChartZone.enuChartZonePlotScale15
                GetPlotArea = enuPCDChartZone.enuChartZonePlot15
            Case enuPCDChartZone.enuChartZonePlotScale16
                GetPlotArea = enuPCDChartZone.enuChartZonePlot16
            ' Any zone not listed, plot zones included, maps to the first plot zone.
            Case Else
                GetPlotArea = enuPCDChartZone.enuChartZonePlot1
        End Select
    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : FormatNumber_Renamed
    ' DateTime  : 10/14/04 10:51
    ' Purpose   : Format a number based on the amount
    '---------------------------------------------------------------------------------------
    '
    Private Function FormatNumber_Renamed(ByVal fNumber As Single) As String
        ' Chooses decimals by magnitude, then pads with one space on the side facing the plot.
        Dim sScaleLabel As String
        Dim sUnit As String = ""
        ' Zero is handled first so it never goes to the scientific branch.
        If fNumber = 0 Then
            'Zero
            sScaleLabel = "0"
        ElseIf Math.Abs(fNumber) < 0.001 Then
            ' "scientific" is a named Format style. Example: 0.0005 formats to "5.00E-04", which
            ' the Replace below shortens to "5.00E-4".
            sScaleLabel = "scientific"
        ElseIf Math.Abs(fNumber) < 10 Then
            ' Example: 5.2 gives "5.200", 42.5 gives "42.50", 123.4 gives "123.4".
            sScaleLabel = "0.000"
        ElseIf Math.Abs(fNumber) < 100 Then
            sScaleLabel = "0.00"
        ElseIf Math.Abs(fNumber) < 1000 Then
            sScaleLabel = "0.0"
        Else
            ' From 1000 upward values are shown in thousands without decimals. Example: 12345
            ' becomes "12K"; 2,500,000 becomes "2500K", as there is no larger unit.
            sScaleLabel = "0"
            ' Absolute value is only used for choosing the format; negative numbers keep their
            ' sign.
            fNumber = fNumber / 1000
            sUnit = "K"
        End If
        ' Format rounds to the chosen decimals.
        FormatNumber_Renamed = Format(fNumber, sScaleLabel) & sUnit
        ' Drops the leading zero of a negative exponent.
        FormatNumber_Renamed = Replace(FormatNumber_Renamed, "E-0", "E-")
        ' The space sits between the text and the scale edge, left or right depending on where the
        ' price scale is drawn.
        If moPicture.PriceScalePosition = enuPriceScalePosition.enuPriceScaleLeft Then
            FormatNumber_Renamed = " " & FormatNumber_Renamed
        Else
            FormatNumber_Renamed = FormatNumber_Renamed & " "
        End If

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : Initialize
    ' DateTime  : 10/11/04 16:23
    ' Purpose   : Initialize
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture, ByVal oGraphManager As ZenveLor.IOTGraphManager, ByVal oDP As ZenveLor.COTDPBase)
        ' Must run before Draw: it supplies the picture and the data source used by Draw, the hit
        ' tests and the record lookups. The graph manager argument is not kept.
        Const sPROCEDURE As String = "Initialize"
        Dim sErrStack As String = String.Empty
        Try
            ' Replaces any earlier picture without destroying a scale created on it.
            moPicture = oPicture
            ' FindRecordByTBO and the record counts used in drawing and hit testing come from this
            ' data source.
            moDP = oDP

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : Terminate
    ' DateTime  : 10/11/04 16:24
    ' Purpose   : Terminate
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Sub Terminate()
        ' Destroys the private scale while the picture is still available, then drops both
        ' references; Draw does nothing afterwards until Initialize runs again.
        Const sPROCEDURE As String = "Terminate"
        Dim sErrStack As String = String.Empty
        Try
            ' Only a scale this object created is destroyed; a reused price or volume scale is
            ' never touched.
            If mlDrawScale Then
                If Not moPicture Is Nothing Then
                    moPicture.DestroyScale(mlDrawScale)
                End If
                ' Cleared even when the picture is already gone, so a later Draw doesn't destroy
                ' the handle on another picture.
                mlDrawScale = 0
            End If
            ' Releasing the picture makes later Draw calls return at once and hit tests report no
            ' hit.
            moPicture = Nothing
            moDP = Nothing

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : MouseSelection
    ' DateTime  : 10/14/04 13:18
    ' Purpose   : Mouse selection
    '---------------------------------------------------------------------------------------
    '
    Private Function MouseSelection(ByVal fX As Single, ByVal fY As Single) As Boolean
        'returns true if a plot object was selected at the location of the cursor
        Try
            ' Coordinates are device pixels; every branch converts through mlCurrentScale, so hits
            ' are judged against the scale of the most recent draw.
            If moPicture Is Nothing Then Exit Function

            ' Dispatches the hit test by kind; the result defaults to False when no branch sets
            ' it.
            Select Case mnType
                ' Heat maps use the same test as calculated series.
                Case enuPlotObjType.enuCalculated, enuPlotObjType.enuCalculatedWithColors, enuPlotObjType.enuHeatMap
                    MouseSelection = CloseToCalculated(fX, fY)

                ' The trendline's stored ends are in user units, so the scaled distance test is
                ' used.
                Case enuPlotObjType.enuTrendline
                    MouseSelection = CloseToTrendline(fX, fY, mfX1, mfY1, mfX2, mfY2, True)

                ' Tests every segment of the first mnNumPoints points.
                Case enuPlotObjType.enuPolyline, enuPlotObjType.enuPolylineWithColors
                    MouseSelection = CloseToPolyline(fX, fY, mafX2, mafValue, mnNumPoints)

                ' Mirrors the line, box, X and polyline rules used in drawing.
                Case enuPlotObjType.enuMultiPolyLine
                    MouseSelection = CloseToMultiPolyline(fX, fY)

                ' Tests the vertical bar under the cursor.
                Case enuPlotObjType.enuHistogram, enuPlotObjType.enuHistogramWithColors
                    MouseSelection = CloseToHistogram(fX, fY)

                ' Tests the circle outline within 4 pixels.
                Case enuPlotObjType.enuEllipse
                    MouseSelection = CloseToEllipse(fX, fY)

                ' Tests the seven outline edges of the arrow.
                Case enuPlotObjType.enuArrow
                    MouseSelection = CloseToArrow(fX, fY)

                ' These kinds are never selected by the mouse.
                Case enuPlotObjType.enuText, enuPlotObjType.enuSignal, enuPlotObjType.enuScale, enuPlotObjType.enuEngulfRect, enuPlotObjType.enuVerticalMarker
                    MouseSelection = False

            End Select

        Catch ex As System.Exception
            ' Any error is logged with the name and kind, and the function returns False.
            Log("MouseSelection.msName: " & msName & "; " & mnType)
        End Try
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToCalculated
    ' DateTime  : 10/14/04 13:19
    ' Purpose   : Close to calculated
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToCalculated(ByVal fX As Single, ByVal fY As Single) As Boolean
        ' Tests the series segment under the cursor: from the cursor's record to the next one,
        ' measured as the perpendicular distance to the line through the two points.
        Dim nRec As Integer
        Dim nNextRec As Integer
        Dim fPriceValue As Single
        Dim fPriceDist As Single
        Dim fUserX As Single
        Dim fTBO2 As Integer

        'Get price at input position fY
        fPriceValue = moPicture.YDevToUser(fY, mlCurrentScale)
        ' Cursor x becomes a user x, truncated toward zero by Fix, and is then mapped to a record.
        fUserX = moPicture.XDevToUser(fX, mlCurrentScale)
        'Make sure cursor position is between mnStartRec and mnEndRec, that is within the plot object
        fTBO2 = Fix(fUserX)
        ' The record comes from the data source, not from the object's slice.
        nRec = moDP.FindRecordByTBO(fTBO2)
        'find next rec position and make sure we stay withing bounds of our data plottee
        If nRec + 1 < moDP.NumRec And nRec + 1 < mnEndRec Then
            ' The next record is used only when it exists in the data and lies strictly below the
            ' slice end; otherwise both ends fall on the same record.
            nNextRec = nRec + 1
        Else
            ' With equal ends the distance test degenerates to distance from a single point.
            nNextRec = nRec
        End If
        'Make sure input position is not outside visible data
        If nNextRec < 0 Or nNextRec >= moDP.NumRec Then Exit Function

        ' X of the segment's second end in user units, taken from the data source.
        Dim nNextTBO As Integer
        nNextTBO = moDP.TBO(nNextRec)
        ' Both records become indices into the slice. Example: slice start 100 and cursor record
        ' 120 give index 20.
        nRec = nRec - mnStartRec
        nNextRec = nNextRec - mnStartRec
        'See if the records are within the range of the calculated object
        If nRec < 0 Or nNextRec < 0 Then
            ' A cursor before the slice start gives no hit.
            Exit Function
        End If
        ' Both indices must fall inside the slice of mnEndRec - mnStartRec + 1 values.
        If nRec < 0 Or nRec >= mnEndRec - mnStartRec + 1 Or
            nNextRec < 0 Or nNextRec >= mnEndRec - mnStartRec + 1 Then
            Exit Function
        End If
        'Make sure price is within bounds of visible price data
        If mafValue(nRec) < -1.0E+20 Or mafValue(nRec) > 1.0E+20 Or
            mafValue(nNextRec) < -1.0E+20 Or mafValue(nNextRec) > 1.0E+20 Then
            ' Out-of-range values at either end give no hit.
            Exit Function
        End If

        'Convert next record tbos MNFG, etc to device values for mouse calculations
        'convert x value that is based on record anchor point to device value
        'convert y value that is based on value to device value
        fPriceDist = DistPointToLine(fX, fY, moPicture.XUserToDev(fTBO2, mlCurrentScale), moPicture.YUserToDev(mafValue(nRec), mlCurrentScale),
                                     moPicture.XUserToDev(nNextTBO, mlCurrentScale), _
                                              moPicture.YUserToDev(mafValue(nNextRec), mlCurrentScale))
        ' A hit needs the cursor within 10 pixels of the infinite line through the two points; the
        ' first end uses the cursor's truncated x, not the record's own x.
        CloseToCalculated = (nRec >= 0) And (fPriceDist < 10)
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToHistogram
    ' DateTime  : 10/14/04 13:19
    ' Purpose   : Close to histogram
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToHistogram(ByVal fX As Single, ByVal fY As Single) As Boolean
        ' Tests whether the cursor lies within 10 pixels of the bar under it, from the base level
        ' to the record's value.
        Dim nRec As Integer
        Dim fPriceValue As Single
        ' Truncated cursor x in user units; it is both mapped to a record and used as the bar's x.
        Dim fTBO As Single
        'Get price at input position fY
        fPriceValue = moPicture.YDevToUser(fY, mlCurrentScale)

        ' Fix truncates toward zero before the record lookup.
        fTBO = Fix(moPicture.XDevToUser(fX, mlCurrentScale))
        ' The record found by the data source is turned into a slice index below.
        nRec = moDP.FindRecordByTBO(fTBO)


        ' Without values no hit is possible, and the result stays False.
        If Not (mafValue Is Nothing) Then
            ' Example: slice start 50 and cursor record 57 give bar 7.
            nRec = nRec - mnStartRec
            ' Indices past the slice, or before it (checked next), give no hit.
            If nRec <= mafValue.Length - 1 Then
                'Make sure price is within bounds of visible price data
                If nRec >= 0 Then
                    ' Invalid values give no hit.
                    If mafValue(nRec) < -1.0E+20 Or mafValue(nRec) > 1.0E+20 Then
                        Exit Function
                    End If
                    ' The bar runs at the cursor's own truncated x, so cursors within a bar's x
                    ' span test against that bar.
                    CloseToHistogram = PointOnSegment(fX, fY, moPicture.XUserToDev(fTBO, mlCurrentScale), moPicture.YUserToDev(mfLevel, mlCurrentScale),
                                                    moPicture.XUserToDev(fTBO, mlCurrentScale), _
                                                    moPicture.YUserToDev(mafValue(nRec), mlCurrentScale), 10)
                End If
            End If
        End If

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToPolyline
    ' DateTime  : 10/14/04 13:19
    ' Purpose   : Close to polyline
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToPolyline(ByVal fX As Single, ByVal fY As Single, ByRef afX() As Single, ByRef afY() As Single, ByVal nNumPoints As Integer) As Boolean
        ' Returns True at the first segment within 4 pixels of the cursor. With fewer than two
        ' points the loop does not run, and the result is False.
        Dim i As Integer
        ' Segments run between points i and i + 1, up to the last pair.
        For i = 0 To nNumPoints - 2
            ' Segment ends are in user units, so the scaled test converts them to pixels.
            If CloseToTrendline(fX, fY, afX(i), afY(i), afX(i + 1), afY(i + 1), True) Then
                Return True
            End If
        Next i
        Return False
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToMultiPolyline
    ' DateTime  : 10/14/04 13:19
    ' Purpose   : Close to multi-polyline
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToMultiPolyline(ByVal fX As Single, ByVal fY As Single) As Boolean
        ' Same shape rules as DrawMultiPolyLine, returning at the first line hit; unlike drawing,
        ' the view-end check on plain lines is not applied.
        Dim i As Integer

        ' Lines are tested in order, and the first hit ends the search.
        For i = 0 To mnNumLines - 1
            ' Two-point lines may be boxes or Xs, tested by the same bits the drawing uses.
            If manNumPoints(i) = 2 Then 'can be line or box
                ' Plain lines use the segment test.
                If manBox(i) = 0 Then 'draw a line
                    If CloseToTrendline(fX, fY, mafX(i, 0), mafY(i, 0), mafX(i, 1), mafY(i, 1), True) Then
                        Return True
                    End If
                Else 'can be a rectangle, triangle, etc. box = 1-3, 4-6 or 7
                    ' Bit 1 tests the four sides of the rectangle.
                    If (manBox(i) And 1) Then 'check the rectangle
                        If CloseToBox(fX, fY, mafX(i, 0), mafY(i, 0), mafX(i, 1), mafY(i, 1)) Then
                            Return True
                        End If
                    End If
                    ' Bit 2 tests both diagonals of the X.
                    If (manBox(i) And 2) Then 'check the x
                        If CloseToTrendline(fX, fY, mafX(i, 0), mafY(i, 0), mafX(i, 1), mafY(i, 1), True) Then
                            Return True
                        End If
                        ' The second diagonal swaps the two Y values.
                        If CloseToTrendline(fX, fY, mafX(i, 0), mafY(i, 1), mafX(i, 1), mafY(i, 0), True) Then
                            Return True
                        End If
                    End If
                End If

            Else
                'More than two points
                Dim afX() As Single, afY() As Single
                ' The row is copied into 1-D arrays so CloseToPolyline can test it.
                ReDim afX(manNumPoints(i) - 1), afY(manNumPoints(i) - 1)
                Dim j As Integer
                For j = 0 To manNumPoints(i) - 1
                    afX(j) = mafX(i, j)
                    afY(j) = mafY(i, j)
                Next j
                ' Tests each segment of the copied points.
                If CloseToPolyline(fX, fY, afX, afY, manNumPoints(i)) Then
                    Return True
                End If
            End If
        Next i
        ' No line was within tolerance.
        Return False
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToTrendline
    ' DateTime  : 10/14/04 13:19
    ' Purpose   : Close to trendline
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToTrendline(ByVal fX As Single, ByVal fY As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal bScale As Boolean) As Boolean
        ' Returns True when the cursor is within 4 pixels of the segment; ends with Y outside
        ' ±1E20 give False.
        If fY1 < -1.0E+20 Or fY1 > 1.0E+20 Or fY2 < -1.0E+20 Or fY2 > 1.0E+20 Then
            Exit Function
        End If

        ' fL is the cursor's projection along the segment: 0 at the first end, 1 at the second.
        Dim fDist As Single
        Dim fL As Single
        Dim fx1_D As Single
        Dim fx2_D As Single
        Dim fy1_D As Single
        Dim fy2_D As Single
        Dim fD_Stop As Single
        Dim fD_Starti As Single
        ' bScale True means the ends are in user units and are converted to pixels; False means
        ' the caller already passed pixels.
        If bScale Then
            'transform plot coordinates to window (pixel) coordinates
            fx1_D = moPicture.XUserToDev(fX1, mlCurrentScale)
            ' All four ends go through the current scale.
            fx2_D = moPicture.XUserToDev(fX2, mlCurrentScale)
            fy1_D = moPicture.YUserToDev(fY1, mlCurrentScale)
            fy2_D = moPicture.YUserToDev(fY2, mlCurrentScale)
        Else
            'Use simeple distance calculations
            fx1_D = fX1
            ' Ends are used as given when they are already in pixels.
            fx2_D = fX2
            fy1_D = fY1
            fy2_D = fY2
        End If
        'distance between the two line end points
        fD_Stop = GetDistBetweenPoints(fx1_D, fy1_D, fx2_D, fy2_D)
        ' Dot product of cursor-minus-start with the segment direction.
        fL = (fX - fx1_D) * (fx2_D - fx1_D) + (fY - fy1_D) * (fy2_D - fy1_D)
        ' Dividing by the squared length normalises the projection. For a zero-length segment this
        ' is 0/0, giving NaN, which fails both tests below and takes the perpendicular branch;
        ' DistPointToLine then measures to the single point.
        fL = fL / CDbl(fD_Stop ^ 2)
        ' Beyond either end the distance is to the nearer end, so a line isn't hit far past its
        ' ends.
        If fL < 0 Or fL > 1 Then
            'minor defect in distance for extension of line past the end points
            fD_Starti = GetDistBetweenPoints(fX, fY, fx1_D, fy1_D)
            ' Distance to each end; the smaller one is kept.
            fDist = GetDistBetweenPoints(fX, fY, fx2_D, fy2_D)
            fDist = Math.Min(fD_Starti, fDist)
        Else
            ' Within the segment, the perpendicular distance to its line is used.
            fDist = DistPointToLine(fX, fY, fx1_D, fy1_D, fx2_D, fy2_D)
        End If
        ' Example: segment (0,0)-(10,0) and cursor (5,3) give fL 0.5 and distance 3, a hit; cursor
        ' (13,0) gives fL 1.3 and end distance 3, also a hit.
        CloseToTrendline = fDist < 4
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToEllipse
    ' DateTime  : 10/14/04 13:19
    ' Purpose   : Close to ellipse
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToEllipse(ByVal fX As Single, ByVal fY As Single) As Boolean
        ' Rebuilds the ellipse's bounding box as Draw does, converts it to pixels and tests the
        ' outline within 4 pixels.
        Dim fArcX1 As Single
        Dim fArcX2 As Single
        Dim fArcY1 As Single
        Dim fArcY2 As Single
        ' Corners are centre plus and minus the radius, converted per axis from pixels to user
        ' units.
        fArcX1 = mfX1 + (moPicture.XDevToUser(mfRadius, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
        fArcX2 = mfX1 - (moPicture.XDevToUser(mfRadius, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
        fArcY1 = mfY1 - (moPicture.YDevToUser(mfRadius, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
        fArcY2 = mfY1 + (moPicture.YDevToUser(mfRadius, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
        'transfer coordinates to window coordinates
        fArcX1 = moPicture.XUserToDev(fArcX1, mlCurrentScale)
        fArcY1 = moPicture.YUserToDev(fArcY1, mlCurrentScale)
        fArcX2 = moPicture.XUserToDev(fArcX2, mlCurrentScale)
        fArcY2 = moPicture.YUserToDev(fArcY2, mlCurrentScale)
        ' Tolerance is 4 pixels, matching the segment tests.
        CloseToEllipse = PointOnArc(fX, fY, fArcX1, fArcY1, fArcX2, fArcY2, 4)
    End Function
    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToArrow
    ' DateTime  : 10/14/04 13:19
    ' Purpose   : Close to arrow
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToArrow(ByVal fX As Single, ByVal fY As Single) As Boolean
        ' Rebuilds the arrow outline exactly as DrawArrow does and tests its seven edges in
        ' pixels; no hit when the value is out of range.
        If Not (mfY1 > -1.0E+20 AndAlso mfY1 < 1.0E+20) Then Exit Function
        Dim fX1 As Single, fX2 As Single, fX3 As Single, fX4 As Single, fX5 As Single
        Dim fY1 As Single, fY2 As Single, fY3 As Single
        Dim fYOffset As Single
        ' Same 14-pixel gap as DrawArrow, applied in the price plot only.
        If mnGraphZone = enuPCDChartZone.enuChartZonePricePlot Then
            ' The gap is converted to user units.
            fYOffset = moPicture.YDevToUser(14, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale)
        End If
        ' Here fY1 is the head base and fY3 the shaft end, matching DrawArrow's fY3 and fY4.
        Dim fXDev As Single, fYDev As Single, fYOffSet1 As Single
        ' These two results are not used by the edge tests below.
        fXDev = moPicture.XDevToUser(4, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale)
        fYDev = moPicture.YDevToUser(4, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale)
        ' Shaft length of 7 pixels in user units, as DrawArrow's box height.
        fYOffSet1 = moPicture.YDevToUser(7, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale)
        'Create coordinates for the plot points
        fX2 = mfX1 - (moPicture.XDevToUser(6, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
        ' Head half-width of 6 pixels on the right side.
        fX3 = mfX1 + (moPicture.XDevToUser(6, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale)) '6 is half of arrow width
        ' Shaft half-width of 2 pixels on the left side.
        fX4 = mfX1 - (moPicture.XDevToUser(2, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale)) '2 is half of rectangle width
        ' Shaft half-width on the right side.
        fX5 = mfX1 + (moPicture.XDevToUser(2, mlCurrentScale) - moPicture.XDevToUser(0, mlCurrentScale))
        ' Same direction logic as DrawArrow: tip, head base 6 pixels further, shaft end 7 beyond.
        If mbArrowUp Then
            ' The tip leaves the value by the gap.
            fY2 = mfY1 + fYOffset
            ' Head base is 6 pixels past the tip in user units.
            fY1 = fY2 + (moPicture.YDevToUser(6, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
            ' Shaft end lies beyond the head base.
            fY3 = fY1 + fYOffSet1
        Else
            ' Downward arrow: every offset is subtracted instead of added.
            fY2 = mfY1 - fYOffset
            fY1 = fY2 - (moPicture.YDevToUser(6, mlCurrentScale) - moPicture.YDevToUser(0, mlCurrentScale))
            fY3 = fY1 - fYOffSet1
        End If
        ' All vertices are turned into pixels, so the edge tests below pass False and skip
        ' conversion.
        fX2 = moPicture.XUserToDev(fX2, mlCurrentScale)
        fX3 = moPicture.XUserToDev(fX3, mlCurrentScale)
        fX1 = moPicture.XUserToDev(mfX1, mlCurrentScale)
        fY2 = moPicture.YUserToDev(fY2, mlCurrentScale)
        fY1 = moPicture.YUserToDev(fY1, mlCurrentScale)
        fX4 = moPicture.XUserToDev(fX4, mlCurrentScale)
        fX5 = moPicture.XUserToDev(fX5, mlCurrentScale)
        fY3 = moPicture.YUserToDev(fY3, mlCurrentScale)
        'Check if point fX,fY is in the "arrow" object

        'Top arrow
        If CloseToTrendline(fX, fY, fX2, fY1, fX1, fY2, False) Then
            ' Edges are tested in outline order: head left to tip, tip to head right, along the
            ' head base, up the shaft right side, across its end, down its left side, and back
            ' along the head base.
            Return True
        End If
        ' Tip to head right corner.
        If CloseToTrendline(fX, fY, fX1, fY2, fX3, fY1, False) Then
            Return True
        End If
        ' Head base from the right corner to the shaft.
        If CloseToTrendline(fX, fY, fX3, fY1, fX5, fY1, False) Then
            Return True
        End If
        ' Right side of the shaft.
        If CloseToTrendline(fX, fY, fX5, fY1, fX5, fY3, False) Then
            Return True
        End If
        ' Far end of the shaft.
        If CloseToTrendline(fX, fY, fX5, fY3, fX4, fY3, False) Then
            Return True
        End If
        ' Left side of the shaft.
        If CloseToTrendline(fX, fY, fX4, fY3, fX4, fY1, False) Then
            Return True
        End If
        ' Head base from the shaft to the left corner; when no edge is hit the result stays False.
        If CloseToTrendline(fX, fY, fX4, fY1, fX2, fY1, False) Then
            Return True
        End If

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : GetDistBetweenPoints
    ' DateTime  : 10/14/04 13:20
    ' Purpose   : Returns the distance between the two points fX1,fY1 and fX2,Fy2
    '             (in the same way as other functions within this stored procedure are
    '             called).
    '---------------------------------------------------------------------------------------
    '
    Private Function GetDistBetweenPoints(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Single
        ' Plain Euclidean distance; callers pass pixels.
        GetDistBetweenPoints = Math.Abs(Math.Sqrt((fX2 - fX1) ^ 2 + (fY2 - fY1) ^ 2))
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CloseToBox
    ' DateTime  : 10/14/04 13:20
    ' Purpose   : Conclude if x and y coordinate is "close" to box/Rectangle coordinates
    '---------------------------------------------------------------------------------------
    '
    Private Function CloseToBox(ByVal fX As Single, ByVal fY As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        'Check the 4 sides in the rectangle
        If CloseToTrendline(fX, fY, fX1, fY1, fX1, fY2, True) Then
            ' Sides are tested with scaling, so callers pass corners in user units; the first side
            ' within 4 pixels gives True.
            CloseToBox = True
        ElseIf CloseToTrendline(fX, fY, fX1, fY2, fX2, fY2, True) Then
            CloseToBox = True
        ElseIf CloseToTrendline(fX, fY, fX2, fY2, fX2, fY1, True) Then
            CloseToBox = True
        ElseIf CloseToTrendline(fX, fY, fX2, fY1, fX1, fY1, True) Then
            CloseToBox = True
        Else
            CloseToBox = False
        End If
    End Function


    '---------------------------------------------------------------------------------------
    ' Procedure : DistPointToLine
    ' DateTime  : 10/14/04 13:20
    ' Purpose   : Returns the distance between the point X,Y and the line given by the
    '             points x0,Y0 and X1,Y1
    '---------------------------------------------------------------------------------------
    '
    Private Function DistPointToLine(ByVal x As Single, ByVal y As Single, ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single) As Single
        ' Perpendicular distance from (x, y) to the infinite line through the two points, using
        ' the line equation divided by the segment length.
        Dim Dist As Single
        ' Coincident points have no direction, so the distance to that point is returned instead
        ' of dividing by zero.
        If x1 = x0 And y1 = y0 Then
            Dist = Math.Abs(Math.Sqrt((x1 - x) * (x1 - x) + (y1 - y) * (y1 - y)))
        Else
            ' Example: line (0,0)-(10,0) and point (5,3) give |0 + 30 + 0| / 10 = 3.
            Dist = Math.Abs(((y0 - y1) * x + (x1 - x0) * y + (x0 * y1 - x1 * y0)) / Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)))
        End If
        ' Callers compare this against pixel tolerances of 4 or 10.
        DistPointToLine = Dist
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : MouseDown
    ' DateTime  : 10/11/04 16:24
    ' Purpose   : Mouse down
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        ' Only the left button changes selection; other buttons leave it as it was and return
        ' False.
        Const sPROCEDURE As String = "MouseDown"
        Dim sErrStack As String = String.Empty
        Try
            ' Coordinates are pixels as MouseSelection expects.
            If nButton = enuMouseButtons.enuLeftButton Then
                ' A hit selects the object and reports that the click was handled.
                If MouseSelection(fX, fY) Then
                    mbSelected = True
                    ' True tells the caller the click was handled by this object.
                    MouseDown = True
                Else
                    ' A left click elsewhere deselects but returns False, so the click is not
                    ' reported as handled.
                    mbSelected = False
                End If
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : MouseUp
    ' DateTime  : 10/11/04 16:24
    ' Purpose   : Mouse up
    '---------------------------------------------------------------------------------------
    '
    Public Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        ' Same rule as MouseDown: a left-button release reselects or deselects by the same hit
        ' test.
        Const sPROCEDURE As String = "MouseUp"
        Dim sErrStack As String = String.Empty
        Try
            ' Other buttons leave the selection unchanged.
            If nButton = enuMouseButtons.enuLeftButton Then
                ' A miss deselects the object and returns False.
                If MouseSelection(fX, fY) Then
                    mbSelected = True
                    MouseUp = True
                Else
                    mbSelected = False
                End If
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : GetScaleLabels
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Get scale labels
    '---------------------------------------------------------------------------------------
    '
    Private Function GetScaleLabels(ByVal fMin As Single, _
            ByVal fMax As Single, ByVal fTopScale As Single, _
            ByVal fBottomScale As Single, ByVal lScale As Integer, _
            ByRef atLabels() As TypeLabel) As Integer
        'Get the labels to be printed on the scale, returns the number of labels
        Dim i As Integer
        ' Collects user labels and optional default labels sorted by value, positions each, then
        ' removes those outside the scale or overlapping the previous one; returns the count kept.
        ' The function's own return variable is the running count.
        Dim bLine As Boolean
        ' Room for every user label plus the three default ones: zero, min and max.
        ReDim atLabels(mnNumLabels + 2)
        ' DrawScale is set to 0 while labels are measured; DrawFullScale sets it back before
        ' drawing each label.
        moPicture.DrawScale = 0
        ' Only user labels between fMin and fMax are considered.
        For i = 0 To mnNumLabels - 1
            ' Labels exactly at fMin or fMax are kept, but without grid lines.
            If mafLabels(i) >= fMin And mafLabels(i) <= fMax Then
                ' Final text for this label.
                Dim sLabel As String
                ' Given text gets the same edge padding FormatNumber_Renamed adds.
                If Len(masLabels(i)) > 0 Then
                    sLabel = masLabels(i)
                    ' The space goes on the side facing the plot.
                    If moPicture.PriceScalePosition = enuPriceScalePosition.enuPriceScaleLeft Then
                        sLabel = " " & sLabel
                    Else
                        sLabel = sLabel & " "
                    End If
                Else
                    ' Empty text is replaced by the formatted number.
                    sLabel = FormatNumber_Renamed(mafLabels(i))
                End If
                ' Grid lines are suppressed at the very top and bottom of the range.
                bLine = Not (mafLabels(i) = fMin Or mafLabels(i) = fMax)
                ' AddLabel keeps the list sorted and ignores a value already present.
                Call AddLabel(sLabel, mafLabels(i), mlColor, bLine, atLabels, GetScaleLabels)
            End If
        Next i
        ' Default labels use the background palette colour for their grid lines.
        If mbDefLabels Then
            ' Zero gets a labelled grid line only when the range crosses it.
            If fMin < 0 And fMax > 0 Then
                ' Empty text makes AddLabel format the number.
                Call AddLabel("", 0, moPicture.Palette(enuPCDPalette.enuPalBackground), True, atLabels, GetScaleLabels)
            End If
            ' Min and max are added without grid lines; a user label already at that value keeps
            ' its own text because AddLabel drops duplicates.
            Call AddLabel("", fMin, moPicture.Palette(enuPCDPalette.enuPalBackground), False, atLabels, GetScaleLabels)
            ' The max label, like the min label, has no grid line.
            Call AddLabel("", fMax, moPicture.Palette(enuPCDPalette.enuPalBackground), False, atLabels, GetScaleLabels)
        End If
        ' Index used when shifting entries down.
        Dim j As Integer
        ' Walks the sorted list and compacts it in place.
        i = 0
        ' The count shrinks during the loop, so the bound is re-read each pass.
        While i < GetScaleLabels
            ' Sets the label's pixel extent and alignment.
            Call CalcLabel(atLabels(i), fMin, fMax, fTopScale, fBottomScale, lScale)
            ' Here bLine means "keep this label"; the stored grid-line flag is atLabels(i).bLine.
            bLine = True
            'Include label in list if within range
            If atLabels(i).fTop < fTopScale Or atLabels(i).fBottom > fBottomScale Then
                ' Labels sticking out of the top or bottom bound are dropped.
                bLine = False
                'Eliminate label too close to previous label
            ElseIf i > 0 Then
                ' Overlap means either end of this label falls inside the previous label's extent.
                If atLabels(i).fTop >= atLabels(i - 1).fTop And _
                        atLabels(i).fTop <= atLabels(i - 1).fBottom Or _
                        atLabels(i).fBottom >= atLabels(i - 1).fTop And _
                        atLabels(i).fBottom <= atLabels(i - 1).fBottom Then
                    ' When the two clash and only this one has a grid line, it replaces the
                    ' previous label, so grid-line labels win over plain ones.
                    If atLabels(i).bLine <> atLabels(i - 1).bLine _
                            And atLabels(i).bLine Then
                        ' The replacement takes the previous slot; the current slot is removed
                        ' below.
                        atLabels(i - 1) = atLabels(i)
                    End If
                    ' In every clash the current slot is removed.
                    bLine = False
                End If
            End If
            ' Removal shifts later entries down and lowers the count without advancing i, so the
            ' shifted entry is checked next.
            If Not bLine Then
                ' Entries above i move down one slot.
                For j = i To GetScaleLabels - 2
                    atLabels(j) = atLabels(j + 1)
                Next j
                ' One fewer label remains.
                GetScaleLabels = GetScaleLabels - 1
            Else
                ' The label is kept; move to the next one.
                i = i + 1
            End If
        End While
    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : AddLabel
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Add label
    '---------------------------------------------------------------------------------------
    '
    Private Sub AddLabel(ByVal sLabel As String, ByVal fValue As Single,
                         ByVal lColor As Integer, ByVal bLine As Boolean,
                         ByRef atLabels() As TypeLabel, ByRef nNumLabels As Integer)
        ' Inserts one label into the array, kept in ascending order of fValue, and raises the
        ' count; a value already present is ignored. The array must have room for one more entry.
        Dim i As Integer
        ' Insertion index, defaulting to the end of the list.
        Dim L As Integer
        'Insert label in sorted list
        L = nNumLabels
        ' The first larger value marks where to insert.
        For i = 0 To nNumLabels - 1
            'Don't insert if label alread exists
            If fValue = atLabels(i).fValue Then
                ' Duplicate values are dropped, so the first label added for a value keeps its
                ' text and flags.
                Exit Sub
            ElseIf fValue < atLabels(i).fValue Then
                ' Insert before the first larger value.
                L = i
                Exit For
            End If
        Next i
        ' Entries from L upward shift up one slot to free position L. Example: values {1, 5, 9}
        ' and new value 4 give L 1 and {1, 4, 5, 9}.
        For i = nNumLabels To L + 1 Step -1
            atLabels(i) = atLabels(i - 1)
        Next i
        ' Empty text is replaced with the formatted value.
        If Len(sLabel) > 0 Then
            atLabels(L).sLabel = sLabel
        Else
            atLabels(L).sLabel = FormatNumber_Renamed(fValue)
        End If
        ' Alignment and extent are left for CalcLabel.
        atLabels(L).fValue = fValue
        atLabels(L).lColor = lColor
        atLabels(L).bLine = bLine
        ' The caller's count, passed by reference, grows by one.
        nNumLabels = nNumLabels + 1
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : CalcLabel
    ' DateTime  : 10/12/04 15:26
    ' Purpose   : Calculate a label
    '---------------------------------------------------------------------------------------
    '
    Private Sub CalcLabel(ByRef tLabel As TypeLabel, ByVal fMin As Single, ByVal fMax As Single, ByVal fTopScale As Single, ByVal fBottomScale As Single, ByVal lScale As Integer)

        'Adjust label position and alignment
        'Default format
        Dim nFormatLeft As enuTextFormat, nFormatRight As enuTextFormat
        ' Positions a label at its value in pixels, centred vertically, and pins it to the top or
        ' bottom bound when it would stick out, changing the alignment to match.
        Dim nFormatBottomPrice As enuTextFormat
        ' Horizontal alignment follows the side of the price scale; the name does not say which
        ' side.
        nFormatLeft = IIf(moPicture.PriceScalePosition = enuPriceScalePosition.enuPriceScaleLeft, enuTextFormat.enuTextFormatLeft, enuTextFormat.enuTextFormatRight)
        ' The default format adds vertical centring to the side alignment.
        nFormatRight = IIf(moPicture.PriceScalePosition = enuPriceScalePosition.enuPriceScaleLeft, enuTextFormat.enuTextFormatLeft, enuTextFormat.enuTextFormatRight) _
                           Or enuTextFormat.enuTextFormatVCenter
        ' Bottom-anchored format for labels pinned to the lower bound.
        nFormatBottomPrice = IIf(moPicture.PriceScalePosition = enuPriceScalePosition.enuPriceScaleLeft, enuTextFormat.enuTextFormatLeftBottom, enuTextFormat.enuTextFormatRightBottom)

        ' Find top and bottom positions in device measurements
        Dim fY As Single, fL As Single
        ' Label centre in device pixels for the given scale.
        fY = moPicture.YUserToDev(tLabel.fValue, lScale)
        ' Label height is taken as three quarters of the text height. Example: text height 16 at y
        ' 100 gives extent 94 to 106.
        fL = 0.75 * moPicture.TextHeight(tLabel.sLabel)

        ' Default scale
        tLabel.nFormat = nFormatRight
        ' Half the height above and below the centre.
        tLabel.fTop = fY - fL / 2
        ' Bottom of the centred extent.
        tLabel.fBottom = fY + fL / 2

        ' A label above the top bound is pinned to it and anchored by its top.
        If tLabel.fTop < fTopScale Then
            tLabel.nFormat = nFormatLeft
            tLabel.fTop = fTopScale
            tLabel.fBottom = fTopScale + fL
        ElseIf tLabel.fBottom > fBottomScale Then
            tLabel.nFormat = nFormatBottomPrice
            tLabel.fTop = fBottomScale - fL
            tLabel.fBottom = fBottomScale
        End If
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : SetCurrentScale
    ' DateTime  : 10/14/04 13:20
    ' Purpose   : Set current scale
    '---------------------------------------------------------------------------------------
    '
    Private Function SetCurrentScale(ByVal nStartRec As Integer, ByVal nEndRec As Integer) As Boolean
        ' Picks the scale for drawing: the existing price or volume scale, or a new one sized from
        ' the min/max arrays over the view. Returns False when no valid range exists, so
        ' DrawPlotObj draws nothing.
        Dim fTBOStart As Integer, fTBOEnd As Integer, fMinScale As Single, fMaxScale As Single
        ' fBar and fRange place the visible bars with half a bar of margin.
        Dim fBar As Single, fRange As Single, fAdjust As Single
        'Get start and end tbo's
        fTBOStart = moPicture.LeftTBO
        ' Visible TBO range of the picture.
        fTBOEnd = moPicture.RightTBO
        ' Example: left 100 and right 149 give fBar 99.5 and fRange 50.
        fBar = fTBOStart - 0.5
        ' One unit per bar, both ends inclusive.
        fRange = fTBOEnd - fTBOStart + 1

        ' The value scale builds its own scales in DrawFullScale, so mlCurrentScale is left as it
        ' was.
        If mnType = enuPlotObjType.enuScale Then
            SetCurrentScale = True
            Exit Function
        End If

        ' Price and volume reuse the chart's scale; they are never destroyed here.
        Select Case mnPlotScale
            ' Reuses the price plot's current scale.
            Case enuPlotScale.enuPlotScalePrice
                'Use the user scale when mnPlotScale is ut_ Scale then
                mlCurrentScale = moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot)
            ' Reuses the volume plot's current scale.
            Case enuPlotScale.enuPlotScaleVolume
                'Use the user scale when mnPlotScale is ut_ Scale then
                mlCurrentScale = moPicture.GetScale(enuPCDChartZone.enuChartZoneVolumePlot)
            ' Other objects get a private scale fitted to the min/max values in view.
            Case Else
                'Get the minimum and maximum data value for the data points in view
                Call DetermineMinAndMaxValues(mafMinScaleValue, mafMaxScaleValue, nStartRec, nEndRec, fMinScale, fMaxScale)
                'the scale for the view will not be created if the scale is not within range
                If fMinScale > -1.0E+20 And fMinScale < 1.0E+20 And fMaxScale > -1.0E+20 And fMaxScale < 1.0E+20 Then
                    ' Same padding as DrawFullScale.
                    fAdjust = SCALEADJUST * (fMaxScale - fMinScale)
                    ' The last argument is the negative padded span, as in DrawFullScale; x runs
                    ' from fBar over fRange bars.
                    mlDrawScale = moPicture.CreateScale(mnGraphZone, fBar, fMaxScale + fAdjust, fRange, fMinScale - fAdjust - (fMaxScale + fAdjust))
                    ' Kept in mlDrawScale so DrawPlotObj or Terminate can destroy it later.
                    mlCurrentScale = mlDrawScale
                    ' The chart area takes its user scale from this new scale.
                    moPicture.SetChartAreaUserScaleFrom(mnGraphZone, mlCurrentScale)
                Else
                    ' Zero makes the caller skip drawing; hit tests keep using zero until the next
                    ' successful draw.
                    mlCurrentScale = 0
                    Return False
                End If
        End Select
        ' A usable scale is now in mlCurrentScale.
        SetCurrentScale = True
    End Function
    '---------------------------------------------------------------------------------------
    ' Procedure : GetLineValue
    ' DateTime  : 2/3/2009
    ' Purpose   : Get the value at the record for trendlines and polylines
    '---------------------------------------------------------------------------------------
    '
    Public Function GetLineValue(ByVal nRec As Integer, ByVal fTBO As Single, ByRef fValue As Single) As Boolean
        ' Returns True and the object's value at the given TBO or record: interpolated for
        ' trendlines, polylines and multi-polylines, read directly for the slice kinds. The result
        ' is False when out of range or when the value equals FLRVALUE.
        Const sPROCEDURE As String = "GetLineValue"
        Dim sErrStack As String = String.Empty
        Try
            ' fValue is 0 on every False return except the FLRVALUE check at the end.
            fValue = 0
            ' Trendlines interpolate between their two ends and ignore nRec.
            If mnType = enuPlotObjType.enuTrendline Then
                'Check that tbo is within the trendline bounds.
                If fTBO < mfX1 OrElse fTBO > mfX2 Then Return False
                ' A vertical segment, or TBO outside mfX1..mfX2, gives False, so mfX1 must not
                ' exceed mfX2. Example: (10, 100) to (20, 120) at TBO 15 gives 110.
                If mfX2 - mfX1 = 0 Then Return False
                'Get the value at the input tbo.
                fValue = mfY1 + ((mfY2 - mfY1) * (fTBO - mfX1) / (mfX2 - mfX1))
            ElseIf mnType = enuPlotObjType.enuPolyline OrElse mnType = enuPlotObjType.enuPolylineWithColors Then
                ' Polylines interpolate between the stored points around the TBO and ignore nRec.
                If mafValue Is Nothing OrElse mafX2 Is Nothing Then Return False
                'Use a binary search for quick lookup.
                Dim nPt As Integer = Array.BinarySearch(mafX2, fTBO)
                ' BinarySearch returns the bitwise complement of the next larger element's index
                ' when the value is missing; Xor -1 undoes it. Example: x {10, 20, 30} and TBO 25
                ' give -3, then 2, interpolating between points 1 and 2.
                If nPt < 0 Then
                    'If the value is not found in the list then return a negated negative
                    'in the lower 2's complement bit pattern is the index of the next larger value.
                    nPt = nPt Xor -1
                End If
                'If the start of the polyline then the x value is not between the start and end of the line. 
                If nPt = 0 Then
                    ' A TBO before the first point, or exactly on it, has no previous point.
                    Return False
                ElseIf nPt >= mafValue.Length Then
                    ' A TBO past the last point has no next point.
                    Return False
                ElseIf mafX2(nPt) - mafX2(nPt - 1) = 0 Then
                    ' Equal x values would divide by zero.
                    Return False
                Else
                    'Get the value at the input tbo.
                    fValue = mafValue(nPt - 1) + ((mafValue(nPt) - mafValue(nPt - 1)) * (fTBO - mafX2(nPt - 1)) / (mafX2(nPt) - mafX2(nPt - 1)))
                End If
            ElseIf mnType = enuPlotObjType.enuMultiPolyLine Then
                ' Multi-polylines interpolate only along the first segment (columns 0 and 1) of
                ' each line.
                If mafX Is Nothing Then Return False
                ' Lines are searched in order, and the first one spanning the TBO is used.
                For i As Integer = 0 To mafX.GetLength(0) - 1
                    ' The segment must ascend in x and contain the TBO.
                    If fTBO >= mafX(i, 0) AndAlso fTBO <= mafX(i, 1) AndAlso
                        mafX(i, 1) - mafX(i, 0) <> 0 Then
                        'Get the value at the input tbo.
                        fValue = mafY(i, 0) + ((mafY(i, 1) - mafY(i, 0)) * (fTBO - mafX(i, 0)) / (mafX(i, 1) - mafX(i, 0)))
                        ' A value equal to FLRVALUE counts as no value.
                        Return fValue <> FLRVALUE
                    End If
                Next
                ' No line spans the TBO.
                Return False
            Else
                ' The slice kinds read the value stored for the record.
                If mafValue Is Nothing Then Return False
                ' Absolute record to slice index. Example: slice start 100 and nRec 105 give index
                ' 5.
                nRec = nRec - mnStartRec
                ' Records outside the slice give False.
                If nRec < 0 OrElse nRec >= mafValue.Length Then Return False
                'Other plot objs just have a value at a point.
                fValue = mafValue(nRec)
            End If
            ' FLRVALUE is reported as no value; any error caught below also leaves the result
            ' False.
            Return fValue <> FLRVALUE

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrStack, False)
        End Try
    End Function
End Class
