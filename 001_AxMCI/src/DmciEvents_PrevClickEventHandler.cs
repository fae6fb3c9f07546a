namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the PrevClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_PrevClickEventHandler(object sender, DmciEvents_PrevClickEvent e);
}
