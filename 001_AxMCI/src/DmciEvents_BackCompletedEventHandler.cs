namespace AxMCI
{
	/// <summary>
	/// Represents the method that will handle the BackCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_BackCompletedEventHandler(object sender, DmciEvents_BackCompletedEvent e);
}
