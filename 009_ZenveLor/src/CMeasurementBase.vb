' Abstract base for measurement plottables: subclasses supply the display name, indexed
' parameters, the two thresholds and the per-record Transform, while the base fixes the plot type,
' draws a measurement by calling Transform once per record, and builds a ProgID from the runtime
' type name. Private members implement INSMeasure by forwarding to the public overridable ones, so
' interface callers reach the same subclass code. Option Compare Text makes string comparisons in
' this file case-insensitive.
Option Compare Text

Partial Public MustInherit Class CMeasurementBase
    Inherits CPlottableBase
    Implements INSMeasure

    Public MustOverride ReadOnly Property DisplayName() As String
    Default Public MustOverride Property Parameter(ByVal nParameter As Short) As Single
    Public MustOverride ReadOnly Property NegativeThreshold() As Single

    Public MustOverride ReadOnly Property PositiveThreshold() As Single


    ''' <summary>
    ''' Per-record contract: Plot calls it for record indexes 0 through NumRec - 1, and the
    ''' INSMeasure forwarder calls it with cast arguments; results come back through the ByRef
    ''' fValue and fMaxValue.
    ''' </summary>
    Public MustOverride Function Transform(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTradeDate As Date, ByRef fValue As Single, ByRef fMaxValue As Single) As Boolean

    Public MustOverride Function TransformAll(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afValue() As Single) As Boolean

    Public NotOverridable Overrides ReadOnly Property PlotType() As enuPlotType
        Get
            Dim sPlottable As String
            sPlottable = String.Empty

            ' The When filter runs before the stack unwinds, so GetExceptionPointers still
            ' describes the thrown exception; if FilterNativeException returns False the exception
            ' propagates, and if it is caught the property returns the enum's default value.
            Try
                '****************************
                'Just return the measurement plot type
                PlotType = enuPlotType.enuPlotTypeMeasurement

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sPlottable)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sPlottable, False)
            End Try

        End Get
    End Property

    Public Overridable Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase)

        Dim sMeasurement As String
        sMeasurement = String.Empty

        Dim fValue() As Single
        Dim fMaxValue() As Single
        Dim afPlotValue() As Single
        Dim fCurrentValue As Single
        Dim fCurrentMaxValue As Single
        Dim i As Integer

        Try
            If oDP Is Nothing Then Exit Sub
            ' Fewer than two records exits without drawing; with NumRec = 3 the arrays below get
            ' indexes 0 to 2.
            If oDP.NumRec <= 1 Then Exit Sub

            '****************************
            'Allocate Memory
            ReDim fValue(oDP.NumRec - 1)
            ReDim fMaxValue(oDP.NumRec - 1)
            ReDim afPlotValue(oDP.NumRec - 1)

            '****************************
            'Dimension the Data into the arrays
            For i = 0 To oDP.NumRec - 1
                ' One call per record in index order, with bCalculateMaxValue False and the
                ' current time as the last trade date.
                Call Me.Transform(oDP, oIndicators, i, False, Now, fCurrentValue, fCurrentMaxValue)
                fValue(i) = fCurrentValue
                ' Every record gets -1 in fMaxValue and 1 in afPlotValue, and these same two
                ' arrays are passed to both plot calls.
                fMaxValue(i) = -1
                afPlotValue(i) = 1
            Next i

            '****************************
            'Draw the Plot
            oPlot.PlotFullScaleCustom(5, New Single() {-1, -0.5, 0, 0.5, 1}, New String() {"-1", "-0.5", "0", "0.5", "1"}, fMaxValue, afPlotValue, False, System.Drawing.ColorTranslator.ToWin32(Me.LineColor(0)))
            ' After the fixed five-tick scale from -1 to 1 in LineColor(0), the values for records
            ' 0 through NumRec - 1 are drawn in black with the first line style and width.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, fValue, System.Drawing.ColorTranslator.ToWin32(System.Drawing.Color.Black), Me.LineStyle(0), Me.LineWidth(0), fMaxValue, afPlotValue)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMeasurement)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMeasurement, False)
        End Try

    End Sub

    Public Overridable ReadOnly Property ProgID() As String
        Get
            Dim sProgID As String
            sProgID = String.Empty

            Try
                Dim sTypeName As String

                sTypeName = Me.GetType.ToString
                '** remove the prefix
                If InStr(sTypeName, ".") > 0 Then
                    ' InStr is 1-based, so Substring(InStr(...)) starts just after the first dot:
                    ' for "Lib.Sub.CFoo" the dot is at 4 and the result is "Sub.CFoo", so only the
                    ' first segment is removed; a name with no dot is returned unchanged.
                    sTypeName = sTypeName.Substring(InStr(sTypeName, "."))
                End If
                ProgID = sTypeName

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProgID)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProgID, False)
            End Try

        End Get
    End Property

#Region "Region: INSMeasure Implementation"

    ''' <summary>
    ''' The INSMeasure getters and methods are private explicit implementations that forward to the
    ''' matching public members, so subclass overrides answer interface calls too.
    ''' </summary>
    Private ReadOnly Property INSMeasure_Name() As String Implements INSMeasure.Name
        Get
            Return Me.Name
        End Get
    End Property

    Private ReadOnly Property INSMeasure_DisplayName() As String Implements INSMeasure.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    Private Sub INSMeasure_Dispose() Implements INSMeasure.Dispose
        Call Me.Dispose()
    End Sub

    Private ReadOnly Property INSMeasure_NegativeThreshold() As Single Implements INSMeasure.NegativeThreshold
        Get
            Return Me.NegativeThreshold
        End Get
    End Property

    Private ReadOnly Property INSMeasure_PositiveThreshold() As Single Implements INSMeasure.PositiveThreshold
        Get
            Return Me.PositiveThreshold
        End Get
    End Property

    Private Property INSMeasure_Parameter(ByVal nParameter As Short) As Single Implements INSMeasure.Parameter
        Get
            Return Me.Parameter(nParameter)
        End Get
        Set(ByVal Value As Single)
        End Set
    End Property

    Private Function INSMeasure_Transform(ByVal oDP As INSDP, ByVal oIndicators As INSIndicatorLib, ByVal nRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTradeDate As Date, ByRef fValue As Single, ByRef fMaxValue As Single) As Boolean Implements INSMeasure.Transform
        ' The CType casts require the interface objects to convert to CNSDPBase and
        ' CIndicatorLibBase; otherwise an InvalidCastException is thrown before the subclass
        ' Transform runs.
        Return Me.Transform(CType(oDP, CNSDPBase), CType(oIndicators, CIndicatorLibBase), nRec, bCalculateMaxValue, dLastTradeDate, fValue, fMaxValue)
    End Function

#End Region

End Class
