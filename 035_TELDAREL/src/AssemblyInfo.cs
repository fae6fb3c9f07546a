using System;
using System.Reflection;
using System.Runtime.CompilerServices;

// Information about this assembly is defined by the following attributes. 
// Change them to the values specific to your project.

[assembly: AssemblyDescription("")] 
[assembly: AssemblyConfiguration("")]
[assembly: AssemblyCompany("Dalriza Systems Inc.")]
[assembly: AssemblyProduct("")]
[assembly: AssemblyCopyright("(c)1996-2016 Dalriza Systems Inc")]
[assembly: AssemblyTrademark("")]
[assembly: AssemblyCulture("")]		

// The assembly version has the format "{Major}.{Minor}.{Build}.{Revision}".
// The form "{Major}.{Minor}.*" will automatically update the build and revision,
// and "{Major}.{Minor}.{Build}.*" will update just the revision.

[assembly: AssemblyVersion(AssemblyInfo.CurrentVersion)]

// The following attributes specify the key for the sign of your assembly. See the
// .NET Framework documentation for more information about signing.
// This is not required, if you don't want signing let these attributes like they're.
[assembly: AssemblyDelaySign(false)]
#if PRODUCTION
[assembly: AssemblyKeyFile(AssemblyInfo.SignAssemblyPath)]	//required for reference in production / package resource projects
#endif

[assembly: AssemblyTitle(modGUIDs.PROJECT_NAME)]
[assembly: System.Runtime.InteropServices.ComVisible(false)]
[assembly: System.Runtime.InteropServices.Guid(modGUIDs.ASSEMBLY_GUID)]
