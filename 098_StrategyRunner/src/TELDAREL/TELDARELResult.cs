#region using directives

using System;
using System.Runtime.Serialization;
using System.ServiceModel;

using ZenveLor;

#endregion

namespace TELDAREL
{
	/// <summary>
	///		The data transfer result object returned to the client.
	///		
	///		Data Transfer Object (DTO) class for performance purposes.
	/// </summary>
	[DataContract]
	public class TELDARELResult
	{
		/// <summary>
		/// A failed call carries the server fault in Exception. On success, Exception stays null.
		/// </summary>
		[DataMember]
		public bool Succeeded = false;
		[DataMember]
		public FaultException Exception = null;

		#region Constructors

		public TELDARELResult(bool bSucceeded, FaultException oException)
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
		/// The default is failure. A result must be marked as succeeded explicitly.
		/// </summary>
		public TELDARELResult()
		{
			try
			{
				this.Succeeded = false;
				this.Exception = null;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }

			return;
		}

		#endregion
	}
}
