using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using System.Data;

namespace StrategyRunner
{
	#region Delarations

    /// <summary>
    /// Only members marked DataMember cross the service boundary; SystemId, FileName, CustNum,
    /// Profile, BaseListId, CustomerOwned, EvaluationPhase and SymbolsUsedInBlocks arrive at the
    /// client with default values.
    /// </summary>
    [DataContract]
    /// <summary>
    /// A <see cref="StrategyInfo"/> contains the information pertaining to a strategy.
    /// </summary>
    public class StrategyInfo
	{
        #region Declarations

        /// <summary>
        /// The name of the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public String Name;

        /// <summary>
        /// The short name of the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public String ShortName;

        /// <summary>
        /// A numeric identifier of the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public int Id;

        /// <summary>
        /// A numeric identifier of the strategy.
        /// NOTE special case - this is unused at the client.
        /// </summary>
        public int SystemId;

        /// <summary>
        /// The date and time when the system last published (ran).
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public DateTime LastPublished { get; set; }

        /// <summary>
        /// The running status of the strategy.  This value typically corresponds to the enuSystemStatus.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public string RunStatus { get; set; }

        /// <summary>
        /// The name of the publishing server that last ran the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public string RunServer { get; set; }

        /// <summary>
        /// A factor to apply to the position size calculated for this strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public Double Allocation;

        /// <summary>
        /// Contains the list of <see cref="OrderInfo"/> to Open <see cref="PositionInfo"/> for the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public List<OrderInfo> OpeningOrders;

        /// <summary>
        /// Contains the list of <see cref="OrderInfo"/> to Close <see cref="PositionInfo"/> for the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public List<OrderInfo> ClosingOrders;

        /// <summary>
        /// Contains the list of <see cref="PositionInfo"/> for the strategy that are open.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public List<PositionInfo> OpenPositions;

        /// <summary>
        /// Contains the list of <see cref="SignalInfo"/> for the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public List<SignalInfo> Signals;

        /// <summary>
        /// Initializes a <see cref="StrategyInfo"/>.
        /// </summary>
        /// <param name="id">A numeric identifier of the strategy.</param>
        /// <param name="name">The name of the strategy.</param>
        /// <param name="shortName">The short name of the strategy.</param>
        /// <param name="allocation">A factor to apply to the position size calculated for this strategy.</param>
        public StrategyInfo(int id, String name, String shortName, Double allocation)
		{
			try
			{
				Name = name;
				ShortName = shortName;
				// FileName is the part of the name before the first dash, so "Swing-Daily" gives
				// "Swing" and a name with no dash is used whole. A null name throws here, and the
				// exception is only logged, leaving the lists and RunStatus unset.
				int dash = name.IndexOf('-');
				if (dash >= 0)
				{
					FileName = name.Substring(0, dash);
				}
				else
				{
					FileName = name;
				}
				Id = id;
				Allocation = allocation;

				// Each constructor creates the four lists so callers can add without null checks,
				// but these lines are skipped if an earlier line throws.
				OpeningOrders = new List<OrderInfo>();
				ClosingOrders = new List<OrderInfo>();
				OpenPositions = new List<PositionInfo>();
				Signals = new List<SignalInfo>();
                RunStatus = "N/A";
                // A DataStartDate of 1 Jan 2000 is the fallback whenever no start date is
                // supplied.
                DataStartDate = new DateTime(2000, 1, 1);
            }
			catch (Exception ex)
			{
				ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
		/// <summary>
		/// Initializes a <see cref="StrategyInfo"/>.
		/// </summary>
		/// <param name="id">A numeric identifier of the strategy.</param>
		/// <param name="name">The name of the strategy.</param>
		/// <param name="shortName">The short name of the strategy.</param>
		public StrategyInfo(int id, String name, String shortName)
		{
			// This overload leaves FileName null, unlike the one that takes an allocation.
			try
			{
				Name = name;
				ShortName = shortName;
				Id = id;
				// An allocation of 1 applies the calculated position size unchanged.
				Allocation = 1;
                RunStatus = "N/A";

                OpeningOrders = new List<OrderInfo>();
				ClosingOrders = new List<OrderInfo>();
				OpenPositions = new List<PositionInfo>();
				Signals = new List<SignalInfo>();
                DataStartDate= new DateTime(2000, 1, 1);
            }
			catch (Exception ex)
			{
				ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
		/// <summary>
		/// Initializes a <see cref="StrategyInfo"/>.
		/// </summary>
		/// <param name="strategyRow">The DataRow holding a access database strategy record.</param>
		public StrategyInfo(DataRow strategyRow)
		{
			try
			{
				// Integer, boolean and date columns are read as nullable, so a DBNull value gives
				// the default instead of aborting the rest of the constructor.
				Id = strategyRow.Field<int?>("SystemId") ?? 0;
                SystemId = Id;

				Name = strategyRow.Field<string>("SystemName");
				ShortName = strategyRow.Field<string>("SystemShortName");
				FileName = strategyRow.Field<string>("SystemFile");
				Profile = FileName;
				Type = strategyRow.Field<string>("StrategyType");
				Optimized = strategyRow.Field<bool?>("Optimized") ?? false;
				MechanicalExits = strategyRow.Field<bool?>("MechanicalExits") ?? false;
				CustNum = strategyRow.Field<int?>("CustNum") ?? 0;
				CustomerOwned = strategyRow.Field<bool?>("CustomerOwned") ?? false;
				EvaluationPhase = strategyRow.Field<bool?>("EvaluationPhase") ?? false;
				Direction = strategyRow.Field<string>("Direction");
				Periodicity = strategyRow.Field<string>("Periodicity");
				RunListId = strategyRow.Field<int?>("RunListId") ?? 0;
				DataStartDate = strategyRow.Field<DateTime?>("DataStartDate") ?? new DateTime(2000, 1, 1);
				LastOrderDate = strategyRow.Field<DateTime?>("LastOrderDate") ?? default(DateTime);
				LastPositionDate = strategyRow.Field<DateTime?>("LastPositionDate") ?? default(DateTime);
				LastPublished = strategyRow.Field<DateTime?>("LastPublished") ?? default(DateTime);
				RunStatus = strategyRow.Field<string>("PublishingStatus");
				RunServer = strategyRow.Field<string>("RunServer");

				// Field<string> returns null for DBNull, which does not equal string.Empty, so a
				// null SystemFile keeps FileName null instead of deriving it from the name.
				if (FileName == string.Empty)
				{
					int dash = Name.IndexOf('-');
					if (dash >= 0)
					{
						FileName = Name.Substring(0, dash);
					}
					else
					{
						FileName = Name;
					}
				}
				Allocation = 1;

				OpeningOrders = new List<OrderInfo>();
				ClosingOrders = new List<OrderInfo>();
				OpenPositions = new List<PositionInfo>();
				Signals = new List<SignalInfo>();
			}
			catch (Exception ex)
			{
				ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
		/// <summary>
		/// Initializes a <see cref="StrategyInfo"/> from xml.
		/// </summary>
		/// <param name="xmlInfo">The xml to create a StrategyInfo from.</param>
		public StrategyInfo(String xmlInfo)
		{
			try
			{
				XmlDocument document = new XmlDocument();
				document.LoadXml(xmlInfo);
				XmlNode infoNode = document.SelectSingleNode("/StrategyInfo");

				// int.Parse throws on a non-numeric attribute, which skips every assignment after
				// it; the fallback "0" covers only a missing attribute.
				Id = int.Parse(VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@Id", "0"));
				Name = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@Name", "N/A");
				ShortName = string.Empty;
				CustNum = int.Parse(VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@CustNum", "0"));
				Direction = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@Direction", "Both");
				Periodicity = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@Periodicity", "Daily");
				SymbolList = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@SymbolList", string.Empty);
				RunListId = int.Parse(VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@SymbolListId", "0"));
				// With no SymbolList attribute, the run list id in text form stands in for the
				// list name, so a missing SymbolListId gives "0".
				if (SymbolList == string.Empty)
				{
					SymbolList = RunListId.ToString();
				}
				string startDt = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@DataStartDate", string.Empty);
				if (startDt != string.Empty)
				{
					// The date string is read through DateStringToUS, so its expected format
					// follows that helper.
					DataStartDate = VelnoMex.modDBUtils.DateStringToUS(startDt);
				}
				else
				{
					DataStartDate = new DateTime(2000, 1, 1);
				}
				
				// BaseListId defaults to RunListId when the attribute is absent, so it must be
				// read after RunListId.
				BaseListId = int.Parse(VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@BaseListId", RunListId.ToString()));
				Profile = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@Profile", "N/A");
				FileName = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@StrategyFile", string.Empty);
				if (FileName == string.Empty)
				{
					int dash = Name.IndexOf('-');
					if (dash >= 0)
					{
						FileName = Name.Substring(0, dash);
					}
					else
					{
						FileName = Name;
					}
				}
				string pipelist = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@SymbolsUsedInStrategyBlocks", string.Empty);
				if (pipelist != string.Empty)
				{
					// Splitting on both pipe and space with empty entries removed makes "AAPL|
					// MSFT||IBM" yield three symbols.
					string[] syms = pipelist.Split(new char[] { '|', ' ' }, StringSplitOptions.RemoveEmptyEntries);
					SymbolsUsedInBlocks = new List<string>(syms.Select((s) => { return s; }));
				}
				else
				{
					SymbolsUsedInBlocks = new List<string>();
				}

				Type = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@Type", "N/A");
				// Any value other than "0", including "false", counts as true.
				Optimized = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@Optimized", "0") != "0";
				MechanicalExits = VelnoMex.modXmlUtils.GetXMLValue(infoNode, "@MechanicalExits", "0") != "0";
				Allocation = 1;

				OpeningOrders = new List<OrderInfo>();
				ClosingOrders = new List<OrderInfo>();
				OpenPositions = new List<PositionInfo>();
				Signals = new List<SignalInfo>();
				RunStatus = "N/A";
			}
			catch (Exception ex)
			{
				ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}
		/// <summary>
		/// Copies the contents of a <see cref="StrategyInfo"/> object to another.
		/// </summary>
		/// <param name="strategyTo">Object to receive the copy.</param>
		/// <param name="baseInfoOnly">If true, the orders and positions are not copied.</param>
		public void CopyTo(StrategyInfo strategyTo, bool baseInfoOnly)
		{
			try
			{
				strategyTo.Id = Id;
				strategyTo.Name = Name;
				strategyTo.ShortName = ShortName;
				strategyTo.FileName = FileName;
				strategyTo.CustNum = CustNum;
				strategyTo.CustomerOwned = CustomerOwned;
				strategyTo.Type = Type;
				strategyTo.MechanicalExits = MechanicalExits;
				strategyTo.Optimized = Optimized;
				strategyTo.LastOrderDate = LastOrderDate;
				strategyTo.LastPositionDate = LastPositionDate;
				strategyTo.LastPublished = LastPublished;
				strategyTo.RunStatus = RunStatus;
				strategyTo.RunListId = RunListId;
				strategyTo.RunServer = RunServer;
				strategyTo.EvaluationPhase = EvaluationPhase;
				strategyTo.Periodicity = Periodicity;
				strategyTo.DataStartDate = DataStartDate;
				strategyTo.Direction = Direction;

				// Only the list instances are new; the order and position objects are shared with
				// the source. Signals, Allocation, SymbolList, Profile, BaseListId and
				// SymbolsUsedInBlocks are never copied.
				if (!baseInfoOnly)
				{
					// A null source list throws here, and the exception is only logged, leaving
					// strategyTo partly copied.
					strategyTo.OpeningOrders = new List<OrderInfo>(OpeningOrders.Count);
					foreach (OrderInfo order in OpeningOrders)
					{
						strategyTo.OpeningOrders.Add(order);
					}
					strategyTo.ClosingOrders = new List<OrderInfo>(ClosingOrders.Count);
					foreach (OrderInfo order in ClosingOrders)
					{
						strategyTo.ClosingOrders.Add(order);
					}
					strategyTo.OpenPositions = new List<PositionInfo>(OpenPositions.Count);
					foreach (PositionInfo position in OpenPositions)
					{
						strategyTo.OpenPositions.Add(position);
					}
				}
			}
			catch (Exception ex)
			{
				ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
			}
		}

        /// <summary>
        /// Indicates if the client owns the strategy.
        /// </summary>
        public bool CustomerOwned { get; set; }

        /// <summary>
        /// Indicates if the strategy is in an evaluation phase.
        /// </summary>
        public bool EvaluationPhase { get; set; }

        /// <summary>
        /// The timestamp of the last order in the .DPO file.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public DateTime LastOrderDate { get; set; }

        /// <summary>
        /// The timestamp of the last position in the .DPO file.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public DateTime LastPositionDate { get; set; }

        /// <summary>
        /// The publish list id of a component list linked to a Portfolio publish list.
        /// </summary>
        public int BaseListId { get; set; }

        /// <summary>
        /// The Id of the symbol list to run the strategy against for publishing.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public int RunListId { get; set; }

        /// <summary>
        /// The start date of the data used by the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public DateTime DataStartDate { get; set; }

        /// <summary>
        /// Indicates if the system is a real time strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public bool RealTime { get; set; }

        /// <summary>
        /// Returns the list of symbols associated with the run list id of the strategy
        /// or the hard-coded old style symbol list name.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public string SymbolList { get; set; }

        /// <summary>
        /// The signal type for the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public string Type { get; set; }

        /// <summary>
        /// Indicates if the system is optimized.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public bool Optimized { get; set; }

        /// <summary>
        /// Indicates if the system uses mechanical exits.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public bool MechanicalExits { get; set; }

        /// <summary>
        /// The market position direction of the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public string Direction { get; set; }

        /// <summary>
        /// The data periodicity of the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public string Periodicity { get; set; }

        /// <summary>
        /// The compression of the data for the strategy.
        /// </summary>
        /// <remarks>Auto Generated</remarks>
        [DataMember]
        public int Compression { get; set; }

        /// <summary>
        /// The name of the strategy file.
        /// </summary>
        public string FileName { get; set; }

        /// <summary>
        /// The custno of the owning CustXRef.
        /// </summary>
        public int CustNum { get; set; }
        /// <summary>
        /// The profile settings.
        /// </summary>
        public string Profile { get; set; }

        /// <summary>
        /// The list of symbols used in system blocks.
        /// </summary>
        public List<string> SymbolsUsedInBlocks { get; set; }

        /// <summary>
        /// Returns true if strategy is setup to use mechanical exits and is both not optimized and not mean reversion
        /// </summary>
        public bool Mechanical
        {
            get
            {
                // "MR" is compared exactly and case-sensitively, so any other spelling counts as
                // not mean reversion.
                return (MechanicalExits && !Optimized && Type != "MR");
            }
        }
		#endregion
		#region methods

		/// <summary>
		/// Returns a <see cref="string"/> that represents the current <see cref="StrategyInfo"/>.
		/// </summary>
		/// <returns>A <see cref="string"/> that represents the current <see cref="StrategyInfo"/>.</returns>
		public override string ToString()
		{
			try
			{
				return String.Format("Id={0},Name={1},Allocation={2}",
					Id, Name, Allocation);
			}
			catch (Exception ex)
			{
				ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
				return "";
			}
		}
		/// <summary>
		/// Returns a pipe (|) delimited string that represents the current <see cref="StrategyInfo"/>.
		/// </summary>
		/// <returns>A <see cref="string"/> that represents the current <see cref="StrategyInfo"/>.</returns>
		public string ToCSV()
		{
			try
			{
				// Fields are pipe-delimited, so a name containing '|' shifts the columns for any
				// reader that splits on it.
				return String.Format("{0}|{1}|{2}",
					Id, Name, Allocation);
			}
			catch (Exception ex)
			{
				ZenveLor.modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
				return "";
			}
		}

        #endregion
    }

    #endregion
}
