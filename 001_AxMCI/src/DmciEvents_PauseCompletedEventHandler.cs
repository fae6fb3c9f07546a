namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the PauseCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_PauseCompletedEventHandler(object sender, DmciEvents_PauseCompletedEvent e);
}
