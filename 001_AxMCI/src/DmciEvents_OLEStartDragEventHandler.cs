namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the OLEStartDrag event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_OLEStartDragEventHandler(object sender, DmciEvents_OLEStartDragEvent e);
}
