Imports System.Runtime.InteropServices

<Guid("B54A6DA4-2EC6-4D19-BF59-A9B7CACE3735")> _
Public Enum enuDataChangedType
    ''' <summary>
    ''' Numbering starts at 1, so enuRTData_StatusChangedPC is 5.
    ''' </summary>
    enuRTData_SeizeDPUsage = 1
    enuRTData_DPChanged
    enuRTData_ReduceBarsPC
    enuRTData_StatusChanged
    enuRTData_StatusChangedPC
    ' What a data object tells its subscribers (004 CRTData sends, CAnalyze and CRTData receive).
    DataChangedTypeSymbol
    DataChangedTypeShiftOnly
    NetChange
    DataInitialised
    lDataTypeReload
    lDataTypeConnection
    lDataTypeDestroyed
    Reset
    SymbolRenamed
    NewBar
    NewLastBar
    LastBarUpdate
    Edit
    EditComplete
    RecordAdd
    RecordAddComplete
    NewRecord
End Enum
