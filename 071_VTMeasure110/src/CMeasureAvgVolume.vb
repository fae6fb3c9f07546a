''' <summary>
''' The full scale of the average volume measurement, which the average volume*price measurement
''' builds on. Volume measurements divide by the same 3 on every bar period, as the volume change
''' measurement does.
''' </summary>
Friend NotInheritable Class CMeasureAvgVolume

    Friend Shared Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
        Return 3.0!
    End Function

End Class
