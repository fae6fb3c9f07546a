namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the PlayCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_PlayCompletedEventHandler(object sender, DmciEvents_PlayCompletedEvent e);
}
