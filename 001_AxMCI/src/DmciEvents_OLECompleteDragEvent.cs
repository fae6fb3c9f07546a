/*
 * Drag effect for OLECompleteDrag; handler edits are written back to the caller.
 */
namespace AxMCI 
{
	public class DmciEvents_OLECompleteDragEvent 
	{
		public int effect;

		public DmciEvents_OLECompleteDragEvent(int effect) 
		{
			this.effect = effect;
		}
	}
}
