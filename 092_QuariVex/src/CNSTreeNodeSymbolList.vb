' Tree node that wraps a symbol list, titles itself with the list's name, and offers a write-only
' text setter that logs the native exceptions it filters.
Imports ZenveLor
Imports VelnoMex
Public Class CNSTreeNodeSymbolList
    Inherits CNSTreeNodeBase

    Private moSymbolList As CSymbolList

    Public Sub New(ByVal oSymbolList As CSymbolList)
        Text = oSymbolList.ListName
        moSymbolList = oSymbolList
    End Sub

    Public ReadOnly Property SymbolList() As CSymbolList
        Get
            Return moSymbolList
        End Get
    End Property

    Public WriteOnly Property SetText() As String
        Set(value As String)
            Dim sNativeInfo As String = String.Empty
            Try
                Text = value & New String(" "c, 2000)
            Catch Ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & Environment.NewLine & Environment.NewLine & "NATIVE EXCEPTION INFO/STACK:" & Environment.NewLine & sNativeInfo, False)
            End Try
        End Set
    End Property

End Class
