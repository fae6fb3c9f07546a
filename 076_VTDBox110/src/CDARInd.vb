Imports ZenveLor

''' <summary>
''' Draws the Darvas boxes, each once as a rectangle from its top bar to its last bar, with warning
''' lines inside the box at parameter 0 percent of its height. The entry-filter data is the box top
''' (long) and bottom (short). A close beyond the box ends it; CDANInd ends it at the high or low.
''' </summary>
Public Class CDARInd
    Inherits CIndicatorBase

    Protected mbCloseBreak As Boolean = True

    Public Sub New()
        MyBase.New()
        InitializeDescription("Darvas Box Classic", "DarvasClassic", "Darvas boxes of three bars, broken by a close beyond the box, with warning lines inside it.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        InitializeParameters(0, "Warning Line Percent", enuParamType.enuParamTypeFloat, 10)
        InitializeDisplaySettings(3, New String() {"Box", "Upper Warning", "Lower Warning"}, New Color() {Color.Blue, Color.Green, Color.Red})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sDescription As String = String.Empty

        Try
            Dim afTops() As Single = Nothing, afBottoms() As Single = Nothing
            Dim alBoxLeft() As Integer = Nothing, abCompleteBox() As Boolean = Nothing
            Dim fWarning As Single
            Dim lRec As Integer

            If Not indDarvas(oDP, 0, oDP.NumRec, mbCloseBreak, mbCloseBreak, 3, afTops, afBottoms, alBoxLeft, abCompleteBox) Then Exit Sub

            For lRec = 0 To oDP.NumRec - 1
                ' A box is drawn on its last bar, where the next bar starts no bar of the same box.
                If abCompleteBox(lRec) AndAlso (lRec = oDP.NumRec - 1 OrElse Not abCompleteBox(lRec + 1) OrElse alBoxLeft(lRec + 1) <> alBoxLeft(lRec)) Then
                    oPlot.PlotPriceEngulfRect(alBoxLeft(lRec), lRec, afTops(lRec), afBottoms(lRec), manLineColor(0), manLineStyle(0), manLineWidth(0))
                    If mafParamValue(0) > 0 And mafParamValue(0) < 100 Then
                        fWarning = (afTops(lRec) - afBottoms(lRec)) * mafParamValue(0) / 100
                        oPlot.PlotPriceLine(alBoxLeft(lRec), afTops(lRec) - fWarning, lRec, afTops(lRec) - fWarning, manLineColor(1), manLineStyle(1), manLineWidth(1))
                        oPlot.PlotPriceLine(alBoxLeft(lRec), afBottoms(lRec) + fWarning, lRec, afBottoms(lRec) + fWarning, manLineColor(2), manLineStyle(2), manLineWidth(2))
                    End If
                End If
            Next lRec

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                                          ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, _
                                          ByRef bSeperateArrays As Boolean) As Boolean
        Dim sDescription As String = String.Empty

        Try
            Dim alBoxLeft() As Integer = Nothing, abCompleteBox() As Boolean = Nothing

            bSeperateArrays = True
            GetEntryFilterData = indDarvas(oDP, 0, oDP.NumRec, mbCloseBreak, mbCloseBreak, 3, afLongIndicator, afShortIndicator, alBoxLeft, abCompleteBox)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Function

End Class

''' <summary>
''' The Darvas boxes of CDARInd, each ended by the high above its top or the low below its bottom.
''' </summary>
Public Class CDANInd
    Inherits CDARInd

    Public Sub New()
        MyBase.New()
        mbCloseBreak = False
        InitializeDescription("Darvas Box Dalriza", "DarvasDalriza", "Darvas boxes of three bars, broken by a high above or a low below the box, with warning lines inside it.")
    End Sub

End Class
