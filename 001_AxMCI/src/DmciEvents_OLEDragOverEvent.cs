/*
 * Carries drag-over data, effect, button, shift, x/y and state to handlers; once they return, all
 * seven fields are copied back into the caller's ref arguments.
 */
namespace AxMCI 
{
	public class DmciEvents_OLEDragOverEvent 
	{
		public MCI.DataObject data;
		public int effect;
		public short button;
		public short shift;
		public float x;
		public float y;
		public short state;

		public DmciEvents_OLEDragOverEvent(MCI.DataObject data, int effect, short button, short shift, float x, float y, short state) 
		{
			this.data = data;
			this.effect = effect;
			this.button = button;
			this.shift = shift;
			this.x = x;
			this.y = y;
			this.state = state;
		}
	}
}
