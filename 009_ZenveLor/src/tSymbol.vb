Imports System.Runtime.InteropServices

''' <summary>
''' Field order sets the marshalled layout, so reordering or inserting fields changes it for COM
''' callers.
''' </summary>
<Guid("B55BB880-A5EE-48BA-8A42-095DD7DC4F00")>
Public Structure tSymbol
   ''' <summary>
   ''' Each string field crosses COM as a BSTR.
   ''' </summary>
   <MarshalAs(UnmanagedType.BStr)> Dim sSymbol As String                'the vtData symbol used as a database key
   <MarshalAs(UnmanagedType.BStr)> Dim sDisplaySymbol As String         'usually the same as sSymbol, but can be altered to suit
   <MarshalAs(UnmanagedType.BStr)> Dim sCountry As String               'the country.
   <MarshalAs(UnmanagedType.BStr)> Dim sExchange As String              'the exchange where the symbol trades.  (Vortex does not discriminate between listing exchanges and trading exchanges)
   ''' <summary>
   ''' The enum field marshals as its integer value.
   ''' </summary>
   Dim nSymbolType As enuSymbolType           'the type of the symbol
   <MarshalAs(UnmanagedType.BStr)> Dim sName As String                  'the name of the symbol
   <MarshalAs(UnmanagedType.BStr)> Dim sSector As String                'the sector where the symbol belongs (Stocks only)
   <MarshalAs(UnmanagedType.BStr)> Dim sGroup As String                 'the industry group where the symbol belongs  (Stocks only)
   <MarshalAs(UnmanagedType.BStr)> Dim sSubGroup As String              'the industry subgroup where the symbol belongs (Stocks only)
   <MarshalAs(UnmanagedType.BStr)> Dim sIndex As String                 'indication whether the symbol is included in a market index
End Structure
