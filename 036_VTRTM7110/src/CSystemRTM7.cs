/*
 * Generates long and short signals from a 6-bar RSI. CreateSignals and CreatePlot both go through
 * RunSignals: CreateSignals uses the caller's range and CreatePlot uses every record. RunSignals
 * computes the RSI and passes it to GenerateSignalsRTM7. That method first marks buy and sell zone
 * bars with a small state machine driven by RSI moves around 15 and 85. It then keeps only the
 * zone bars that pass range, trend intensity, gap count and volatility filters. WarmupPeriod
 * reports the fixed bar count set in the constructor.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;
using System.Diagnostics;

namespace VTRTM7110
{
	public class CSystemRTM7 : CSystemBase
	{
		/// <summary>
		/// Warm-up bar count, 96, returned as is by WarmupPeriod.
		/// </summary>
		private int mnPeriods;

		public CSystemRTM7()
		{
			InitializeDescription("RTM7", "RTM7", "Long where the 6-bar RSI turns up from below 15 and short where it turns down from above 85, filtered by trend intensity, gap count and volatility.");
			InitializeSystem(enuSystemClass.enuSystemClassOscillator);
			InitializeParameters(0, new string[0], new enuParamType[0], new float[0]);
			InitializeDisplaySettings(0);
			// The signals start 6 bars (the RSI) into the range, and the trend intensity needs a
			// further 60 + 30 bars before it holds values.
			mnPeriods = 6 + 60 + 30;
		}

		private static bool SetProjectError(Exception exc)
		{
			ProjectData.SetProjectError(exc);
			return true;
		}

		/// <summary>
		/// afMaxParm is not read; the system has no parameters, so the warm-up is always 96.
		/// </summary>
		public override int WarmupPeriod(ref float[] afMaxParm)
		{
			string sNativeInfo = string.Empty;
			try {
				// mnPeriods is set by the constructor.
				return mnPeriods;
			} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
				modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
				ProjectData.ClearProjectError();
			}
			return default;
		}

		public override void CreateSignals(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators)
		{
			string sNativeInfo = string.Empty;
			try {
				// Covers only the caller's lStartRec..lEndRec, whereas CreatePlot passes
				// 0..NumRec-1.
				RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, null, false);
			} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
				modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
				ProjectData.ClearProjectError();
			}
		}

		public override void CreatePlot(CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot)
		{
			string sNativeInfo = string.Empty;
			try {
				RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, true);
			} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
				modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// The RSI covers the whole range, but signal generation starts 6 records later, at
		/// lStartRec + 6, past the RSI warm-up.
		/// </summary>
		private void RunSignals(int lStartRec, int lEndRec, CNSDPBase oDP, CSignalsBase oSignals, CIndicatorLibBase oIndicators, CSystemPlotBase oPlot, bool bPlot)
		{
			float[] afRSI = null;
			int nTmpLength;
			int nRSIParm = 6;

			// Length of Time Series
			nTmpLength = lEndRec - lStartRec + 1;

			// The range must be longer than the RSI period: lStartRec 0 with lEndRec 6 gives
			// length 7 and proceeds, while lEndRec 5 gives length 6 and returns with no signals.
			if (nTmpLength <= 0 | nRSIParm < 1 | nTmpLength <= nRSIParm) {
				return;
			}

			// Create RSI
			float[] afClose = oDP.ArrClose();
			// If the indicator library reports failure, no signals are generated.
			if (!oIndicators.indRelStrengthIndex(lStartRec, nTmpLength, ref afClose, nRSIParm, ref afRSI)) {
				return;
			}

			// Do The Main Signal Processing
			GenerateSignalsRTM7(lStartRec + nRSIParm, lEndRec, oDP, oIndicators, ref afRSI, oSignals);
		}

		/// <summary>
		/// Generate RTM7 Signals
		/// </summary>
		private void GenerateSignalsRTM7(int lStartRec, int lEndRec, CNSDPBase oDP, CIndicatorLibBase oIndicators, ref float[] afDest, CSignalsBase oSignals)
		{
			// Runs in two passes over absolute record numbers: the first marks zone bars from RSI
			// turns, and the second applies the price filters and adds the signals.
			float[] afClose = oDP.ArrClose();
			float[] afHigh = oDP.ArrHigh();
			float[] afLow = oDP.ArrLow();
			float[] afOpen;
			float[] afHighestHigh = null;
			float[] afLowestLow = null;
			float[] afVolatility = null;
			// Sized lEndRec + 1 so they can be indexed by absolute record number; entries before
			// the first turn stay false.
			bool[] abBuyZone = new bool[lEndRec + 1];
			bool[] abSellZone = new bool[lEndRec + 1];
			float[] afUp = null;
			float[] afDown = null;
			float[] afVol2 = null;
			float[] afTII = null;
			int nLookBackPeriods = 14;
			int nMinCount = 2;
			float fMinMove = 1.0f;
			// Lookback 14, minimum count 2 and a minimum move of 1 in ATR units; both gap counter
			// calls share these settings.
			enuPriceUnit ePUGap = enuPriceUnit.enuPriceUnitATR;

			// Each indicator covers the same range as the signals, and any failed call ends the
			// method before any signal is added; the highest high uses 5 bars and the lowest low
			// uses 3.
			if (!oIndicators.indHighestHigh(lStartRec, lEndRec - lStartRec + 1, ref afHigh, 5, ref afHighestHigh)) {
				return;
			}

			if (!oIndicators.indLowestLow(lStartRec, lEndRec - lStartRec + 1, ref afLow, 3, ref afLowestLow)) {
				return;
			}

			if (!oIndicators.indTrendIntensityIndex(lStartRec, lEndRec - lStartRec + 1, ref afClose, 60, 30, ref afTII)) {
				return;
			}

			afOpen = oDP.ArrOpen();
			// The two gap counter calls differ only in their pair of flags, which fill afUp and
			// afDown; afOpen is fetched again before the second call because it is passed by ref.
			if (!oIndicators.indGapCounter(lStartRec, lEndRec - lStartRec + 1, ref afOpen, ref afHigh, ref afLow, ref afClose, nMinCount, fMinMove, ePUGap, nLookBackPeriods, true, false, ref afUp)) {
				return;
			}

			afOpen = oDP.ArrOpen();
			if (!oIndicators.indGapCounter(lStartRec, lEndRec - lStartRec + 1, ref afOpen, ref afHigh, ref afLow, ref afClose, nMinCount, fMinMove, ePUGap, nLookBackPeriods, false, true, ref afDown)) {
				return;
			}

			// The 14-bar volatility sets the required distance from the 5-bar high or 3-bar low,
			// and the 2-bar one sets the close-position filter.
			if (!oIndicators.indWildersVolatility(lStartRec, lEndRec - lStartRec + 1, ref afHigh, ref afLow, ref afClose, 14, ref afVolatility)) {
				return;
			}

			if (!oIndicators.indWildersVolatility(lStartRec, lEndRec - lStartRec + 1, ref afHigh, ref afLow, ref afClose, 2, ref afVol2)) {
				return;
			}

			float fUpperRSIBound = 85.0f;
			float fLowerRSIBound = 15.0f;

			// bFirstCross lets the first band crossing arm either side, whatever nDirection is;
			// bBuyActive and bSellActive arm a turn; and nDirection records the last turn as 1 for
			// a buy and 2 for a sell.
			bool bFirstCross = true;
			bool bSellActive = false;
			bool bBuyActive = false;
			bool bEventActive = false;
			bool bEventPending = false;
			short nDirection = 0;
			float fPreviousRSI;
			int lRecNo;

			lRecNo = lStartRec;
			// Seeds the previous RSI from the first record, so the loop compares each bar with the
			// one before it.
			fPreviousRSI = afDest[lRecNo];
			for (lRecNo = lStartRec + 1; lRecNo <= lEndRec; lRecNo++) {
				// A buy turn needs the buy side armed, the previous RSI below 15 and the current
				// RSI above it; RSI 12 then 14 marks the bar and hands the arming to the sell
				// side.
				if (!bEventActive && bBuyActive && fPreviousRSI < fLowerRSIBound && afDest[lRecNo] > fPreviousRSI) {
					bEventPending = true;
					abBuyZone[lRecNo] = true;
					nDirection = 1;
					bBuyActive = false;
					bSellActive = true;
				} else if (!bEventActive && bSellActive && fPreviousRSI > fUpperRSIBound && afDest[lRecNo] < fPreviousRSI) {
					// Mirror of the buy turn: RSI 88 then 86, with the sell side armed, marks a
					// sell zone bar and re-arms buying.
					bEventPending = true;
					abSellZone[lRecNo] = true;
					nDirection = 2;
					bBuyActive = true;
					bSellActive = false;
				} else if (fPreviousRSI > fLowerRSIBound && afDest[lRecNo] < fLowerRSIBound) {
					// Just Crossed Down Into Buying ??
					if (nDirection == 1 | bFirstCross) {
						// A drop below 15 arms buying only after a buy turn or before any
						// crossing; after a sell turn, buying is already armed.
						nDirection = 0;
						bBuyActive = true;
						bFirstCross = false;
					}
				} else if (fPreviousRSI < fUpperRSIBound && afDest[lRecNo] > fUpperRSIBound) {
					// Just Crossed Up Into Selling ??
					if (nDirection == 2 | bFirstCross) {
						// A rise above 85 arms selling only after a sell turn or before any
						// crossing.
						nDirection = 0;
						bSellActive = true;
						bFirstCross = false;
					}
				}

				// A turn on bar n sets bEventActive at the end of n, so bar n+1 cannot take a new
				// turn; the flag clears at the end of n+1, leaving bar n+2 eligible.
				if (bEventPending) {
					bEventActive = true;
					bEventPending = false;
				} else if (bEventActive) {
					bEventActive = false;
				}

				fPreviousRSI = afDest[lRecNo];
			}

			// Do The Main Signal Processing
			for (lRecNo = lStartRec; lRecNo <= lEndRec; lRecNo++) {
				// BUY ZONE
				if (abBuyZone[lRecNo]) {
					// All four filters must hold; for example, with a high of 100 and a 2-bar
					// volatility of 4, the close must be below 99. The signal is placed at the
					// bar's RSI value.
					if (afLow[lRecNo] < afHighestHigh[lRecNo] - afVolatility[lRecNo] && afTII[lRecNo] > 95.0f && afUp[lRecNo] < 1.0f && afClose[lRecNo] < afHigh[lRecNo] - afVol2[lRecNo] * 0.25) {
						oSignals.AddSignalToPlot(enuSignals.enuSignalsLong, lRecNo, afDest[lRecNo], enuPCDChartZone.enuChartZonePricePlot);
					}
				} else if (abSellZone[lRecNo] && afHigh[lRecNo] > afLowestLow[lRecNo] + afVolatility[lRecNo] && afTII[lRecNo] < 5.0f && afDown[lRecNo] < 1.0f && afClose[lRecNo] > afLow[lRecNo] + afVol2[lRecNo] * 0.25) {
					// Short mirror: high above the 3-bar lowest low plus the 14-bar volatility,
					// TII below 5, afDown below 1, and close above the low plus a quarter of the
					// 2-bar volatility.
					oSignals.AddSignalToPlot(enuSignals.enuSignalsShort, lRecNo, afDest[lRecNo], enuPCDChartZone.enuChartZonePricePlot);
				}
			}
		}
	}
}
