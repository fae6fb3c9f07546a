/*
 * Data object and allowed effects for OLEStartDrag; the multicaster writes both back once handlers
 * finish.
 */
namespace AxMCI 
{
	public class DmciEvents_OLEStartDragEvent 
	{
		public MCI.DataObject data;
		public int allowedEffects;

		public DmciEvents_OLEStartDragEvent(MCI.DataObject data, int allowedEffects) 
		{
			this.data = data;
			this.allowedEffects = allowedEffects;
		}
	}
}
