Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The seasonal graph of the monthly and quarterly yield indicators: one bar a month (January to
''' December) or a quarter (the quarter-start months 1, 4, 7 and 10) of the table the indicator
''' hands it, indexed by calendar month, drawn up or down from a zero line across the indicator's
''' plot area in the indicator's colour, with a caption when the indicator shows one. The
''' indicator rebuilds it, so it keeps no settings of its own.
''' </summary>
Public Class CGraphSeasonal
    Inherits CGraphBase

    Private ReadOnly mbQuarterly As Boolean
    Private ReadOnly mnPlotArea As enuPCDChartZone
    Private ReadOnly mnColor As Integer
    Private ReadOnly mbCaption As Boolean
    Private mafMonths() As Single
    Private moPicture As IOTPicture
    Private mbSelected As Boolean
    Private moTag As Object

    Public Sub New(ByVal bQuarterly As Boolean, ByVal nPlotArea As enuPCDChartZone, ByVal nColor As Integer, ByVal bCaption As Boolean)
        mbQuarterly = bQuarterly
        mnPlotArea = nPlotArea
        mnColor = nColor
        mbCaption = bCaption
    End Sub

    ''' <summary>
    ''' The table by calendar month (index 1 to 12; index 0 is not read).
    ''' </summary>
    Public Sub SetData(ByVal afMonths() As Single)
        mafMonths = afMonths
    End Sub

    ''' <summary>
    ''' True once the chart has taken the graph in (Initialize), False before.
    ''' </summary>
    Public ReadOnly Property Initialized() As Boolean
        Get
            Return moPicture IsNot Nothing
        End Get
    End Property

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        moPicture = oPicture
        moDP = oDP
    End Sub

    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim anMonths() As Integer = If(mbQuarterly, New Integer() {1, 4, 7, 10}, New Integer() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12})
            Dim fMax As Single, fBar As Single, fMid As Single, fTop As Single
            Dim i As Integer

            If moPicture Is Nothing OrElse mafMonths Is Nothing OrElse mafMonths.Length <= 12 Then Exit Sub

            For i = 0 To anMonths.Length - 1
                fMax = Math.Max(fMax, Math.Abs(mafMonths(anMonths(i))))
            Next i

            ' Device coordinates: the zero line halves the area and the largest bar fills nine
            ' tenths of its half.
            moPicture.DrawScale = 0
            moPicture.DrawMode = enuPCDDrawMode.enuDrawCopyPen
            moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
            moPicture.LineWidth = 1
            fBar = fWidth / anMonths.Length
            fMid = fOri_Y + fHeight / 2
            moPicture.Line(enuLineFlags.Line, fOri_X, fMid, fOri_X + fWidth, fMid, mnColor)
            For i = 0 To anMonths.Length - 1
                fTop = fMid
                If fMax > 0 Then fTop = fMid - mafMonths(anMonths(i)) / fMax * fHeight * 0.45F
                moPicture.Line(enuLineFlags.BF, fOri_X + (i + 0.2F) * fBar, Math.Min(fMid, fTop), fOri_X + (i + 0.8F) * fBar, Math.Max(fMid, fTop), mnColor)
            Next i

            If mbCaption Then moPicture.Text(Name, fOri_X, fOri_Y + 5, moPicture.TextWidth(Name) + 15, 0, mnColor, moPicture.GetGraphFont, CType(2048, enuTextFormat))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Return mafMonths Is Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return If(mbQuarterly, "Quarterly Seasonality", "Monthly Seasonality")
        End Get
    End Property

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Return enuGraphType.enuGraphTypeOther
        End Get
    End Property

    ''' <summary>
    ''' The graph is not picked or moved with the mouse.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' -9999 is the chart zone the graph draws in, as for the chart's other graphs.
    ''' </summary>
    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        If nPropId = -9999 Then Return mnPlotArea
        Return 0
    End Function

    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal oValue As Object)
    End Sub

    Public Overrides Property Selected() As Boolean
        Get
            Return mbSelected
        End Get
        Set(ByVal bSelected As Boolean)
            mbSelected = bSelected
        End Set
    End Property

    Public Overrides Function GetSettings() As Byte()
        Return Nothing
    End Function

    Public Overrides Sub SetSettings(ByVal abValue() As Byte)
    End Sub

    Public Overrides Function GetTag() As Object
        Return moTag
    End Function

    Public Overrides Sub SetTag(ByVal oValue As Object)
        moTag = oValue
    End Sub

End Class
