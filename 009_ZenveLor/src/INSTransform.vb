''' <summary>
''' Single callback that delivers four scaling multipliers together in one call.
''' </summary>
<System.Runtime.InteropServices.Guid("A37FC64B-F8A2-4821-AF63-C3C107ABAD83")> _
Public Interface INSTransform
	Sub MultiplierChanged(ByVal fHeightMultiplier As Single, ByVal fRadiusMultiplier As Single, ByVal fRoofColorMultiplier As Single, ByVal fBodyColorMultiplier As Single)
End Interface
