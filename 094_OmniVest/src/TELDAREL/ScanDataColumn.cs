/*
 * Describes one column of scan data as a WCF data contract and converts between its scan data type
 * enum and .NET types. SystemType is computed from Type on each read through the static forward
 * mapping, and SystemTypeToScanDataType maps the other way. Field and Intraday have no DataMember
 * attribute, so they are not serialized and hold their defaults on the receiving side.
 */
using System;
using System.Runtime.Serialization;

namespace TELDAREL
{
    #region ScanDataColumn
    [DataContract]
    public partial class ScanDataColumn
    {
        [DataMember]
        public enuScanDataType Type;

        [DataMember]
        public short Id;

        [DataMember]
        public string Name;

        [DataMember]
        public string Description;

        [DataMember]
        public string Category;

        [DataMember]
        public short DisplayOrder;

        [DataMember]
        public short DisplayWidth;

        public string Field;

        public bool Intraday;

        /// <summary>
        /// Recomputed from Type on every read; throws ArgumentOutOfRangeException for a Type value
        /// the mapping has no case for.
        /// </summary>
        public Type SystemType
        {
            get
            {
                return ScanDataTypeToSystemType(this.Type);
            }
        }
    }
    #endregion

    public partial class ScanDataColumn
    {
        #region Methods
        public static Type ScanDataTypeToSystemType(enuScanDataType scanType)
        {
            switch (scanType)
            {
                // Bit and Boolean both map to bool, so Bit does not survive a round trip: bool
                // maps back to Boolean.
                case enuScanDataType.Bit:
                    return typeof(bool);
                case enuScanDataType.Byte:
                    return typeof(byte);
                case enuScanDataType.Boolean:
                    return typeof(bool);
                case enuScanDataType.Int16:
                    return typeof(Int16);
                case enuScanDataType.Int32:
                    return typeof(Int32);
                case enuScanDataType.Int64:
                    return typeof(Int64);
                case enuScanDataType.Float:
                    return typeof(float);
                case enuScanDataType.Double:
                    return typeof(double);
                case enuScanDataType.Decimal:
                    return typeof(decimal);
                case enuScanDataType.String:
                    return typeof(string);
                case enuScanDataType.DateTime:
                    return typeof(DateTime);
                default:
                    // Any value without a case throws here.
                    throw new ArgumentOutOfRangeException("ScanDataType not recognized: " + scanType);
            }
        }

        /// <summary>
        /// Types are matched by exact equality, so a nullable type such as int? is not recognized
        /// and throws; a null argument reaches the else branch, where calling ToString on it throws
        /// NullReferenceException.
        /// </summary>
        public static enuScanDataType SystemTypeToScanDataType(Type systemType)
        {
            if (systemType == typeof(double))
                return enuScanDataType.Double;
            else if (systemType == typeof(float))
                return enuScanDataType.Float;
            else if (systemType == typeof(decimal))
                return enuScanDataType.Decimal;
            else if (systemType == typeof(Int16))
                return enuScanDataType.Int16;
            else if (systemType == typeof(Int32))
                return enuScanDataType.Int32;
            else if (systemType == typeof(Int64))
                return enuScanDataType.Int64;
            else if (systemType == typeof(string))
                return enuScanDataType.String;
            else if (systemType == typeof(byte))
                return enuScanDataType.Byte;
            else if (systemType == typeof(bool))
                return enuScanDataType.Boolean;
            else if (systemType == typeof(DateTime))
                return enuScanDataType.DateTime;
            else
                throw new ArgumentOutOfRangeException("System Type not recognized: " + systemType.ToString());
        }
        #endregion
    }
}
