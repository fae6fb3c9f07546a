namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the OLEGiveFeedback event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_OLEGiveFeedbackEventHandler(object sender, DmciEvents_OLEGiveFeedbackEvent e);
}
