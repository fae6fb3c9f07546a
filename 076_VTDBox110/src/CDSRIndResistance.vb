' Plots only the resistance side of the Darvas boxes: the box tops from indDarvas and, optionally,
' a warning line a percentage of the box height below each top. It can also hand the box tops and
' bottoms to an entry filter as separate short and long arrays.
Imports ZenveLor
Imports System.Drawing

Public Class CDSRIndResistance
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Darvas Box Classic Resistance", "DBCR", "Tops of the classic Darvas boxes, with a warning line below them.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(0, "Warning Line Percent", enuParamType.enuParamTypeFloat, 10)
        InitializeDisplaySettings(1, New String() {"Resistance"}, New Color() {Color.Blue})
    End Sub

    ''' <summary>
    ''' Accepts 0 to 100 inclusive, while Plot draws the warning line only strictly inside that
    ''' range.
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
            Dim lIdx As Integer

            ' Nothing is drawn when indDarvas fails. The tops use display setting 0; the bottoms
            ' are computed only to size the warning line.
            If indDarvas(oDP, 0, oDP.NumRec, True, True, 3, afTops, afBottoms, alOldBarArray, abCompleteBox) Then

                oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afTops, Me.manLineColor(0), _
                                        Me.manLineStyle(0), Me.manLineWidth(0))

                ' The warning line is the top minus the given percent of the box height, drawn in
                ' fixed green, solid, width 1. For top 110, bottom 100 and 25 percent it lies at
                ' 107.5.
                If mafParamValue(0) > 0 And mafParamValue(0) < 100 Then

                    'Resistance
                    ReDim afUnuasalHigh(oDP.NumRec - 1)

                    For lIdx = 0 To oDP.NumRec - 1
                        afUnuasalHigh(lIdx) = afTops(lIdx) _
                                    - (afTops(lIdx) - afBottoms(lIdx)) _
                                    * (mafParamValue(0) / 100)
                    Next

                    oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afUnuasalHigh, ColorTranslator.ToOle(Color.Green), _
                                                enuLineStyle.enuLineStyleSolid, 1S)


                End If

            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for separate arrays and lets indDarvas fill afShortIndicator with the tops and
    ''' afLongIndicator with the bottoms. The result is indDarvas's success flag; the box flags and
    ''' the bar array are discarded.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                                           ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, _
                                           ByRef bSeperateArrays As Boolean) As Boolean
        Dim abCompleteBox() As Boolean
        Dim alOldBarArray() As Integer
        Dim sDescription As String = String.Empty

        Try
            bSeperateArrays = True

            GetEntryFilterData = indDarvas(oDP, 0, oDP.NumRec, True, True, 3, afShortIndicator, afLongIndicator, _
                                            alOldBarArray, abCompleteBox)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDescription, False)
        End Try
    End Function
End Class
