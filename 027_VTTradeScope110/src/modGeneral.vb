Friend Module modGeneral
    'General Members
    Friend goMouse As ZenveLor.INSMouse 'use this for mouse pointer

    ''' <summary>
    ''' Both names are bare file names with no folder part.
    ''' </summary>
    Public Const VBTRACETXTFILE As String = "TradeScope.txt"
    Public Const LOGFILE As String = "ot.log"

End Module
