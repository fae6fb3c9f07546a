/*
 * Declares a data-contract type that has no data members and only a parameterless constructor.
 */
using System.Runtime.Serialization;

namespace TradingSimulator
{
	[DataContract]
	public class LoginException
	{
		public LoginException()
		{
		}
	}
}
