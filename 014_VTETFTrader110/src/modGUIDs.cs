/*
 * Holds the assembly GUID as a string constant in a standard module.
 */
using Microsoft.VisualBasic.CompilerServices;

namespace VTETFTrader110;

[StandardModule]
internal sealed class modGUIDs
{
    internal const string ASSEMBLY_GUID = "6F8B6E8E-14EE-400B-9EA0-1CA708FEBE0C";
}
