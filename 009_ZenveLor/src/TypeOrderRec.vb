' Records one order's signal-side and live-side entry and exit positions as record, TBO, index and
' mask values, plus execution state and direction flags.
Imports System.Runtime.InteropServices
<Guid("A1CA4E7C-247D-4BA6-B185-927D6D70EB62")> _
Public Structure TypeOrderRec
    Dim lSigEntryRec As Integer
    Dim lSigEntryTBO As Integer
    Dim nSigEntryMask As Integer
    Dim lSigEntrySigIndex As Integer

    Dim lSigExitRec As Integer
    Dim lSigExitTBO As Integer
    Dim lSigExitSigIndex As Integer
    Dim nSigExitMask As Integer

    Dim lEntryTBO As Integer
    Dim lEntrySigIndex As Integer
    Dim nEntryMask As Integer

    Dim lExitTBO As Integer
    Dim lExitSigIndex As Integer
    Dim nExitMask As Integer

    ' Set after an order becomes live
    Dim nEntryExecution As Integer

    ''' <summary>
    ''' VariantBool marshals as a 2-byte VARIANT_BOOL, where True is -1, not as a 4-byte BOOL.
    ''' </summary>
    <MarshalAs(UnmanagedType.VariantBool)> Dim bMechanical As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Dim bLong As Boolean
End Structure
