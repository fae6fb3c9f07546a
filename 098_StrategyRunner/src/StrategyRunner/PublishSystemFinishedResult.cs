#region using directives

using System;
using System.Runtime.Serialization;
using System.ServiceModel;
using TELDAREL;

using ZenveLor;

#endregion

namespace StrategyRunner
{
	/// <summary>
	///		The data transfer result object returned to the client.
	///		
	///		Data Transfer Object (DTO) class for performance purposes.
	/// </summary>
	[DataContract]
	public class PublishSystemFinishedResult : TELDARELResult
	{
		/// <summary>
		/// Values are sent on the wire as their numbers, so existing values must not be renumbered.
		/// </summary>
		public enum enuErrorSeverity
		{
			enuNoErrors = 0,
			enuLow = 1,
			enuMedium = 2,
			enuHigh = 3,
			enuCritical = 4
		}

		#region Properties

		[DataMember]
		public enuErrorSeverity ErrorSeverity { get; set; }

		[DataMember]
		public string Report { get; set; }

		#endregion
	}
}
