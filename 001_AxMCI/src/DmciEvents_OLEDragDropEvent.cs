/*
 * Carries a drop's data, effect, button, shift and x/y to handlers; afterwards each field is
 * copied back to the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_OLEDragDropEvent 
	{
		public MCI.DataObject data;
		public int effect;
		public short button;
		public short shift;
		public float x;
		public float y;
		
		public DmciEvents_OLEDragDropEvent(MCI.DataObject data, int effect, short button, short shift, float x, float y) 
		{
			this.data = data;
			this.effect = effect;
			this.button = button;
			this.shift = shift;
			this.x = x;
			this.y = y;
		}
	}
}
