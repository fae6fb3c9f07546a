''' <summary>
''' Contains values to differentiate PairRatio date types
''' </summary>
Public Enum enuPairRatioDateType
    ''' <summary>
    ''' Values 0 to 3 are explicit; BacketestEnd is the zero default.
    ''' </summary>
    BacketestEnd = 0
    FloatDate = 1
    Current = 2
    Dynamic = 3
End Enum
