/*
 * BackClick's cancel value; a handler's change is copied back to the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_BackClickEvent 
	{
		public short cancel;

		public DmciEvents_BackClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
