namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the StepClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_StepClickEventHandler(object sender, DmciEvents_StepClickEvent e);
}
