#if DEBUG
[assembly: TELDAREL.AssemblyBuildNameAttribute("Debug&Release")]
#else
[assembly: TELDAREL.AssemblyBuildName("Release")]
[assembly: System.Reflection.AssemblyConfigurationAttribute("Release")]	//never change
#endif

#if !PRODUCTION
[assembly: TELDAREL.AssemblyBeta()]
#endif

//so can be accessed via code to be able to get module version no.
/// <summary>
/// TELDAREL Hand Coded GUIDs Assembly Attributes
/// </summary>

//This module contains all the CSProj specific app settings used somewhere else
//Don't modify / delete manually, use ProjVerPublic on the private models project using the make files
internal static class modGUIDs
{
	#region Assembly GUIDs
	//GUIDs don't require entry, they will be auto-generated and updated on first build only
	//MachineID will be used to ensure no collision, since if duplicated: machine ID will not be regenerated 

	//do NOT change this info manually! used by ProjVerPublic (private models version) to update the paths automatically!!
	public const string PROJECT_NAME = "TELDARELServices";

	public const string ASSEMBLY_GUID = "9D4723FA-6581-4B6E-8140-1216FD5CCA5C";
	#endregion
}
