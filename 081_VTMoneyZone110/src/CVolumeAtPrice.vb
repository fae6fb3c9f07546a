Imports ZenveLor

''' <summary>
''' Indicator that draws volume-at-price lines. When a profile length is set, it also draws a volume
''' profile.
''' </summary>
Public Class CVolumeAtPrice
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume At Price", "VAP", "The price that traded the most volume in each period, with the volume profile of the latest periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(5, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Number of Profiles"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, 1})
        InitializeDisplaySettings(2, New String() {"Volume at Price", "Volume Profile"})
    End Sub



    ' *********************************************************************************
    '  Public Method:  ValidParameters()
    '
    '  Description:
    '   Returns True if the parameter values are valid, False if not.   
    '
    '  Parameters:
    '   sErrorDescription As String. Description of validation failure - reserved for
    '                                the calling program.
    '
    '  Returns:
    '  True if the parameter values are valid, False if not.   
    '
    ' *********************************************************************************
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sPROC_NAME As String = "ValidParameters()"
        Dim sNativeStack As String = String.Empty

        Try

            ' Zero counts as invalid. Size is tested first, so only one failure is reported.
            If Me.ParameterValue(0) <= 0 Then
                sErrorDescription = "Size must be positive."
                Return False

            ElseIf Me.ParameterValue(2) <= 0 OrElse Me.ParameterValue(3) <= 0 Then
                ' Both lookbacks share one message. Either one being zero or negative fails.
                sErrorDescription = "Lookback must be positive."
                Return False

            Else
                Return True

            End If

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' After logging, the function yields False, the same as an invalid setting.
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

    ' *********************************************************************************
    '  Public Overloads Method:  Plot()
    '
    '  Description:  Draws the Volume at Price lines and the volume profile on the
    '                specified chart pane.
    '
    '  Parameters:
    '   oDP         [I]  Reference to the data pump object.
    '   oIndicators [I]  Reference to the indicator library object
    '   [oPlot]    [I]  Reference to the CSystemPlot Object.    
    '  
    ' *********************************************************************************
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                              ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                              ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                              ByVal oSignals As ZenveLor.CVoteLineBase)

        Const sPROC_NAME As String = "Plot()"
        Dim sNativeStack As String = String.Empty

        Try

            ' Define local variables... 
            Dim afUpIndicator() As Single
            Dim afDnIndicator() As Single
            Dim bSeperateArrays As Boolean
            Dim nSize As Single
            Dim nLookback As Integer

            ' One slot per record. Zero records give empty arrays.
            ReDim afUpIndicator(0 To oDP.NumRec - 1)
            ReDim afDnIndicator(0 To oDP.NumRec - 1)

            ' Draw the volume at price lines...
            Call RunVolumeAtPriceIndicator(oDP, oIndicators, oPlot, True, afUpIndicator, afDnIndicator, _
                                           bSeperateArrays, mafParamValue, _
                                           manLineColor, manLineStyle, manLineWidth, False)

            ' SIZE goes to the profile as the Single that ParameterValue returns.
            nSize = Me.ParameterValue(enuVOLUMEATPRICE_PARAMETERS.SIZE)
            ' OUTPUTUNIT is held as a number and cast to an enuMoneyZoneUnit value.
            Dim enuOutputUnit As enuMoneyZoneUnit = CType(Me.ParameterValue(enuVOLUMEATPRICE_PARAMETERS.OUTPUTUNIT), enuMoneyZoneUnit)

            ' Relies on the order of enuPeriodicity. Daily and every longer periodicity take the
            ' daily lookback, and every shorter one takes the intraday lookback.
            If oDP.Periodicity >= enuPeriodicity.enuPeriodDaily Then
                nLookback = Me.ParameterValue(enuVOLUMEATPRICE_PARAMETERS.DLYLOOKBACK)
            Else
                nLookback = Me.ParameterValue(enuVOLUMEATPRICE_PARAMETERS.INTLOOKBACK)
            End If
            ' ValidParameters does not check this value.
            Dim nProfileLength As Integer = Me.ParameterValue(enuVOLUMEATPRICE_PARAMETERS.PROFILELENGTH)

            ' Zero or negative skips the profile while the lines above stay drawn. The profile
            ' uses the settings of the first profile line number, with EDGE boundaries.
            If nProfileLength > 0 Then
                ' Plot the Volume Profile...
                Call PlotVolumeProfile(oDP, oPlot, oIndicators, nSize, enuOutputUnit, nLookback, nProfileLength, _
                                       Me.ArrLineColor(enuVOLUMEATPRICE_LINENUMBERS.VOLUMEPROFILELLINENUMBERFIRST), _
                                       Me.ArrLineStyle(enuVOLUMEATPRICE_LINENUMBERS.VOLUMEPROFILELLINENUMBERFIRST), _
                                       Me.ArrLineWidth(enuVOLUMEATPRICE_LINENUMBERS.VOLUMEPROFILELLINENUMBERFIRST), _
                                       False, enuMoneyZoneBoundaries.enuDefault)
            End If

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' Only exceptions accepted by the filter are logged. If the line drawing fails, the
            ' profile is not drawn.
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try


    End Sub

    ' *********************************************************************************
    '  Public Overrides Method:  GetEntryFilterData()
    '
    '  Description:
    '   Returns the up and down volume at price for the current bar. 
    '   THE RETURNED VALUES ARE NOT SCALED. 
    '   
    '  Parameters:
    '   oDP          [I]  Reference to the data pump object.
    '   oIndicators  [I]  Reference to the indicator library object.
    '   afLongIndicator [I/O]  
    '   AfShortIndicator [I/O]  
    '  
    '  Returns:
    '   True if the function was successfully executed, False if not.
    '  
    ' *********************************************************************************
    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
                                                 ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                 ByRef afLongIndicator() As Single, _
                                                 ByRef afShortIndicator() As Single, _
                                                 ByRef bSeperateArrays As Boolean) As Boolean

        Const sPROC_NAME As String = "GetEntryFilterData()"
        Dim sNativeStack As String = String.Empty

        Try

            ' No plot object and False mean nothing is drawn. The result decides whether the
            ' caller may use the arrays.
            Return RunVolumeAtPriceIndicator(oDP, oIndicators, Nothing, False, afLongIndicator, afShortIndicator, _
                                             bSeperateArrays, mafParamValue, _
                                             manLineColor, manLineStyle, manLineWidth, False)


        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' After logging, this yields False, so callers treat the data as unavailable.
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                               oExcept.StackTrace & vbNewLine & vbNewLine & _
                                               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

End Class
