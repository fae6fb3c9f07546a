/*
 * Defines an RSI level-based trading system for a host framework. The constructor registers its
 * description, class and three parameters (RSI period, oversold level, overbought level), and the
 * host then calls WarmupPeriod, CreateSignals or CreatePlot. Both signal entry points funnel into
 * RunSignals, which reads the current parameter values, computes RSI over the close series and
 * adds a long signal at each bar whose RSI is at or below the oversold level, or a short signal
 * where it is at or above the overbought level. Every public member wraps its work in the same
 * filtered catch, which logs and clears the error when the native-exception filter accepts it.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using ZenveLor;

namespace VTXLS19110
{
    public class CSystemRSIX : CSystemBase
    {
        public CSystemRSIX()
        {
            InitializeDescription("RSI-X", "RSIX", "Long where the RSI is at or below the oversold level and short where it is at or above the overbought level.");
            InitializeSystem(enuSystemClass.enuSystemClassOscillator);
            // Parameter slots 0, 1 and 2 are the indexes RunSignals reads from mafParamValue, so
            // their order here must stay in step with it; the defaults are 14, 30 and 70.
            InitializeParameters(0, "RSI Periods", enuParamType.enuParamTypePeriod, 14);
            InitializeParameters(1, "Oversold Level", enuParamType.enuParamTypeFloat, 30);
            InitializeParameters(2, "Overbought Level", enuParamType.enuParamTypeFloat, 70);
            InitializeDisplaySettings(0);
        }

        /// <summary>
        /// Runs inside each exception filter only for its side effect of recording the exception
        /// for Information.Err(). It returns true so that the filter's outcome rests on
        /// FilterNativeException alone.
        /// </summary>
        private static bool SetProjectError(Exception ex)
        {
            ProjectData.SetProjectError(ex);
            return true;
        }

        public override int WarmupPeriod(ref float[] afMaxParm)
        {
            string cannotfilter = string.Empty;
            int WarmupPeriodRet = default;
            try
            {

                // Warmup equals the largest RSI period the host may use, rounded to an int.
                // Math.Round rounds halves to even, so 14.5 gives 14, and a value beyond int range
                // throws OverflowException.
                WarmupPeriodRet = checked((int)Math.Round(afMaxParm[0]));
            }
            catch (Exception ex) when (SetProjectError(ex) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref cannotfilter))
            {
                // Reached only when the filter accepts the exception; the method then returns 0,
                // the default left in WarmupPeriodRet.
                modOTError.LogError(ex, Information.Err().Number, Information.Err().Description, ex.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + cannotfilter);
                ProjectData.ClearProjectError();
            }

            return WarmupPeriodRet;
        }

        public override void CreateSignals(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators)
        {
            string cannotfilter = string.Empty;
            try
            {

                // The caller chooses the record range, and no plot object is passed.
                RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, null, false);
            }
            catch (Exception ex) when (SetProjectError(ex) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref cannotfilter))
            {
                modOTError.LogError(ex, Information.Err().Number, Information.Err().Description, ex.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + cannotfilter);
                ProjectData.ClearProjectError();
            }
        }

        public override void CreatePlot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot)
        {
            string cannotfilter = string.Empty;
            try
            {

                // Covers every record. With NumRec of 0 the end index is -1, so RunSignals finds
                // no records and returns.
                RunSignals(0, checked(oDP.NumRec - 1), oDP, oSignals, oIndicators, oPlot, true);
            }
            catch (Exception ex) when (SetProjectError(ex) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref cannotfilter))
            {
                modOTError.LogError(ex, Information.Err().Number, Information.Err().Description, ex.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + cannotfilter);
                ProjectData.ClearProjectError();
            }
        }


        private void RunSignals(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot, bool bPlot)
        {
            float[] adblClose = null;

            float[] adblRSI = default;
            float dblOS, dblOB;
            int lNumRec;

            // The period is rounded and overflow-checked as in WarmupPeriod; the two levels are
            // used as given.
            int lPeriod = checked((int)Math.Round(mafParamValue[0]));
            dblOS = mafParamValue[1];
            dblOB = mafParamValue[2];

            lNumRec = checked(lEndRec - lStartRec + 1);
            // There must be more records than the period: with lStartRec 0, lEndRec 13 and a
            // period of 14, lNumRec is 14 and the method returns with no signals.
            if (lNumRec <= 0 | lNumRec <= lPeriod)
            {
                return;
            }

            // A period below 1 also stops here, and the guards that follow reject negative or
            // reversed indexes.
            if (lNumRec <= 0 | lPeriod < 1)
            {
                return;
            }

            if (lEndRec < 0)
            {
                return;
            }

            if (lStartRec < 0)
            {
                return;
            }

            if (lStartRec > lEndRec)
            {
                return;
            }

            adblClose = oDP.ArrClose();

            // The RSI call gets 0 as its first argument and lStartRec + lNumRec, which equals
            // lEndRec + 1, as its second. A false return ends the run with no signals.
            if (!oIndicators.indRelStrengthIndex(0, checked(lStartRec + lNumRec), ref adblClose, lPeriod, ref adblRSI))
            {
                return;
            }

            // Scanning starts at lStartRec + lPeriod - 1, for example record 13 for lStartRec 0
            // and period 14.
            for (int lCurRec = checked(lStartRec + lPeriod - 1); lCurRec <= lEndRec; lCurRec = checked(lCurRec + 1))
            {
                // Oversold is tested first, so if the levels overlap, a bar meeting both gets a
                // long signal. With 30 and 70, RSI 25 gives long, 75 gives short and 50 gives
                // nothing; each signal is placed at the bar's close in the price zone.
                if (adblRSI[lCurRec] <= dblOS)
                {
                    // Buy Signal
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lCurRec, adblClose[lCurRec], enuPCDChartZone.enuChartZonePricePlot);
                }
                else if (adblRSI[lCurRec] >= dblOB)
                {
                    // Sell Signal
                    oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lCurRec, adblClose[lCurRec], enuPCDChartZone.enuChartZonePricePlot);
                }
            }
        }

        #region "Properties"
        public override string AdvisorText
        {
            get
            {
                string cannotfilter = string.Empty;
                string AdvisorTextRet = default;
                try {
                        // Constant text returned on every call.
                        AdvisorTextRet = "a RSI-X";
                }
                catch (Exception ex) when (SetProjectError(ex) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref cannotfilter))
                {
                    modOTError.LogError(ex, Information.Err().Number, Information.Err().Description, ex.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + cannotfilter);
                    ProjectData.ClearProjectError();
                }

                return AdvisorTextRet;
            }
        }
        #endregion
    }
}
