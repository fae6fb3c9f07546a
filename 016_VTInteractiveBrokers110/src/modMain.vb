''' <summary>
''' Module members are shared, and Friend keeps these settings visible only inside this assembly.
''' </summary>
Module modMain
    Friend Const PROJECT_NAME = "Interactive Brokers Brokerage Library"
    Friend Const PROJECT_NAME_SHORT As String = "Interactive Brokers"
    Friend Const PROJECT_NAMESPACE As String = "VTInteractive Brokers110"
    ''' <summary>
    ''' Absolute path, so the key file must exist at exactly this location.
    ''' </summary>
    Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\InteractiveBrokers.snk"

    'a standard (static) instance of the en_US culture; gloablly used for conversions/compares
    ' so we globally have a known instance of the US culture, independently of the regional settings
    ' (which might be something other than country English national language, e.g. "German")
    ' as required.
    Friend ReadOnly goUSCulture As New System.Globalization.CultureInfo("en-US", False)

End Module
