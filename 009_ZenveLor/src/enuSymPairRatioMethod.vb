''' <summary>
''' Ratio methods for a symbol pair, numbered from 0.
''' </summary>
Public Enum enuSymPairRatioMethod
   PriceRatio
   BetaRatio
   Division
   ATRRatio
   SDRRatio
End Enum
