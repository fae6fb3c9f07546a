namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the StepCompleted event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_StepCompletedEventHandler(object sender, DmciEvents_StepCompletedEvent e);
}
