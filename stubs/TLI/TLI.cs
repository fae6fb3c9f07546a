// Stand-in for TypeLib Information (tlbinf32.dll), the COM library that reads COM type libraries
// (their coclasses and the interfaces each implements). There is no COM here, so no file holds a
// type library and none is registered: both lookups fail as the library fails for such a file,
// with its COM error codes. Only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace TLI
{
    [ProgId("TLI.TLIApplication")]
    public class TLIApplication
    {
        const int TYPE_E_CANTLOADLIBRARY = unchecked((int)0x80029C4A);
        const int TYPE_E_LIBNOTREGISTERED = unchecked((int)0x8002801D);

        public TypeLibInfo TypeLibInfoFromFile(string FileName)
        {
            throw new COMException("Error loading type library/DLL: " + FileName, TYPE_E_CANTLOADLIBRARY);
        }

        public TypeLibInfo TypeLibInfoFromRegistry(string TypeLibGUID, short MajorVersion, short MinorVersion, int LCID)
        {
            throw new COMException("Library not registered: " + TypeLibGUID, TYPE_E_LIBNOTREGISTERED);
        }
    }

    public class TypeLibInfo
    {
        public string GUID { get; } = Guid.Empty.ToString("B");
        public short MajorVersion { get; }
        public short MinorVersion { get; }
        public int LCID { get; }
        public CoClasses CoClasses { get; } = new CoClasses();
    }

    public class CoClasses : IEnumerable
    {
        readonly List<CoClassInfo> items = new List<CoClassInfo>();
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class CoClassInfo
    {
        public string Name { get; } = "";
        public string GUID { get; } = Guid.Empty.ToString("B");
        public Interfaces Interfaces { get; } = new Interfaces();
    }

    public class Interfaces : IEnumerable
    {
        readonly List<InterfaceInfo> items = new List<InterfaceInfo>();
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class InterfaceInfo
    {
        public string GUID { get; } = Guid.Empty.ToString("B");
    }
}
