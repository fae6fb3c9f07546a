/*
 * Cancel value for NextClick; changes made by handlers reach the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_NextClickEvent 
	{
		public short cancel;

		public DmciEvents_NextClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
