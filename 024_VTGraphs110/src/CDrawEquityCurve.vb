' Draws equity curves from the data provider's equity-curve calculations onto a picture surface,
' lets the user select a curve with a left click, and exposes each method's line style, width and
' color through numeric property IDs and a binary settings blob. Initialize stores the data
' provider and picture; Draw and MouseDown exit while either is Nothing. When mnMethod equals
' mnNumMethods the graph is in summary mode: it tests and draws every method whose calculation
' flags it as chosen, with the captions laid out in a row. MouseDown stores the hit method in
' mnSelectedMethod. DrawCurve uses it to draw selection boxes, and GetProperties and SetProperties
' use it to decide whose settings they touch.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The class and interface GUIDs are what COM clients use to bind to this type, so they must stay
''' fixed once clients exist.
''' </summary>
<ComClass("A6B1D8FE-524E-4F3C-8633-9158D4B34BF7", "AA6CC8AF-75AC-4D72-94FF-EE61545D8830")>
Public Class CDrawEquityCurve
    Inherits CGraphBase


    ''' <summary>
    ''' The drawing surface from Initialize, used for coordinate conversion, scales, pens and
    ''' drawing.
    ''' </summary>
    Private moPicture As IOTPicture
    Private mlTag As Integer
    ''' <summary>
    ''' The index of the method drawn, or the value mnNumMethods for summary mode; SetProperties can
    ''' change it through cpRelatedMethod.
    ''' </summary>
    Private mnMethod As Integer
    ''' <summary>
    ''' The method loops in Draw and DoSelection run from 0 to mnNumMethods - 1, and this value
    ''' doubles as the summary-mode marker for mnMethod.
    ''' </summary>
    Private mnNumMethods As Integer
    ''' <summary>
    ''' Set by MouseDown through Selected; DrawCurve draws selection boxes only while this is True.
    ''' </summary>
    Private mbSelected As Boolean
    ''' <summary>
    ''' Holds the method hit by the last left click, or -1 after a miss or another button.
    ''' </summary>
    Private mnSelectedMethod As Integer
    ''' <summary>
    ''' Holds per-method line style, width and color (its default indexed property), plus chart
    ''' zone, periodicity, compression and exchange; GetSettings and SetSettings serialize it.
    ''' </summary>
    Private moSettings As CDrawSettingsEquityCurve

    Private Enum enuCommonProperties
        ''' <summary>
        ''' The ID sits one past the base class's last graph property so it cannot clash with it; it
        ''' reads and writes mnMethod.
        ''' </summary>
        cpRelatedMethod = enuGraphProp.enuGraphPropShowAcrossAllTimeframes + 1
    End Enum

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeStackInfo As String = String.Empty

            Try

                ' Without a data provider there is no symbol to add, so the name carries only the
                ' method index.
                If moDP Is Nothing Then
                    Name = "CDrawEquityCurve, Method: " & mnMethod
                    Exit Property
                End If

                Name = "CDrawEquityCurve, Method: " & mnMethod & ": " & moDP.Symbol


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

                ' Reached only when FilterNativeException returns True in the When clause; the
                ' filter runs before the stack unwinds and fills sNativeStackInfo, which is
                ' appended to the log, while other exceptions propagate. A caught failure leaves
                ' the return value at its default.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

            End Try
        End Get
    End Property


    Public Overrides ReadOnly Property Type() As enuGraphType
        Get

            Dim sNativeStackInfo As String = String.Empty

            Try

                Type = enuGraphType.enuGraphTypeEquityCurve
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

            End Try
        End Get
    End Property

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)

        Dim sNativeStackInfo As String = String.Empty

        Try

            moDP = oDP
            moPicture = oPicture

            ' The exchange is copied into the settings so GetProperties can report it under ID
            ' -9993; this line needs a non-null oDP.
            moSettings.sTPExchange = moDP.TradePeriodPC.Exchange

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Sub
    Public Overrides Function GetTag() As Object

        Dim sNativeStackInfo As String = String.Empty

        Try
            GetTag = mlTag
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Function
    Public Overrides Sub SetTag(ByVal nValue As Object)

        Dim sNativeStackInfo As String = String.Empty

        Try
            ' CInt throws on values that cannot convert to an Integer, and that exception goes to
            ' the filtered Catch.
            mlTag = CInt(nValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Sub
    Public Overrides Property Selected() As Boolean
        Get
            Dim sNativeStackInfo As String = String.Empty

            Try
                Selected = mbSelected


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

            End Try
        End Get
        Set(ByVal bSelected As Boolean)

            ' Unlike the getter, the setter has no handler.
            mbSelected = bSelected
        End Set
    End Property

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            Dim sNativeStackInfo As String = String.Empty

            Try
                ' The graph always reports itself as non-empty.
                IsEmpty = False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

            End Try
        End Get
    End Property

    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeStackInfo As String = String.Empty

        Try

            ' A click before Initialize returns False and leaves the selection unchanged.
            If moPicture Is Nothing Or moDP Is Nothing Then Exit Function

            If nButton <> enuMouseButtons.enuLeftButton Then

                ' Any button other than the left one clears the selection and returns False.
                Selected = False
                mnSelectedMethod = -1
                Exit Function

            Else

                ' A hit returns True and marks the graph selected, while a miss returns False and
                ' deselects it.
                mnSelectedMethod = DoSelection(fX, fY, fOri_X, fOri_Y, fWidth, fHeight)

                MouseDown = mnSelectedMethod >= 0

                Selected = mnSelectedMethod >= 0

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Function

    Public Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim sNativeStackInfo As String = String.Empty

        ' The handler does nothing and always returns False, so a mouse-up never claims the event.
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Function


    ''' <summary>
    ''' Hit-tests the click against each curve in the price-plot scale. It finds the two bars that
    ''' bracket the click's X and checks whether the click's Y lies within 5 device units of the
    ''' vertical span between the curve's values at those bars. It returns the method index, or -1
    ''' when nothing is hit.
    ''' </summary>
    Private Function DoSelection(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Integer

        Dim fDevValue1 As Single
        Dim fDevValue2 As Single
        Dim fUserX As Single
        Dim fUserY As Single
        Dim nMethodLoop As Integer
        Dim nStartRecord As Integer
        Dim nEndRecord As Integer
        Dim fValues() As Single
        Dim nScale As Integer
        Dim oCalc As CCalculationsBase


        DoSelection = -1

        nScale = moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot)

        fUserX = moPicture.XDevToUser(fX, nScale)
        fUserY = moPicture.YDevToUser(fY, nScale)

        ' A click outside the visible plot area never selects anything.
        If Not moPicture.PointVisible(fUserX, fUserY, nScale) Then Exit Function

        Dim nFloorX As Integer
        Dim nCeilX As Integer

        ' CInt rounds to nearest, so this derives the two bracketing whole X positions: for 12.7,
        ' CInt gives 13, and since 12.7 < 13 the bars are 12 and 13; for 12.3, CInt gives 12, so
        ' the bars are also 12 and 13.
        If (fUserX < CInt(fUserX)) Then
            nFloorX = CInt(fUserX) - 1
            nCeilX = CInt(fUserX)
        Else
            nFloorX = CInt(fUserX)
            nCeilX = CInt(fUserX) + 1
        End If

        nStartRecord = moDP.FindRecordByTBO(nFloorX)
        nEndRecord = moDP.FindRecordByTBO(nCeilX)

        ' When one neighbour lies outside the records, the other is used for both, so a click just
        ' past the first or last bar still tests that bar; if both fall outside, the next check
        ' returns -1.
        If (nStartRecord < 0) Or (nStartRecord >= moDP.NumRec) Then nStartRecord = nEndRecord
        If (nEndRecord < 0) Or (nEndRecord >= moDP.NumRec) Then nEndRecord = nStartRecord

        If (nStartRecord < 0) Or (nStartRecord >= moDP.NumRec) Or (nEndRecord < 0) Or (nEndRecord >= moDP.NumRec) Then Exit Function


        For nMethodLoop = 0 To mnNumMethods - 1

            ' In summary mode every drawn method is tested. Otherwise only mnMethod is tested. The
            ' first method in index order that is within tolerance wins.
            If (nMethodLoop = mnMethod) Or (mnMethod = mnNumMethods) Then

                ' This is the same calculation key (term -1, the method index as the only
                ' parameter) that DrawCurve and DrawSingleCaption use, so the test sees the data
                ' that was drawn.
                oCalc = moDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationEquityCurve, CType(-1, enuTerm), New Single() {nMethodLoop})

                ' A method that DrawCurve does not draw (hidden, or unchosen in summary mode)
                ' cannot be selected.
                If oCalc.BooleanValue(0) = False Then Continue For
                If (mnMethod = mnNumMethods) And (oCalc.BooleanValue(1) = False) Then Continue For

                fValues = oCalc.ArraySingleData(1)

                ' This skips methods whose value array is shorter than the records being tested.
                If (nStartRecord >= fValues.Length) OrElse (nEndRecord >= fValues.Length) Then Continue For

                fDevValue1 = moPicture.YUserToDev(fValues(nStartRecord), nScale)
                fDevValue2 = moPicture.YUserToDev(fValues(nEndRecord), nScale)
                ' Device Y can run either way, hence Max and Min: with device values 200 and 210,
                ' a click at fY 213 hits (213 < 215 and 213 > 195), while a click at 216 misses.
                If (fY < Math.Max(fDevValue1, fDevValue2) + 5) AndAlso (fY > Math.Min(fDevValue1, fDevValue2) - 5) Then
                    DoSelection = nMethodLoop
                    Exit Function
                End If
            End If
        Next nMethodLoop

    End Function



    ''' <summary>
    ''' Shows the trend-line settings dialog modally for this graph. It returns whether the dialog
    ''' reported a change, and disposes the form only after reading that flag.
    ''' </summary>
    Public Overrides Function DoSettings(ByVal oParent As Object) As Boolean

        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim oSettings As New frmTrendLineSet
            Dim bResult As Boolean

            oSettings.Initialize(Me, moPicture)

            oSettings.Text = TL("Equity Curve Settings")

            oSettings.ShowDialog()

            bResult = oSettings.SettingsChanged

            oSettings.Dispose()

            DoSettings = bResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Function

    Public Overrides Function GetProperties(ByVal nPropId As Short) As Object

        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim nMethod As Integer

            ' In summary mode with a curve selected, the selected method's settings are used;
            ' otherwise mnMethod is used, which in summary mode with nothing selected is
            ' mnNumMethods itself.
            If (mnMethod = mnNumMethods) And (mnSelectedMethod >= 0) Then
                nMethod = mnSelectedMethod
            Else
                nMethod = mnMethod
            End If

            ' IDs 100 to 102 are per-method (style, width, color), and negative IDs are graph-wide
            ' settings. ID -9992 always reports False and unknown IDs return 0.
            Select Case nPropId

                Case enuCommonProperties.cpRelatedMethod
                    GetProperties = mnMethod
                Case 100
                    GetProperties = moSettings.LineStyle(nMethod)
                Case 101
                    GetProperties = moSettings.LineWidth(nMethod)
                Case 102
                    GetProperties = moSettings(nMethod)
                Case -9999
                    GetProperties = moSettings.nChartZone
                Case -9998
                    GetProperties = moSettings.nPeriodicity
                Case -9997
                    GetProperties = moSettings.nCompression
                Case -9993
                    GetProperties = moSettings.sTPExchange
                Case -9992 'mbLogScale
                    GetProperties = False
                Case Else
                    GetProperties = 0

            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Function
    Public Overrides Sub SetProperties(ByVal nPropId As Short, ByVal Value As Object)

        Dim sNativeStackInfo As String = String.Empty

        Try

            Dim nMethod As Integer

            ' This picks the target method with the same rule as GetProperties, so a get and a set
            ' with the same ID touch the same slot.
            If (mnMethod = mnNumMethods) And (mnSelectedMethod >= 0) Then
                nMethod = mnSelectedMethod
            Else
                nMethod = mnMethod
            End If

            Select Case nPropId

                Case enuCommonProperties.cpRelatedMethod
                    ' Setting this to mnNumMethods switches the graph into summary mode, and any
                    ' other index switches it to a single method.
                    mnMethod = CInt(Value)
                Case 100
                    moSettings.LineStyle(nMethod) = CType(Value, enuLineStyle)
                Case 101
                    moSettings.LineWidth(nMethod) = CShort(Value)
                Case 102
                    moSettings(nMethod) = CInt(Value)
                Case -9999
                    moSettings.nChartZone = CType(Value, enuPCDChartZone)
                Case -9998
                    moSettings.nPeriodicity = CType(Value, enuPeriodicity)
                Case -9997
                    moSettings.nCompression = CShort(Value)
                Case -9993
                    ' IDs not listed here, including -9992, are ignored.
                    moSettings.sTPExchange = CStr(Value)

            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Sub
    Public Overrides Function GetSettings() As Byte()

        Dim sNativeStackInfo As String = String.Empty

        Try

            ' If the caught handler runs, the function returns Nothing instead of a byte array.
            Return moSettings.WriteToBinary()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Function

    Public Overrides Sub SetSettings(ByVal anValue() As Byte)

        Dim sNativeStackInfo As String = String.Empty

        Try

            ' Replaces all of moSettings from the blob that GetSettings produced.
            moSettings.LoadFromBinary(anValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Sub

    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim nMethodLoop As Integer
            Dim fMethodCaptionWidth As Single

            If (moPicture Is Nothing) Or (moDP Is Nothing) Then Exit Sub

            ' Copy-pen mode is set so the curves overwrite the background; DrawSelectionBox saves
            ' and restores whatever mode is active.
            moPicture.DrawMode = enuPCDDrawMode.enuDrawCopyPen

            ' In summary mode each caption starts where the previous one ended. With captions 60
            ' and 45 wide from origin 10, they land at 10, 70 and 115. A method that is not drawn
            ' has caption width 0, so it leaves no gap.
            If mnMethod = mnNumMethods Then

                For nMethodLoop = 0 To mnNumMethods - 1
                    DrawCurve(nMethodLoop, True, nStartRec, nEndRec)
                    fMethodCaptionWidth = DrawSingleCaption(nMethodLoop, True, fOri_X, fOri_Y, fWidth, fHeight)
                    fOri_X = fOri_X + fMethodCaptionWidth
                Next
            Else
                DrawCurve(mnMethod, False, nStartRec, nEndRec)
                DrawSingleCaption(mnMethod, False, fOri_X, fOri_Y, fWidth, fHeight)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Draws one method's calculation results: ArraySingleData(1) is the curve on the price-plot
    ''' scale, and ArraySingleData(2) is a second series on the volume-plot scale. Both are plotted
    ''' against the records' X positions, in the method's color if chosen or in gray outside summary
    ''' mode.
    ''' </summary>
    Private Sub DrawCurve(ByVal nMethod As Integer, ByVal bSummary As Boolean, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim afValues() As Single
        Dim afTBO() As Single
        Dim nColor As Integer
        Dim afBar() As Single
        Dim oCalc As CCalculationsBase

        'Get the calculation data for this method
        oCalc = moDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationEquityCurve, CType(-1, enuTerm), New Single() {nMethod})

        'If MethodVisible parameter is false, don't draw
        If oCalc.BooleanValue(0) = False Then Exit Sub

        'If the method is currently selected, use the selection color
        If oCalc.BooleanValue(1) Then
            nColor = moSettings(nMethod)

        Else
            'else use standard gray, unless it is a summary

            'Only draw selected (by the user) methods in the summary
            If bSummary Then Exit Sub

            'Otherwise color it gray
            nColor = Color.Gray.ToArgb
        End If

        ' The pen is set once, so both polylines share the color, style and width.
        moPicture.ForeColor = nColor
        moPicture.LineStyle = moSettings.LineStyle(nMethod)
        moPicture.LineWidth = moSettings.LineWidth(nMethod)

        afValues = oCalc.ArraySingleData(1)
        afBar = oCalc.ArraySingleData(2)

        If afValues Is Nothing Then Exit Sub

        ' Each series must hold exactly one value per record, because it is paired point for point
        ' with afTBO; otherwise nothing is drawn.
        If afValues.Length <> moDP.NumRec Then Exit Sub
        If afBar.Length <> moDP.NumRec Then Exit Sub

        ' The copy holds exactly NumRec X positions, matching the length checks above.
        ReDim afTBO(moDP.NumRec - 1)

        Array.Copy(moDP.ArrTBO, afTBO, moDP.NumRec)

        ' The second series uses the volume zone's scale, and the scale is then switched back to
        ' the price zone for the curve.
        moPicture.DrawScale = moPicture.GetScale(enuPCDChartZone.enuChartZoneVolumePlot)

        moPicture.PolyLine(afTBO, afBar, afBar.Length, nColor)

        moPicture.DrawScale = moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot)

        moPicture.PolyLine(afTBO, afValues, afValues.Length, nColor)

        ' Boxes are drawn only on the method chosen by the last left click, and only while the
        ' graph is selected.
        If (mbSelected And (nMethod = mnSelectedMethod)) Then DrawSelection(nStartRec, nEndRec, afValues, afTBO)

    End Sub

    ''' <summary>
    ''' Draws a method's caption in the method's color at the top of the plot, 5 device units below
    ''' fOri_Y. It returns the text width plus 15 units of padding, which Draw uses to place the
    ''' next caption. It returns 0 when the method is hidden, or not chosen in summary mode.
    ''' </summary>
    Private Function DrawSingleCaption(ByVal nMethod As Integer, ByVal bSummary As Boolean, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Single

        Dim fTx As Single
        Dim fTy As Single
        Dim oCalc As CCalculationsBase
        Dim fCaptionWidth As Single
        Dim oCaptionFont As stdole.IFontDisp
        Dim sCaption As String

        moPicture.DrawScale = moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot)

        oCalc = moDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationEquityCurve, CType(-1, enuTerm), New Single() {nMethod})

        ' These are the same two visibility tests DrawCurve applies, so a caption appears only for
        ' a curve that is drawn.
        If oCalc.BooleanValue(0) = False Then Exit Function

        If bSummary And (oCalc.BooleanValue(1) = False) Then Exit Function

        sCaption = oCalc.StringValue(0)

        oCaptionFont = CType(moPicture.GetGraphFont, stdole.IFontDisp)

        fTx = moPicture.XDevToUser(fOri_X, moPicture.DrawScale)
        fTy = moPicture.YDevToUser(fOri_Y + 5, moPicture.DrawScale)

        fCaptionWidth = moPicture.TextWidthEx(sCaption, oCaptionFont) + 15

        moPicture.Text(sCaption, fTx, fTy, fCaptionWidth, 0, moSettings(nMethod), oCaptionFont, CType(2048, enuTextFormat))

        DrawSingleCaption = fCaptionWidth

    End Function

    ''' <summary>
    ''' Marks roughly five evenly spaced points of the curve across the given record range. For
    ''' records 100 to 160, the step is CInt(60 / 5) = 12, giving boxes at 100, 112, 124, 136, 148
    ''' and 160.
    ''' </summary>
    Private Sub DrawSelection(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afEquity() As Single, ByVal afTBO() As Single)

        Dim nIndex As Integer
        Dim nStep As Integer

        If nStartRec < 0 Then nStartRec = 0

        ' For a range shorter than about three records, the step rounds to 0 (for example 2 / 5 =
        ' 0.4), and the next line forces it to 1.
        nStep = CInt((nEndRec - nStartRec) / 5)
        nStep = CInt(IIf(nStep <= 0, 1, nStep))

        For nIndex = nStartRec To nEndRec Step nStep
            ' Only the bounds of afTBO are checked; afEquity has the same length because DrawCurve
            ' requires both arrays to have NumRec entries.
            If (nIndex >= 0) AndAlso (nIndex < afTBO.Length) Then DrawSelectionBox(afTBO(nIndex), afEquity(nIndex))
        Next nIndex

    End Sub


    ''' <summary>
    ''' Draws a 6 by 6 device-unit box centred on one curve point, in a highlight color derived from
    ''' the background. The caller's line style, width and draw mode are saved and restored, so
    ''' later curves are unaffected.
    ''' </summary>
    Private Sub DrawSelectionBox(ByVal fUserX As Single, ByVal fUserY As Single)

        Dim fDevY1 As Single
        Dim fDevX1 As Single
        Dim nLineStyle As Integer
        Dim nLineWidth As Short
        Dim nOldDrawMode As enuPCDDrawMode
        Dim nScale As Integer

        ' Values beyond ±1E+20 are not boxed.
        If (fUserY < -1.0E+20#) Or (fUserY > 1.0E+20#) Then Exit Sub

        nOldDrawMode = moPicture.DrawMode()

        nLineStyle = CShort(moPicture.LineStyle)
        nLineWidth = moPicture.LineWidth

        moPicture.LineStyle = enuLineStyle.enuLineStyleSolid
        moPicture.LineWidth = CShort(1)

        ' DrawScale is set to 0 and left there; the conversions below pass the price-zone scale
        ' explicitly.
        moPicture.DrawScale = 0

        nScale = moPicture.GetScale(enuPCDChartZone.enuChartZonePricePlot)

        fDevX1 = moPicture.XUserToDev(fUserX, nScale)
        fDevY1 = moPicture.YUserToDev(fUserY, nScale)

        moPicture.Line(enuLineFlags.B, fDevX1 - 3, fDevY1 - 3, fDevX1 + 3, fDevY1 + 3, HighLightColor(moPicture.BackColor))

        moPicture.LineStyle = CType(nLineStyle, enuLineStyle)
        moPicture.LineWidth = nLineWidth

        moPicture.DrawMode = nOldDrawMode

    End Sub

End Class
