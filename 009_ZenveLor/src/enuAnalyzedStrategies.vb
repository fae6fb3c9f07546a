' None is 0, All is 1 and Specified is 2; TypeAnalyzeSettings.nAnalyzedStrategies stores this
' value.
Imports System.Runtime.InteropServices

<Guid("9F07FC76-5347-4B62-AAB6-5AE75D5FF0F7")> _
Public Enum enuAnalyzedStrategies    ' See also - enuTradingSystem.
    enuNone
    enuAll
    enuSpecified
End Enum
