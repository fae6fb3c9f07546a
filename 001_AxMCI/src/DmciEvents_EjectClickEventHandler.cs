namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the EjectClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_EjectClickEventHandler(object sender, DmciEvents_EjectClickEvent e);
}
