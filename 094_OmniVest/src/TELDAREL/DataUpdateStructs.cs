/*
 * Carries market-data updates as WCF data contracts. Each DataFieldUpdate pairs an enuFieldId with
 * a boxed value, and SymbolDataFieldUpdates groups a list of them under one symbol. ScanDataField
 * holds a runtime type, a name, a short id and a value, and is not marked for serialization.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace TELDAREL
{
   [DataContractAttribute]
   public class DataFieldUpdate
   {
      [DataMemberAttribute]
      public enuFieldId Id;
      /// <summary>
      /// Because this is typed as object, the DataContractSerializer must know the concrete type of
      /// each value sent.
      /// </summary>
      [DataMemberAttribute]
      public object Value;

      public DataFieldUpdate(enuFieldId id, object value)
      {
         this.Id = id;
         this.Value = value;
      }
   }

   [DataContractAttribute]
   public class SymbolDataFieldUpdates
   {
      [DataMemberAttribute]
      public SymbolInfo Symbol;
      [DataMemberAttribute]
      public List<DataFieldUpdate> FieldUpdates;

      /// <summary>
      /// The capacity only presizes the list of updates; callers then add to FieldUpdates directly.
      /// </summary>
      public SymbolDataFieldUpdates(SymbolInfo symbol, int capacity)
      {
         this.Symbol = symbol;
         this.FieldUpdates = new List<DataFieldUpdate>(capacity);
      }
   }

   public class ScanDataField
   {
      public ScanDataField(Type type, string name, short id, object value)
      {
         this.Type = type;
         this.Name = name;
         this.Id = id;
         this.Value = value;
      }

      public Type Type { get; set; }
      public string Name { get; set; }
      public short Id { get; set; }
      public object Value { get; set; }
   }
}
