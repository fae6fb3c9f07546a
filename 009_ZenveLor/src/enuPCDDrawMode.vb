' Pen drawing modes whose values 1 to 16 follow the Windows GDI binary raster-operation numbering,
' from Black to White.
Imports System
Imports System.Runtime.InteropServices


<Guid("95EE942F-BFAA-4B0A-ABC2-999D99AF6208")>
Public Enum enuPCDDrawMode
    enuDrawBlack = 1
    enuDrawNotMergePen = 2
    enuDrawMaskNotPen = 3
    enuDrawNotCopyPen = 4
    enuDrawMaskPenNot = 5
    enuDrawNot = 6
    ''' <summary>
    ''' Drawing with XorPen twice over the same pixels restores them.
    ''' </summary>
    enuDrawXorPen = 7
    enuDrawNotMaskPen = 8
    enuDrawMaskPen = 9
    enuDrawNotXorPen = 10
    enuDrawNop = 11
    enuDrawMergeNotPen = 12
    enuDrawCopyPen = 13
    enuDrawMergePenNot = 14
    enuDrawMergePen = 15
    enuDrawWhite = 16
End Enum
