/*
 * Checks that a value is defined in a given enum type and raises InvalidEnumArgumentException when
 * it is not.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using ZenveLor;

namespace NSControls
{
	public class Utils
	{
		/// <summary>
		/// Private, so callers use only the static member.
		/// </summary>
		private Utils()
		{
		}

		public static void CheckValidEnumValue(string argumentName, object enumValue, Type enumClass)
		{
			try
			{
				if (!Enum.IsDefined(enumClass, enumValue))
					throw new System.ComponentModel.InvalidEnumArgumentException(argumentName, (int)enumValue, enumClass);
			}
			catch (Exception ex)
			{
				modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
	}
}
