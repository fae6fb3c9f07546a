Imports ZenveLor

''' <summary>
''' Support and resistance lines of the CPR-M3 pattern set: the CyvoVio detector, flagged CPRM3 so
''' that its results and settings go with the CPR-M3 patterns.
''' </summary>
Public Class CPatternSupportResistance3
    Inherits CyvoVio.CPatternSupportResistance

    Public Sub New()
        CPRM3 = True
    End Sub

End Class
