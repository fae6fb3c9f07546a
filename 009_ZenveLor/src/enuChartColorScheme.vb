Imports System.Runtime.InteropServices

' id's used in symover.mdb, table, ts_chartcolors, column, ID
<Guid("262CD8D8-BC58-4BE5-982E-0F486EF8B2E0")> _
Public Enum enuChartColorScheme
    enuChartColorSchemeCustom = 1
    enuChartColorSchemeNormal
    enuChartColorSchemeGrey
    enuChartColorSchemeReversed
    enuChartColorSchemeClasssicOT
    enuChartColorSchemeBlackWhite
    ''' <summary>
    ''' This alias shares value 6 with BlackWhite; when a scheme is added after it, move the alias
    ''' to the new last member.
    ''' </summary>
    enuChartColorLast = enuChartColorSchemeBlackWhite
End Enum
