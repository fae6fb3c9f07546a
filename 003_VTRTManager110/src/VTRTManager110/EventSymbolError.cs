/*
 * Wraps an error code for one symbol handle in an event; the handle goes to the base constructor,
 * and Send later reports the inherited handle with the stored code through the client's
 * OnSymbolError.
 */
using ZenveLor;

namespace VTRTManager110
{

    class EventSymbolError : EventBase
    {

        #region private attributes

        private enuErrorCode mnErrorCode;

        #endregion

        #region constructor

        public EventSymbolError(ushort priority, uint sequenceNumber, int nSymbolHandle, enuErrorCode nErrorCode) :
            base(priority, sequenceNumber, nSymbolHandle)
        {
            mnErrorCode = nErrorCode;

        }

        #endregion

        #region public methods

        public override void Send(IRTManagerEvents oClient)
        {
            oClient.OnSymbolError(mnSymbolHandle, mnErrorCode);
        }



        #endregion

    }

}
