namespace AxMCI 
{
	/// <summary>
	/// Represents the method that will handle the RecordClick event of a MMControl.
	/// </summary>
	public delegate void DmciEvents_RecordClickEventHandler(object sender, DmciEvents_RecordClickEvent e);
}
