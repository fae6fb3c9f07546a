namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the OLEDragOver event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_OLEDragOverEventHandler(object sender, DmciEvents_OLEDragOverEvent e);
}
