Imports System.Runtime.InteropServices
''' <summary>
''' All three text fields cross as BSTR; a field left as Nothing passes a null BSTR.
''' </summary>
<Guid("9C7F695E-1903-4882-B17E-688A662BE9B2")> _
Public Structure TypePatternInfo    ' Type implemented in OnUserLoadData Callback.
    <MarshalAs(UnmanagedType.BStr)> Dim sPattern As String      ' Unique name ID used in ProgID
    <MarshalAs(UnmanagedType.BStr)> Dim sShortName As String    ' Used on charts
    <MarshalAs(UnmanagedType.BStr)> Dim sDescription As String  ' Used in TODO lis tand reports
    Dim nDirection As enuPatternDirection      ' Bearish or Bullish
    Dim nStrength As enuPatternPower        ' Critical, Stronger or Strong or Average
    Dim dDate As Date
    Dim nBarsAgo As Integer
End Structure
