namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the NextClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_NextClickEventHandler(object sender, DmciEvents_NextClickEvent e);
}
