/*
 * RecordCompleted's error code; any change handlers make reaches the caller.
 */
namespace AxMCI
{
	public class DmciEvents_RecordCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_RecordCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
