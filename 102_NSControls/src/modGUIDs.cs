/// <summary>
/// Holds the project name and assembly GUID as compile-time constants.
/// </summary>
internal static class modGUIDs
{
	public const string PROJECT_NAME = "VTUIControls70";
	public const string ASSEMBLY_GUID = "3A9C4E84-30EF-4B92-815C-4B5D4895B2A5";
}
