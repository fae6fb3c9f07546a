' Declares a read-only Commodity string under its own COM identity.
Imports System.Runtime.InteropServices

<Guid("775775D6-F518-4ADB-8F5C-8C1F7C7B693F")> Public Interface IOTSeasonalityData
    ReadOnly Property Commodity() As String


End Interface
