namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the StopClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_StopClickEventHandler(object sender, DmciEvents_StopClickEvent e);
}
