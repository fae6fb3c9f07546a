/*
 * Turns a consolidation pattern into a trading system whose parameter list is the pattern's own,
 * built from the pattern by modPatternSystemUtils.PatternSystemParameters. The pattern object is
 * shared by all calls, so CreateSignals, CreatePlot and CalculateSystemMeasurements each copy the
 * system's current editable parameter values onto it before use. Each of these methods also sets
 * pattern parameter 32 itself before running, to -1 for signals and measurements and to 1 for
 * plotting, so no call depends on what an earlier call left there. Signals and plots then go
 * through RunSignals with a power value read from the system; the plot path also passes the
 * results to PlotSignals. Errors are trapped by the same filter-and-log block in every override.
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
    public class CSystemPATCON : CSystemBase
    {
        /// <summary>
        /// The consolidation pattern, created with the system.
        /// </summary>
        private CPatternConsolidations moPattern;

        /// <summary>
        /// The pattern is created first because the parameter, display and measurement setup below
        /// all read from it.
        /// </summary>
        public CSystemPATCON()
        {
            moPattern = new CPatternConsolidations();
            InitializeDescription("Consolidation Pattern", "PATCON", "Long when price breaks a consolidation upward, short when it breaks one downward, with the settings of the consolidation pattern and a minimum pattern power.");
            InitializeSystem(enuSystemClass.enuSystemClassPattern);
            string[] asName = null; enuParamType[] anType = null; float[] afDefault = null; int[] anEnumCount = null; int[][] anEnumValues = null; string[][] asEnumNames = null;
            // PatternSystemParameters fills all six arrays through ref and returns the parameter
            // count, so the count and the arrays passed here always come from the same call; the
            // enum arrays it fills are reused on the next line.
            InitializeParameters(modPatternSystemUtils.PatternSystemParameters(moPattern, ref asName, ref anType, ref afDefault, ref anEnumCount, ref anEnumValues, ref asEnumNames), asName, anType, afDefault);
            // Display ranges come from the base-class arrays mafMinDisplayValue and
            // mafMaxDisplayValue; the enum counts, values and names describe any choice-list
            // parameters the pattern exposes.
            InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, null, anEnumCount, anEnumValues, asEnumNames);
            // Three display lines, so the line-copy loop in CreatePlot runs for indexes 0 to 2.
            InitializeDisplaySettings(3, new string[] { "Low Line", "High Line", "Anchor Line" });
            InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(i => moPattern.get_MeasurementName(i)).ToArray());
        }

        /// <summary>
        /// Always returns true so the filter reaches FilterNativeException; its side effect fills
        /// the VB Err object read in the catch blocks, and ClearProjectError resets it there.
        /// </summary>
        private static bool SetProjectError(Exception exc)
        {
            ProjectData.SetProjectError(exc);
            return true;
        }

        public override string AdvisorText
        {
            get
            {
                string stack = string.Empty;
                string AdvisorText = default;
                try
                {
                    AdvisorText = "a Consolidation Pattern";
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
        /// No warm-up bars are requested, whatever afMaxParm holds.
        /// </summary>
        public override int WarmupPeriod(ref float[] afMaxParm)
        {
            string stack = string.Empty;
            int WarmupPeriod = default;
            try
            {
                WarmupPeriod = 0;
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
        /// Every setting is accepted and sErrorDescription is left as passed.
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

        public override void CreateSignals(int nStartRec, int nEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators)
        {
            string stack = string.Empty;
            try
            {
                // userParam counts only editable pattern parameters, so system values map onto
                // them in order and skip the rest: if pattern parameters 1 and 3 are not editable,
                // system 0 goes to pattern 0, system 1 to pattern 2 and system 2 to pattern 4.
                int userParam = 0;
                for (int i = 0, loopTo = moPattern.NumParameters - 1; i <= loopTo; i++)
                {
                    if (moPattern.get_ParameterEditable(i))
                    {
                        // String parameters go through the string accessors on both sides; every
                        // other type is copied as a float.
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

                // Set after the copy loop, so it overrides any value the loop may have written to
                // index 32.
                moPattern.set_ParameterValue(32, -1f);
                // The power is read at index moPattern.NumUserParms of the system's parameters,
                // not at NumParameters - 1; it is rounded half to even, so 2.5 gives 2, then cast
                // to enuPatternPower.
                modPatternSystemUtils.RunSignals(nStartRec, nEndRec, oDP, ref oSignals, oIndicators, null, false, moPattern, ((enuPatternPower)(Math.Round(this.get_ParameterValue(moPattern.NumUserParms)))), 0, 250);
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
        /// Line settings and parameters must both be on the pattern before RunSignals, since the
        /// plotting run reads them from the shared object.
        /// </summary>
        public override void CreatePlot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot)
        {
            string stack = string.Empty;
            try
            {
                // Copies color, style and width for each of the system's display lines onto the
                // pattern, by matching index.
                for (int i = 0, loopTo = this.NumLines - 1; i <= loopTo; i++)
                {
                    moPattern.set_LineColor(i, this.get_LineColor(i));
                    moPattern.set_LineStyle(i, this.get_LineStyle(i));
                    moPattern.set_LineWidth(i, this.get_LineWidth(i));
                }

                int userParam = 0;
                for (int i = 0, loopTo1 = moPattern.NumParameters - 1; i <= loopTo1; i++)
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

                // Plotting uses 1 where the signal and measurement paths use -1, and this run
                // covers records 0 to NumRec - 1 regardless of any earlier range.
                moPattern.set_ParameterValue(32, 1f);
                CPatternBase.TypePatternResult[] ConResults = modPatternSystemUtils.RunSignals(0, oDP.NumRec - 1, oDP, ref oSignals, oIndicators, oPlot, true, moPattern, ((enuPatternPower)(Math.Round(this.get_ParameterValue(moPattern.NumUserParms)))), 0, 250);
                // The results of the full run are what get drawn; oSignals is passed by ref to
                // both calls.
                modPatternSystemUtils.PlotSignals(ConResults, oDP, ref oSignals, oIndicators, oPlot, true, moPattern);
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
                // Same editable-only mapping as in CreateSignals, repeated so the measurements see
                // the current settings even if no signal run came first.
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

                // Back to -1 after any plotting call left 1 on the shared pattern.
                moPattern.set_ParameterValue(32, -1f);
                // The returned array replaces afMeasurement; if the call throws and the error is
                // caught, the caller's array stays as it was.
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
