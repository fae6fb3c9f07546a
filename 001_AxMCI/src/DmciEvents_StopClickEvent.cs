/*
 * Cancel value for StopClick; handler changes are copied back to the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_StopClickEvent 
	{
		public short cancel;

		public DmciEvents_StopClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
