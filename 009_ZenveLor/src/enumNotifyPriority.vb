' Notification priorities numbered from 0; Highest2 (2) comes before Highest1 (3) numerically.
Imports System.Runtime.InteropServices

<Guid("B6644B20-0F59-4A34-ACF9-10E638A6C801")>
Public Enum enumNotifyPriority
   enuLowest
   enuMedium
   enuHighest2
   enuHighest1
End Enum
