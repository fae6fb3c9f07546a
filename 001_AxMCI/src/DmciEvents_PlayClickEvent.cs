/*
 * Cancel value for PlayClick; a handler may change it before it returns.
 */
namespace AxMCI 
{
	public class DmciEvents_PlayClickEvent 
	{
		public short cancel;

		public DmciEvents_PlayClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
