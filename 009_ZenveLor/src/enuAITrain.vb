' Implicit numbering gives None 0, ResumeTraining 1 and Full 2.
Imports System.Runtime.InteropServices
<Guid("98008979-158B-43CA-859A-2EE9A186A59D")> _
Public Enum enuAITrain
    enuAITrainNone = 0
    enuAITrainResumeTraining
    enuAITrainFull
End Enum
