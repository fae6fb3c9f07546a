' One sort key: a compare field and whether it sorts ascending.
Imports System.Runtime.InteropServices

<Guid("B6285BAF-D070-4061-A9DF-2D32A94C7445")>
Public Structure typePortSimCompareField
   Dim nField As enuPortSimCompareField
   Dim bAscending As Boolean
End Structure
