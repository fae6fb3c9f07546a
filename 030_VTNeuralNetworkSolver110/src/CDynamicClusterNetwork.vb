' Holds plain per-instance state behind read/write properties: two CNeuralNetwork references,
' three DateTime stamps, an integer, a string and two Boolean flags. No member reads or changes
' another, so callers may set and read them in any order. Every getter wraps its return in a Try
' whose Catch is guarded by modOTError.FilterNativeException, which receives
' Marshal.GetExceptionPointers() while the exception is still being filtered. A matching exception
' is logged and the getter returns the type's default value. Setters store the value with no
' checks or logging.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CDynamicClusterNetwork
    ''' <summary>
    ''' Both network fields stay Nothing until the matching setter is called; nothing here creates
    ''' or disposes the networks.
    ''' </summary>
    Private oLongNeuralNetwork As CNeuralNetwork
    Private oShortNeuralNetwork As CNeuralNetwork
    ''' <summary>
    ''' The getter hands out the stored reference itself, so changes made through it affect the same
    ''' object this class holds.
    ''' </summary>
    Property LongNeuralNetwork() As CNeuralNetwork
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return oLongNeuralNetwork
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' The logged text is the managed stack trace followed by whatever sNativeInfo
                ' holds after the filter call.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
                ' Leaving through Exit Property returns Nothing to the caller.
                Exit Property
            End Try
        End Get
        Set(ByVal value As CNeuralNetwork)
            oLongNeuralNetwork = value
        End Set
    End Property
    Property ShortNeuralNetwork() As CNeuralNetwork
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return oShortNeuralNetwork
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
                Exit Property
            End Try
        End Get
        Set(ByVal value As CNeuralNetwork)
            oShortNeuralNetwork = value
        End Set
    End Property
    ''' <summary>
    ''' The three DateTime fields hold DateTime.MinValue until assigned.
    ''' </summary>
    Private dStartDataCollection As DateTime
    Property StartDataCollection() As DateTime
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return dStartDataCollection
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' There is no Exit Property here, so after logging, control reaches End Get and
                ' the getter returns DateTime.MinValue. The Integer, String and Boolean getters
                ' below behave the same way and return 0, Nothing and False.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As DateTime)
            dStartDataCollection = value
        End Set
    End Property
    Private dEndDataCollection As DateTime
    Property EndDataCollection() As DateTime
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return dEndDataCollection
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As DateTime)
            dEndDataCollection = value
        End Set
    End Property
    Private dEndAnalysis As DateTime
    Property EndAnalysis() As DateTime
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return dEndAnalysis
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As DateTime)
            dEndAnalysis = value
        End Set
    End Property
    Private nIndividual As Integer
    Property Individual() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return nIndividual
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            nIndividual = value
        End Set
    End Property
    ''' <summary>
    ''' Symbol holds Nothing until the setter runs.
    ''' </summary>
    Private sSymbol As String
    Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return sSymbol
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As String)
            sSymbol = value
        End Set
    End Property
    ''' <summary>
    ''' The two flags are independent of the network fields. Setting TrainedLong does not check or
    ''' touch LongNeuralNetwork, and the same holds for the short pair.
    ''' </summary>
    Private bTrainedLong As Boolean
    Property TrainedLong() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return bTrainedLong
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            bTrainedLong = value
        End Set
    End Property
    Private bTrainedShort As Boolean
    Property TrainedShort() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return bTrainedShort
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' Like the other setters, this assignment sits outside any Try, so a failure here is
            ' not logged by this class.
            bTrainedShort = value
        End Set
    End Property
End Class
