/*
 * OLESetData's data object and format; both return to the caller after handlers run.
 */
namespace AxMCI 
{
	public class DmciEvents_OLESetDataEvent 
	{
		public MCI.DataObject data;
		public short dataFormat;

		public DmciEvents_OLESetDataEvent(MCI.DataObject data, short dataFormat) 
		{
			this.data = data;
			this.dataFormat = dataFormat;
		}
	}
}
