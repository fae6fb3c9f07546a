' Moves a plottable's saved settings between CPlottableBase objects and two stores. LoadLineStyles
' reads each line's colour, style and width from an INSDisplaySettings section. LoadPlottable and
' SavePlottable read and write a CIni section holding those line settings plus the right-click
' flag, parameters, symbol and heat-map options. Both use the same key names (Param_n, LineColor_n
' and the rest), so LoadPlottable reads back a section written by SavePlottable with the same
' flags. Colours are kept as Win32 colour integers through ColorTranslator, enums as integers, and
' each routine logs and stops on exceptions that FilterNativeException accepts.
Option Strict On
Option Explicit On

Imports System.Math
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor
Imports RTTypes110

Public Class CPlottableUtil


#Region " Plottable Methods "

    ' ********************************************************************************************
    '   Saves and loads plottable symbols and plotting parameters.
    ' ********************************************************************************************

    Public Shared Sub LoadLineStyles(ByVal oPlottable As CPlottableBase, ByVal oDisplaySettings As INSDisplaySettings, ByVal sSection As String)

        Dim sNativeError As String = String.Empty ' Stacktrace on native exception

        Try

            ' A Nothing plottable is skipped quietly, but oDisplaySettings is used without a
            ' check.
            If oPlottable Is Nothing Then Exit Sub
            For iLine = 0 To oPlottable.NumLines - 1
                ' The plottable's own default colour is converted to a Win32 integer to serve as
                ' the fallback, then the stored value is converted back. For example, Color.Red
                ' becomes 255, because red sits in the low byte.
                oPlottable.LineColor(iLine) = ColorTranslator.FromWin32(oDisplaySettings.LineColor(sSection, "LineColor_" & CStr(iLine), ColorTranslator.ToWin32(oPlottable.LineColorDefault(iLine))))
                oPlottable.LineStyle(iLine) = oDisplaySettings.LineStyle(sSection, "LineStyle_" & CStr(iLine), oPlottable.LineStyleDefault(iLine))
                ' Unlike colour and style, a missing width falls back to a fixed 1 rather than a
                ' per-line default.
                oPlottable.LineWidth(iLine) = oDisplaySettings.LineWidth(sSection, "LineWidth_" & CStr(iLine), 1)
            Next iLine

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
        End Sub

    Public Shared Sub LoadPlottable(ByVal oPlottable As CPlottableBase, ByVal bSetParameters As Boolean, ByVal bSetLineStyles As Boolean, ByVal oIni As CIni, ByVal sSection As String)

        Dim eSymbolType As enuSymbolType
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sNativeError As String = String.Empty ' Stacktrace on native exception

        Try

            ' Read on every call, whatever the flags say.
            oPlottable.RightClickGraph = oIni.LoadData(sSection, "RightClickGraph", False)

            If (bSetParameters) Then
                For iParam = 0 To oPlottable.NumParameters - 1
                    If oPlottable.ParameterType(iParam) = enuParamType.enuParamTypeString Then
                        ' Each parameter's current value is the fallback, so a missing Param_n key
                        ' leaves that parameter as it was. The parameter type decides whether the
                        ' string or the numeric value is read.
                        oPlottable.ParameterValueString(iParam) = oIni.LoadData(sSection, "Param_" & iParam, oPlottable.ParameterValueString(iParam))
                    Else
                        oPlottable.ParameterValue(iParam) = oIni.LoadData(sSection, "Param_" & iParam, oPlottable.ParameterValue(iParam))
                    End If
                Next iParam
                sSymbol = oIni.LoadData(sSection, "ParamSymbol", "")
                sCountry = oIni.LoadData(sSection, "ParamCountry", "")
                sExchange = oIni.LoadData(sSection, "ParamExchange", "")
                ' Option Strict On requires the explicit conversion of the stored integer back to
                ' enuSymbolType.
                eSymbolType = CType(oIni.LoadData(sSection, "ParamSymbolType", 1), enuSymbolType)
                ' Called even when the keys are missing, in which case the empty fallbacks are
                ' passed through.
                oPlottable.SetSymbol(sSymbol, sCountry, sExchange, eSymbolType)
            End If

            ' When the flag is off or absent, nothing here changes the plottable, so an existing
            ' heat map is not turned off.
            If oIni.LoadData(sSection, "HeatMap", False) Then
                ' Heat-map mode is switched on before its index, range and colours are assigned.
                oPlottable.MakeHeatmap()

                oPlottable.HeatmapParameterIndex = oIni.LoadData(sSection, "HeatmapIndex", 0)
                ' Missing values give a range of 0 to 100 in steps of 10; CSng narrows the loaded
                ' value to match the Single properties.
                oPlottable.HeatmapParameterMinimum = CSng(oIni.LoadData(sSection, "HeatmapMin", 0.0))
                oPlottable.HeatmapParameterMaximum = CSng(oIni.LoadData(sSection, "HeatmapMax", 100.0))
                oPlottable.HeatmapParameterIncrement = CSng(oIni.LoadData(sSection, "HeatmapInc", 10.0))

                ' Missing colours fall back to red for low, yellow for middle and green for high,
                ' each passed through the Win32 integer form.
                oPlottable.HeatmapLowColor = ColorTranslator.FromWin32(oIni.LoadData(sSection, "HeatmapLowColor", ColorTranslator.ToWin32(Color.Red)))
                oPlottable.HeatmapMiddleColor = ColorTranslator.FromWin32(oIni.LoadData(sSection, "HeatmapMiddleColor", ColorTranslator.ToWin32(Color.Yellow)))
                oPlottable.HeatmapHighColor = ColorTranslator.FromWin32(oIni.LoadData(sSection, "HeatmapHighColor", ColorTranslator.ToWin32(Color.Green)))

            End If

            ' If the plottable is a different type than expected, don't set the line styles
            If (bSetLineStyles) Then
                For iLine = 0 To oPlottable.NumLines - 1
                    oPlottable.LineColor(iLine) = ColorTranslator.FromWin32(oIni.LoadData(sSection, "LineColor_" & CStr(iLine), ColorTranslator.ToWin32(oPlottable.LineColorDefault(iLine))))
                    ' The style is stored as an integer and needs an explicit cast back to
                    ' enuLineStyle under Option Strict On.
                    oPlottable.LineStyle(iLine) = CType(oIni.LoadData(sSection, "LineStyle_" & CStr(iLine), CInt(oPlottable.LineStyleDefault(iLine))), enuLineStyle)
                    ' A width of CShort(1) is the fallback; SavePlottable writes widths as
                    ' Integer.
                    oPlottable.LineWidth(iLine) = oIni.LoadData(sSection, "LineWidth_" & CStr(iLine), CShort(1))
                Next iLine
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Public Shared Sub SavePlottable(ByVal oPlottable As CPlottableBase, ByVal bSaveParameters As Boolean, ByVal bSaveLineStyles As Boolean, ByVal oIni As CIni, ByVal sSection As String)

        Dim sNativeError As String = String.Empty ' Stacktrace on native exception

        Try

            ' Written on every call, which matches LoadPlottable reading it on every call.
            oIni.SaveData(sSection, "RightClickGraph", oPlottable.RightClickGraph)

            If (bSaveParameters) Then
                For iParam = 0 To oPlottable.NumParameters - 1
                    If oPlottable.ParameterType(iParam) = enuParamType.enuParamTypeString Then
                        oIni.SaveData(sSection, "Param_" & iParam, oPlottable.ParameterValueString(iParam))
                    Else
                        ' The same Param_n key holds either a string or a number depending on the
                        ' parameter's type, so loading must check the type the same way.
                        oIni.SaveData(sSection, "Param_" & iParam, oPlottable.ParameterValue(iParam))
                    End If
                Next iParam
                oIni.SaveData(sSection, "ParamSymbol", oPlottable.Symbol)
                oIni.SaveData(sSection, "ParamCountry", oPlottable.Country)
                oIni.SaveData(sSection, "ParamExchange", oPlottable.Exchange)
                ' The enum is saved as its integer value, which LoadPlottable converts back with
                ' CType.
                oIni.SaveData(sSection, "ParamSymbolType", CInt(oPlottable.SymbolType))
            End If

            ' HeatMap itself is always written; when it is off, no other heat-map keys are written.
            oIni.SaveData(sSection, "HeatMap", oPlottable.HeatMap)
            If oPlottable.HeatMap Then
                ' These keys are skipped when the heat map is off, so a section saved in that
                ' state leaves LoadPlottable on its defaults if the flag is later set by hand.
                oIni.SaveData(sSection, "HeatmapIndex", oPlottable.HeatmapParameterIndex)
                oIni.SaveData(sSection, "HeatmapMin", oPlottable.HeatmapParameterMinimum)
                oIni.SaveData(sSection, "HeatmapMax", oPlottable.HeatmapParameterMaximum)
                oIni.SaveData(sSection, "HeatmapInc", oPlottable.HeatmapParameterIncrement)
                oIni.SaveData(sSection, "HeatmapLowColor", ColorTranslator.ToWin32(oPlottable.HeatmapLowColor))
                oIni.SaveData(sSection, "HeatmapMiddleColor", ColorTranslator.ToWin32(oPlottable.HeatmapMiddleColor))
                oIni.SaveData(sSection, "HeatmapHighColor", ColorTranslator.ToWin32(oPlottable.HeatmapHighColor))


            End If

            ' Writes the same LineColor_n, LineStyle_n and LineWidth_n keys read by LoadPlottable
            ' and LoadLineStyles, one set for each index from 0 to NumLines - 1.
            If (bSaveLineStyles) Then
                For iLine = 0 To oPlottable.NumLines - 1
                    ' Colours go through ToWin32, the reverse of the FromWin32 conversion done on
                    ' load.
                    oIni.SaveData(sSection, "LineColor_" & CStr(iLine), ColorTranslator.ToWin32(oPlottable.LineColor(iLine)))
                    oIni.SaveData(sSection, "LineStyle_" & CStr(iLine), CInt(oPlottable.LineStyle(iLine)))
                    oIni.SaveData(sSection, "LineWidth_" & CStr(iLine), CInt(oPlottable.LineWidth(iLine)))
                Next iLine
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

#End Region

End Class
