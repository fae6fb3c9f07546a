/*
 * StepClick's cancel value; handlers can overwrite it before it is returned.
 */
namespace AxMCI 
{
	public class DmciEvents_StepClickEvent 
	{
		public short cancel;

		public DmciEvents_StepClickEvent(short cancel) 
		{
			this.cancel = cancel;
		}
    }
}
