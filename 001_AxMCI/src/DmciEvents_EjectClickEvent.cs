/*
 * EjectClick's cancel value, read back by the multicaster after handlers run.
 */
namespace AxMCI 
{
	public class DmciEvents_EjectClickEvent 
	{
		public short cancel;

		public DmciEvents_EjectClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
