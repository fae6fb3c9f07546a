namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the RecordCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_RecordCompletedEventHandler(object sender, DmciEvents_RecordCompletedEvent e);
}
