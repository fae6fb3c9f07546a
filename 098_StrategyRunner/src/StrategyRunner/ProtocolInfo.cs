/*
 * Protocol version constants, with CurrentVersion pointing at Version2, the newer of the two.
 */
#region using directives

using System;

#endregion

namespace StrategyRunner
{
	public static class ProtocolInfo
	{
		public static Version Version1 = new Version(2013, 1, 1);
		public static Version Version2 = new Version(2013, 1, 2);

		public static Version CurrentVersion = Version2;
	}
}
