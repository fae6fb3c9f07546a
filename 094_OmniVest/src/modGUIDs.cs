using System;

/// <summary>
/// Define GUIDs as class constants
/// </summary>
internal static class modGUIDs
{
    public const String PROJECT_NAME = "OmniVest API";
    /// <summary>
    /// The GUID is an assembly identity and must stay fixed across builds.
    /// </summary>
    public const String ASSEMBLY_GUID = "449AC732-1F71-44A6-AE47-6C799D394443";
}
