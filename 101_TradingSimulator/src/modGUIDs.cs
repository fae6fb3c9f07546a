/// <summary>
/// Holds fixed COM identity strings as constants; two of them are applied through Guid attributes
/// to the simulator API interface and to its event interface.
/// </summary>
internal static class modGUIDs
{
	public const string PROJECT_NAME = "TradingSimulatorAPI";
	public const string LIBRARY_NAME = "VTTradingSimulatorAPI100";
	public const string ASSEMBLY_GUID = "8527A4C8-50A7-45B5-A3C0-1AA1B9685869";
	public const string TRADINGSIMULATORAPI_GUID = "E5ABDFEA-048D-4803-9ACD-20EF1D9BE649";
	/// <summary>
	/// Changing this value gives the interface a new COM identity, so clients built against the old
	/// one no longer match.
	/// </summary>
	public const string TRADINGSIMULATORAPIINTERFACE_GUID = "CCD0EC94-EE03-40F7-AF80-F57CEE36A666";
	public const string TRADINGSIMULATORAPIEVENTS_GUID = "82833383-EE26-4BED-A38A-28FA26E7172B";
	public const string frmGetGameSettingsInstructor_GUID = "D67A6225-585E-4CC3-BEAD-B1470A43CDDA";
	public const string frmGetGameSettingsStudent_GUID = "E1D1D864-32F1-4B00-AC56-6B323DDE8CF8";
}
