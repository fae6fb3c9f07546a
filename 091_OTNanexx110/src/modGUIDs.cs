    /// <summary>
    /// Compile-time string constants: a project name and two GUIDs written without braces.
    /// </summary>
    internal static class modGUIDs
    {
            public const string PROJECT_NAME = "VTNaneXX50";
            public const string ASSEMBLY_GUID = "EC2959A6-0B8F-46D6-92D7-FC8827BCCD6F";
            public const string RTNANEXX_GUID = "F0AB67C2-FCF4-450E-98F3-C5485780CEF0";
    }
