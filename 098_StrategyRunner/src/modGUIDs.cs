/// <summary>
/// This class contains GUIDs relevant to the assembly
/// </summary>
internal static class modGUIDs
{
    /// <summary>
    /// PROJECT_NAME
    /// This is the name of the Visual Studio Project
    /// </summary>
    public const string PROJECT_NAME = "OTStrategyRunnerAPI2014";

    /// <summary>
    /// ASSEMBLY_GUID
    /// This is the GUID that is part of the assembly
    /// </summary>
    public const string ASSEMBLY_GUID = "58D204DB-B8D1-46BD-90C9-63AD84416811";

    /// <summary>
    /// STRATEGYRUNNERAPI_GUID
    /// </summary>
    public const string STRATEGYRUNNERAPI_GUID = "6E2FAD44-693F-4CC1-8D87-C3AF3AAACF9D";
}
