/*
 * Plain record of one futures contract's symbol, commodity, months and key dates. The constructor
 * only copies its arguments into public fields; any exception raised there is logged through
 * modOTError instead of escaping to the caller.
 */
using System;
using ZenveLor;

namespace OTNanexx110
{
    public class FutureContractInfo
    {
        public string Symbol;
        public string Commodity;
        public string Months;
        public DateTime ContractDate;
        public DateTime ExpirationDate;
        public DateTime RolloverDate;
		public DateTime FirstNotice;

        public FutureContractInfo(string sSymbol, string sCommodity, string sMonths, DateTime dContractDate, DateTime dExpirationDate, DateTime dRolloverDate, DateTime dFirstNotice)
        {
            try
            {
                Symbol = sSymbol;  
                Commodity = sCommodity;
                Months = sMonths;
                ContractDate = dContractDate;
                ExpirationDate = dExpirationDate;
                RolloverDate = dRolloverDate;
                FirstNotice = dFirstNotice;
            }
            catch (Exception oEx)
            {
                modOTError.LogError(oEx, oEx.GetHashCode(), oEx.Message, oEx.StackTrace, true);
            }
        }
    }
}
