/*
 * Computes an exit for an open position. It builds a simple moving average of closes starting one
 * period before the entry bar and running up to the current exit bar, then scans forward from
 * entry and moves the exit to the first bar whose close is on the far side of that average.
 * CalculateExit reads its period from the first parameter on each call and writes its result only
 * into the caller's tExitInfo. Every member sends exceptions through the same filter pair,
 * SetProjectError and then FilterNativeException, before logging them.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;

namespace VTETFTrader110;

public class CStopETF1 : CStopBase
{
    private int mnPeriods = 0;

    public CStopETF1()
    {
        InitializeDescription("ETF1 Stop", "ETF1Stop", "Exits a long on the first close above its simple moving average and a short on the first close below it.");
        InitializeParameters(0, "SMA Periods", enuParamType.enuParamTypePeriod, 5);
        InitializeDisplaySettings(0);
        InitializeStop(false, true, enuPriceUnit.enuPriceUnitNone, false, false, false, INSStops.enuEntryCalcOptions.enuEntry, false);
    }

    /// <summary>
    /// Runs inside the exception filter so the Visual Basic Err object is set before the catch
    /// block reads Information.Err(). It always returns true, so FilterNativeException alone
    /// decides whether the catch runs.
    /// </summary>
    private static bool SetProjectError(Exception exceptionLocal)
    {
        ProjectData.SetProjectError(exceptionLocal);
        return true;
    }

    public override void CalculateExit(bool bLong, CNSDPBase oDP, CIndicatorLibBase oIndicators, int lEntryRec, float fEntryPrice, bool bCloseThruStop, short[] anLongAdvisor, short[] anShortAdvisor, ref INSStops.TypeExitInfo tExitInfo)
    {
        string sNativeInfo = string.Empty;
        try
        {
            float[] afClose = null;
            float[] afMAVal = null;
            // Rounded from the first parameter on every call, so a changed parameter takes effect
            // at once. A value too large for int throws under checked.
            mnPeriods = checked((int)Math.Round(mafParamValue[0]));
            if (oDP.NumRec <= mnPeriods)
                return;
            if (lEntryRec <= 0)
                return;
            afClose = oDP.ArrClose();
            int lNumRec = oDP.NumRec;
            // Caps the SMA range at the current exit bar. For example, NumRec 100 and nExitBar 30
            // give lNumRec 31.
            if (tExitInfo.nExitBar + 1 < lNumRec)
            {
                lNumRec = tExitInfo.nExitBar + 1;
            }

            // Raising the entry bar to the period keeps the SMA start index lEntryRec - mnPeriods
            // at zero or more. With a period of 5 and an entry of 3, the scan starts at bar 5.
            if (lEntryRec < mnPeriods)
            {
                lEntryRec = mnPeriods;
            }

            // Covers records lEntryRec - mnPeriods through lNumRec - 1. An entry of 20, a period
            // of 5 and lNumRec 31 give start 15 and count 16, ending at bar 30. If this call
            // fails, bActive is not set.
            if (oIndicators.indSimpleMovAvg(lEntryRec - mnPeriods, lNumRec - lEntryRec + mnPeriods, ref afClose, mnPeriods, ref afMAVal) == false)
                return;
            // Set before the scan, so the stop reports active even when no bar crosses and
            // nExitBar is left as it came in.
            tExitInfo.bActive = true;
            if (bLong)
            {
                // Includes both the entry bar and the current exit bar. The first close above the
                // average wins, and later bars are not checked.
                for (int i = lEntryRec; i <= tExitInfo.nExitBar; i++)
                {
                    if (afClose[i] > afMAVal[i])
                    {
                        tExitInfo.nExitBar = i;
                        tExitInfo.nSigExit = (enuStops)320;
                        return;
                    }
                }
            }
            else
            {
                for (int j = lEntryRec; j <= tExitInfo.nExitBar; j++)
                {
                    if (afClose[j] < afMAVal[j])
                    {
                        tExitInfo.nExitBar = j;
                        tExitInfo.nSigExit = (enuStops)320;
                        return;
                    }
                }
            }
        }
        catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
        {
            modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
            ProjectData.ClearProjectError();
        }
    }

    public override void Plot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot, short[] anLongAdvisor, short[] anShortAdvisor)
    {
        string sNativeInfo = string.Empty;
        try
        {
        }
        catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
        {
            modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
            ProjectData.ClearProjectError();
        }
    }

    public override string Summary
    {
        get
        {
            string sNativeInfo = string.Empty;
                string Summary = default;
            try
            {
                Summary = "ETF1 Stop";
            }
            catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
            {
                modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
                ProjectData.ClearProjectError();
            }
            return Summary;
        }
    }
}
