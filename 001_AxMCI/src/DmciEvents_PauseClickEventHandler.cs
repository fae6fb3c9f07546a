namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the PauseClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_PauseClickEventHandler(object sender, DmciEvents_PauseClickEvent e);
}
