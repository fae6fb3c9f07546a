using System.CodeDom.Compiler;
using System.ComponentModel.Design;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace VTETFTrader110.My;

[HideModuleName]
[DebuggerNonUserCode]
[StandardModule]
internal sealed class MySettingsProperty
{
    [HelpKeyword("My.Settings")]
    internal static MySettings Settings => MySettings.Default;
}
