namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the Done event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_DoneEventHandler(object sender, DmciEvents_DoneEvent e);
}
