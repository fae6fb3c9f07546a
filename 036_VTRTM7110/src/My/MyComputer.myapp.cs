/*
 * Generated VB Computer subclass for the My namespace; its constructor only calls the base
 * constructor and is hidden from the debugger and the editor.
 */
using Microsoft.VisualBasic;
using ZenveLor;
using System.Diagnostics;

namespace VTRTM7110.My
{
	[global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
	[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
	internal class MyComputer : Microsoft.VisualBasic.Devices.Computer
	{
		[global::System.Diagnostics.DebuggerHidden()]
		[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
		public MyComputer() : base()
		{
		}
	}
}
