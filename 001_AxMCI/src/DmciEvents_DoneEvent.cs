/*
 * Done's notify code; the multicaster returns whatever value handlers leave here.
 */
namespace AxMCI 
{
	public class DmciEvents_DoneEvent 
	{
		public short notifyCode;

		public DmciEvents_DoneEvent(short notifyCode) 
		{
			this.notifyCode = notifyCode;
		}
    }
}
