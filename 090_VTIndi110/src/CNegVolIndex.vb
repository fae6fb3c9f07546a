' Wraps the library's negative volume index, computed from closes and volumes, as a level
' indicator with no parameters. Plot draws it with an automatic scale, and ValidParameters has
' nothing to check. GetEntryFilterData returns the one series as both long and short data.
Imports ZenveLor

Public NotInheritable Class CNegVolIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Negative Volume Index", "NVI", "The index that moves with the close only on bars whose volume falls.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        ' The constructor sets no parameters, and no method here reads mafParamValue.
        InitializeDisplaySettings(1, New String() {"NVI"})
    End Sub

    '=========================================================================
    ' Methods
    '=========================================================================

    Public Overrides Sub Plot(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase, oSignals As ZenveLor.CVoteLineBase)
        Const sPROC As String = "Plot"
        Dim sEM As String = String.Empty
        Dim afIndicator() As Single

        Try

            With oDP

                ' Only the close and volume arrays are used; on False nothing is drawn or scaled.
                If (oIndicators.indNegVolumeIndex(0, .NumRec, .ArrClose, .ArrVolume, afIndicator)) Then

                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)

                    ' The scale is set automatically from the indicator array, with no custom
                    ' marks.
                    oPlot.PlotFullScaleAuto(afIndicator, afIndicator)

                End If

            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "ValidParameters"
        Dim sEM As String = String.Empty

        Try

            ' Always True: nothing before this line can fail and there are no parameters to check.
            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROC As String = "GetEntryFilterData"
        Dim sEM As String = String.Empty

        Try

            With oDP

                ' If the call throws and the filter catches it, the result stays False and
                ' bSeperateArrays keeps the caller's value.
                GetEntryFilterData = oIndicators.indNegVolumeIndex(0, .NumRec, .ArrClose, .ArrVolume, afLongIndicator)

                If (GetEntryFilterData = True) Then
                    ' Assigning an array copies the reference, so long and short are the same
                    ' array.
                    afShortIndicator = afLongIndicator
                End If

                ' Reported as not separate because both outputs are that one array.
                bSeperateArrays = False

            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEM)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine _
                & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sEM, False)
        End Try
    End Function

End Class
