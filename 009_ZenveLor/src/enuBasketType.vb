' Basket weighting choice: EquallyWeighted is 1 and Individual is 2, while 0 is unnamed.
Imports System.Runtime.InteropServices
<Guid("3D4B9B0F-B920-4476-A9A8-EE96CACC3212")> _
Public Enum enuBasketType
    enuBasketTypeEquallyWeighted = 1
    enuBasketTypeIndividual
End Enum
