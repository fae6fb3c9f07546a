namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the NextCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_NextCompletedEventHandler(object sender, DmciEvents_NextCompletedEvent e);
}
