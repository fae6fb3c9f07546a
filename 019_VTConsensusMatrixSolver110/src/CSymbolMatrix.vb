' Holds one symbol string together with a long and a short CMatrix and two independent Boolean
' flags. Every getter returns its backing field inside a Try whose exception filter passes
' Marshal.GetExceptionPointers to FilterNativeException, while setters just store the value with
' no checks and no link between a matrix and its flag. Nothing here requires calls in any order.
Option Compare Binary
Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

Public Class CSymbolMatrix
  Private oLongMatrix As CMatrix
  Private oShortMatrix As CMatrix
  Private sSymbol As String
  Private bTrainedLong As Boolean
  Private bTrainedShort As Boolean

  Public Property LongMatrix As CMatrix
    Get
      Dim sNativeInfo As String = String.Empty
      ' The When filter runs before the stack unwinds, so the exception pointers still describe
      ' the original fault. If FilterNativeException returns False the exception propagates;
      ' otherwise it is logged with sNativeInfo and the getter falls through below.
      Try
        Return oLongMatrix
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
      ' This is reached only after a caught exception, so callers see Nothing, the same as an
      ' unset matrix.
      Return Nothing
    End Get
    Set(CO As CMatrix)
      ' This accepts Nothing and leaves TrainedLong unchanged.
      oLongMatrix = CO
    End Set
  End Property

  Public Property ShortMatrix As CMatrix
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Return oShortMatrix
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
      Return Nothing
    End Get
    Set(CO As CMatrix)
      oShortMatrix = CO
    End Set
  End Property

  Public Property Symbol As String
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Return sSymbol
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
      Return Nothing
    End Get
    Set(CO As String)
      sSymbol = CO
    End Set
  End Property

  Public Property TrainedLong As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Return bTrainedLong
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
      ' A caught fault reads as False, which a caller cannot tell apart from a stored False.
      Return False
    End Get
    Set(CO As Boolean)
      bTrainedLong = CO
    End Set
  End Property

  Public Property TrainedShort As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Return bTrainedShort
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
      Return False
    End Get
    Set(CO As Boolean)
      bTrainedShort = CO
    End Set
  End Property
End Class
