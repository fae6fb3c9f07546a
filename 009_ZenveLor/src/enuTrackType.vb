' What is tracked: votes (0), systems (1) or filters (2).
Imports System.Runtime.InteropServices

<Guid("793A455C-BE3E-44CA-9E8C-811E05952F8D")>
Public Enum enuTrackType
   enuTrackTypeVote
   enuTrackTypeSystem
   enuTrackTypeFilter
End Enum
