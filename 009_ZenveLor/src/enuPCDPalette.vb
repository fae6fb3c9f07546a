' Colour slot indexes for chart elements, numbered without gaps from 0 (Price) to 30 (SysBlue), so
' a table holding every slot needs 31 entries.
Imports System.Runtime.InteropServices

<Guid("0C2460D9-1C09-4639-BDC1-36ECB341150A")>
Public Enum enuPCDPalette
    ''' <summary>
    ''' Zero selects the price colour, which is also what an unset value of this type gives.
    ''' </summary>
    enuPalPrice = 0
    enuPalVolume = 1
    enuPalScale = 2
    enuPalScaleText = 3
    enuPalBackground = 4
    enuPalGridlines = 5
    enuPalAsstlines = 6
    enuPalAsstbuytag = 7
    enuPalAsstselltag = 8
    enuPalOverlayplot = 9
    enuPalSysplot1 = 10
    enuPalSysplot2 = 11
    enuPalSysplot3 = 12
    enuPalSysplot4 = 13
    enuPalSysplot5 = 14
    enuPalBorder = 15
    enuPalSigLong = 16
    enuPalSigShort = 17
    enuPalSigExit = 18
    enuPalSidTxt = 19

    enuPalSidTxtSel = 20 'All variables must be in order from start to end

    ''' <summary>
    ''' PcdMarkBT takes 21, directly after SidTxtSel, which keeps the sequence unbroken.
    ''' </summary>
    enuPalPcdMarkBT = 21

    enuPalGraphText = 22
    enuPalGraphLine = 23
    enuPalGraphAlert = 24
    enuPalGraphEights = 25

    enuPalSysGenEntry = 26
    enuPalSysGenExit = 27
    enuPalSysConfirmEntry = 28
    enuPalSysConfirmExit = 29

    enuPalSysBlue = 30                  'used to overwrite sys blue with different colors
End Enum
