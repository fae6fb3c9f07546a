' Text layout flags combined with Or. Several members are aliases or sums, so LeftTop, Left and
' Top all read as 0.
Imports System.Runtime.InteropServices

<Guid("975C5661-FF7F-4229-B16F-9D6A42D9338E")>
Public Enum enuTextFormat
   enuTextFormatLeftTop = 0
   enuTextFormatLeftBottom = 8
   enuTextFormatLeft = 0
   enuTextFormatTop = 0
   enuTextFormatRightTop = 2
   ''' <summary>
   ''' RightBottom is Right (2) Or Bottom (8) = 10, and Center is HCenter (1) Or VCenter (4) = 5.
   ''' </summary>
   enuTextFormatRightBottom = 10
   enuTextFormatRight = 2
   enuTextFormatBottom = 8
   enuTextFormatHCenter = 1
   enuTextFormatVCenter = 4
   enuTextFormatCenter = 5
   enuTextFormatWordBreak = 16
   enuTextFormatSingleLine = 32
   enuTextFormatExpandTabs = 64
   enuTextFormatTabStop = 128
   enuTextFormatNoClip = 256
   enuTextFormatExternalLeading = 512
   enuTextFormatCalcRect = 1024
   enuTextFormatNoPrefix = 2048
   enuTextFormatPathEllipsis = 16384
   enuTextFormatEndEllipsis = 32768
   enuTextFormatWordEllipsis = 262144
End Enum
