/*
 * Wraps a Fibonacci retracement pattern as a trading system whose parameters are the pattern's
 * editable ones, followed by a power value the code reads at the last system index. The
 * constructor builds the parameter list from the pattern through
 * modPatternSystemUtils.PatternSystemParameters and takes its measurement names from the pattern
 * too. Because one pattern object is shared, the signal, plot and measurement methods each copy
 * the current system values onto it before calling modPatternSystemUtils. Signals cover the
 * caller's range with no plot, while plotting runs over every record and hands the results to
 * PlotSignals. Every override traps errors in the same filter-and-log block.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;
using VTPatternEngine110;
using CyvoVio;


namespace VTPatternSystems110
{
    public class CSystemPATFIB : CSystemBase
    {
        /// <summary>
        /// The Fibonacci retracement pattern, created with the system.
        /// </summary>
        private CPatternFibonacci moPattern;

        /// <summary>
        /// The pattern must exist first, since the parameter list, enum settings and measurement
        /// names are all taken from it.
        /// </summary>
        public CSystemPATFIB()
        {
            moPattern = new CPatternFibonacci();
            InitializeDescription("Fibonacci Retracement Pattern", "PATFIB", "Long when a close confirms a bullish Fibonacci retracement, short at a bearish one, with the settings of the retracement pattern and a minimum pattern power.");
            InitializeSystem(enuSystemClass.enuSystemClassPattern);
            string[] asName = null; enuParamType[] anType = null; float[] afDefault = null; int[] anEnumCount = null; int[][] anEnumValues = null; string[][] asEnumNames = null;
            // The count returned by PatternSystemParameters becomes the number of parameters, and
            // it fills the name, type, default and enum arrays through ref in the same call.
            InitializeParameters(modPatternSystemUtils.PatternSystemParameters(moPattern, ref asName, ref anType, ref afDefault, ref anEnumCount, ref anEnumValues, ref asEnumNames), asName, anType, afDefault);
            // Minimum and maximum display values come from the base-class arrays; the enum arrays
            // come from the call above.
            InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, null, anEnumCount, anEnumValues, asEnumNames);
            // Two display lines, so CreatePlot copies settings for indexes 0 and 1.
            InitializeDisplaySettings(2, new string[] { "Bearish", "Bullish" });
            InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(i => moPattern.get_MeasurementName(i)).ToArray());
        }

        /// <summary>
        /// Sets the VB Err object from the exception and always returns true, so each filter goes
        /// on to FilterNativeException before the stack unwinds; Err is cleared again at the end of
        /// the catch.
        /// </summary>
        private static bool SetProjectError(Exception exc)
        {
            ProjectData.SetProjectError(exc);
            return true;
        }

        /// <summary>
        /// Returns a fixed phrase; after a caught error the getter returns null.
        /// </summary>
        public override string AdvisorText
        {
            get
            {
                string stack = string.Empty;
                string AdvisorText = default;
                try
                {
                    AdvisorText = "a Fibonacci Retracement Pattern";
                }
                catch (Exception exc) when (SetProjectError(exc) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref stack))
                {
                    modOTError.LogError(exc, Information.Err().Number, Information.Err().Description, exc.StackTrace + @"

NATIVE EXCEPTION INFO/STACK:
" + stack, false);
                    ProjectData.ClearProjectError();
                }

                return AdvisorText;
            }
        }

        /// <summary>
        /// Always 10 bars of warm-up, whatever afMaxParm holds.
        /// </summary>
        public override int WarmupPeriod(ref float[] afMaxParm)
        {
            string stack = string.Empty;
            int WarmupPeriod = default;
            try
            {
                WarmupPeriod = 10;
            }
            catch (Exception exc) when (SetProjectError(exc) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref stack))
            {
                modOTError.LogError(exc, Information.Err().Number, Information.Err().Description, exc.StackTrace + @"

NATIVE EXCEPTION INFO/STACK:
" + stack, false);
                ProjectData.ClearProjectError();
            }

            return WarmupPeriod;
        }

        /// <summary>
        /// Every setting is accepted and sErrorDescription is left untouched.
        /// </summary>
        public override bool ValidParameters(ref string sErrorDescription)
        {
            string stack = string.Empty;
            bool ValidParameters = default;
            try
            {
                ValidParameters = true;
            }
            catch (Exception exc) when (SetProjectError(exc) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref stack))
            {
                modOTError.LogError(exc, Information.Err().Number, Information.Err().Description, exc.StackTrace + @"

NATIVE EXCEPTION INFO/STACK:
" + stack, false);
                ProjectData.ClearProjectError();
            }

            return ValidParameters;
        }

        public override void CreateSignals(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators)
        {
            string stack = string.Empty;
            try
            {
                // Copy Parameters from System to Pattern
                int userParam = 0;
                // Only editable pattern parameters consume a system value: with editable pattern
                // parameters 0, 2 and 5, system values 0, 1 and 2 land on those three in that
                // order.
                for (int i = 0, loopTo = moPattern.NumParameters - 1; i <= loopTo; i++)
                {
                    if (moPattern.get_ParameterEditable(i))
                    {
                        if (moPattern.get_ParameterType(i) == enuParamType.enuParamTypeString)
                        {
                            moPattern.set_ParameterValueString(i, this.get_ParameterValueString(userParam));
                        }
                        else
                        {
                            moPattern.set_ParameterValue(i, this.get_ParameterValue(userParam));
                        }

                        userParam += 1;
                    }
                }

                // The power comes from the last system parameter, rounded half to even (2.5 gives
                // 2, 2.6 gives 3) and cast to enuPatternPower; the plot is null and the flag false
                // because no drawing is done here.
                modPatternSystemUtils.RunSignals(lStartRec, lEndRec, oDP, ref oSignals, oIndicators, null, false, moPattern, ((enuPatternPower)(Math.Round(this.get_ParameterValue(this.NumParameters - 1)))), 0, 250);
            }
            catch (Exception exc) when (SetProjectError(exc) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref stack))
            {
                modOTError.LogError(exc, Information.Err().Number, Information.Err().Description, exc.StackTrace + @"

NATIVE EXCEPTION INFO/STACK:
" + stack, false);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Parameters and then line settings are pushed onto the shared pattern before the full
        /// run, so the drawing reflects the current system values.
        /// </summary>
        public override void CreatePlot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot)
        {
            string stack = string.Empty;
            try
            {
                int userParam = 0;
                for (int i = 0, loopTo = moPattern.NumParameters - 1; i <= loopTo; i++)
                {
                    if (moPattern.get_ParameterEditable(i))
                    {
                        if (moPattern.get_ParameterType(i) == enuParamType.enuParamTypeString)
                        {
                            moPattern.set_ParameterValueString(i, this.get_ParameterValueString(userParam));
                        }
                        else
                        {
                            moPattern.set_ParameterValue(i, this.get_ParameterValue(userParam));
                        }

                        userParam += 1;
                    }
                }

                // Copies color, style and width for each system line onto the same line index of
                // the pattern.
                for (int i = 0, loopTo1 = this.NumLines - 1; i <= loopTo1; i++)
                {
                    moPattern.set_LineColor(i, this.get_LineColor(i));
                    moPattern.set_LineStyle(i, this.get_LineStyle(i));
                    moPattern.set_LineWidth(i, this.get_LineWidth(i));
                }

                // Runs from record 0 to NumRec - 1 with the plot and true, and keeps the results
                // for PlotSignals.
                CPatternBase.TypePatternResult[] FibResults = modPatternSystemUtils.RunSignals(0, oDP.NumRec - 1, oDP, ref oSignals, oIndicators, oPlot, true, moPattern, ((enuPatternPower)(Math.Round(this.get_ParameterValue(this.NumParameters - 1)))), 0, 250);
                modPatternSystemUtils.PlotSignals(FibResults, oDP, ref oSignals, oIndicators, oPlot, true, moPattern);
            }
            catch (Exception exc) when (SetProjectError(exc) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref stack))
            {
                modOTError.LogError(exc, Information.Err().Number, Information.Err().Description, exc.StackTrace + @"

NATIVE EXCEPTION INFO/STACK:
" + stack, false);
                ProjectData.ClearProjectError();
            }
        }

        public override void CalculateSystemMeasurements(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, int nIndex, ref float[] afMeasurement)
        {
            string stack = string.Empty;
            try
            {
                // Repeats the editable-only copy so the measurements use the current settings even
                // when no signal or plot run came first.
                int userParam = 0;
                for (int i = 0, loopTo = moPattern.NumParameters - 1; i <= loopTo; i++)
                {
                    if (moPattern.get_ParameterEditable(i))
                    {
                        if (moPattern.get_ParameterType(i) == enuParamType.enuParamTypeString)
                        {
                            moPattern.set_ParameterValueString(i, this.get_ParameterValueString(userParam));
                        }
                        else
                        {
                            moPattern.set_ParameterValue(i, this.get_ParameterValue(userParam));
                        }

                        userParam += 1;
                    }
                }

                // The returned array replaces afMeasurement; if the call throws and the error is
                // caught, the caller keeps its original array.
                afMeasurement = modPatternSystemUtils.RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex);
            }
            catch (Exception exc) when (SetProjectError(exc) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref stack))
            {
                modOTError.LogError(exc, Information.Err().Number, Information.Err().Description, exc.StackTrace + @"

NATIVE EXCEPTION INFO/STACK:
" + stack, false);
                ProjectData.ClearProjectError();
            }
        }
    }
}
