/*
 * Holds the name of the error log file as a constant.
 */
using Microsoft.VisualBasic;
using ZenveLor;

namespace VTRTM7110
{
	internal static class modMain
	{

		public const string LOG_FILE = "VelmeVik.log";
	}
}
