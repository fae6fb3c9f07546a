Imports ZenveLor

''' <summary>
''' Indicator that draws the money-zone value lines. It hands the same up and down lines to systems
''' as entry filters.
''' </summary>
Public Class CValueLine
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Value Line", "VL", "The value line of each period: the middle of its money zone, the price range that traded the most volume.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(5, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Number of Lines"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, 10})
        InitializeDisplaySettings(1, New String() {"Value Line"})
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

            ' Zero counts as invalid. Size is tested first, so only the first failing rule is
            ' reported.
            If Me.ParameterValue(0) <= 0 Then
                sErrorDescription = "Size must be positive."
                Return False

            ElseIf Me.ParameterValue(2) <= 0 OrElse Me.ParameterValue(3) <= 0 Then
                ' Both lookbacks are checked together and share one message. Either one being zero
                ' or negative fails.
                sErrorDescription = "Lookback must be positive."
                Return False

            Else
                Return True

            End If

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' After logging, the function ends without a Return and yields False, the same as an
            ' invalid setting.
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

    ' *********************************************************************************
    '  Public Overloads Method:  Plot()
    '
    '  Description:  Draws the Money Zone Value Lines on the specified chart pane.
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
            Dim afUpVTLine() As Single
            Dim afDnVTLine() As Single
            Dim bSeperateArrays As Boolean

            ' One slot per record. With zero records, ReDim 0 To -1 gives empty arrays.
            ReDim afUpVTLine(0 To oDP.NumRec - 1)
            ' The filled arrays and the return value of the call below are discarded, because only
            ' the drawing is needed here.
            ReDim afDnVTLine(0 To oDP.NumRec - 1)

            ' Draw the money zone value lines...
            Call RunValueLineIndicator(oDP, oIndicators, oPlot, True, afUpVTLine, afDnVTLine, _
                                       bSeperateArrays, mafParamValue, _
                                       manLineColor, manLineStyle, manLineWidth, False)


        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' Only exceptions accepted by the filter are logged. Others leave Plot.
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try


    End Sub

    ' *********************************************************************************
    '  Public Overrides Method:  GetEntryFilterData()
    '
    '  Description:
    '   Returns the up and down value lines for the data. 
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

            ' Nothing and False mean no drawing happens. The Boolean result tells the caller
            ' whether the arrays hold usable lines. The systems pass them unassigned and exit
            ' without signals on False.
            Return RunValueLineIndicator(oDP, oIndicators, Nothing, False, afLongIndicator, afShortIndicator, _
                                         bSeperateArrays, mafParamValue, _
                                         manLineColor, manLineStyle, manLineWidth, False)

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' After logging, this yields False, so the calling system exits without signals.
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                               oExcept.StackTrace & vbNewLine & vbNewLine & _
                                               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Function

End Class
