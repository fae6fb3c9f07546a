namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the OLECompleteDrag event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_OLECompleteDragEventHandler(object sender, DmciEvents_OLECompleteDragEvent e);
}
