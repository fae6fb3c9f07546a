Option Strict Off
Option Explicit On

Partial Public Class CGlobals

    ''' <summary>
    ''' How bad ticks are filtered from loaded bars (089's options dialog sets it, 084 CDP applies
    ''' it).
    ''' </summary>
    Public BadTicksFilter As ZenveLor.enuBadTicksFilter = ZenveLor.enuBadTicksFilter.enuDefault

    ''' <summary>
    ''' True when the login entitles the user to upload strategies (092's gateway connection sets
    ''' it; 084's strategy editor enables its upload button with it). Off until then.
    ''' </summary>
    Public EntitledForStrategyUpload As Boolean
End Class
