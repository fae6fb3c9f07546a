/*
 * Produces long signals for an oscillator system. On each bar in a range it compares the CCI with
 * a threshold and the close with its simple moving average, and it adds a long marker where both
 * are below. CreateSignals and CreatePlot both hand off to RunSignals: the first covers the
 * caller's record range and the second covers every record. RunSignals reloads all three
 * parameters into the fields on each call. WarmupPeriod reads only the CCI period.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;

namespace VTETFTrader110;

/// <summary>
/// Marks a long signal on each bar where the CCI is below mfLevel and the close is below its
/// simple moving average.
/// </summary>
public class CSystemETF1 : CSystemBase
{
    private int mnSMAPeriods = 0;

    private int mnPeriods = 0;

    private float mfLevel = 0.0f;

    public CSystemETF1()
    {
        InitializeDescription("ETF1", "ETF1", "Long on each bar where the CCI is below its level and the close is below its simple moving average.");
        InitializeSystem(enuSystemClass.enuSystemClassOscillator);
        InitializeParameters(0, "CCI Periods", enuParamType.enuParamTypePeriod, 14);
        InitializeParameters(1, "SMA Periods", enuParamType.enuParamTypePeriod, 5);
        InitializeParameters(2, "CCI Level", enuParamType.enuParamTypeFloat, -100);
        InitializeOptimization(2, -300, 0, 25, false);
        InitializeDisplaySettings(0);
    }

    private static bool SetProjectError(Exception exceptionLocal)
    {
        ProjectData.SetProjectError(exceptionLocal);
        return true;
    }

    /// <summary>
    /// Returns the CCI period count from the first parameter. The SMA period in the second
    /// parameter does not affect the result.
    /// </summary>
    public override int WarmupPeriod(ref float[] afMaxParm)
    {
        string sNativeInfo = string.Empty;
            int WarmupPeriod = default;
        try
        {
            mnPeriods = checked((int)Math.Round(mafParamValue[0]));
            WarmupPeriod = mnPeriods;
        }
        catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
        {
            modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
            ProjectData.ClearProjectError();
        }
        return WarmupPeriod;
    }

    public override void CreateSignals(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators)
    {
        string sNativeInfo = string.Empty;
        try
        {
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, null, false);
        }
        catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
        {
            modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
            ProjectData.ClearProjectError();
        }
    }

    public override void CreatePlot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot)
    {
        string sNativeInfo = string.Empty;
        try
        {
            // Runs from record 0 to NumRec - 1, so the plot covers all loaded records.
            RunSignals(0, checked(oDP.NumRec - 1), oDP, oSignals, oIndicators, oPlot, true);
        }
        catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
        {
            modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Both indicators are computed for lNumRec records from lStartRec and read back by absolute
    /// record index, so afCCI, afSMA and afClose line up bar for bar.
    /// </summary>
    private void RunSignals(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot, bool bPlot)
    {
        float[] afCCI = null;
        float[] afClose;
        float[] afSMA = null;
        mnPeriods = checked((int)Math.Round(mafParamValue[0]));
        mnSMAPeriods = checked((int)Math.Round(mafParamValue[1]));
        mfLevel = mafParamValue[2];
        int lNumRec = checked(lEndRec - lStartRec + 1);
        afClose = oDP.ArrClose();
        // Needs more records than the SMA period. A start of 0 and an end of 4 give five records,
        // so an SMA period of 5 returns with no signals.
        if (lNumRec <= mnSMAPeriods)
            return;
        float[] afHigh = oDP.ArrHigh();
        float[] afLow = oDP.ArrLow();
        // A failure of either indicator call ends the run before any signal is added.
        if (oIndicators.indCCI(lStartRec, lNumRec, ref afHigh, ref afLow, ref afClose, mnPeriods, ref afCCI) == false)
            return;
        if (oIndicators.indSimpleMovAvg(lStartRec, lNumRec, ref afClose, mnSMAPeriods, ref afSMA) == false)
            return;
        for (int lRec = lStartRec; lRec <= lEndRec; lRec = checked(lRec + 1))
        {
            // Fires on every bar that passes both tests, not only the first. With level -100, a
            // CCI of -120 and a close of 10.0 below an SMA of 10.5, the bar gets a signal. The
            // non-short-circuit & evaluates both comparisons.
            if (afCCI[lRec] < mfLevel & afClose[lRec] < afSMA[lRec])
            {
                // The signal is placed at the close in the price plot. The same call is made
                // whether or not bPlot is set.
                oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lRec, afClose[lRec], enuPCDChartZone.enuChartZonePricePlot);
            }
        }
    }
}
