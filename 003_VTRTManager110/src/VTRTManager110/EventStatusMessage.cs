/*
 * Wraps a status text in a queued event whose Send hands that stored text, unchanged, to the
 * client's OnStatusMessage.
 */
using ZenveLor;

namespace VTRTManager110
{

    class EventStatusMessage : EventBase
    {

        #region private attributes

        private string msStatusMessage;

        #endregion
        #region constructor

        /// <summary>
        /// Passes zero where the symbol error event passes a symbol handle, because a status
        /// message concerns no symbol.
        /// </summary>
        public EventStatusMessage(ushort priority, uint sequenceNumber, string sStatusMessage) :
              base(priority, sequenceNumber, 0)
        {
            msStatusMessage = sStatusMessage;

        }

        #endregion

        #region public methods

        public override void Send(IRTManagerEvents oClient)
        {
            oClient.OnStatusMessage(msStatusMessage);
        }

        #endregion

    }

}
