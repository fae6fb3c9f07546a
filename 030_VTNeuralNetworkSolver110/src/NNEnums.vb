''' <summary>
''' Convergence precision of the network settings: the certainty is rounded to this many
''' decimals (CNeuralNetwork.Precision, 0 to 2, as the strategy finder varies it).
''' </summary>
Public Enum enuNNPrecision
    ePrecisionLow = 0
    ePrecisionMedium = 1
    ePrecisionHigh = 2
End Enum

''' <summary>
''' The part of the data set a sample row goes to, stored in the data table's Use column. Rows
''' with Use = 1 are the training rows that the statistics and grids read; 0 is unused.
''' </summary>
Public Enum enuValGenPart
    Training = 1
    Validation = 2
    Generalization = 3
End Enum
