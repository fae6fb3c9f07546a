/*
 * Wraps one candle pattern object as a trading system. The constructor registers a single integer
 * power parameter, two display lines and the pattern's own measurement names with the base class.
 * CreateSignals and CreatePlot both pass the pattern and the rounded power parameter to
 * modPatternSystemUtils.RunSignals. CreateSignals covers only the caller's record range and draws
 * nothing. CreatePlot first pushes the system's line settings onto the pattern, runs over every
 * record with the plot and hands the results to PlotSignals. Every override wraps its work in the
 * same filter-and-log block, and after a caught error it falls back to the default value or leaves
 * its output as it was.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;
using VTPatternEngine110;
using CyvoVio;


namespace VTPatternSystems110
{
    public class CSystemPATCAN : CSystemBase
    {
        /// <summary>
        /// The candle pattern, every candle pattern of CyvoVio, created with the system.
        /// </summary>
        private CPatternBase moPattern;

        /// <summary>
        /// The pattern has to exist before the last call, which takes its measurement count and
        /// names; measurement i gets the pattern's name for index i, so a pattern with three
        /// measurements supplies names for 0, 1 and 2.
        /// </summary>
        public CSystemPATCAN()
        {
            moPattern = new CPatternCandle();
            InitializeDescription("Candle Pattern", "PATCAN", "Long at the close of the bar that completes a bullish candle pattern, short at a bearish one, for patterns of at least the given power.");
            InitializeSystem(enuSystemClass.enuSystemClassPattern);
            // There is only one parameter, so NumParameters - 1 in the signal and plot methods is
            // index 0; its default is the enuPatternPowerOff member stored as a float.
            InitializeParameters(1, new string[] { "Pattern Power" }, new enuParamType[] { enuParamType.enuParamTypeInteger }, new float[] { (float)enuPatternPower.enuPatternPowerOff });
            InitializeDisplaySettings(2, new string[] { "Bearish", "Bullish" });
            InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(i => moPattern.get_MeasurementName(i)).ToArray());
        }

        /// <summary>
        /// Runs inside each exception filter, before the stack unwinds: it records the exception in
        /// the VB Err object and always returns true, so the filter goes on to
        /// FilterNativeException while Marshal.GetExceptionPointers can still see the native state.
        /// If FilterNativeException returns false, the catch does not match and the exception
        /// propagates with Err already set.
        /// </summary>
        private static bool SetProjectError(Exception exc)
        {
            ProjectData.SetProjectError(exc);
            return true;
        }

        /// <summary>
        /// Returns a fixed phrase; after a caught error the getter returns null, the string
        /// default.
        /// </summary>
        public override string AdvisorText
        {
            get
            {
                string stack = string.Empty;
                string AdvisorText = default;
                try
                {
                    AdvisorText = "a Candle Pattern";
                }
                catch (Exception exc) when (SetProjectError(exc) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref stack))
                {
                    // Err().Number and Description hold what SetProjectError stored during the
                    // filter; ClearProjectError resets them after logging.
                    modOTError.LogError(exc, Information.Err().Number, Information.Err().Description, exc.StackTrace + @"

NATIVE EXCEPTION INFO/STACK:
" + stack, false);
                    ProjectData.ClearProjectError();
                }

                return AdvisorText;
            }
        }

        /// <summary>
        /// Always 5 bars, whatever afMaxParm holds.
        /// </summary>
        public override int WarmupPeriod(ref float[] afMaxParm)
        {
            string stack = string.Empty;
            int WarmupPeriod = default;
            try
            {
                WarmupPeriod = 5;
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
        /// Accepts every setting and writes nothing to sErrorDescription.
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
                // Math.Round rounds half to even, so a stored 2.5 becomes power 2 and 2.6 becomes
                // 3 before the cast; the plot argument is null and the flag false here, where
                // CreatePlot passes its plot and true.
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

        public override void CreatePlot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot)
        {
            string stack = string.Empty;
            try
            {
                // Each display line's color, style and width go onto the pattern before it runs;
                // with the two lines set up in the constructor, i takes the values 0 and 1.
                for (int i = 0, loopTo = this.NumLines - 1; i <= loopTo; i++)
                {
                    ((CPlottableBase)moPattern).set_LineColor(i, this.get_LineColor(i));
                    ((CPlottableBase)moPattern).set_LineStyle(i, this.get_LineStyle(i));
                    ((CPlottableBase)moPattern).set_LineWidth(i, this.get_LineWidth(i));
                }

                // Runs from record 0 to NumRec - 1 rather than over a caller's range, and keeps
                // the results so PlotSignals can draw them.
                CPatternBase.TypePatternResult[] CandleResults = modPatternSystemUtils.RunSignals(0, oDP.NumRec - 1, oDP, ref oSignals, oIndicators, oPlot, true, moPattern, ((enuPatternPower)(Math.Round(this.get_ParameterValue(this.NumParameters - 1)))), 0, 250);
                modPatternSystemUtils.PlotSignals(CandleResults, oDP, ref oSignals, oIndicators, oPlot, true, moPattern);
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
                // The returned array replaces the caller's; if the call throws and the filter
                // catches it, afMeasurement keeps what it held.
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
