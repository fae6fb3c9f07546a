/*
 * Defines the data shapes shared with the analytics service. A data-type enum and column
 * description map to .NET types, and a generic IAsyncResult holds a finished value and signals
 * waiters. Symbol records carry field updates, and periodicity/compression pairs can be keyed and
 * sorted. Most constructors and helpers wrap their work in try/catch, log through
 * modOTError.LogError and carry on, so a failure shows up as a null or default value rather than
 * an exception.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.CodeDom.Compiler;
using ZenveLor;
using TELDAREL;
using TELDAREL.AnalyticsServer;

namespace TELDAREL
{
	/// <summary>
	/// No member has the value 0, so a default-initialised enuDataType matches no case in
	/// DataTypeToSystemType and gives null there, just as Unknown does.
	/// </summary>
	public enum enuDataType : int
	{
		Unknown = -1,
		Bit = 1,
		Byte = 2,
		Boolean = 3,
		Int16 = 4,
		Int32 = 5,
		Int64 = 6,
		Float = 7,
		Double = 8,
		Decimal = 9,
		String = 10,
		DateTime = 11,
	}

	[DataContract]
	public class TELDARELDataColumn
	{
		[DataMember] public enuDataType Type;
		[DataMember] public short Id;
		[DataMember] public string Name;
		[DataMember] public string Description;
		[DataMember] public string Category;
		[DataMember] public short DisplayOrder;
		[DataMember] public short DisplayWidth;

		/// <summary>
		/// Field and Intraday have no DataMember, so they are not serialized; a column received
		/// over the wire has null and false here.
		/// </summary>
		public string Field;
		public bool Intraday;

		public TELDARELDataColumn(enuDataType type, short id, string name, string description, string category)
		{
			try
			{
				Type = type;
				Id = id;
				Name = name;
				Description = description;
				Category = category;
			}
			catch (Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
			}
		}

		/// <summary>
		/// Worked out again on each read from Type, so it is null whenever Type is Unknown or
		/// outside the enum.
		/// </summary>
		public Type SystemType
		{
			get
			{
				return DataTypeToSystemType(Type);
			}
		}

		/// <summary>
		/// Bit and Boolean both map to bool, so a round trip through SystemTypeToDataType turns Bit
		/// into Boolean. Unknown hits the default branch, which is caught here, logged,
		/// and yields null rather than an exception.
		/// </summary>
		public static Type DataTypeToSystemType(enuDataType scanType)
		{
			try
			{
				switch (scanType)
				{
					case enuDataType.Bit: { return typeof(bool); }
					case enuDataType.Byte: { return typeof(byte); }
					case enuDataType.Boolean: { return typeof(bool); }
					case enuDataType.Int16: { return typeof(short); }
					case enuDataType.Int32: { return typeof(int); }
					case enuDataType.Int64: { return typeof(long); }
					case enuDataType.Float: { return typeof(float); }
					case enuDataType.Double: { return typeof(double); }
					case enuDataType.Decimal: { return typeof(decimal); }
					case enuDataType.String: { return typeof(string); }
					case enuDataType.DateTime: { return typeof(DateTime); }
					default: { throw new System.ArgumentOutOfRangeException("DataType not recognized: " + scanType); }
				}
			}
			catch (Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
				return null;
			}
		}

		/// <summary>
		/// Exact type matches are checked in order, and bool always maps to Boolean, never Bit. Any
		/// unlisted type, such as char or uint, throws ArgumentOutOfRangeException, which this
		/// method does not catch.
		/// </summary>
		public static enuDataType SystemTypeToDataType(Type systemType)
		{
			if (systemType == typeof(double)) return enuDataType.Double;
			if (systemType == typeof(float)) return enuDataType.Float;
			if (systemType == typeof(decimal)) return enuDataType.Decimal;
			if (systemType == typeof(Int16)) return enuDataType.Int16;
			if (systemType == typeof(Int32)) return enuDataType.Int32;
			if (systemType == typeof(Int64)) return enuDataType.Int64;
			if (systemType == typeof(string)) return enuDataType.String;
			if (systemType == typeof(byte)) return enuDataType.Byte;
			if (systemType == typeof(bool)) return enuDataType.Boolean;
			if (systemType == typeof(DateTime)) return enuDataType.DateTime;
			throw new System.ArgumentOutOfRangeException("System Type not recognized: " + systemType.ToString());
		}
	}

	[DataContract]
	public class TELDARELAsyncResult<T> : IAsyncResult
	{
		/// <summary>
		/// Each lock wait is capped at this many milliseconds; if it runs out, ReaderWriterLock
		/// throws, and the AsyncWaitHandle and IsCompleted getters pass that exception on to the
		/// caller.
		/// </summary>
		private const Int32 LOCK_TIMEOUT  = 30000;

		private T moData;
		private object moState;
		private AsyncCallback moCallback;
		private bool mbCompleted;
		private System.Threading.ManualResetEvent moWaitHandle;

		/// <summary>
		/// Guards mbCompleted and moWaitHandle together, so a reader never sees the flag set while
		/// the handle is still unsignalled.
		/// </summary>
		private System.Threading.ReaderWriterLock moSyncLock;

		public TELDARELAsyncResult(T oData, object oState, AsyncCallback oCallback)
		{
			try
			{
				this.moData = oData;
				this.moState = oState;
				this.moCallback = oCallback;

				this.moSyncLock = new System.Threading.ReaderWriterLock();
				// The handle and flag are created under the writer lock, so any read through the
				// getters waits until both exist.
				this.moSyncLock.AcquireWriterLock(LOCK_TIMEOUT);
				try
				{
					this.moWaitHandle = new System.Threading.ManualResetEvent(false);
					this.mbCompleted = false;
				}
				finally
				{
					this.moSyncLock.ReleaseWriterLock();
				}
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
			}
		}

		[DataMember]
		public object AsyncState
		{
			get { return this.moState; }
		}

		[DataMember]
		public System.Threading.WaitHandle AsyncWaitHandle
		{
			get
			{
				this.moSyncLock.AcquireReaderLock(LOCK_TIMEOUT);
				try
				{
					return this.moWaitHandle;
				}
				finally
				{
					this.moSyncLock.ReleaseReaderLock();
				}
			}
		}

		public bool IsCompleted
		{
			get
			{
				this.moSyncLock.AcquireReaderLock(LOCK_TIMEOUT);
				try
				{
					return this.mbCompleted;
				}
				finally
				{
					this.moSyncLock.ReleaseReaderLock();
				}
			}
		}

		/// <summary>
		/// This plain auto-property sits outside the lock and stays false unless the creator sets
		/// it.
		/// </summary>
		public bool CompletedSynchronously
		{
			get; set;
		}

		[DataMember]
		public T Data
		{
			get { return this.moData; }
		}

		/// <summary>
		/// Sets the flag and the handle together under the writer lock. The handle is a
		/// ManualResetEvent, so it stays signalled for every waiter.
		/// </summary>
		public void SignalCompletion()
		{
			try
			{
				this.moSyncLock.AcquireWriterLock(LOCK_TIMEOUT);
				try
				{
					this.mbCompleted = true;
					this.moWaitHandle.Set();
				}
				finally
				{
					this.moSyncLock.ReleaseWriterLock();
				}
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
			}
		}

		/// <summary>
		/// Runs the callback on the calling thread with this object as its argument.
		/// SignalCompletion should run first, so a callback that reads IsCompleted or waits on
		/// AsyncWaitHandle finds the operation finished. Anything the callback throws is logged and
		/// swallowed.
		/// </summary>
		public void InvokeCallback()
		{
			try
			{
				if(this.moCallback != null)
				{
					this.moCallback(this);
				}
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
			}
		}
	}

	[DataContract]
	public class ExtendedSymbolInfo
	{
		[DataMember] public List<TELDARELDataFieldUpdate> Fields;
		[DataMember] public string Symbol;
		[DataMember] public string Country;
		[DataMember] public string Exchange;
		[DataMember] public char Type;

		public ExtendedSymbolInfo(string symbol, string country, string exchange, char type, int fieldsCapacity)
		{
			try
			{
				this.Symbol = symbol;
				this.Country = country;
				this.Exchange = exchange;
				this.Type = type;
				// fieldsCapacity only sets the starting capacity. A negative value makes the List
				// constructor throw, which is logged, and Fields stays null while the other
				// members are already set.
				this.Fields = new List<TELDARELDataFieldUpdate>(fieldsCapacity);
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
			}
		}
	}

	[DataContract]
	public class TimeframeInfo : IComparable
	{
		[DataMember] public int Periodicity;
		[DataMember] public int Compression;

		public TimeframeInfo(int periodicity, int compression)
		{
			try
			{
				this.Periodicity = periodicity;
				this.Compression = compression;
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
			}
		}

		/// <summary>
		/// Joins both numbers with a semicolon, e.g. periodicity 1 and compression 5 give "1;5", so
		/// two timeframes share a key only when both values match.
		/// </summary>
		public string Key
		{
			get
			{
				return Periodicity.ToString() + ";" + Compression.ToString();
			}
		}

		public override string ToString()
		{
			try
			{
				return string.Format("{0}/{1}", this.Periodicity, this.Compression);
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
				return "";
			}
		}

		/// <summary>
		/// Orders by Periodicity first, then Compression. For example, (1,5) against (1,10) ties on
		/// periodicity, and then 5 &lt; 10 gives a negative result. If obj is null or not a
		/// TimeframeInfo, the exception is logged and 0 is returned, so it counts as equal.
		/// </summary>
		public int CompareTo(object obj)
		{
			try
			{
				TimeframeInfo oTimeframeInfo = (TimeframeInfo)obj;
				int nRetVal = this.Periodicity.CompareTo(oTimeframeInfo.Periodicity);
				if(nRetVal != 0) return nRetVal;

				nRetVal = this.Compression.CompareTo(oTimeframeInfo.Compression);
				if(nRetVal != 0) return nRetVal;

				return 0;
			}
			catch(Exception objException)
			{
				modOTError.LogError(objException, objException.GetHashCode(), objException.Message, objException.StackTrace, true);
				return 0;
			}
		}
	}
}
