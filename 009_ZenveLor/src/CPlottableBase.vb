' Base state for a plottable item exposed through IZalviRo: descriptive text, per-line colors,
' styles and widths, numbered parameters with current, fixed, display-range and optimization-range
' values, enum choices, string parameters, heatmap sweep settings and an optional symbol bound to
' a data reference. Derived classes fill it through the Initialize methods. InitializeParameters
' has to run before the display, enum and optimization setters, because those size and index their
' arrays by the parameter count and types. The flags mbParamDisplaySet and mbParamOptimizationSet
' decide whether a later call recreates arrays or only extends them. Compare orders plottables key
' by key, and the nested settings class reads the same arrays.
Option Strict On

Imports System.Drawing

''' <summary>
''' Implements both IComparable and IComparer through one Compare function, so an instance can act
''' as its own comparer when a list of plottables is sorted.
''' </summary>
Public MustInherit Class CPlottableBase
    Implements IZalviRo, IComparable, IComparer, IDisposable
    ''' <summary>
    ''' When a library object is attached, LibraryID, Proprietary and MenuCategory read from it, and
    ''' the matching local fields are ignored.
    ''' </summary>
    Private moLibrary As CLibraryBase

    'Description
    Protected mnLibraryId As Integer
    ''' <summary>
    ''' Local proprietary flag, set by MakeProperietary. It is returned by Proprietary only while no
    ''' library is attached.
    ''' </summary>
    Protected mbProprietary As Boolean
    ''' <summary>
    ''' Set by MakeHeatmap and not cleared anywhere in this class. While true, the parameter at
    ''' mnHeatmapParameterIndex is shown as a "min to max" range by ShortNameParam and
    ''' ParametersDescription. Compare also skips that parameter's single value for numeric types
    ''' and compares the heatmap settings instead.
    ''' </summary>
    Protected mbHeatMap As Boolean
    ''' <summary>
    ''' Set by MakeCloud and reported by Cloud. No other member here reads it.
    ''' </summary>
    Protected mbCloud As Boolean
    Protected msName As String
    Protected msShortName As String
    Protected msAbbreviation As String
    Protected msSummary As String
    Protected msDescription As String
    Protected msMenuCategory As String
    Protected mbEnabled As Boolean
    Private mbDescriptionSet As Boolean

    'Display
    Protected mbSignalsBased As Boolean
    ''' <summary>
    ''' Read and written through DisplayCaption. This class does not use it in any calculation.
    ''' </summary>
    Protected mbDisplayCaption As Boolean
    ''' <summary>
    ''' The owning system plot, assigned from outside through Parent. Nothing here dereferences it.
    ''' </summary>
    Protected moParent As CSystemPlotBase
    Protected mfCrosshairValue As Single
    ''' <summary>
    ''' Number of plotted lines. InitializeDisplaySettings sizes every per-line array to exactly
    ''' this count, and Compare loops over this many lines.
    ''' </summary>
    Protected mnNumLines As Integer
    Protected masLineName() As String
    ''' <summary>
    ''' Default colors are kept as Win32 integers produced by ColorTranslator.ToWin32. The
    ''' Color-typed properties convert back with FromWin32, so the alpha channel is not stored.
    ''' </summary>
    Protected manLineColorDefault() As Integer
    Protected manLineStyleDefault() As enuLineStyle
    Protected manLineWidthDefault() As Short
    ''' <summary>
    ''' Current per-line settings. They start equal to the defaults, change through LineColor,
    ''' LineStyle and LineWidth, and are the values Compare looks at.
    ''' </summary>
    Protected manLineColor() As Integer
    Protected manLineStyle() As enuLineStyle
    Protected manLineWidth() As Short
    ''' <summary>
    ''' A third copy of the line settings, seeded from the defaults and read or written only through
    ''' the LineColorChanged, LineWidthChanged and LineStyleChanged properties. Nothing in this
    ''' class copies them into the current arrays.
    ''' </summary>
    Protected manLineColorChanged() As Integer
    Protected manLineWidthChanged() As Short
    Protected manLineStyleChanged() As enuLineStyle
    ''' <summary>
    ''' Optional image given to InitializeDisplaySettings and handed out unchanged by
    ''' DescriptiveImage.
    ''' </summary>
    Protected moDescriptiveImage As System.Drawing.Image
    Private mbDisplaySettingsSet As Boolean
    ''' <summary>
    ''' Empties every per-line array and sets the line count to zero. ReDim to -1 yields zero-length
    ''' arrays rather than Nothing, so Length reads give 0 and loops bounded by the count run no
    ''' times.
    ''' </summary>
    Protected Sub ResetLines()
        mnNumLines = 0
        ReDim masLineName(-1)
        ReDim manLineColorDefault(-1)
        ReDim manLineStyleDefault(-1)
        ReDim manLineWidthDefault(-1)
        ReDim manLineColor(-1)
        ReDim manLineStyle(-1)
        ReDim manLineWidth(-1)
        ReDim manLineColorChanged(-1)
        ReDim manLineWidthChanged(-1)
        ReDim manLineStyleChanged(-1)
    End Sub

    ''' <summary>
    ''' Per-parameter display range. If the minimum array is Nothing, ParameterDisplayMin falls back
    ''' to the optimization minimum; the maximum array works the same way through
    ''' ParameterDisplayMax.
    ''' </summary>
    Protected mafMinDisplayValue() As Single
    Protected mafMaxDisplayValue() As Single
    ''' <summary>
    ''' Enum choices per parameter: a count plus a jagged array of values and a jagged array of
    ''' names, filled by InitializeParameterEnum or InitializeParameterDisplaySettings. Entries for
    ''' non-enum parameters stay Nothing.
    ''' </summary>
    Protected manEnumCount() As Integer
    Protected manEnumValues()() As Integer
    Protected masEnumNames()() As String
    ''' <summary>
    ''' Once true, InitializeParameters no longer recreates the display-range arrays. It only
    ''' extends them for newly added parameters, so ranges set by a derived class survive later
    ''' parameter changes.
    ''' </summary>
    Private mbParamDisplaySet As Boolean
    ''' <summary>
    ''' Returns all parameter state to empty and clears the three "set" flags. The next sequence of
    ''' Initialize calls then behaves as it would on a fresh object, recreating arrays instead of
    ''' extending them.
    ''' </summary>
    Protected Sub ResetParameters()
        ReDim mafMinDisplayValue(-1)
        ReDim mafMaxDisplayValue(-1)
        ReDim manEnumCount(-1)
        ReDim manEnumValues(-1)
        ' Unlike its neighbours this becomes Nothing rather than an empty array.
        ' InitializeParameterEnum copes with either because it checks for Nothing before growing
        ' the array.
        masEnumNames = Nothing
        mbParamDisplaySet = False

        mnNumParameters = 0
        ReDim masParamName(-1)
        ReDim manParamType(-1)
        ReDim mabParamUsesUnit(-1)
        ReDim mafParamValue(-1)
        mbParamSet = False

        mnNumParametersString = 0
        ReDim manParamIndexString(-1)
        ReDim masParamValueString(-1)
        ReDim masParamFixValueString(-1)
        mbParamStringSet = False

        ReDim mafParamMinValue(-1)
        ReDim mafParamMaxValue(-1)
        ReDim mafParamIncValue(-1)
        ReDim mafParamFixValue(-1)
        ReDim mafParamOptimize(-1)
        ReDim mabParamOptimized(-1)
        mbParamOptimizationSet = False
    End Sub

    'Parameters
    Protected mnNumParameters As Integer
    ''' <summary>
    ''' Parameter names by index. InitializeParameters stores the caller's array itself, not a copy.
    ''' </summary>
    Protected masParamName() As String
    ''' <summary>
    ''' Parameter types by index. For string-typed slots the value lives in the separate string
    ''' arrays, and the float slot in mafParamValue is left at 0 by the initialisers.
    ''' </summary>
    Protected manParamType() As enuParamType
    Protected mabParamUsesUnit() As Boolean
    ''' <summary>
    ''' Current numeric parameter values. InitializeParameters resets them from the fixed values,
    ''' and callers change them through ParameterValue or ArrParameterValue.
    ''' </summary>
    Protected mafParamValue() As Single
    ''' <summary>
    ''' Until InitializeParameters runs, ParameterType reports Float for any index and WarmupPeriod
    ''' throws.
    ''' </summary>
    Private mbParamSet As Boolean

    ''' <summary>
    ''' String parameters live in compact arrays with their own count. Slot k holds the value of
    ''' parameter manParamIndexString(k), and lookups scan these slots linearly to find the slot for
    ''' a parameter index.
    ''' </summary>
    Protected mnNumParametersString As Integer
    Protected manParamIndexString() As Integer
    Protected masParamValueString() As String
    Protected masParamFixValueString() As String
    Private mbParamStringSet As Boolean

    'Optimization
    Protected mafParamMinValue() As Single
    ''' <summary>
    ''' Optimization range and step per parameter. Unless a derived class supplies them, they are
    ''' seeded from InitializeMinMaxIncArray defaults or copied from the display range.
    ''' </summary>
    Protected mafParamMaxValue() As Single
    Protected mafParamIncValue() As Single
    Protected mafParamFixValue() As Single
    ''' <summary>
    ''' Per-parameter optimizer values, recreated as zeros by InitializeOptimization and
    ''' InitializeParameters and filled from outside through ParameterOptimizeValue.
    ''' </summary>
    Protected mafParamOptimize() As Single
    ''' <summary>
    ''' Marks which parameters take part in optimization. Every initialiser sets new numeric entries
    ''' to False.
    ''' </summary>
    Protected mabParamOptimized() As Boolean
    ''' <summary>
    ''' Once true, InitializeParameterDisplaySettings stops seeding the optimization arrays from the
    ''' display range, and InitializeParameters only extends them.
    ''' </summary>
    Private mbParamOptimizationSet As Boolean

    'Heatmap
    Protected mnHeatmapParameterIndex As Integer
    ''' <summary>
    ''' Heatmap sweep for the parameter at mnHeatmapParameterIndex, from minimum to maximum in steps
    ''' of the increment, with three colors. MakeHeatmap writes the defaults and the public
    ''' properties change them.
    ''' </summary>
    Protected mfHeatmapParameterMinimum As Single
    Protected mfHeatmapParameterMaximum As Single
    Protected mfHeatmapParameterIncrement As Single
    Protected moHeatmapLowColor As Color
    Protected moHeatmapMiddleColor As Color
    Protected moHeatmapHighColor As Color

    ''' <summary>
    ''' The fixed Guid gives this enum a stable identity for COM interop.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("A4030724-0FA8-4A86-BA00-1C95FB751F46")> _
    Public Enum GivenProperty As Integer
        None = 0
        Color = 1
        ColorWidth = 2
        All = 3
    End Enum

    'Properties
    Protected mnPlotType As enuPlotType

    'Security
    Protected msSymbol As String = String.Empty
    ''' <summary>
    ''' Country, exchange and symbol type either come from SetSymbol or are filled in by AdjustDP
    ''' when it resolves the symbol against the data provider.
    ''' </summary>
    Protected msCountry As String
    Protected msExchange As String
    Protected mnSymbolType As enuSymbolType
    ''' <summary>
    ''' False after SetSymbol or Dispose. AdjustDP does its lookup and data-reference acquisition
    ''' only while this is False and sets it to True afterwards.
    ''' </summary>
    Protected mbSymbolResolved As Boolean

    ''' <summary>
    ''' Data reference obtained from goIDataServer in AdjustDP. It is freed in Dispose, and also in
    ''' AdjustDP before a new one is taken, so at most one is held.
    ''' </summary>
    Protected moDataReference As IOTRTData


    ''' <summary>
    ''' One GivenProperty per line, sized and set to None by InitializeDisplaySettings.
    ''' </summary>
    Protected manPlotProperty() As GivenProperty
    ''' <summary>
    ''' Bundles one line's name, Win32 color integer, width and style in the same types the per-line
    ''' arrays use.
    ''' </summary>
    Structure TypeFulcrumPlotInfo
        Dim sName As String
        Dim nColor As Integer
        Dim nWidth As Short
        Dim nStyle As enuLineStyle
    End Structure


    ''' <summary>
    ''' Strategy block, strategy name and right-click flag are plain values stored for other code
    ''' and exposed through properties. This class does not read them.
    ''' </summary>
    Private moStrategyBlock As CStrategyBlockBase
    Private msStrategyName As String
    Private mbRightClickGraph As Boolean

    ''' <summary>
    ''' Frees the data reference and clears the resolved flag, so a later AdjustDP on the same
    ''' object acquires a fresh reference. Only exceptions for which FilterNativeException returns
    ''' True are logged and swallowed; any others propagate to the caller.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Dim sCatch As String = String.Empty
        Try
            If moDataReference IsNot Nothing Then
                ' The server frees the reference; the two extra arguments are passed as Nothing.
                goIDataServer.FreeDataReference(moDataReference, Nothing, Nothing)
                moDataReference = Nothing
                mbSymbolResolved = False
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            ' The text collected in sCatch by the filter is appended after the managed stack trace
            ' under a native-info heading. The final False is passed straight to LogError.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' Orders two plottables by a chain of keys and returns at the first difference: plot type,
    ''' name, parameter count, line count, each parameter in turn, heatmap flag, symbol, then either
    ''' the heatmap settings or every line's color, style and width. It returns 0 only when all keys
    ''' match. If a filtered exception is logged, the function ends without a Return and so yields
    ''' 0.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim sCatch As String = String.Empty
        Try

            'makes sure that we are comparing plottable to plottable.
            If (TypeOf x Is CPlottableBase) = False Or (TypeOf y Is CPlottableBase) = False Then
                Throw New ArgumentException("Invalid object type (!=CPlottableBase).", x.ToString & "; " & y.ToString)
            End If
            Dim nIdx As Integer
            Dim oPlot1 As CPlottableBase
            Dim oPlot2 As CPlottableBase
            oPlot1 = CType(x, CPlottableBase)
            oPlot2 = CType(y, CPlottableBase)

            'determine which type each one is.
            If oPlot1.PlotType <> oPlot2.PlotType Then
                Return CInt(oPlot1.PlotType) - CInt(oPlot2.PlotType)
            End If

            'if same type, then sort by name
            If String.Compare(oPlot1.Name, oPlot2.Name) <> 0 Then
                Return String.Compare(oPlot1.Name, oPlot2.Name)
            End If

            ' Ordering on parameter and line counts first guarantees that both plots have the same
            ' counts before the loops below, so indexing the second plot by the first plot's
            ' counts stays in range.
            If oPlot1.NumParameters <> oPlot2.NumParameters Then
                Return oPlot1.NumParameters - oPlot2.NumParameters
            End If
            If oPlot1.NumLines <> oPlot2.NumLines Then
                Return oPlot1.NumLines - oPlot2.NumLines
            End If
            'compare parameters
            For nIdx = 0 To oPlot1.NumParameters - 1
                ' Parameters at the same position are compared first by type, again as an enum
                ' integer difference, and only by value when the types match.
                If oPlot1.ParameterType(nIdx) <> oPlot2.ParameterType(nIdx) Then
                    Return CInt(oPlot1.ParameterType(nIdx)) - CInt(oPlot2.ParameterType(nIdx))
                End If
                Select Case oPlot1.ParameterType(nIdx)
                    Case enuParamType.enuParamTypeInteger
                        ' The heatmap parameter's single value is skipped because its swept range
                        ' is compared later through HeatmapParameterMinimum and the other heatmap
                        ' keys. Only the first plot's flag and index are checked here; differing
                        ' heatmap flags are settled after the loop.
                        If oPlot1.Heatmap = False OrElse nIdx <> oPlot1.HeatmapParameterIndex Then
                            If oPlot1.ParameterValue(nIdx) > oPlot2.ParameterValue(nIdx) Then
                                Return 1
                            ElseIf oPlot1.ParameterValue(nIdx) < oPlot2.ParameterValue(nIdx) Then
                                Return -1
                            End If
                        End If
                    Case enuParamType.enuParamTypeFloat
                        If oPlot1.Heatmap = False OrElse nIdx <> oPlot1.HeatmapParameterIndex Then
                            If oPlot1.ParameterValue(nIdx) > oPlot2.ParameterValue(nIdx) Then
                                Return 1
                            ElseIf oPlot1.ParameterValue(nIdx) < oPlot2.ParameterValue(nIdx) Then
                                Return -1
                            End If
                        End If
                    ' String parameters compare their current string values with the same
                    ' culture-sensitive rule used for names.
                    Case enuParamType.enuParamTypeString
                        If String.Compare(oPlot1.ParameterValueString(nIdx), oPlot2.ParameterValueString(nIdx)) <> 0 Then
                            Return String.Compare(oPlot1.ParameterValueString(nIdx), oPlot2.ParameterValueString(nIdx))
                        End If
                    ' Enum, Boolean and Plot parameters are compared by their float slot even when
                    ' the plot is a heatmap, because the heatmap index is only meant for numeric
                    ' sweeps.
                    Case enuParamType.enuParamTypeEnum
                        If oPlot1.ParameterValue(nIdx) > oPlot2.ParameterValue(nIdx) Then
                            Return 1
                        ElseIf oPlot1.ParameterValue(nIdx) < oPlot2.ParameterValue(nIdx) Then
                            Return -1
                        End If
                    Case enuParamType.enuParamTypePeriod
                        If oPlot1.Heatmap = False OrElse nIdx <> oPlot1.HeatmapParameterIndex Then
                            If oPlot1.ParameterValue(nIdx) > oPlot2.ParameterValue(nIdx) Then
                                Return 1
                            ElseIf oPlot1.ParameterValue(nIdx) < oPlot2.ParameterValue(nIdx) Then
                                Return -1
                            End If
                        End If
                    Case enuParamType.enuParamTypeBoolean
                        If oPlot1.ParameterValue(nIdx) > oPlot2.ParameterValue(nIdx) Then
                            Return 1
                        ElseIf oPlot1.ParameterValue(nIdx) < oPlot2.ParameterValue(nIdx) Then
                            Return -1
                        End If
                    Case enuParamType.enuParamTypePlot
                        If oPlot1.ParameterValue(nIdx) > oPlot2.ParameterValue(nIdx) Then
                            Return 1
                        ElseIf oPlot1.ParameterValue(nIdx) < oPlot2.ParameterValue(nIdx) Then
                            Return -1
                        End If
                End Select
            Next nIdx

            ' With all parameters equal, a non-heatmap plot sorts before a heatmap plot.
            If oPlot1.Heatmap <> oPlot2.Heatmap Then
                'so the heatmap plots come after the normal plots.
                If oPlot1.Heatmap Then
                    Return 1
                Else
                    Return -1
                End If
            End If

            ' Plots without a symbol hold String.Empty, which sorts before any non-empty symbol.
            If String.Compare(oPlot1.Symbol, oPlot2.Symbol) <> 0 Then
                Return String.Compare(oPlot1.Symbol, oPlot2.Symbol)
            End If
            ' For two heatmaps the sweep index, minimum, maximum, increment and then the low,
            ' middle and high colors are compared in that order.
            If oPlot1.Heatmap = True Then
                If oPlot1.HeatmapParameterIndex > oPlot2.HeatmapParameterIndex Then
                    Return 1
                ElseIf oPlot1.HeatmapParameterIndex < oPlot2.HeatmapParameterIndex Then
                    Return -1
                End If
                If oPlot1.HeatmapParameterMinimum > oPlot2.HeatmapParameterMinimum Then
                    Return 1
                ElseIf oPlot1.HeatmapParameterMinimum < oPlot2.HeatmapParameterMinimum Then
                    Return -1
                End If
                If oPlot1.HeatmapParameterMaximum > oPlot2.HeatmapParameterMaximum Then
                    Return 1
                ElseIf oPlot1.HeatmapParameterMaximum < oPlot2.HeatmapParameterMaximum Then
                    Return -1
                End If
                If oPlot1.HeatmapParameterIncrement > oPlot2.HeatmapParameterIncrement Then
                    Return 1
                ElseIf oPlot1.HeatmapParameterIncrement < oPlot2.HeatmapParameterIncrement Then
                    Return -1
                End If
                ' ToArgb returns a signed Int32 with alpha in the top byte, so opaque colors are
                ' negative. Red is FFFF0000 (-65536) and Green is FF008000 (-16744448), which
                ' makes a red low color sort after a green one.
                If oPlot1.HeatmapLowColor.ToArgb <> oPlot2.HeatmapLowColor.ToArgb Then
                    If oPlot1.HeatmapLowColor.ToArgb > oPlot2.HeatmapLowColor.ToArgb Then
                        Return 1
                    Else
                        Return -1
                    End If
                End If
                If oPlot1.HeatmapMiddleColor.ToArgb <> oPlot2.HeatmapMiddleColor.ToArgb Then
                    If oPlot1.HeatmapMiddleColor.ToArgb > oPlot2.HeatmapMiddleColor.ToArgb Then
                        Return 1
                    Else
                        Return -1
                    End If
                End If
                If oPlot1.HeatmapHighColor.ToArgb <> oPlot2.HeatmapHighColor.ToArgb Then
                    If oPlot1.HeatmapHighColor.ToArgb > oPlot2.HeatmapHighColor.ToArgb Then
                        Return 1
                    Else
                        Return -1
                    End If
                End If

            Else
                'try comparing lines
                For nIdx = 0 To oPlot1.NumLines - 1
                    If oPlot1.LineColor(nIdx).ToArgb <> oPlot2.LineColor(nIdx).ToArgb Then
                        If oPlot1.LineColor(nIdx).ToArgb > oPlot2.LineColor(nIdx).ToArgb Then
                            Return 1
                        Else
                            Return -1
                        End If
                    End If
                    If oPlot1.LineStyle(nIdx) <> oPlot2.LineStyle(nIdx) Then
                        Return CInt(oPlot1.LineStyle(nIdx)) - CInt(oPlot2.LineStyle(nIdx))
                    End If
                    If oPlot1.LineWidth(nIdx) <> oPlot2.LineWidth(nIdx) Then
                        ' The Short difference is returned as its sign-bearing value. Widths 3 and
                        ' 1 give 2, placing the first plot after the second.
                        Return CType(oPlot1.LineWidth(nIdx) - oPlot2.LineWidth(nIdx), Short)
                    End If
                Next nIdx

            End If
            ' Every key matched, so the two plots count as equal for sorting.
            Return 0
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses this object as the left operand. An argument that is not a plottable reaches the
    ''' ArgumentException in Compare.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sCatch As String = String.Empty
        Try
            Return Compare(Me, obj)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    ''' <summary>
    ''' Records the identifying texts and resets the summary to an empty string. The abbreviation is
    ''' left as it was, which is why the four-text overload sets it after this call returns.
    ''' </summary>
    Protected Sub InitializeDescription(ByVal nLibraryId As Integer, ByVal sName As String, ByVal sShortName As String, ByVal sDescription As String)
        mnLibraryId = nLibraryId
        msName = sName
        msShortName = sShortName
        msDescription = sDescription
        msSummary = ""
        mbDescriptionSet = True
    End Sub

    ''' <summary>
    ''' Shorter form for plots that are not tied to a library id; it passes 0.
    ''' </summary>
    Protected Sub InitializeDescription(ByVal sName As String, ByVal sShortName As String, ByVal sDescription As String)
        InitializeDescription(0, sName, sShortName, sDescription)
    End Sub

    ''' <summary>
    ''' Calls the id-less form first and then sets the abbreviation, because the main overload does
    ''' not touch msAbbreviation.
    ''' </summary>
    Protected Sub InitializeDescription(ByVal sName As String, ByVal sShortName As String, ByVal sDescription As String, ByVal sAbbreviation As String)
        InitializeDescription(0, sName, sShortName, sDescription)
        msAbbreviation = sAbbreviation
    End Sub

    ''' <summary>
    ''' Local menu category. MenuCategory returns it only while no library is attached.
    ''' </summary>
    Protected Sub InitializeMenuCategory(ByVal sMenuCategory As String)
        msMenuCategory = sMenuCategory
    End Sub

    ''' <summary>
    ''' Sizes every per-line array to nNumLines and fills defaults for any array passed as Nothing.
    ''' Missing styles become enuLineStyleFirst, missing widths become 1, and missing colors cycle
    ''' Red, Green, Blue, Purple by index. Current and changed copies start equal to the defaults,
    ''' and each line's property starts as None. Any array that is passed must have at least
    ''' nNumLines elements, and a count of 0 leaves all arrays empty.
    ''' </summary>
    Protected Sub InitializeDisplaySettings(ByVal nNumLines As Integer, ByVal asLineName() As String, ByVal anLineColorDefault() As Color, ByVal anLineStyleDefault() As enuLineStyle, ByVal anLineWidthDefault() As Short, ByVal oDescriptiveImage As System.Drawing.Image)
        Dim nIdx As Integer
        mnNumLines = nNumLines
        ' The caller's name array is kept by reference, not copied. Nothing leaves it Nothing,
        ' which makes LineName produce ordinal names.
        masLineName = asLineName
        ReDim manLineColorDefault(nNumLines - 1)
        ReDim manLineStyleDefault(nNumLines - 1)
        ReDim manLineWidthDefault(nNumLines - 1)
        ReDim manLineColor(nNumLines - 1)
        ReDim manLineStyle(nNumLines - 1)
        ReDim manLineWidth(nNumLines - 1)
        ReDim manPlotProperty(nNumLines - 1)
        ReDim manLineColorChanged(nNumLines - 1)
        ReDim manLineWidthChanged(nNumLines - 1)
        ReDim manLineStyleChanged(nNumLines - 1)
        For nIdx = 0 To mnNumLines - 1
            'Get the default line style
            If anLineStyleDefault IsNot Nothing Then
                manLineStyleDefault(nIdx) = anLineStyleDefault(nIdx)
            Else
                manLineStyleDefault(nIdx) = enuLineStyle.enuLineStyleFirst
            End If

            'Get the default line width
            If anLineWidthDefault IsNot Nothing Then
                manLineWidthDefault(nIdx) = anLineWidthDefault(nIdx)
            Else
                manLineWidthDefault(nIdx) = 1
            End If

            'Get the default line color
            If anLineColorDefault IsNot Nothing Then
                manLineColorDefault(nIdx) = ColorTranslator.ToWin32(anLineColorDefault(nIdx))
            Else
                ' The fallback palette repeats every four lines. With six lines the colors are
                ' Red, Green, Blue, Purple, Red, Green.
                Select Case nIdx Mod 4
                    Case 0 : manLineColorDefault(nIdx) = ColorTranslator.ToWin32(System.Drawing.Color.Red)
                    Case 1 : manLineColorDefault(nIdx) = ColorTranslator.ToWin32(System.Drawing.Color.Green)
                    Case 2 : manLineColorDefault(nIdx) = ColorTranslator.ToWin32(System.Drawing.Color.Blue)
                    Case 3 : manLineColorDefault(nIdx) = ColorTranslator.ToWin32(System.Drawing.Color.Purple)
                End Select
            End If

            'initialize line color values
            manLineColor(nIdx) = manLineColorDefault(nIdx)
            manLineStyle(nIdx) = manLineStyleDefault(nIdx)
            manLineWidth(nIdx) = manLineWidthDefault(nIdx)
            manPlotProperty(nIdx) = GivenProperty.None

            ' The changed copies also start at the defaults, so reading them before anything has
            ' been written gives the default settings.
            manLineColorChanged(nIdx) = manLineColorDefault(nIdx)
            manLineStyleChanged(nIdx) = manLineStyleDefault(nIdx)
            manLineWidthChanged(nIdx) = manLineWidthDefault(nIdx)
        Next nIdx

        'set descriptive image
        moDescriptiveImage = oDescriptiveImage

        ' Recorded once the line arrays are fully populated.
        mbDisplaySettingsSet = True
    End Sub

    ''' <summary>
    ''' Every shorter overload forwards to the full one and passes Nothing for each omitted array,
    ''' which selects the defaults described there.
    ''' </summary>
    Protected Sub InitializeDisplaySettings(ByVal nNumLines As Integer, ByVal asLineName() As String, ByVal anLineColorDefault() As Color, ByVal anLineStyleDefault() As enuLineStyle, ByVal anLineWidthDefault() As Short)
        InitializeDisplaySettings(nNumLines, asLineName, anLineColorDefault, anLineStyleDefault, anLineWidthDefault, Nothing)
    End Sub

    Protected Sub InitializeDisplaySettings(ByVal nNumLines As Integer, ByVal asLineName() As String, ByVal anLineColorDefault() As Color)
        InitializeDisplaySettings(nNumLines, asLineName, anLineColorDefault, Nothing, Nothing, Nothing)
    End Sub

    Protected Sub InitializeDisplaySettings(ByVal nNumLines As Integer, ByVal asLineName() As String)
        InitializeDisplaySettings(nNumLines, asLineName, Nothing, Nothing, Nothing, Nothing)
    End Sub

    Protected Sub InitializeDisplaySettings(ByVal nNumLines As Integer)
        InitializeDisplaySettings(nNumLines, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Chosen over the names overload by the element type of the array argument: Color() here,
    ''' String() there.
    ''' </summary>
    Protected Sub InitializeDisplaySettings(ByVal nNumLines As Integer, ByVal anLineColorDefault() As Color)
        InitializeDisplaySettings(nNumLines, Nothing, anLineColorDefault, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Stores the display ranges, unit flags and enum tables by reference. If optimization ranges
    ''' were not supplied earlier, it also seeds them from the display ranges, with step 1 and not
    ''' optimized for every non-string parameter. It reads mnNumParameters and manParamType, so
    ''' InitializeParameters must run first, and both range arrays must be real arrays because their
    ''' Length is read.
    ''' </summary>
    Protected Sub InitializeParameterDisplaySettings(ByVal afMinDisplayValue() As Single, ByVal afMaxDisplayValue() As Single, ByVal abParamUsesUnit() As Boolean, ByVal anEnumCount() As Integer, ByVal anEnumValues()() As Integer, ByVal asEnumNames()() As String)
        mafMinDisplayValue = afMinDisplayValue
        mafMaxDisplayValue = afMaxDisplayValue
        mabParamUsesUnit = abParamUsesUnit
        manEnumCount = anEnumCount
        manEnumValues = anEnumValues
        masEnumNames = asEnumNames

        ' Skipped once InitializeOptimization has run, so ranges set explicitly by a derived class
        ' are not overwritten by display values.
        If mbParamOptimizationSet = False Then
            ReDim mafParamIncValue(mnNumParameters - 1)
            ReDim mabParamOptimized(mnNumParameters - 1)
            ReDim mafParamOptimize(mnNumParameters - 1)
            ' The optimization min and max arrays take the display arrays' lengths, which can
            ' differ from the parameter count when the caller passes longer or shorter arrays.
            ReDim mafParamMinValue(afMinDisplayValue.Length() - 1)
            ReDim mafParamMaxValue(afMaxDisplayValue.Length() - 1)

            ' Copying rather than sharing means later edits to an optimization minimum or maximum
            ' do not move the display range, and the reverse holds too.
            Array.Copy(afMinDisplayValue, mafParamMinValue, afMinDisplayValue.Length())
            Array.Copy(afMaxDisplayValue, mafParamMaxValue, afMaxDisplayValue.Length())
            For nIdx As Integer = 0 To mnNumParameters - 1
                ' String parameters keep step 0 and False, matching the other initialisers, which
                ' also leave string slots untouched.
                If manParamType(nIdx) <> enuParamType.enuParamTypeString Then
                    mafParamIncValue(nIdx) = 1
                    mabParamOptimized(nIdx) = False
                End If
            Next nIdx
        End If

        ' From now on InitializeParameters only grows the display arrays instead of replacing
        ' them.
        mbParamDisplaySet = True
    End Sub

    ''' <summary>
    ''' Gives enum parameter nParamID the choices of oEnumType (its names, in the order of their
    ''' values); the other parameters keep theirs, and the display and optimization ranges stay.
    ''' </summary>
    Protected Sub InitializeParameterEnum(ByVal nParamID As Integer, ByVal oEnumType As Type)
        ' Enum.GetValues and Enum.GetNames return their members in the same order, so index k of
        ' the converted values and index k of the names describe the same member. Convert.ToInt32
        ' accepts any integer underlying type but throws for values outside the Int32 range.
        Dim aoValues As Array = [Enum].GetValues(oEnumType)
        Dim anValues(aoValues.Length - 1) As Integer
        For nIdx As Integer = 0 To aoValues.Length - 1
            anValues(nIdx) = Convert.ToInt32(aoValues.GetValue(nIdx))
        Next nIdx
        InitializeParameterEnum(nParamID, anValues, [Enum].GetNames(oEnumType))
    End Sub

    ''' <summary>
    ''' Grows the three enum tables to the parameter count and then sets the entry for one
    ''' parameter. The caller's arrays are kept by reference, and the count comes from the names
    ''' array. Must follow InitializeParameters: with a count of 0 the tables grow to zero length
    ''' and the store fails. ReDim Preserve also works when a table is still Nothing, creating it at
    ''' the requested size.
    ''' </summary>
    Protected Sub InitializeParameterEnum(ByVal nParamID As Integer, ByVal anValues() As Integer, ByVal asNames() As String)
        If manEnumCount Is Nothing OrElse manEnumCount.Length < mnNumParameters Then ReDim Preserve manEnumCount(mnNumParameters - 1)
        If manEnumValues Is Nothing OrElse manEnumValues.Length < mnNumParameters Then ReDim Preserve manEnumValues(mnNumParameters - 1)
        If masEnumNames Is Nothing OrElse masEnumNames.Length < mnNumParameters Then ReDim Preserve masEnumNames(mnNumParameters - 1)
        manEnumCount(nParamID) = asNames.Length
        manEnumValues(nParamID) = anValues
        masEnumNames(nParamID) = asNames
    End Sub

    ''' <summary>
    ''' Forwarding overloads leave the unit flags and the enum tables as Nothing, so
    ''' ParameterUsesUnit returns False and ParameterDisplayEnum returns 0 for every index.
    ''' </summary>
    Protected Sub InitializeParameterDisplaySettings(ByVal afMinDisplayValue() As Single, ByVal afMaxDisplayValue() As Single, ByVal abParamUsesUnit() As Boolean)
        InitializeParameterDisplaySettings(afMinDisplayValue, afMaxDisplayValue, abParamUsesUnit, Nothing, Nothing, Nothing)
    End Sub

    Protected Sub InitializeParameterDisplaySettings(ByVal afMinDisplayValue() As Single, ByVal afMaxDisplayValue() As Single)
        InitializeParameterDisplaySettings(afMinDisplayValue, afMaxDisplayValue, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Sets the display range of one parameter and then re-runs the array overload with the current
    ''' arrays, so the optimization seeding rule applies again. The display arrays must already
    ''' exist, which holds after InitializeParameters or ResetParameters. With two parameters and
    ''' nParamID 3, both arrays grow to length 4, and slot 2 stays 0 unless filled elsewhere.
    ''' </summary>
    Protected Sub InitializeParameterDisplaySettings(ByVal nParamID As Integer, ByVal fMinDisplayValue As Single, ByVal fMaxDisplayValue As Single)

        'Ensure arrays are large enough
        If nParamID >= mafMinDisplayValue.Length() OrElse nParamID >= mafMaxDisplayValue.Length() Then
            ' ReDim Preserve keeps existing entries and gives the new tail zeros.
            ReDim Preserve mafMinDisplayValue(nParamID)
            ReDim Preserve mafMaxDisplayValue(nParamID)
        End If

        'Set values
        mafMinDisplayValue(nParamID) = fMinDisplayValue
        mafMaxDisplayValue(nParamID) = fMaxDisplayValue

        'Call base function
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, mabParamUsesUnit, manEnumCount, manEnumValues, masEnumNames)
    End Sub

    ''' <summary>
    ''' Defines one parameter, growing the name, type, fixed and value arrays when nParamID lies
    ''' beyond the current count. Calling it for ids 0, 1, 2 in turn builds the list up one by one.
    ''' Skipped ids keep Nothing names and zero values. The full overload then rebuilds the current
    ''' values and ranges for all parameters.
    ''' </summary>
    Protected Sub InitializeParameters(ByVal nParamID As Integer, ByVal sParamName As String, ByVal nParamType As enuParamType, ByVal fParamFixValue As Single)
        If nParamID >= mnNumParameters Then
            'Increase the array
            mnNumParameters = nParamID + 1
            ReDim Preserve masParamName(mnNumParameters - 1)
            ReDim Preserve manParamType(mnNumParameters - 1)
            ReDim Preserve mafParamFixValue(mnNumParameters - 1)
            ReDim Preserve mafParamValue(mnNumParameters - 1)
        End If
        masParamName(nParamID) = sParamName
        manParamType(nParamID) = nParamType
        mafParamFixValue(nParamID) = fParamFixValue
        ' The fixed value doubles as the starting current value. The full overload repeats this
        ' for every non-string parameter, so current values set earlier are reset to their fixed
        ' values.
        mafParamValue(nParamID) = fParamFixValue

        'Call the base function since ParamID < mnNumParameters
        InitializeParameters(mnNumParameters, masParamName, manParamType, mafParamFixValue)
    End Sub

    ''' <summary>
    ''' Installs the parameter definition by reference and resets current values from the fixed
    ''' values. It then derives default ranges from the fixed values and merges them into the
    ''' display and optimization arrays according to the two flags. Unset groups are recreated in
    ''' full; groups already set keep their existing entries and only receive defaults for new
    ''' trailing parameters. If anParamType is Nothing, every parameter is treated as numeric.
    ''' </summary>
    Protected Sub InitializeParameters(ByVal nNumParameters As Integer, ByVal asParamName() As String, ByVal anParamType() As enuParamType, ByVal afParamFixValue() As Single)
        Dim nTemp As Integer
        Dim afDisplayMin() As Single = Nothing
        Dim afDisplayMax() As Single = Nothing
        Dim afParamInc() As Single = Nothing

        mnNumParameters = nNumParameters
        masParamName = asParamName
        manParamType = anParamType
        mafParamFixValue = afParamFixValue
        ' Recreating the array discards any earlier current values, and string slots are left at
        ' 0.
        ReDim mafParamValue(nNumParameters - 1)
        For nIdx As Integer = 0 To mnNumParameters - 1
            If anParamType Is Nothing OrElse anParamType(nIdx) <> enuParamType.enuParamTypeString Then
                mafParamValue(nIdx) = mafParamFixValue(nIdx)
            End If
        Next nIdx

        'set max and min values based on the values in FixValue
        InitializeMinMaxIncArray(anParamType, afDisplayMin, afDisplayMax, afParamInc)
        ' Reached when at least one group is unset. Each group is then handled on its own below:
        ' recreated if unset, extended if set.
        If mbParamDisplaySet = False Or mbParamOptimizationSet = False Then
            'temporarily, set display values equal to min and max.
            If mbParamDisplaySet = False Then
                ReDim mafMinDisplayValue(mnNumParameters - 1)
                ReDim mafMaxDisplayValue(mnNumParameters - 1)
                For nIdx As Integer = 0 To mnNumParameters - 1
                    If anParamType Is Nothing OrElse anParamType(nIdx) <> enuParamType.enuParamTypeString Then
                        'Only set the non-string parameter values here
                        mafMinDisplayValue(nIdx) = afDisplayMin(nIdx)
                        mafMaxDisplayValue(nIdx) = afDisplayMax(nIdx)
                    End If
                Next nIdx
            Else
                'Increase size of array and set values temporarily
                If mafMinDisplayValue.Length <> mnNumParameters Then
                    nTemp = mafMinDisplayValue.Length
                    ReDim Preserve mafMinDisplayValue(mnNumParameters - 1)
                    ReDim Preserve mafMaxDisplayValue(mnNumParameters - 1)
                    If nTemp < mnNumParameters Then
                        For nIdx As Integer = nTemp To mnNumParameters - 1
                            If anParamType Is Nothing OrElse anParamType(nIdx) <> enuParamType.enuParamTypeString Then
                                'Only set the non-string parameter values here
                                mafMinDisplayValue(nIdx) = afDisplayMin(nIdx)
                                mafMaxDisplayValue(nIdx) = afDisplayMax(nIdx)
                            End If
                        Next nIdx
                    End If
                End If
            End If

            'temporarily, set optimization values equal to min, max, and inc.
            If mbParamOptimizationSet = False Then
                ReDim mafParamIncValue(mnNumParameters - 1)
                ReDim mabParamOptimized(mnNumParameters - 1)
                ReDim mafParamOptimize(mnNumParameters - 1)
                ReDim mafParamMinValue(mnNumParameters - 1)
                ReDim mafParamMaxValue(mnNumParameters - 1)
                For nIdx As Integer = 0 To mnNumParameters - 1
                    'Only set non-string parameters here
                    If anParamType Is Nothing OrElse anParamType(nIdx) <> enuParamType.enuParamTypeString Then
                        mafParamIncValue(nIdx) = afParamInc(nIdx)
                        mabParamOptimized(nIdx) = False
                        mafParamMinValue(nIdx) = afDisplayMin(nIdx)
                        mafParamMaxValue(nIdx) = afDisplayMax(nIdx)
                    End If
                Next nIdx
            End If

        ElseIf mbParamDisplaySet AndAlso mbParamOptimizationSet Then

            'Increase size of display param arrays and set values temporarily
            If mafMinDisplayValue.Length <> mnNumParameters Then
                nTemp = mafMinDisplayValue.Length
                ReDim Preserve mafMinDisplayValue(mnNumParameters - 1)
                ReDim Preserve mafMaxDisplayValue(mnNumParameters - 1)
                If nTemp < mnNumParameters Then
                    For nIdx As Integer = nTemp To mnNumParameters - 1
                        If anParamType Is Nothing OrElse anParamType(nIdx) <> enuParamType.enuParamTypeString Then
                            'Only set the non-string parameter values here
                            mafMinDisplayValue(nIdx) = afDisplayMin(nIdx)
                            mafMaxDisplayValue(nIdx) = afDisplayMax(nIdx)
                        End If
                    Next nIdx
                End If
            End If

            'Increase size of param optimization arrays and set values temporarily
            If mafParamIncValue.Length <> mnNumParameters Then
                nTemp = mafParamIncValue.Length
                ReDim Preserve mafParamIncValue(mnNumParameters - 1)
                ReDim Preserve mabParamOptimized(mnNumParameters - 1)
                ReDim Preserve mafParamOptimize(mnNumParameters - 1)
                ReDim Preserve mafParamMinValue(mnNumParameters - 1)
                ReDim Preserve mafParamMaxValue(mnNumParameters - 1)
                If nTemp < mnNumParameters Then
                    For nIdx As Integer = nTemp To mnNumParameters - 1
                        If anParamType Is Nothing OrElse anParamType(nIdx) <> enuParamType.enuParamTypeString Then
                            'Only set non-string parameters here
                            mafParamIncValue(nIdx) = afParamInc(nIdx)
                            mabParamOptimized(nIdx) = False
                            mafParamMinValue(nIdx) = afDisplayMin(nIdx)
                            mafParamMaxValue(nIdx) = afDisplayMax(nIdx)
                        End If
                    Next nIdx
                End If
            End If

        End If

        'Class variables are set
        mbParamSet = True
    End Sub

    ''' <summary>
    ''' Picks a default range and step for each numeric parameter from its fixed value. Below 1
    ''' gives 0 to 1 step 0.25; below 10 gives 1 to 50 step 10; below 100 gives 1 to 100 step 25;
    ''' anything else gives 1 to twice the value with step max/4 rounded by CInt. For 14 that is 1,
    ''' 100, 25; for 200 it is 1, 400, 100; for 101 the max is 202 and 50.5 rounds to even, giving
    ''' step 50. Negative values fall into the first bucket. String slots stay 0.
    ''' </summary>
    Private Sub InitializeMinMaxIncArray(ByVal anParamType() As enuParamType, ByRef afMin() As Single, ByRef afMax() As Single, ByRef afInc() As Single)
        Dim nIdx As Integer
        ' The ByRef arrays are recreated here, so callers may pass Nothing and always get back
        ' arrays sized to the current parameter count.
        ReDim afMin(mnNumParameters - 1)
        ReDim afMax(mnNumParameters - 1)
        ReDim afInc(mnNumParameters - 1)

        For nIdx = 0 To mnNumParameters - 1
            'min and max values and inc values are set by default chart developer code.
            'IF mafParamMinValue(nIndex) is not set, then
            '  Set mafParamMinValue/Max based on derived code coming into it.
            '  Leave the rest of the parameters the same.
            If anParamType Is Nothing OrElse anParamType(nIdx) <> enuParamType.enuParamTypeString Then
                If mafParamFixValue(nIdx) < 1 Then
                    afMin(nIdx) = 0
                    afMax(nIdx) = 1
                    afInc(nIdx) = 0.25
                ElseIf mafParamFixValue(nIdx) < 10 Then
                    afMin(nIdx) = 1
                    afMax(nIdx) = 50
                    afInc(nIdx) = 10
                ElseIf mafParamFixValue(nIdx) < 100 Then
                    afMin(nIdx) = 1
                    afMax(nIdx) = 100
                    afInc(nIdx) = 25
                Else
                    afMin(nIdx) = 1
                    afMax(nIdx) = mafParamFixValue(nIdx) * 2
                    afInc(nIdx) = CInt(CSng(afMax(nIdx) / 4))
                End If
            End If
        Next nIdx
    End Sub

    ''' <summary>
    ''' Sets the string parameters. The same caller array is stored as both the current and the
    ''' fixed string values, so both fields refer to the one array passed in. The index array must
    ''' list parameter indices whose type is String, in the same order as the values.
    ''' </summary>
    Protected Sub InitializeParametersString(ByVal nNumParametersString As Integer, ByVal anParamIndexString() As Integer, ByVal asParamFixValueString() As String)
        mnNumParametersString = nNumParametersString
        manParamIndexString = anParamIndexString
        masParamValueString = asParamFixValueString
        masParamFixValueString = asParamFixValueString

        mbParamStringSet = True
    End Sub

    ''' <summary>
    ''' Sets one parameter's optimization range when nParamID is within the parameter count, and in
    ''' every case re-runs the array overload. The optimization arrays must already have room, which
    ''' InitializeParameters provides. An id beyond the count only re-runs the overload, which
    ''' zeroes mafParamOptimize and marks optimization as set.
    ''' </summary>
    Protected Sub InitializeOptimization(ByVal nParamID As Integer, ByVal fParamMinValue As Single, ByVal fParamMaxValue As Single, ByVal fParamIncValue As Single, ByVal bParamOptimized As Boolean)
        If nParamID < mnNumParameters Then
            mafParamMinValue(nParamID) = fParamMinValue
            mafParamMaxValue(nParamID) = fParamMaxValue
            mafParamIncValue(nParamID) = fParamIncValue
            mabParamOptimized(nParamID) = bParamOptimized
        End If
        InitializeOptimization(mafParamMinValue, mafParamMaxValue, mafParamIncValue, mabParamOptimized)
    End Sub

    ''' <summary>
    ''' Stores the four arrays by reference and marks optimization as set, so later display calls no
    ''' longer overwrite these ranges. If no display range was given yet, the display arrays become
    ''' these same arrays, and SetParameterMinValue or SetParameterMaxValue then moves the displayed
    ''' range as well until InitializeParameters recreates the display arrays.
    ''' </summary>
    Protected Sub InitializeOptimization(ByVal afParamMinValue() As Single, ByVal afParamMaxValue() As Single, ByVal afParamIncValue() As Single, ByVal abParamOptimized() As Boolean)

        mafParamMinValue = afParamMinValue
        mafParamMaxValue = afParamMaxValue
        mafParamIncValue = afParamIncValue
        mabParamOptimized = abParamOptimized

        'Set display values equal to optimization values if not yet set
        If mbParamDisplaySet = False Then
            mafMinDisplayValue = afParamMinValue
            mafMaxDisplayValue = afParamMaxValue
        End If

        ' The optimizer values are recreated as zeros on every call, including calls from the
        ' single-parameter overload.
        ReDim mafParamOptimize(mnNumParameters - 1)

        mbParamOptimizationSet = True
    End Sub

    ''' <summary>
    ''' An attached library's id overrides the local one. As in the other wrapped getters, if the
    ''' filter logs an exception the getter ends without a Return and so yields the type's default:
    ''' 0, False or Nothing.
    ''' </summary>
    Public ReadOnly Property LibraryID() As Integer Implements IZalviRo.LibraryID
        Get
            Dim sCatch As String = String.Empty
            Try
                If moLibrary Is Nothing Then
                    Return mnLibraryId
                Else
                    Return moLibrary.LibraryID
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' An attached library decides here as well, so MakeProperietary has no visible effect while a
    ''' library is set.
    ''' </summary>
    Public ReadOnly Property Proprietary() As Boolean Implements IZalviRo.Proprietary
        Get
            Dim sCatch As String = String.Empty
            Try
                If moLibrary Is Nothing Then
                    Return mbProprietary
                Else
                    Return moLibrary.Proprietary
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Cloud() As Boolean Implements IZalviRo.Cloud
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mbCloud
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Heatmap() As Boolean Implements IZalviRo.Heatmap
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mbHeatMap
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads the library's category when one is attached, otherwise the value from
    ''' InitializeMenuCategory.
    ''' </summary>
    Public ReadOnly Property MenuCategory() As String
        Get
            Dim sCatch As String = String.Empty
            Try
                If moLibrary Is Nothing Then
                    Return msMenuCategory
                Else
                    Return moLibrary.MenuCategory
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IZalviRo.Name
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msName
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ShortName() As String Implements IZalviRo.ShortName
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msShortName
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public Sub Dispose1() Implements IZalviRo.Dispose
        Dim sCatch As String = String.Empty
        Try
            Me.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    Public ReadOnly Property Abbreviation() As String Implements IZalviRo.Abbreviation
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msAbbreviation
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds the short name followed by the parameter values, e.g. "MA" with 14 and 2.5 gives "MA
    ''' (14, 2.5)". With the heatmap on index 0 at the defaults it gives "MA (6 to 50, 2.5)". A
    ''' Nothing short name is returned as Nothing, and an empty name or zero parameters leaves the
    ''' name without brackets. Numbers are formatted with the current culture by string conversion.
    ''' </summary>
    Public ReadOnly Property ShortNameParam() As String Implements IZalviRo.ShortNameParam
        Get
            Dim sCatch As String = String.Empty
            Try
                Dim sTemp As String
                sTemp = msShortName
                If Not (sTemp Is Nothing) Then
                    If sTemp.Length > 0 AndAlso Me.mnNumParameters > 0 Then
                        sTemp = sTemp & " ("
                        For nIdx As Integer = 0 To mnNumParameters - 1
                            ' The heatmap parameter shows its swept range instead of its single
                            ' value.
                            If (mbHeatMap = True AndAlso nIdx = mnHeatmapParameterIndex) Then
                                sTemp = sTemp & mfHeatmapParameterMinimum & " to " & mfHeatmapParameterMaximum
                            Else
                                sTemp += GetParamValue(nIdx)
                            End If
                            ' Separators go between entries only, so there is no trailing comma
                            ' before the closing bracket.
                            If nIdx < mnNumParameters - 1 Then sTemp = sTemp & ", "
                        Next
                        sTemp = sTemp & ")"
                    End If
                End If
                Return sTemp
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Formats one parameter by type. Strings come from the string slots, enums give the choice
    ''' name whose value matches, and everything else uses CStr of the float. An enum value with no
    ''' matching choice gives Nothing, which concatenates as empty text.
    ''' </summary>
    Private Function GetParamValue(ByVal nIndex As Integer) As String
        Select Case manParamType(nIndex)
            Case enuParamType.enuParamTypeString : Return Me.ParameterValueString(nIndex)
            Case enuParamType.enuParamTypeEnum : Return Me.ParameterValueEnum(nIndex)
            Case Else : Return CStr(Me.ParameterValue(nIndex))
        End Select
    End Function


    ''' <summary>
    ''' Overridable so a derived class can compute its summary. The base returns the field, which
    ''' InitializeDescription sets to an empty string.
    ''' </summary>
    Public Overridable ReadOnly Property Summary() As String Implements IZalviRo.Summary
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msSummary
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IZalviRo.Description
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msDescription
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Plain flag with no side effects. The setter, like the other setters here, is not wrapped in
    ''' the logging Try.
    ''' </summary>
    Public Property Enabled() As Boolean Implements IZalviRo.Enabled
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mbEnabled
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Back reference to the owning system plot. It is stored and returned only.
    ''' </summary>
    Public Property Parent() As CSystemPlotBase Implements IZalviRo.Parent
        Get
            Dim sCatch As String = String.Empty
            Try
                Return moParent
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As CSystemPlotBase)
            moParent = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored and returned only. Presumably other code writes the value under the crosshair here;
    ''' this class does not compute it.
    ''' </summary>
    Public Property CrosshairValue() As Single Implements IZalviRo.CrosshairValue
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mfCrosshairValue
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfCrosshairValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Records a new symbol identity and clears the resolved flag. The next AdjustDP then looks the
    ''' symbol up again and replaces the held data reference.
    ''' </summary>
    Public Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IZalviRo.SetSymbol
        Dim sCatch As String = String.Empty
        Try
            msSymbol = sSymbol
            msCountry = sCountry
            msExchange = sExchange
            mnSymbolType = nSymbolType
            mbSymbolResolved = False

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    Public ReadOnly Property Symbol() As String Implements IZalviRo.Symbol
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msSymbol
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Country() As String Implements IZalviRo.Country
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msCountry
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Exchange() As String Implements IZalviRo.Exchange
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msExchange
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SymbolType() As enuSymbolType Implements IZalviRo.SymbolType
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mnSymbolType
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Makes oDP point at data for this plot's own symbol. With no symbol it returns True and
    ''' leaves oDP alone. On the first call after SetSymbol it resolves the symbol through
    ''' oDP.GetDPEx, copies the country, exchange and type from the result, and takes a new data
    ''' reference. It returns True when oDP already matches or was replaced, and False when a lookup
    ''' or the data reference fails, in which case oDP is unchanged.
    ''' </summary>
    Public Function AdjustDP(ByRef oDP As CNSDPBase) As Boolean
        Dim sCatch As String = String.Empty
        Try
            Dim oDPTemp As CNSDPBase = Nothing
            If String.IsNullOrEmpty(msSymbol) Then Return True
            If mbSymbolResolved = False Then
                'Check to see if symbol is valid
                oDPTemp = oDP.GetDPEx(msSymbol, "", "", enuSymbolType.enuSymbolTypeInvalid, oDP.Periodicity, oDP.Compression)
                If oDPTemp Is Nothing Then
                    Return False
                End If

                'get the country, exchange, and symbol type...
                msCountry = oDPTemp.Country
                msExchange = oDPTemp.Exchange
                mnSymbolType = oDPTemp.SymbolType
                mbSymbolResolved = True
                ' Any reference held from an earlier symbol is freed before the new one is
                ' requested, so only one reference is held at a time.
                If moDataReference IsNot Nothing Then
                    goIDataServer.FreeDataReference(moDataReference, Nothing, Nothing)
                    moDataReference = Nothing
                End If
                moDataReference = goIDataServer.GetDataReference(msSymbol, msCountry, msExchange, mnSymbolType, Nothing, Nothing)
                If moDataReference Is Nothing Then
                    Return False
                End If
            End If

            'If the symbol, country, exchange, and type are the same, nothing to adjust
            If String.Compare(oDP.Symbol, msSymbol, True) = 0 And String.Compare(oDP.Country, msCountry, True) = 0 And String.Compare(oDP.Exchange, msExchange, True) = 0 And oDP.SymbolType = mnSymbolType Then
                Return True
            End If

            ' After a first-time resolution the object found then is reused; otherwise a second
            ' lookup with the full stored identity is made.
            If oDPTemp Is Nothing Then
                oDPTemp = oDP.GetDPEx(msSymbol, msCountry, msExchange, mnSymbolType, oDP.Periodicity, oDP.Compression)
                'If the symbol is not valid, then return.  The CSystemPlot object will take care of it later.
                If oDPTemp Is Nothing Then
                    Return False
                End If
            End If

            ' oDP is ByRef, so the caller's variable now refers to the object for this plot's
            ' symbol.
            oDP = oDPTemp
            Return True


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    ''' <summary>
    ''' Default indexed property, so plot(i) reads or writes this. Unlike LineColor it stores a raw
    ''' Win32 color integer, with no conversion.
    ''' </summary>
    Default Public Property LineColorChanged(ByVal nIndex As Integer) As Integer
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineColorChanged(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            manLineColorChanged(nIndex) = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the changed width copy. The current width used for drawing and comparison
    ''' is in manLineWidth.
    ''' </summary>
    Public Property LineWidthChanged(ByVal nIndex As Integer) As Short
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineWidthChanged(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal nWidth As Short)
            manLineWidthChanged(nIndex) = nWidth
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the changed style copy; LineStyle holds the current style.
    ''' </summary>
    Public Property LineStyleChanged(ByVal nIndex As Integer) As enuLineStyle
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineStyleChanged(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal nStyle As enuLineStyle)
            manLineStyleChanged(nIndex) = nStyle
        End Set
    End Property

    Public ReadOnly Property NumLines() As Integer Implements IZalviRo.NumLines
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mnNumLines
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the stored name when a name array exists, otherwise an ordinal built from the
    ''' zero-based index: 0 gives "First Line", and indexes from 9 up give text such as "9-th Line".
    ''' Once an array exists, unnamed slots return Nothing instead of an ordinal.
    ''' </summary>
    Public ReadOnly Property LineName(ByVal nIndex As Integer) As String Implements IZalviRo.LineName
        Get
            Dim sCatch As String = String.Empty
            Try
                If Not (masLineName Is Nothing) Then
                    Return masLineName(nIndex)
                Else
                    Select Case nIndex
                        Case 0 : Return "First Line"
                        Case 1 : Return "Second Line"
                        Case 2 : Return "Third Line"
                        Case 3 : Return "Fourth Line"
                        Case 4 : Return "Fifth Line"
                        Case 5 : Return "Sixth Line"
                        Case 6 : Return "Seventh Line"
                        Case 7 : Return "Eighth Line"
                        Case 8 : Return "Nineth Line"
                        Case Else : Return nIndex.ToString & "-th Line"
                    End Select
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stores a line name, creating or growing the array to nIndex + 1 with ReDim Preserve. If no
    ''' names existed, setting index 2 to "Signal" creates a three-slot array, and LineName(0) then
    ''' returns Nothing instead of "First Line".
    ''' </summary>
    Public WriteOnly Property SetLineName(ByVal nIndex As Integer) As String
        Set(ByVal sName As String)
            Dim sCatch As String = String.Empty
            Try
                If Not (masLineName Is Nothing) Then
                    If nIndex < masLineName.Length Then
                        masLineName(nIndex) = sName
                    Else
                        ReDim Preserve masLineName(nIndex)
                        masLineName(nIndex) = sName
                    End If
                Else
                    ReDim masLineName(nIndex)
                    masLineName(nIndex) = sName
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Converts the stored Win32 default back to a Color, which is always opaque.
    ''' </summary>
    Public ReadOnly Property LineColorDefault(ByVal nIndex As Integer) As System.Drawing.Color
        Get
            Dim sCatch As String = String.Empty
            Try
                Return ColorTranslator.FromWin32(manLineColorDefault(nIndex))
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Index must be below the line count set by InitializeDisplaySettings; there is no fallback.
    ''' </summary>
    Public ReadOnly Property LineStyleDefault(ByVal nIndex As Integer) As enuLineStyle Implements IZalviRo.LineStyleDefault
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineStyleDefault(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property LineWidthDefault(ByVal nIndex As Integer) As Short Implements IZalviRo.LineWidthDefault
        Get
            Dim sCatch As String = String.Empty
            Try
                Return 1
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter converts through ToWin32, so any alpha in the given color is discarded, and
    ''' Compare later sees the opaque value.
    ''' </summary>
    Public Property LineColor(ByVal nIndex As Integer) As System.Drawing.Color
        Get
            Dim sCatch As String = String.Empty
            Try
                Return ColorTranslator.FromWin32(manLineColor(nIndex))
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal nColor As System.Drawing.Color)
            manLineColor(nIndex) = ColorTranslator.ToWin32(nColor)
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the per-line GivenProperty marker. Nothing else in this class interprets
    ''' it.
    ''' </summary>
    Public Property LineProperty(ByVal nIndex As Integer) As GivenProperty
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manPlotProperty(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal nProperty As GivenProperty)
            manPlotProperty(nIndex) = nProperty
        End Set
    End Property

    ''' <summary>
    ''' Current style, which Compare uses after color when ordering lines.
    ''' </summary>
    Public Property LineStyle(ByVal nIndex As Integer) As enuLineStyle Implements IZalviRo.LineStyle
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineStyle(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal nLineStyle As enuLineStyle)
            manLineStyle(nIndex) = nLineStyle
        End Set
    End Property

    Public Property LineWidth(ByVal nIndex As Integer) As Short Implements IZalviRo.LineWidth
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineWidth(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal nLineWidth As Short)
            manLineWidth(nIndex) = nLineWidth
        End Set
    End Property

    Public ReadOnly Property DescriptiveImage() As System.Drawing.Image
        Get
            Dim sCatch As String = String.Empty
            Try
                Return moDescriptiveImage
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the live array rather than a copy, so writes by the caller change this plot's
    ''' current colors, in Win32 form.
    ''' </summary>
    Public ReadOnly Property ArrLineColor() As Integer()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineColor
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ArrLineStyle() As enuLineStyle()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineStyle
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ArrLineWidth() As Short()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return manLineWidth
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of choices for a parameter and hands out the stored value and name arrays
    ''' by reference. When no enum table exists it returns 0 and sets both outputs to Nothing. A
    ''' non-enum parameter inside an existing table returns its unset entry, 0 and Nothing.
    ''' </summary>
    Public Function ParameterDisplayEnum(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
        Dim sCatch As String = String.Empty
        Try
            If Not (manEnumCount Is Nothing) Then
                anValues = manEnumValues(nIndex)
                asNames = masEnumNames(nIndex)
                Return manEnumCount(nIndex)
            Else
                anValues = Nothing
                asNames = Nothing
                Return 0
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    ''' <summary>
    ''' Falls back to the optimization minimum when no display array exists. After
    ''' InitializeParameters the display array is always present, so the fallback only applies
    ''' before then.
    ''' </summary>
    Public ReadOnly Property ParameterDisplayMin(ByVal nIndex As Integer) As Single Implements IZalviRo.ParameterDisplayMin
        Get
            Dim sCatch As String = String.Empty
            Try
                If mafMinDisplayValue Is Nothing Then
                    Return ParameterMinValue(nIndex)
                Else
                    Return mafMinDisplayValue(nIndex)
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ParameterDisplayMax(ByVal nIndex As Integer) As Single Implements IZalviRo.ParameterDisplayMax
        Get
            Dim sCatch As String = String.Empty
            Try
                If mafMaxDisplayValue Is Nothing Then
                    Return ParameterMaxValue(nIndex)
                Else
                    Return mafMaxDisplayValue(nIndex)
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Without unit flags every parameter reports False.
    ''' </summary>
    Public ReadOnly Property ParameterUsesUnit(ByVal nIndex As Integer) As Boolean Implements IZalviRo.ParameterUsesUnit
        Get
            Dim sCatch As String = String.Empty
            Try
                If mabParamUsesUnit Is Nothing Then
                    Return False
                Else
                    Return mabParamUsesUnit(nIndex)
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The base accepts any parameter set and leaves sErrorDescription untouched. Overrides are
    ''' expected to fill it when they return False.
    ''' </summary>
    Public Overridable Function ValidParameters(ByRef sErrorDescription As String) As Boolean Implements IZalviRo.ValidParameters
        Dim sCatch As String = String.Empty
        Try
            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    ''' <summary>
    ''' The setter changes only the count and resizes no array, so indexes beyond the arrays' bounds
    ''' will fail on access.
    ''' </summary>
    Public Property NumParameters() As Integer Implements IZalviRo.NumParameters
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mnNumParameters
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNumParameters = Value
        End Set
    End Property

    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String Implements IZalviRo.ParameterName
        Get
            Dim sCatch As String = String.Empty
            Try
                Return masParamName(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Before InitializeParameters runs, every index reports Float, which lets callers such as
    ''' SupportsHeatmap and Compare work on a plot whose parameters are not yet set.
    ''' </summary>
    Public ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType Implements IZalviRo.ParameterType
        Get
            Dim sCatch As String = String.Empty
            Try
                If mbParamSet = False Then
                    Return enuParamType.enuParamTypeFloat
                Else
                    Return manParamType(nIndex)
                End If
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Changes only the fixed value. The current value and the default ranges derived from it
    ''' change only when InitializeParameters runs again.
    ''' </summary>
    Public Sub SetParameterFixedValue(ByVal nIndex As Integer, ByVal fValue As Single)
        Dim sCatch As String = String.Empty
        Try
            mafParamFixValue(nIndex) = fValue

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub
    Public ReadOnly Property ParameterFixedValue(ByVal nIndex As Integer) As Single Implements IZalviRo.ParameterFixedValue
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamFixValue(nIndex)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Live array, not a copy.
    ''' </summary>
    Public ReadOnly Property ArrayParameterFixedValue() As Single()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamFixValue

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Direct access to the current float value, used for numeric, enum and Boolean parameters
    ''' alike.
    ''' </summary>
    Public Property ParameterValue(ByVal nIndex As Integer) As Single Implements IZalviRo.ParameterValue
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamValue(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get

        Set(ByVal fValue As Single)
            mafParamValue(nIndex) = fValue
        End Set
    End Property

    'NOTE: Used to get the parameters from the code where parameters are entered at run time. 
    Public Property ArrParameterValue() As Single()
        Get
            ' Returns the live array, so external writes change the current values directly.
            Return mafParamValue
        End Get
        Set(ByVal Value As Single())
            Dim sCatch As String = String.Empty
            Try
                ' The setter copies the incoming values instead of keeping the reference. The
                ' array is recreated only when the lengths differ: length 3 set from a 2-element
                ' array becomes a new 2-element array.
                If mafParamValue.Length <> Value.Length Then
                    ReDim mafParamValue(Value.Length - 1)
                End If
                Array.Copy(Value, mafParamValue, Value.Length)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Maps the enum parameter's float value to a choice name by scanning for an equal integer
    ''' value, returning Nothing when none matches. The setter does the reverse, and a name not
    ''' among the choices leaves the value unchanged.
    ''' </summary>
    Public Property ParameterValueEnum(ByVal nIndex As Integer) As String
        Get
            Dim sCatch As String = String.Empty
            Try
                Dim nIdx As Integer
                For nIdx = 0 To manEnumCount(nIndex) - 1
                    ' The integer choice is widened to Single for the comparison, so only an exact
                    ' match counts: 2.0 matches choice 2, but 2.4 matches nothing.
                    If manEnumValues(nIndex)(nIdx) = mafParamValue(nIndex) Then
                        Return masEnumNames(nIndex)(nIdx)
                    End If
                Next nIdx
                Return Nothing

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal sValue As String)
            Dim nIdx As Integer
            For nIdx = 0 To manEnumCount(nIndex) - 1
                If masEnumNames(nIndex)(nIdx) = sValue Then
                    mafParamValue(nIndex) = manEnumValues(nIndex)(nIdx)
                    Exit For
                End If
            Next nIdx
        End Set
    End Property

    ''' <summary>
    ''' Finds the compact slot whose mapped index equals nIndex and reads or writes the value there.
    ''' With mapped indexes {2, 5}, parameter 5 uses slot 1.
    ''' </summary>
    Public Property ParameterValueString(ByVal nIndex As Integer) As String Implements IZalviRo.ParameterValueString
        Get
            Dim sCatch As String = String.Empty
            Try
                Dim nIdx As Integer
                For nIdx = 0 To mnNumParametersString - 1
                    If manParamIndexString(nIdx) = nIndex Then
                        Exit For
                    End If
                Next nIdx
                Return masParamValueString(nIdx)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal sValue As String)
            Dim nIdx As Integer
            For nIdx = 0 To mnNumParametersString - 1
                If manParamIndexString(nIdx) = nIndex Then
                    Exit For
                End If
            Next nIdx
            masParamValueString(nIdx) = sValue
        End Set
    End Property
    ''' <summary>
    ''' Same slot lookup as ParameterValueString, read from the fixed-value array.
    ''' </summary>
    Public ReadOnly Property ParameterFixedValueString(ByVal nIndex As Integer) As String Implements IZalviRo.ParameterFixedValueString
        Get
            Dim sCatch As String = String.Empty
            Try
                Dim nIdx As Integer
                For nIdx = 0 To mnNumParametersString - 1
                    If manParamIndexString(nIdx) = nIndex Then
                        Exit For
                    End If
                Next nIdx
                Return masParamFixValueString(nIdx)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds a bracketed list of current parameter values with a leading space, e.g. " (14, Close,
    ''' 2)", or an empty string when there are no parameters. Enum parameters show their choice
    ''' name, strings their text, and the numeric heatmap parameter its "min to max" range.
    ''' </summary>
    Public Function ParametersDescription() As String
        Dim sCatch As String = String.Empty
        Try
            Dim sTemp As String = ""
            Dim nIndex As Integer

            If mnNumParameters = 0 Then Return ""
            For nIndex = 0 To mnNumParameters - 1
                Select Case manParamType(nIndex)
                    Case enuParamType.enuParamTypeEnum
                        sTemp = sTemp & ParameterValueEnum(nIndex) & ", "
                    Case enuParamType.enuParamTypeString
                        sTemp = sTemp & ParameterValueString(nIndex) & ", "
                    Case Else
                        ' The heatmap range replaces the single value only in the numeric branch,
                        ' so an enum or string parameter at the heatmap index still shows its own
                        ' value.
                        If mbHeatMap AndAlso mnHeatmapParameterIndex = nIndex Then
                            sTemp = sTemp & mfHeatmapParameterMinimum.ToString & " to " & mfHeatmapParameterMaximum.ToString & ", "
                        Else
                            sTemp = sTemp & mafParamValue(nIndex).ToString & ", "
                        End If
                End Select
            Next nIndex
            ' Every entry adds ", ", so the last two characters are removed; the count was checked
            ' above, so the text is at least two characters long.
            sTemp = sTemp.Substring(0, sTemp.Length - 2)
            Return " (" & sTemp & ")"
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    ''' <summary>
    ''' The index, range and colors below describe the heatmap sweep and take part in Compare and in
    ''' both description texts. They can be set here without calling MakeHeatmap, but they have
    ''' effect only while the heatmap flag is on.
    ''' </summary>
    Public Property HeatmapParameterIndex() As Integer Implements IZalviRo.HeatmapParameterIndex
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mnHeatmapParameterIndex
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnHeatmapParameterIndex = Value
        End Set
    End Property

    Public Property HeatmapParameterMinimum() As Single Implements IZalviRo.HeatmapParameterMinimum
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mfHeatmapParameterMinimum
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfHeatmapParameterMinimum = Value
        End Set
    End Property

    Public Property HeatmapParameterMaximum() As Single Implements IZalviRo.HeatmapParameterMaximum
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mfHeatmapParameterMaximum
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfHeatmapParameterMaximum = Value
        End Set
    End Property

    Public Property HeatmapParameterIncrement() As Single Implements IZalviRo.HeatmapParameterIncrement
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mfHeatmapParameterIncrement
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfHeatmapParameterIncrement = Value
        End Set
    End Property

    Public Property HeatmapLowColor() As System.Drawing.Color Implements IZalviRo.HeatmapLowColor
        Get
            Dim sCatch As String = String.Empty
            Try
                Return moHeatmapLowColor
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moHeatmapLowColor = Value
        End Set
    End Property

    Public Property HeatmapMiddleColor() As System.Drawing.Color Implements IZalviRo.HeatmapMiddleColor
        Get
            Dim sCatch As String = String.Empty
            Try
                Return moHeatmapMiddleColor
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moHeatmapMiddleColor = Value
        End Set
    End Property

    Public Property HeatmapHighColor() As System.Drawing.Color Implements IZalviRo.HeatmapHighColor
        Get
            Dim sCatch As String = String.Empty
            Try
                Return moHeatmapHighColor
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As System.Drawing.Color)
            moHeatmapHighColor = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes one optimization minimum in place. If InitializeOptimization made the display arrays
    ''' share these arrays, the displayed minimum moves too.
    ''' </summary>
    Public Sub SetParameterMinValue(ByVal nIndex As Integer, ByVal fValue As Single)
        Dim sCatch As String = String.Empty
        Try
            mafParamMinValue(nIndex) = fValue

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same sharing rule as SetParameterMinValue, for the maximum.
    ''' </summary>
    Public Sub SetParameterMaxValue(ByVal nIndex As Integer, ByVal fValue As Single)
        Dim sCatch As String = String.Empty
        Try
            mafParamMaxValue(nIndex) = fValue

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the optimization step in place; the display range has no step, so nothing else
    ''' changes.
    ''' </summary>
    Public Sub SetParameterIncrementValue(ByVal nIndex As Integer, ByVal fValue As Single)
        Dim sCatch As String = String.Empty
        Try
            mafParamIncValue(nIndex) = fValue

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' Marks a single parameter for or against optimization without touching its range.
    ''' </summary>
    Public Sub SetParameterOptimized(ByVal nIndex As Integer, ByVal bOptimized As Boolean)
        Dim sCatch As String = String.Empty
        Try
            mabParamOptimized(nIndex) = bOptimized

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    'NOTE: Used by code in chart tab and methods creating new charts and in declaration of graph class.
    Public ReadOnly Property ParameterMinValue(ByVal nIndex As Integer) As Single Implements IZalviRo.ParameterMinValue
        Get
            Dim sCatch As String = String.Empty
            Try
                ' Index must be below the optimization array length, which the initialisers keep
                ' equal to the parameter count.
                Return mafParamMinValue(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    'NOTE: Used in methods creating new charts and then called for other methods and code in chart tab.
    Public ReadOnly Property ArrayParameterMinValue() As Single()
        Get
            Dim sCatch As String = String.Empty
            Try
                ' Live array, shared with the display minimum in the case described at
                ' InitializeOptimization.
                Return mafParamMinValue
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    'NOTE: used in Methods creating new charts,
    'classes in graph class definitions and used in code for chart tab
    Public ReadOnly Property ParameterMaxValue(ByVal nIndex As Integer) As Single Implements IZalviRo.ParameterMaxValue
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamMaxValue(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property


    'NOTE: used in Methods creating new charts and then called again from classes,
    'graph class definition and code in chart tab.
    Public ReadOnly Property ArrayParameterMaxValue() As Single()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamMaxValue
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Optimization step, which defaults to the bucket steps from InitializeMinMaxIncArray or to 1
    ''' when seeded from display ranges.
    ''' </summary>
    Public ReadOnly Property ParameterIncrementValue(ByVal nIndex As Integer) As Single Implements IZalviRo.ParameterIncrementValue
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamIncValue(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    'NOTE: used in methods creating new charts and graph classes.
    Public ReadOnly Property ArrayParameterIncrementValue() As Single()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamIncValue
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Optimizer values start as zeros whenever the optimization or parameter setup runs again, so
    ''' values written earlier are lost at that point.
    ''' </summary>
    Public Property ParameterOptimizeValue(ByVal nIndex As Integer) As Single
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamOptimize(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
            mafParamOptimize(nIndex) = fValue
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the stored reference without copying, unlike ArrParameterValue.
    ''' </summary>
    Public Property ArrayParameterOptimizeValue() As Single()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mafParamOptimize
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Single())
            mafParamOptimize = Value
        End Set
    End Property

    ''' <summary>
    ''' False for new parameters until a derived class or SetParameterOptimized says otherwise.
    ''' </summary>
    Public ReadOnly Property ParameterOptimized(ByVal nIndex As Integer) As Boolean Implements IZalviRo.ParameterOptimized
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mabParamOptimized(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ArrayParameterOptimized() As Boolean()
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mabParamOptimized
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the largest afMaxParam entry among Period-typed parameters, starting from 0 and
    ''' rounded by CInt. Types [Period, Float, Period] with maxima [20, 99, 35.5] give 36, since the
    ''' Float 99 is ignored and 35.5 rounds to even. afMaxParam needs at least one entry per
    ''' parameter. The ApplicationException for unset parameters is thrown inside the Try, so a
    ''' logged one makes the result 0.
    ''' </summary>
    Public Overridable Function WarmupPeriod(ByRef afMaxParam() As Single) As Integer
        Dim sCatch As String = String.Empty
        Try
            Dim nIndex As Integer
            Dim fWarmupPeriod As Single

            If Not mbParamSet Then Throw New ApplicationException("WarmupPeriod called without to set the parameters first.")
            For nIndex = 0 To mnNumParameters - 1
                If manParamType(nIndex) = enuParamType.enuParamTypePeriod Then
                    If afMaxParam(nIndex) > fWarmupPeriod Then fWarmupPeriod = afMaxParam(nIndex)
                End If
            Next nIndex
            Return CInt(fWarmupPeriod)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function


    ''' <summary>
    ''' Overridable so a derived class can report a computed type. Compare calls it first and reads
    ''' the value through the property.
    ''' </summary>
    Public Overridable ReadOnly Property PlotType() As enuPlotType Implements IZalviRo.PlotType
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mnPlotType
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    Public Property RightClickGraph() As Boolean
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mbRightClickGraph
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbRightClickGraph = Value
        End Set
    End Property

    'used to see if category can be multiparameter
    Public ReadOnly Property SupportsHeatmap() As Boolean Implements IZalviRo.SupportsHeatmap
        Get
            Dim sCatch As String = String.Empty
            Try
                'Return True if at a single parameter can have a set of values instead
                Dim nIndex As Integer
                For nIndex = 0 To mnNumParameters - 1
                    If Me.ParameterType(nIndex) = enuParamType.enuParamTypeFloat OrElse Me.ParameterType(nIndex) = enuParamType.enuParamTypeInteger OrElse Me.ParameterType(nIndex) = enuParamType.enuParamTypePeriod Then
                        Return True
                    End If
                Next nIndex
                Return False

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Interface form of CompareTo. A plottable passed through the interface reaches Compare
    ''' unchanged.
    ''' </summary>
    Public Function CompareTo1(ByVal oPlottable As IZalviRo) As Integer Implements IZalviRo.CompareTo
        Dim sCatch As String = String.Empty
        Try
            Return Compare(Me, oPlottable)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function


    ''' <summary>
    ''' Attaching a library makes LibraryID, Proprietary and MenuCategory come from it.
    ''' </summary>
    Public Property Library() As CLibraryBase
        Get
            Dim sCatch As String = String.Empty
            Try
                Return moLibrary
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As CLibraryBase)
            moLibrary = Value
        End Set
    End Property

    'Set when a plot is displaying a caption on the graph.
    Public Property DisplayCaption() As Boolean
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mbDisplayCaption
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbDisplayCaption = Value
        End Set
    End Property

    Public ReadOnly Property SignalsBased() As Boolean Implements IZalviRo.SignalsBased
        Get
            Dim sCatch As String = String.Empty
            Try
                Return mbSignalsBased
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Overridable flag; the base reports True.
    ''' </summary>
    Public Overridable ReadOnly Property Compiled() As Boolean
        Get
            Dim sCatch As String = String.Empty
            Try
                Return True

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sets only the local flag, which Proprietary returns while no library is attached.
    ''' </summary>
    Protected Sub MakeProperietary()
        mbProprietary = True
    End Sub

    Public Property StrategyBlock() As CStrategyBlockBase
        Get
            Dim sCatch As String = String.Empty
            Try
                Return moStrategyBlock
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As CStrategyBlockBase)
            moStrategyBlock = Value
        End Set
    End Property

    Public Property StrategyName() As String
        Get
            Dim sCatch As String = String.Empty
            Try
                Return msStrategyName
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msStrategyName = Value
        End Set
    End Property

    ''' <summary>
    ''' Routes the interface call through the overridable WarmupPeriod, so a derived class's
    ''' override also answers interface callers.
    ''' </summary>
    Public Function WarmupPeriod1(ByRef afMaxParam() As Single) As Integer Implements IZalviRo.WarmupPeriod
        Dim sCatch As String = String.Empty
        Try
            Return WarmupPeriod(afMaxParam)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    Private ReadOnly Property LineColorDefault1(ByVal nIndex As Integer) As Integer
        Get
            Return ColorTranslator.ToWin32(LineColorDefault(nIndex))
        End Get
    End Property

    Private Property LineColor1(ByVal nIndex As Integer) As Integer
        Get
            Return ColorTranslator.ToWin32(LineColor(nIndex))
        End Get
        Set(ByVal nValue As Integer)
            LineColor(nIndex) = ColorTranslator.FromWin32(nValue)
        End Set
    End Property

    ''' <summary>
    ''' Returns the same references as ParameterDisplayEnum; no copies are made.
    ''' </summary>
    Public Function ParameterDisplayEnum1(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer Implements IZalviRo.ParameterDisplayEnum
        Dim sCatch As String = String.Empty
        Try
            Dim anValuesLocal() As Integer = Nothing
            Dim asNamesLocal() As String = Nothing
            Dim nReturn As Integer
            nReturn = ParameterDisplayEnum(nIndex, anValuesLocal, asNamesLocal)

            'Do not inline above code.  This is the COM interop interface that is
            'causing problems, not ParameterDisplayEnum in this class.
            anValues = anValuesLocal
            asNames = asNamesLocal
            Return nReturn

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Function

    ''' <summary>
    ''' Sets the flag reported by Cloud. No other state changes.
    ''' </summary>
    Public Sub MakeCloud() Implements IZalviRo.MakeCloud
        Dim sCatch As String = String.Empty
        Try
            mbCloud = True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns heatmap mode on with fixed defaults: the first parameter is swept from 6 to 50 in
    ''' steps of 2, which is 23 values (6, 8, ..., 50), colored red, yellow and green. Calling it
    ''' again restores these defaults over any earlier heatmap settings.
    ''' </summary>
    Public Sub MakeHeatmap() Implements IZalviRo.MakeHeatmap
        Dim sCatch As String = String.Empty
        Try
            mbHeatMap = True
            mnHeatmapParameterIndex = 0
            mfHeatmapParameterMinimum = 6
            mfHeatmapParameterMaximum = 50
            mfHeatmapParameterIncrement = 2
            moHeatmapLowColor = System.Drawing.Color.Red
            moHeatmapMiddleColor = System.Drawing.Color.Yellow
            moHeatmapHighColor = System.Drawing.Color.Green

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
        End Try
    End Sub

    ''' <summary>
    ''' Read-only view exposed through IZalviRoSettings. As a nested class it reads the plot's
    ''' protected fields directly through moPlottable.
    ''' </summary>
    Public Class CPlottableSettings
        Implements IZalviRoSettings
        Private moPlottable As CPlottableBase

        Public ReadOnly Property ArrLineColor() As Integer() Implements IZalviRoSettings.ArrLineColor
            Get
                Dim sCatch As String = String.Empty
                Try
                    ' Returns the plot's live arrays, so the view always reflects current values,
                    ' and writes made through a returned array go into the plot.
                    Return moPlottable.manLineColor

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ArrLineStyle() As enuLineStyle() Implements IZalviRoSettings.ArrLineStyle
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.manLineStyle

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ArrLineWidth() As Short() Implements IZalviRoSettings.ArrLineWidth
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.manLineWidth

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ArrParameterType() As enuParamType() Implements IZalviRoSettings.ArrParameterType
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.manParamType

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ArrParameterValue() As Single() Implements IZalviRoSettings.ArrParameterValue
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.mafParamValue

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ArrParameterValueString() As String() Implements IZalviRoSettings.ArrParameterValueString
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.masParamValueString

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw Win32 integer, whereas the outer class's LineColor returns a converted
        ''' Color.
        ''' </summary>
        Public ReadOnly Property LineColor(ByVal nIndex As Integer) As Integer Implements IZalviRoSettings.LineColor
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.manLineColor(nIndex)

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property LineStyle(ByVal nIndex As Integer) As enuLineStyle Implements IZalviRoSettings.LineStyle
            Get
                Dim sCatch As String = String.Empty
                Try
                    ' Goes through the outer properties, so the outer bounds and logging behavior
                    ' apply.
                    Return moPlottable.LineStyle(nIndex)

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property LineWidth(ByVal nIndex As Integer) As Short Implements IZalviRoSettings.LineWidth
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.LineWidth(nIndex)

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType Implements IZalviRoSettings.ParameterType
            Get
                Dim sCatch As String = String.Empty
                Try
                    ' Goes through ParameterType, so it reports Float before the parameters are
                    ' set.
                    Return moPlottable.ParameterType(nIndex)

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ParameterValue(ByVal nIndex As Integer) As Single
            Get
                Dim sCatch As String = String.Empty
                Try
                    Return moPlottable.ParameterValue(nIndex)

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

        Public ReadOnly Property ParameterValueString(ByVal nIndex As Integer) As String Implements IZalviRoSettings.ParameterValueString
            Get
                Dim sCatch As String = String.Empty
                Try
                    ' Uses the outer slot lookup that maps a parameter index to its compact string
                    ' slot.
                    Return moPlottable.ParameterValueString(nIndex)

                Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCatch)
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCatch, False)
                End Try
            End Get
        End Property

    End Class
End Class
