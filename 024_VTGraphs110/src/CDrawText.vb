' Places a text on a chart and lets the user move it, edit it and save it. Until the text exists
' (mbRealText False), Initialize takes colour, period and compression from the chart. The first
' left press records a bar and price, and the release asks for the text and marks it placed. After
' that, MouseDown hit-tests the text's pixel box, MouseMove shifts it by the pointer's travel, and
' MouseUp snaps it to a bar and reports a move. GetSettings turns the bar position into a date for
' saving, and SetSettings with PlaceAtSettings turns it back.
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' A text placed on a chart (the chart's Text drawing tool): the press that places it asks for the
''' text, which then stands at the bar and price pressed, left and top aligned. A press on the text
''' selects it, a drag moves it, its settings edit the text.
''' </summary>
Public Class CDrawText
    Inherits CGraphBase

    Private moPCD As IOTPicture
    ''' <summary>
    ''' The saved state. The live position is kept in mfX1/mfY1 and is copied into these settings
    ''' only by GetSettings.
    ''' </summary>
    Private moSettings As New CDrawSettingsText
    ''' <summary>
    ''' Stays False until text is entered. While it is False, Draw, Hit and GetSettings do nothing.
    ''' </summary>
    Private mbRealText As Boolean
    Private mbSelected As Boolean
    ''' <summary>True while a press on the text is being dragged.</summary>
    Private mbMouseIn As Boolean
    ''' <summary>
    ''' Position in the chart's user units: bar position and price.
    ''' </summary>
    Private mfX1, mfY1 As Single
    ''' <summary>
    ''' The position when a drag began, compared in MouseUp. mfX/mfY hold the pointer's last
    ''' user-unit position during the drag.
    ''' </summary>
    Private mfX1Orig, mfY1Orig As Single
    Private mfX, mfY As Single

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        moDP = oDP
        moPCD = oPicture
        If moDP Is Nothing Then Exit Sub
        ' SetSettings may run before Initialize, when PlaceAtSettings exits for lack of data. That
        ' is why a loaded text is positioned again here, once moDP is known.
        If Not mbRealText Then
            moSettings.lColor = moPCD.Palette(enuPCDPalette.enuPalGraphText)
            moSettings.nPeriod = moDP.Periodicity
            moSettings.nCompression = moDP.Compression
        Else
            PlaceAtSettings()
        End If
    End Sub

    ''' <summary>A placed text stands at its settings' date and price (on the chart's data).</summary>
    Private Sub PlaceAtSettings()
        ' A zero OLE Automation date marks that no date was saved, and the current position is
        ' then kept.
        If Not mbRealText OrElse moDP Is Nothing OrElse moSettings.dX1 = Date.FromOADate(0) Then Exit Sub
        ' Turns the saved date back into an x position, the reverse of ConvertTBOToDate in
        ' GetSettings, with the same timeframe settings.
        mfX1 = ConvertDateToTBO(moSettings.dX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
        mfY1 = moSettings.fY1
    End Sub

    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            If moPCD Is Nothing OrElse moDP Is Nothing OrElse Not mbRealText Then Exit Sub
            ' The text is drawn in user scale so it follows its bar and price. The scale is set
            ' back to 0 before the box because TextBox works in device pixels.
            moPCD.DrawScale = mlScale
            moPCD.Text(moSettings.sText, mfX1, mfY1, 0, 0, moSettings.lColor, Nothing, enuTextFormat.enuTextFormatLeftTop)
            moPCD.DrawScale = 0
            If mbSelected Then
                Dim tBox As System.Drawing.RectangleF = TextBox()
                ' The selection box stands 2 pixels outside the text on each side, in a colour
                ' chosen from the background.
                moPCD.Line(enuLineFlags.B, tBox.Left - 2, tBox.Top - 2, tBox.Right + 2, tBox.Bottom + 2, HighLightColor(moPCD.BackColor))
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>The text's rectangle in device pixels.</summary>
    Private Function TextBox() As System.Drawing.RectangleF
        ' The top-left corner is converted to device pixels and the size comes from measuring the
        ' text, matching the left-top format used in Draw.
        Return New System.Drawing.RectangleF(moPCD.XUserToDev(mfX1, mlScale), moPCD.YUserToDev(mfY1, mlScale), moPCD.TextWidth(moSettings.sText), moPCD.TextHeight(moSettings.sText))
    End Function

    Private Function Hit(ByVal fX As Single, ByVal fY As Single) As Boolean
        If Not mbRealText Then Return False
        Dim tBox As System.Drawing.RectangleF = TextBox()
        ' Grows each side by 3 pixels. A 40 by 12 box becomes 46 by 18, so a press just beside the
        ' text still hits it.
        tBox.Inflate(3, 3)
        Return tBox.Contains(fX, fY)
    End Function

    ''' <summary>
    ''' The first press marks where the text goes (its release asks for the text); a later press on
    ''' the text takes it for a drag.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        If moPCD Is Nothing OrElse moDP Is Nothing Then Return False
        If Not mbRealText Then
            ' Only a left press places a new text.
            If (nButton And enuMouseButtons.enuLeftButton) = 0 Then Return False
            moPCD.PointDevToUser(fX, fY, mfX1, mfY1, False, mlScale)
            ' Snaps to a whole bar. Math.Round rounds halves to even, so 12.6 gives 13 and 12.5
            ' gives 12.
            mfX1 = Math.Round(mfX1)
            mbMouseIn = True
            Return True
        End If
        Dim bHit As Boolean = Hit(fX, fY)
        ' Every press updates the selection. A miss deselects the text and returns False.
        Selected = bHit
        If bHit AndAlso (nButton And enuMouseButtons.enuLeftButton) <> 0 Then
            mbMouseIn = True
            ' A right press on the text selects it but starts no drag.
            mfX1Orig = mfX1 : mfY1Orig = mfY1
            moPCD.PointDevToUser(fX, fY, mfX, mfY, False, mlScale)
        End If
        Return bHit
    End Function

    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        If Not mbMouseIn OrElse Not mbRealText OrElse moPCD Is Nothing Then Return False
        Dim fNewX, fNewY As Single
        moPCD.PointDevToUser(fX, fY, fNewX, fNewY, False, mlScale)
        ' Moves by the pointer's change in user units, so the offset between pointer and text
        ' corner is kept. A drag from price 100 to 102 raises mfY1 by 2.
        mfX1 += fNewX - mfX
        mfY1 += fNewY - mfY
        mfX = fNewX : mfY = fNewY
        Return True
    End Function

    ''' <summary>The release places a new text (none given leaves it empty) or ends a drag.</summary>
    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        ' Returns False when no press of this graph began the gesture.
        If moPCD Is Nothing OrElse Not mbMouseIn Then Return False
        mbMouseIn = False
        If Not mbRealText Then
            Dim sText As String = InputBox(TL("Text:"), TL("Add Text"))
            ' A blank entry leaves the text unplaced. mbMouseIn is already cleared, so the next
            ' press starts placing again.
            If Len(Trim(sText)) = 0 Then Return False
            moSettings.sText = sText
            mbRealText = True
            Selected = True
            Return True
        End If
        ' After a drag only the bar is snapped; the price is not. GraphChange fires only when the
        ' position differs from where the drag began.
        mfX1 = Math.Round(mfX1)
        If mfX1Orig <> mfX1 OrElse mfY1Orig <> mfY1 Then moPCD.GraphChange(Me)
        Return True
    End Function

    ''' <summary>The settings edit the text.</summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean
        Dim sText As String = InputBox(TL("Text:"), TL("Text Settings"), moSettings.sText)
        ' A blank or unchanged text returns False without telling the chart.
        If Len(Trim(sText)) = 0 OrElse sText = moSettings.sText Then Return False
        moSettings.sText = sText
        If Not moPCD Is Nothing Then moPCD.GraphChange(Me)
        Return True
    End Function

    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        ' Claims the deletion only when the point hits the text.
        Return Not moPCD Is Nothing AndAlso Hit(fX, fY)
    End Function

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            ' True until a text is placed, and GetSettings then returns Nothing.
            Return Not mbRealText
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "CDrawText: " & If(moDP Is Nothing, "", moDP.Symbol)
        End Get
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Return mbSelected
        End Get
        Set(ByVal Value As Boolean)
            mbSelected = Value
        End Set
    End Property

    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object
        Select Case nPropId
            ' Price1 gives the live mfY1, not the saved fY1. Alert is always False, and unknown
            ' ids give 0.
            Case enuTrendlineProp.enuLinePropColor : Return moSettings.lColor
            Case enuTrendlineProp.enuLinePropPrice1 : Return mfY1
            Case enuTrendlineProp.enuLinePropTag : Return moSettings.lTag
            Case enuTrendlineProp.enuLinePropAlert : Return False
            Case enuGraphProp.enuGraphType : Return enuGraphType.enuGraphTypeText
            Case enuGraphProp.enuGraphPropDataPeriod : Return moSettings.nPeriod
            Case enuGraphProp.enuGraphPropDataCompression : Return moSettings.nCompression
            Case enuGraphProp.enuGraphPropShowAcrossAllTimeframes : Return moSettings.bShowAcrossTimeframes
            Case enuGraphProp.enuGraphTPExchange : Return If(moDP Is Nothing, "", moDP.TradePeriodPC.Exchange)
        End Select
        Return 0
    End Function

    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)
        Select Case nPropId
            Case enuTrendlineProp.enuLinePropColor : moSettings.lColor = CInt(Value)
            ' Only colour, price and tag can be set; other ids are ignored.
            Case enuTrendlineProp.enuLinePropPrice1 : mfY1 = CSng(Value)
            Case enuTrendlineProp.enuLinePropTag : moSettings.lTag = CInt(Value)
        End Select
    End Sub

    Public Overrides Function GetSettings() As Byte()
        If IsEmpty Then Return Nothing
        ' The date is recomputed only when the chart shows the saved period and compression.
        ' Otherwise the stored dX1 is kept.
        If Not moDP Is Nothing AndAlso moDP.Periodicity = moSettings.nPeriod AndAlso moDP.Compression = moSettings.nCompression Then
            moSettings.dX1 = ConvertTBOToDate(mfX1, moDP, moSettings.bShowAcrossTimeframes, moSettings.nPeriod, moSettings.nCompression)
            ' The single point is copied into the line base's second point, and the same is done
            ' for the price below.
            moSettings.dX2 = moSettings.dX1
        End If
        moSettings.fY1 = mfY1
        moSettings.fY2 = mfY1
        ' SetSettings reads this back into mbRealText.
        moSettings.nRealLine = CByte(If(mbRealText, 1, 0))
        Return moSettings.WriteToBinary()
    End Function

    Public Overrides Sub SetSettings(ByVal oValue() As Byte)
        moSettings.LoadFromBinary(oValue)
        ' Restores the placed flag first, because PlaceAtSettings exits while it is False.
        mbRealText = moSettings.nRealLine <> 0
        PlaceAtSettings()
    End Sub

    Public Overrides Function GetTag() As Object
        ' The tag lives in the settings, so it is saved and loaded with them.
        Return moSettings.lTag
    End Function

    Public Overrides Sub SetTag(ByVal oValue As Object)
        moSettings.lTag = CInt(oValue)
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Return enuGraphType.enuGraphTypeText
        End Get
    End Property

End Class
