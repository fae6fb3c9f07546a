/*
 * Data-contract result carrying an error severity, ranked from no errors up to critical, and a
 * text report.
 */
using System.Runtime.Serialization;

namespace OmniVest
{
	[DataContract]
	public class PublishStrategyFinishedResult : OmniVestResult
	{
		public enum enuErrorSeverity
		{
			enuNoErrors = 0,
			enuLow,
			enuMedium,
			enuHigh,
			enuCritical
		}

		[DataMember]
		public enuErrorSeverity ErrorSeverity { get; set; }

		[DataMember]
		public string Report { get; set; }
	}
}
