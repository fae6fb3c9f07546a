namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the PlayClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_PlayClickEventHandler(object sender, DmciEvents_PlayClickEvent e);
}
