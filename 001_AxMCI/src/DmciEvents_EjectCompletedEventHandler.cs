namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the EjectCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_EjectCompletedEventHandler(object sender, DmciEvents_EjectCompletedEvent e);
}
