/*
 * Cancel value for RecordClick; the multicaster reads it back after handlers run.
 */
namespace AxMCI 
{
	public class DmciEvents_RecordClickEvent 
	{
		public short cancel;

		public DmciEvents_RecordClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
