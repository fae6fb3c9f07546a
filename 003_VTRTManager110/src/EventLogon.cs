/*
 * Holds a logon result in the queue and, when delivered, passes the stored status to the
 * subscriber's OnLogon.
 */
using ZenveLor;

class EventLogon : EventBase
{
	private enuErrorCode mnStatus;

    public EventLogon(ushort priority, uint sequenceNumber, enuErrorCode nStatus)
        : base(priority, sequenceNumber, 0)
    {
        mnStatus = nStatus;
    }

	public override void Send(IRTManagerEvents oClient)
	{
		oClient.OnLogon(mnStatus);
	}
}
