Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies a pass during a Neural Network run/analysis
''' </summary>
<Guid("DD84A2DE-8747-408E-9F29-86D3C2E265F3")>
Public Enum enuNeuralNetworkPass
    ''' <summary>
    ''' Numbered by position from 0; CollectDataInitialize, CollectData and CollectDataFinalize are
    ''' 1, 2 and 3.
    ''' </summary>
    enuAnalyze
    enuCollectDataInitialize
    enuCollectData
    enuCollectDataFinalize
    enuTrain
    enuTrainPerSymbol
End Enum
