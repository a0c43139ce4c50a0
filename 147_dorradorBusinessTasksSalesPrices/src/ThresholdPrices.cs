/*
 * Snaps a price to a rounding grid stored per threshold list. gcGetThresholdPrice asks
 * mbGetCalcValues for the truncation step, correction and round-up start of the band that holds
 * the price. It then rounds the price to a multiple of that step and subtracts the correction. If
 * the list or a matching band is missing, the price comes back unchanged.
 */
using System;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Sales.Prices
{
	///------------------------------------------------------------------------
	public class ThresholdPrices
	{
		///--------------------------------------------------------------------------------
		public static decimal gcGetThresholdPrice(ClientInfo oClientInfo
			, Int32 lThresholdID
			, decimal cPrice)
		{
			decimal cTrunc = 0;
			decimal cCorr = 0;
			decimal cRound = 0;

			if (!mbGetCalcValues(oClientInfo, lThresholdID, cPrice, ref cTrunc, ref cCorr, ref cRound))
				return cPrice;

			decimal cNewPrice = cPrice / cTrunc;
			decimal cPrice0 = Sys.Tools.DataTypeFunctions.gcRound(cNewPrice, 0, Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundModeDown);
			// E.g. price 123.45, Truncation 10, RoundUpBegin 5, Correction 0.01: 12.345 leaves
			// 0.345, below 0.5, so it rounds down to 12, giving 120 - 0.01 = 119.99.
			var roundMode = Sys.Tools.BasicFunctions.IIf((cNewPrice - cPrice0) >= (cRound / cTrunc), (int)Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundModeUp, (int)Sys.Tools.DataTypeFunctions.wfEnumRoundMode.wfRoundModeDown);
			cNewPrice = Sys.Tools.DataTypeFunctions.gcRound(cNewPrice, 0, (Sys.Tools.DataTypeFunctions.wfEnumRoundMode)roundMode);
			cPrice = cNewPrice * cTrunc - cCorr;

			return cPrice;
		}

		///--------------------------------------------------------------------------------
		private static bool mbGetCalcValues(ClientInfo oClientInfo, Int32 lThresholdID, decimal cPrice, ref decimal cTrunc, ref decimal cCorr, ref decimal cRound)
		{
			var bThreshold = DataMethods.gbDBExists(oClientInfo, "ThresholdID", "tdThresholdPriceLists", "ThresholdID=" + lThresholdID);
			if (!bThreshold)
				return false;

			// Takes the band with the smallest RangeTo strictly above the price.
			var rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT TOP 1 * FROM tdThresholdRoundings WHERE (RangeTo > " + Sys.Tools.DataTypeFunctions.Str(cPrice) + ") AND ThresholdID = " + lThresholdID + " ORDER BY RangeTo");
			if ((rs == null) || (rs.EOF)) return false;
			cCorr = rs.get_Fields("Correction").cValue;
			cTrunc = rs.get_Fields("Truncation").cValue;
			cRound = rs.get_Fields("RoundUpBegin").cValue;

			rs = null;

			return true;
		}
	}
}
