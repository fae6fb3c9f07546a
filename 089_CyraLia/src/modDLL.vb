''' <summary>
''' Declares user32 functions for getting and setting a window's parent or owner and for reading
''' system metrics, plus their index constants; window handles are passed as 32-bit Integer.
''' </summary>
Public Module modDLL
    Public Const GWL_HWNDPARENT As Integer = -8
    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal wNewWord As Integer) As Integer

    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Same -8 value as GWL_HWNDPARENT, declared without a type.
    ''' </summary>
    Public Const GWW_HWNDPARENT = (-8)

    Public Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer
    Public Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer
    Public Const SM_CXVSCROLL = 2
    Public Const SM_CYHSCROLL = 3
    Public Const SM_CXDLGFRAME = 7
    Public Const SM_CYDLGFRAME = 8
    Public Const SM_CYCAPTION = 4
    ''' <summary>
    ''' Equals SM_CYDLGFRAME's value, 8.
    ''' </summary>
    Public Const SM_CYFIXEDFRAME = 8
    Public Const SM_CXBORDER = 5
    Public Const SM_CYBORDER = 6
    Public Const SM_CYMENU = 15
    Public Const SM_CXFRAME = 32
    Public Const SM_CYFRAME = 33


End Module
