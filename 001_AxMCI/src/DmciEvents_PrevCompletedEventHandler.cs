namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the PrevCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_PrevCompletedEventHandler(object sender, DmciEvents_PrevCompletedEvent e);
}
