/*
 * Holds the assembly's GUID as a string constant.
 */
using Microsoft.VisualBasic;
using ZenveLor;

namespace VTRTM7110
{
	internal static class modGUIDs
	{
		internal const string ASSEMBLY_GUID = "C7FDABE1-5AB1-4F6A-BBDC-DFE3CE25997D";
	}
}
