#region using directives

using System;
using System.ServiceModel;
using System.Runtime.Serialization;

using ZenveLor;

#endregion

namespace TELDAREL
{
	/// <summary>
	///		The TELDAREL symbol list object.
	///		
	///		Data Transfer Object (DTO) class for performance purposes.
	/// </summary>
	[DataContract]
	public class SymbolListInfo
	{
		#region Variables

		[DataMember]
		public string Name;
		[DataMember]
		public long Id;
		[DataMember]
		public string DataXML; // Arbitrary data

		#endregion

		/// <summary>
		/// Id is a long. DataXML is left null unless it is set later.
		/// </summary>
		public SymbolListInfo(long id, string name)
		{
			try
			{
				this.Id = id;
				this.Name = name;
			}

			catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
		}
	}
}
