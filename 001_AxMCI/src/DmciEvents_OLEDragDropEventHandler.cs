namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the OLEDragDrop event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_OLEDragDropEventHandler(object sender, DmciEvents_OLEDragDropEvent e);
}
