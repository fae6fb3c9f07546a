namespace AxMCI
{
	/// <summary>
	/// Represents the method that will handle the BackClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_BackClickEventHandler(object sender, DmciEvents_BackClickEvent e);
}
