' Describes a strategy for COM callers: its name, short name and type, its optimization, option
' and server-run flags, and its last-run, status and timeframe text.
Imports System.Runtime.InteropServices

<Guid("937F6DF4-25C0-4474-940C-F055B77482CC")> _
Public Structure TypeStrategyRecord
    <MarshalAs(UnmanagedType.BStr)> Dim sName As String
    <MarshalAs(UnmanagedType.BStr)> Dim sShortName As String
    <MarshalAs(UnmanagedType.BStr)> Dim sType As String
    ''' <summary>
    ''' These flags marshal as 2-byte VARIANT_BOOL, unlike the 4-byte BOOL fields in
    ''' TypeAnalyzeSettings.
    ''' </summary>
    <MarshalAs(UnmanagedType.VariantBool)> Dim bMechanicalExits As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Dim bNonOptimized As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Dim bDynOptimized As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Dim bUsesOptions As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Dim bRunOnServer As Boolean
    <MarshalAs(UnmanagedType.BStr)> Dim sLastRun As String
    <MarshalAs(UnmanagedType.BStr)> Dim sRunStatus As String
    <MarshalAs(UnmanagedType.BStr)> Dim sTimeframe As String
End Structure
