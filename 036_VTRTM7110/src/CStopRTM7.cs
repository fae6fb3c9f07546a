/*
 * Decides when an open trade is stopped out, using a fixed 5-bar simple moving average of closes.
 * CalculateExit fetches the closes and the average from GetMovingAvg. It then scans forward from
 * the entry bar for the first close on the exit side of the average. When it finds one, it
 * rewrites the exit bar and exit signal in the caller's exit record. Every public member wraps its
 * work in the same exception filter, which records the VB project error and gathers native
 * exception details before logging.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;
using System.Diagnostics;

namespace VTRTM7110
{
	public class CStopRTM7 : CStopBase
	{
		public CStopRTM7()
		{
			InitializeDescription("RTM7 Stop", "RTM7Stop", "Exits a long on the first close above the 5-bar simple moving average and a short on the first close below it.");
			// Zero parameters and empty arrays, so the 5-bar period cannot be changed by the user
			// and is fixed in CalculateExit.
			InitializeParameters(0, new string[0], new enuParamType[0], new float[0]);
			InitializeDisplaySettings(0);
			InitializeStop(false, true, enuPriceUnit.enuPriceUnitNone, false, false, false, INSStops.enuEntryCalcOptions.enuEntry, false);
		}

		/// <summary>
		/// Called only from exception filters: it stores the exception as the VB project error and
		/// returns true, so the filter goes on to evaluate the native-exception check.
		/// </summary>
		private static bool SetProjectError(Exception exc)
		{
			ProjectData.SetProjectError(exc);
			return true;
		}

		/// <summary>
		/// tExitInfo.nExitBar comes in as the last bar to search and is lowered to the first
		/// crossing bar; if no bar crosses, nExitBar and nSigExit keep their incoming values.
		/// </summary>
		public override void CalculateExit(bool bLong, CNSDPBase oDP, CIndicatorLibBase oIndicators, int lEntryRec, float fEntryPrice, bool bCloseThruStop, short[] anLongAdvisor, short[] anShortAdvisor, ref INSStops.TypeExitInfo tExitInfo)
		{
			string sNativeInfo = string.Empty;
			try {
				int nMovAvgParam = 5;
				// With 5 or fewer records, or a non-positive entry record, the method returns
				// before touching tExitInfo.
				if (oDP.NumRec <= nMovAvgParam)
					return;
				if (lEntryRec <= 0)
					return;

				float[] afClose = oDP.ArrClose();
				float[] afMovAvg = null;
				GetMovingAvg(oDP, nMovAvgParam, ref afMovAvg);

				// Raises the scan start to record 5, so an entry at record 2 begins checking at
				// record 5 rather than at the first bars of the series.
				if (lEntryRec < nMovAvgParam) {
					lEntryRec = nMovAvgParam;
				}

				// Set before the scan, so the stop is marked active even when no close crosses the
				// average.
				tExitInfo.bActive = true;

				int i;
				if (bLong) {
					// The range includes the entry bar itself; for example, with entry 10 and
					// nExitBar 20, a first close above the average at bar 13 makes nExitBar 13.
					for (i = lEntryRec; i <= tExitInfo.nExitBar; i++) {
						if (afClose[i] > afMovAvg[i]) {
							tExitInfo.nExitBar = i;
							tExitInfo.nSigExit = enuStops.enuStopUserDefined;
							return;
						}
					}
				} else {
					for (i = lEntryRec; i <= tExitInfo.nExitBar; i++) {
						if (afClose[i] < afMovAvg[i]) {
							tExitInfo.nExitBar = i;
							tExitInfo.nSigExit = enuStops.enuStopUserDefined;
							return;
						}
					}
				}
			} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
				// Logs the managed stack plus the native details the filter collected, then clears
				// the project error; any changes already made to tExitInfo remain.
				modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Casts the data provider to COTDPBase and requests its long-term simple moving average
		/// with parameters {period, 4}; the first data series of the result is returned through
		/// afMovAvg.
		/// </summary>
		private static void GetMovingAvg(CNSDPBase oDP, int nParam, ref float[] afMovAvg)
		{
			CCalculationsBase oTmpCalc;
			COTDPBase oOTDP = (COTDPBase)oDP;
			float[] afParams = new float[] { nParam, 4 };
			oTmpCalc = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeSimpleMovAvg, enuTerm.enuTermLong, ref afParams);
			afMovAvg = oTmpCalc.ArraySingleData(0);
		}

		/// <summary>
		/// The try block is empty, so this stop draws nothing on the chart.
		/// </summary>
		public override void Plot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot, short[] anLongAdvisor, short[] anShortAdvisor)
		{
			string sNativeInfo = string.Empty;
			try {
			} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
				modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
				ProjectData.ClearProjectError();
			}
		}

		public override string Summary
		{
			get {
				string sNativeInfo = string.Empty;
				try {
					return "RTM7 Stop";
				} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
					modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
					ProjectData.ClearProjectError();
				}
				// Reached only when the catch runs, in which case the summary is null.
				return default;
			}
		}
	}
}
