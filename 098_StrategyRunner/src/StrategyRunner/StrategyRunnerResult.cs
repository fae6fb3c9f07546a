#region using directives

using System;
using System.Runtime.Serialization;
using System.ServiceModel;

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
	public class StrategyRunnerResult
	{
		[DataMember]
		public bool Succeeded = false;
		[DataMember]
		public FaultException Exception = null;
		/// <summary>
		/// Free-form payload that the result itself does not interpret.
		/// </summary>
		[DataMember]
		public string DataXML; // Arbitrary data

		#region Constructors

		public StrategyRunnerResult(bool bSucceeded, FaultException oException)
		{
			try
			{
				this.Succeeded = bSucceeded;
				this.Exception = oException;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }

			return;
		}

		/// <summary>
		/// Unlike TELDARELResult, the default here is success, so derived results such as
		/// LoginResult start out as succeeded.
		/// </summary>
		public StrategyRunnerResult()
		{
			try {				this.Succeeded = true;
				this.Exception = null;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }

			return;
		}

		#endregion
	}
}
