namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the StopCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_StopCompletedEventHandler(object sender, DmciEvents_StopCompletedEvent e);
}
