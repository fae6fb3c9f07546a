''' <summary>
''' Describes the price to be used when simulating an order
''' </summary>
Public Enum enuFilledPriceType
    ''' <summary>
    ''' No explicit values: FilledWithClose is 0, so inserting a member renumbers every later one.
    ''' </summary>
    FilledWithClose
    FilledWithOpen
    FilledWithStop
    FilledWithLimit
End Enum
