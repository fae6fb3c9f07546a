Imports System
Imports System.Runtime.InteropServices


''' <summary>
''' Specifies a type of import
''' </summary>
<Guid("95350B50-DBBB-42F5-8CBB-66E61B5E4C9B")>
Public Enum enuImportType
    enuImportInvalid = -1
    enuImportTypeExcel = 0
    enuImportTypeMDB = 1
    enuImportTypeText = 2
    ''' <summary>
    ''' This is the count of the real types 0 to 2; a new type takes 3 and this moves to 4.
    ''' </summary>
    NUMBER_IMPORT_TYPES = 3
End Enum
