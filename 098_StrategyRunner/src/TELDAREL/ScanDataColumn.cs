using System;
using System.Runtime.Serialization;

namespace TELDAREL
{
  #region Delarations

  /// <summary>
  /// A <see cref="ScanDataColumn"/> contains single column information.
  /// </summary>
  [DataContract]
  public class ScanDataColumn
  {
    #region Declarations

    /// <summary>
    /// The data type of the column.
    /// </summary>
    [DataMember]
    public enuScanDataType Type;

    /// <summary>
    /// The id of the column.
    /// </summary>
    [DataMember]
    public short Id;

    /// <summary>
    /// The name of the column.
    /// </summary>
    [DataMember]
    public string Name;

    /// <summary>
    /// The description of the column.
    /// </summary>
    [DataMember]
    public string Description;

    /// <summary>
    /// The category of the column.
    /// </summary>
    [DataMember]
    public string Category;

    /// <summary>
    /// The column order.
    /// </summary>
    [DataMember]
    public short DisplayOrder;

    /// <summary>
    /// The width of the column.
    /// </summary>
    [DataMember]
    public short DisplayWidth;

    /// <summary>
    /// The field the column refers to.
    /// </summary>
    public string Field;

    /// <summary>
    /// Intraday, like Field, is not a DataMember and is not sent to clients.
    /// </summary>
    public bool Intraday;
    #endregion

    /// <summary>
    /// Returns the System Type of the ScanDataType for the column.
    /// </summary>
    public Type SystemType
    {
      get { return ScanDataTypeToSystemType(Type); }
    }

    #region Static methods

    /// <summary>
    /// Returns the System.Type variant of the scan data type.
    /// </summary>
    /// <param name="scanType">ScanDataType</param>
    /// <returns>System.Type</returns>
    public static Type ScanDataTypeToSystemType(enuScanDataType scanType)
    {
      switch (scanType)
      {
        // Bit and Boolean both map to System.Boolean, so a round trip through
        // SystemTypeToScanDataType turns Bit into Boolean.
        case enuScanDataType.Bit:
          return typeof(System.Boolean);
        case enuScanDataType.Byte:
          return typeof(System.Byte);
        case enuScanDataType.Boolean:
          return typeof(System.Boolean);
        case enuScanDataType.Int16:
          return typeof(System.Int16);
        case enuScanDataType.Int32:
          return typeof(System.Int32);
        case enuScanDataType.Int64:
          return typeof(System.Int64);
        case enuScanDataType.Float:
          return typeof(System.Single);
        case enuScanDataType.Double:
          return typeof(System.Double);
        case enuScanDataType.Decimal:
          return typeof(System.Decimal);
        case enuScanDataType.String:
          return typeof(System.String);
        case enuScanDataType.DateTime:
          return typeof(System.DateTime);
        default:
          // Any value without a case here throws.
          throw new System.ArgumentOutOfRangeException("ScanDataType not recognized: " + scanType);
      }
    }

    /// <summary>
    /// Turns a System.Type into a ScanDataType.
    /// </summary>
    /// <param name="systemType">The System Type to convert.</param>
    /// <returns>A ScanDataType.</returns>
    public static enuScanDataType SystemTypeToScanDataType(System.Type systemType)
    {
      // The comparison is on exact type identity; nullable types such as int? and derived types do
      // not match and fall through to the exception.
      if (systemType == typeof(System.Double))
      {
        return enuScanDataType.Double;
      }
      else if (systemType == typeof(System.Single))
      {
        return enuScanDataType.Float;
      }
      else if (systemType == typeof(System.Decimal))
      {
        return enuScanDataType.Decimal;
      }
      else if (systemType == typeof(System.Int16))
      {
        return enuScanDataType.Int16;
      }
      else if (systemType == typeof(System.Int32))
      {
        return enuScanDataType.Int32;
      }
      else if (systemType == typeof(System.Int64))
      {
        return enuScanDataType.Int64;
      }
      else if (systemType == typeof(System.String))
      {
        return enuScanDataType.String;
      }
      else if (systemType == typeof(System.Byte))
      {
        return enuScanDataType.Byte;
      }
      else if (systemType == typeof(System.Boolean))
      {
        return enuScanDataType.Boolean;
      }
      else if (systemType == typeof(System.DateTime))
      {
        return enuScanDataType.DateTime;
      }
      else
      {
        // A null systemType throws NullReferenceException here instead of the intended
        // ArgumentOutOfRangeException.
        throw new System.ArgumentOutOfRangeException("System Type not recognized: " + systemType.ToString());
      }
    }

    #endregion

  }

  #endregion

}
