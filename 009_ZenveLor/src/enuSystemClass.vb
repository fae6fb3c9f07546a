' System classes numbered 0 (oscillator) through 4 (divergence), in declaration order.
Imports System.Runtime.InteropServices

<Guid("52A1969A-5396-4658-A8D4-19AF4EED47F8")>
Public Enum enuSystemClass
   enuSystemClassOscillator
   enuSystemClassMovingAverage
   enuSystemClassTrend
   enuSystemClassPattern
   enuSystemClassDivergence
End Enum
