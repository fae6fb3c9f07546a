/*
 * PauseClick's cancel value; whatever handlers leave here goes back to the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_PauseClickEvent 
	{
		public short cancel;

		public DmciEvents_PauseClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
