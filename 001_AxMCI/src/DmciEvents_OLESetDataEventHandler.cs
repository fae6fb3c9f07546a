namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the OLESetData event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_OLESetDataEventHandler(object sender, DmciEvents_OLESetDataEvent e);
}
