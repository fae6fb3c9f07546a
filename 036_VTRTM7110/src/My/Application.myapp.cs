/*
 * Generated VB application-services class for the project's My namespace, with an empty
 * constructor, hidden from editor browsing.
 */
using Microsoft.VisualBasic;
using ZenveLor;
using System.Diagnostics;

namespace VTRTM7110.My
{
	[global::System.CodeDom.Compiler.GeneratedCodeAttribute("MyTemplate", "10.0.0.0")]
	[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
	internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.ApplicationBase
	{
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		public MyApplication()
		{
		}
	}
}
