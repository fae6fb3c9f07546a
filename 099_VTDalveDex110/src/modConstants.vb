Option Explicit On

''' <summary>
''' a collection of useful constants for quick access
''' </summary>
Friend Module modConstants

    ''' <summary>
    ''' Fixed en-US culture, so numbers and dates format the same whatever the machine's regional
    ''' settings.
    ''' </summary>
    Friend ReadOnly goUSCulture As New Globalization.CultureInfo("en-US")

End Module
