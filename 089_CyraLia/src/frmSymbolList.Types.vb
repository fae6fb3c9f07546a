Option Strict Off
Option Explicit On

Partial Public Class frmSymbolList

    ''' <summary>The indent of an outline row: a group header, or a symbol under it.</summary>
    Private Enum enuOLLevels
        olLevelOne = 1
        olLevelTwo = 2
    End Enum

    ''' <summary>The future contracts the add-futures menu offers (its items' id numbers).</summary>
    Private Enum eContractType
        ctNextYear = 1
        ctSpecific = 3
        ctContinous = 5
        ctForexSpecific = 7
    End Enum

    ''' <summary>Set while symbols are being added; the group menu does nothing then.</summary>
    Private mbAdding As Boolean

End Class
