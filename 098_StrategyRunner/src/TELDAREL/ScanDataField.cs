/*
 * Holds one scan data field: its .NET Type, name, short id and boxed value, all set by the
 * constructor and freely reassignable.
 */
using System;

namespace TELDAREL
{
    public class ScanDataField
    {
        public ScanDataField(Type type, string name, short id, object value)
        {
            Type = type;
            Name = name;
            Id = id;
            Value = value;
        }

        public Type Type { get; set; }

        public string Name { get; set; }

        public Int16 Id { get; set; }

        public object Value { get; set; }
    }
}
