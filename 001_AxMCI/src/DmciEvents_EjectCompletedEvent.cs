/*
 * Error code for EjectCompleted; handlers can overwrite it before it is returned.
 */
namespace AxMCI 
{
	public class DmciEvents_EjectCompletedEvent 
	{
		public int errorcode;

		public DmciEvents_EjectCompletedEvent(int errorcode) 
		{
			this.errorcode = errorcode;
		}
    }
}
