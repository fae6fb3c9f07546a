Partial Class frmSectorSelector
    Inherits VelnoMex.frmThrottleBase

End Class
