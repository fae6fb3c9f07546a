/*
 * PrevClick's cancel value, copied back to the caller once handlers finish.
 */
namespace AxMCI 
{
	public class DmciEvents_PrevClickEvent 
	{
		public short cancel;

		public DmciEvents_PrevClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
