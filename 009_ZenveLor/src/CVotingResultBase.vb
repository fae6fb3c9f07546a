' Abstract contract for reading and writing stored voting results for one instrument, identified
' by the read-only UniqueID, Symbol, Country, Exchange and SymbolType properties. Every load, save
' and delete is keyed by periodicity, compression, date and an item name. There is one Load/Save
' pair per value kind: Boolean, date, single, single array, TypeResult array and raw bytes.
' GetResult yields an instance for another instrument identity.
Option Strict Off
Option Explicit On

Public MustInherit Class CVotingResultBase
	
    Public MustOverride ReadOnly Property Country() As String

	Public MustOverride Sub DeleteAll()
	
	Public MustOverride Sub DeleteItem(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As DateTime, ByVal sItem As String)
	
    ''' <summary>
    ''' Declared as a plain abstract method; the class does not implement IDisposable, so a Using
    ''' block cannot call it and owners must call it explicitly.
    ''' </summary>
    Public MustOverride Sub Dispose()

    Public MustOverride ReadOnly Property Exchange() As String

    Public MustOverride Function GetResult(ByVal sUniqueId As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As CVotingResultBase

    ''' <summary>
    ''' Date and DateTime name the same type, so the mixed spellings across these members do not
    ''' change the key.
    ''' </summary>
    Public MustOverride Function LoadBoolean(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByRef bValue As Boolean) As Boolean
	
    Public MustOverride Function LoadDate(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByRef dValue As Date) As Boolean
	
    Public MustOverride Function LoadFloat(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByRef fValue As Single) As Boolean
	
    Public MustOverride Function LoadFloatArray(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByRef afValue() As Single) As Integer
	
    Public MustOverride Function LoadResults(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByRef atResults() As TypeResult) As Integer
	
    ''' <summary>
    ''' Unlike the other loaders, the bytes come back as the return value rather than through a
    ''' ByRef argument.
    ''' </summary>
    Public MustOverride Function LoadBinary(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As DateTime, ByVal sItem As String) As Byte()
	
    Public MustOverride Sub SaveBoolean(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As DateTime, ByVal sItem As String, ByVal bValue As Boolean)

    Public MustOverride Sub SaveDate(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As DateTime, ByVal sItem As String, ByVal dValue As DateTime)

    Public MustOverride Sub SaveFloat(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As DateTime, ByVal sItem As String, ByVal fValue As Single)

    Public MustOverride Sub SaveFloatArray(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As Date, ByVal sItem As String, ByRef afValue() As Single)

    ''' <summary>
    ''' The entry count travels separately from the array instead of coming from its bounds.
    ''' </summary>
    Public MustOverride Sub SaveResults(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As DateTime, ByVal sItem As String, ByVal nNumResults As Integer, ByRef atResults() As TypeResult)

    Public MustOverride Sub SaveBinary(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dDate As DateTime, ByVal sItem As String, ByVal abyData() As Byte)

    Public MustOverride ReadOnly Property Symbol() As String
	
    Public MustOverride ReadOnly Property SymbolType() As enuSymbolType

    Public MustOverride ReadOnly Property UniqueID() As String
End Class
