// The version and the build attributes that AssemblyInfo.cs and modGUIDs.cs put on the assembly.
using System;

internal static class AssemblyInfo
{
    /// <summary>The product's version, 11 (the "110" of its parts' names).</summary>
    public const string CurrentVersion = "11.0.0.0";
}

namespace TELDAREL
{
    /// <summary>The configuration the assembly was built in.</summary>
    [AttributeUsage(AttributeTargets.Assembly)]
    public sealed class AssemblyBuildNameAttribute : Attribute
    {
        public AssemblyBuildNameAttribute(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    /// <summary>Marks a build that is not a production release.</summary>
    [AttributeUsage(AttributeTargets.Assembly)]
    public sealed class AssemblyBetaAttribute : Attribute
    {
    }
}
