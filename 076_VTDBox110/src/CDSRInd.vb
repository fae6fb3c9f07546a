' Plots the tops and bottoms of Darvas boxes, computed by indDarvas over the whole series, as
' resistance and support lines. It can add two warning lines inside each box, set a percentage of
' its height in from the top and from the bottom. That percentage is the single parameter, checked
' by ValidParameters. The indicator supplies no entry-filter data.
Imports ZenveLor
Imports System.Drawing

Public Class CDSRInd
    Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Darvas Box Classic Support\Resistance", "DBCSR", "Tops and bottoms of the classic Darvas boxes, with warning lines inside the box.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        InitializeParameters(0, "Warning Line Percent", enuParamType.enuParamTypeFloat, 10)
        InitializeDisplaySettings(2, New String() {"Resistance", "Support"}, New Color() {Color.Blue, Color.Blue})
    End Sub

    ''' <summary>
    ''' Accepts 0 to 100 inclusive. Plot draws warning lines only for values strictly between, so 0
    ''' or 100 pass here but show only the box edges.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDescription As String = String.Empty

        Try
            If mafParamValue(0) < 0 Or mafParamValue(0) > 100 Then
                sErrorDescription = "The warning line percentage must be a value from 0 to 100"
                ValidParameters = False
                Exit Function
            End If
            ValidParameters = True
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, _
            ByVal oSignals As CVoteLineBase)
        Dim abCompleteBox() As Boolean
        Dim afBottoms() As Single
        Dim afTops() As Single
        Dim alOldBarArray() As Integer
        Dim sDescription As String = String.Empty

        Try
            Dim afUnuasalHigh() As Single
            Dim afUnuasalLow() As Single
            Dim lIdx As Integer

            If indDarvas(oDP, 0, oDP.NumRec, True, True, 3, afTops, afBottoms, alOldBarArray, abCompleteBox) Then

                oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afTops, Me.manLineColor(0), _
                                        Me.manLineStyle(0), Me.manLineWidth(0))

                oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afBottoms, Me.manLineColor(1), _
                                        Me.manLineStyle(1), Me.manLineWidth(1))

                ' The warning lines sit inside the box: the top minus, and the bottom plus, the
                ' percent of its height. With top 110, bottom 100 and 10 percent they fall at 109
                ' and 101; at 50 percent both meet at 105.
                If mafParamValue(0) > 0 And mafParamValue(0) < 100 Then

                    'Resistance and support
                    ReDim afUnuasalHigh(oDP.NumRec - 1)
                    ReDim afUnuasalLow(oDP.NumRec - 1)

                    ' Both arrays cover every bar from 0 to NumRec-1, the same range handed to
                    ' PlotPriceIndicator.
                    For lIdx = 0 To oDP.NumRec - 1
                        afUnuasalHigh(lIdx) = afTops(lIdx) _
                                    - (afTops(lIdx) - afBottoms(lIdx)) _
                                    * (mafParamValue(0) / 100)
                        afUnuasalLow(lIdx) = afBottoms(lIdx) _
                           + (afTops(lIdx) - afBottoms(lIdx)) _
                           * (mafParamValue(0) / 100)
                    Next

                    ' The warning lines use fixed green and red solid lines of width 1 rather than
                    ' the display settings.
                    oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afUnuasalHigh, ColorTranslator.ToOle(Color.Green), _
                                             enuLineStyle.enuLineStyleSolid, 1S)

                    oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afUnuasalLow, ColorTranslator.ToOle(Color.Red), _
                                             enuLineStyle.enuLineStyleSolid, 1S)
                End If

            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                                          ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, _
                                          ByRef bSeperateArrays As Boolean) As Boolean
        Dim sDescription As String = String.Empty

        Try
            ' Reports that no filter data is available, so this indicator offers no entry filter.
            GetEntryFilterData = False

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Function

End Class
