''' <summary>
''' Shared delegate types: subs that take nothing, one value, or a periodicity with a Short
''' compression, and functions that return a Boolean, String or Single.
''' </summary>
Public Module modDelegates
   Public Delegate Sub DelegateThreadSynchSub()
   Public Delegate Sub DelegateThreadSynchSubBoolean(bValue As Boolean)

   Public Delegate Sub DelegateThreadSynchSubInteger(nValue As Integer)
   Public Delegate Sub DelegateThreadSynchSubPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
   Public Delegate Sub DelegateThreadSynchSubSingle(fValue As Single)
   Public Delegate Sub DelegateThreadSynchSubString(sValue As String)
   Public Delegate Function DelegateGetBoolean() As Boolean
   Public Delegate Function DelegateGetString() As String
   Public Delegate Function DelegateGetSingle() As Single
End Module
