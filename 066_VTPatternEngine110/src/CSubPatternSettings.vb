' Holds the settings for one sub-pattern: a code, a name and an ID string, plus an enabled flag, a
' pattern term and a display flag. The string properties are public, and the other three are
' visible only inside the assembly. Instances can be sorted through CompareTo, which checks the
' fields one after another, and copied through Clone. The string getters, CompareTo and Clone run
' inside a Try whose Catch fires only when FilterNativeException returns True for the current
' exception pointers; the Catch then hands the error to LogError with the sNativeInfo text added
' after the stack trace.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSubPatternSettings
    Implements IComparable
    Implements ICloneable

    ''' <summary>
    ''' The string fields start as empty strings, so CompareTo can call msPatternCode.CompareTo and
    ''' msName.CompareTo on a new instance before any setter has run.
    ''' </summary>
    Private msPatternCode As String = ""
    Private msName As String = ""
    Private msUniqueID As String = ""
    Private mbEnabled As Boolean
    Private mnPatternTerm As CPatternPlotManager.enuPatternTerm
    Private mbDisplayInFL As Boolean

    Public Property PatternCode() As String
        Get
            ' If the Catch runs, nothing is assigned to the property result, so the getter returns
            ' Nothing and does not rethrow.
            Dim sNativeInfo As String = String.Empty
            Try
                PatternCode = msPatternCode
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(BYVAL Value As String)
            msPatternCode = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Name = msName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(BYVAL Value As String)
            msName = Value
        End Set
    End Property

    Public Property UniqueID() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                UniqueID = msUniqueID
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(BYVAL Value As String)
            msUniqueID = Value
        End Set
    End Property

    ''' <summary>
    ''' Enabled, PatternTerm and DisplayInFL read and write their fields directly, without the
    ''' Try/Catch used by the public string getters.
    ''' </summary>
    Friend Property Enabled() As Boolean
        Get
            Enabled = mbEnabled
        End Get
        Set(BYVAL Value As Boolean)
            mbEnabled = Value
        End Set
    End Property

    Friend Property PatternTerm() As CPatternPlotManager.enuPatternTerm
        Get
            PatternTerm = mnPatternTerm
        End Get
        Set(BYVAL Value As CPatternPlotManager.enuPatternTerm)
            mnPatternTerm = Value
        End Set
    End Property

    Friend Property DisplayInFL() As Boolean
        Get
            DisplayInFL = mbDisplayInFL
        End Get
        Set(BYVAL Value As Boolean)
            mbDisplayInFL = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first non-zero result from PatternCode, Name, Enabled, PatternTerm and
    ''' DisplayInFL, checked in that order; if all five match, nothing is assigned and the result is
    ''' 0.
    ''' </summary>
    Public Function CompareTo(ByVal oObj As Object) As Integer Implements IComparable.CompareTo
        Dim sNativeInfo As String = String.Empty
        Try
            Dim lCompare As Integer
            Dim mySrc As CSubPatternSettings

            ' Any instance sorts after Nothing.
            If oObj Is Nothing Then
                CompareTo = 1
                Exit Function
            ElseIf Not TypeOf oObj Is CSubPatternSettings Then
                ' This exception is raised inside the Try, so it reaches the caller only when the
                ' exception filter returns False; otherwise it is logged and the function returns
                ' 0.
                Throw New ArgumentException("Invalid object to compare to: " & _
                                            oObj.GetType.ToString)
            End If

            mySrc = CType(oObj, CSubPatternSettings)

            ' Most sorting is done by ID.
            lCompare = Me.msPatternCode.CompareTo(mySrc.PatternCode)
            ' The pattern codes decide the order whenever they differ: "A1" against "B2" gives a
            ' negative value whatever the names hold. String.CompareTo compares using the current
            ' culture.
            If lCompare <> 0 Then
                CompareTo = lCompare
                Exit Function
            End If

            lCompare = Me.msName.CompareTo(mySrc.Name)
            If lCompare <> 0 Then
                CompareTo = lCompare
                Exit Function
            End If

            ' Boolean.CompareTo puts False before True, so a disabled setting sorts ahead of an
            ' enabled one with the same code and name.
            lCompare = Me.mbEnabled.CompareTo(mySrc.Enabled)
            If lCompare <> 0 Then
                CompareTo = lCompare
                Exit Function
            End If

            ' Enum values compare by their underlying numeric value.
            lCompare = Me.mnPatternTerm.CompareTo(mySrc.PatternTerm)
            If lCompare <> 0 Then
                CompareTo = lCompare
                Exit Function
            End If

            lCompare = Me.mbDisplayInFL.CompareTo(mySrc.DisplayInFL)
            If lCompare <> 0 Then
                CompareTo = lCompare
                Exit Function
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim sNativeInfo As String = String.Empty
        Try
            ' MemberwiseClone makes a shallow copy. Every field is a string, a Boolean or an enum,
            ' so setting a property on the copy leaves the original unchanged.
            Clone = Me.MemberwiseClone()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
