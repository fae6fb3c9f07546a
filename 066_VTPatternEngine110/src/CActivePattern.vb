' Holds one detected pattern occurrence as a COM-visible record. SetInformation fills every field
' in one call from an assistant-info structure plus three caller-supplied values, and the public
' properties then read or overwrite each field independently. Each public getter wraps its field
' read in a Try whose Catch is entered only when ZenveLor.modOTError.FilterNativeException accepts
' the exception, which is then logged through LogError with the native info text. The Friend Term
' property skips this wrapping, and every setter stores its value unchanged. Selected is the one
' getter with a side effect: it clears the stored flag whenever the name, key or description is
' unset.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Represents a single instance of a pattern of any pattern/trade type in the VELVALIA Platform
''' </summary>
<Microsoft.VisualBasic.ComClass("4A88AF28-8B8D-43E6-9BF9-C80FE55550EF", "BC9EC1A6-92AC-4E4F-B661-829C5B06C148")> Public Class CActivePattern

#Region "Private Variables"
    ''' <summary>
    ''' Name, key and description stay Nothing until SetInformation or the matching setter assigns
    ''' them, and Selected treats any of them still being Nothing as unselected.
    ''' </summary>
    Private msPatternName As String
    Private msPatternKey As String
    Private msPatternDesc As String
    ''' <summary>
    ''' Start and end dates are copied from the assistant info, and nothing here checks that the
    ''' start falls on or before the end.
    ''' </summary>
    Private mdStartDate As Date
    Private mdEndDate As Date
    ''' <summary>
    ''' End record is taken from a separate SetInformation argument, unlike the end TBO below, which
    ''' comes from the assistant info.
    ''' </summary>
    Private mnEndRec As Integer
    Private mnEndTBO As Integer
    Private mfPriceLevel As Single
    Private mnStrength As ZenveLor.enuPatternPower
    Private mnDirection As ZenveLor.enuPatternDirection
    Private mnTerm As CPatternPlotManager.enuPatternTerm
    ''' <summary>
    ''' Index supplied by the caller of SetInformation and exposed through Pattern.
    ''' </summary>
    Private mnPattern As Integer
    ''' <summary>
    ''' Selection flag that the Selected getter can reset to False as a side effect of being read.
    ''' </summary>
    Private mbSelected As Boolean
    ''' <summary>
    ''' Plot handed in by SetInformation or the SystemPlot setter; it remains Nothing if neither has
    ''' set it.
    ''' </summary>
    Private moPlot As ZenveLor.CSystemPlotBase
#End Region

#Region "Loader Function"

    ''' <summary>
    ''' Loads all fourteen fields in one pass. Eleven come from tAssistantInfo, while nEndRec,
    ''' nPattern and bSelected come from the arguments. Any property set made afterwards overrides
    ''' the matching field on its own, and a second call replaces every field.
    ''' </summary>
    Friend Sub SetInformation(ByVal tAssistantInfo As CPatternPlotManager.TypeAssistantInfo, ByVal nEndRec As Integer, ByVal nPattern As Integer, ByVal bSelected As Boolean)
        msPatternName = tAssistantInfo.sPatternName
        msPatternKey = tAssistantInfo.sPatternKey
        msPatternDesc = tAssistantInfo.sPatternDesc
        mdStartDate = tAssistantInfo.dStartDate
        mdEndDate = tAssistantInfo.dEndDate
        mnEndRec = nEndRec
        mnEndTBO = tAssistantInfo.nEndTBO
        mfPriceLevel = tAssistantInfo.fPrice
        mnStrength = tAssistantInfo.nStrength
        mnDirection = tAssistantInfo.nDirection
        mnTerm = tAssistantInfo.nTerm
        mnPattern = nPattern
        mbSelected = bSelected
        moPlot = tAssistantInfo.oPlot
    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Returns the name of the pattern which this type represents
    ''' </summary>
    Public Property PatternName() As String
        Get
            Const sPROC As String = "Get PatternName"

            ' Filled by the filter with native exception text and appended to the log entry only
            ' if the Catch runs.
            Dim sEx As String = String.Empty

            ' If the filter returns False, the exception is not caught and propagates to the
            ' caller. If it returns True, the Catch logs it and the getter returns the type's
            ' default (Nothing, 0 or False), because the property name was never assigned.
            Try
                PatternName = msPatternName

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ' Err.Number and Err.Description are set by VB from the caught exception. The
                ' native info captured by the filter is appended after the managed stack trace
                ' under its own heading.
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As String)
            ' Setters assign directly, with no validation and no error wrapping.
            msPatternName = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the length bound key for this pattern
    ''' </summary>
    Public Property PatternKey() As String
        Get
            Const sPROC As String = "Get PatternKey"

            Dim sEx As String = String.Empty

            Try

                PatternKey = msPatternKey

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As String)
            msPatternKey = value
        End Set
    End Property
    ''' <summary>
    ''' Returns a user-friendly description of this pattern
    ''' </summary>
    Public Property PatternDescription() As String
        Get
            Const sPROC As String = "Get PatternDescription"

            Dim sEx As String = String.Empty

            Try

                PatternDescription = msPatternDesc

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As String)
            msPatternDesc = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the start date of this pattern
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Const sPROC As String = "Get StartDate"

            Dim sEx As String = String.Empty

            Try

                StartDate = mdStartDate

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As Date)
            mdStartDate = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the end date of this pattern
    ''' </summary>
    Public Property EndDate() As Date
        Get
            Const sPROC As String = "Get EndDate"

            Dim sEx As String = String.Empty

            Try

                EndDate = mdEndDate

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As Date)
            mdEndDate = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the end record for this pattern
    ''' </summary>
    Public Property EndRec() As Integer
        Get
            Const sPROC As String = "Get EndRec"

            Dim sEx As String = String.Empty

            Try

                EndRec = mnEndRec

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnEndRec = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the end TBO for this pattern
    ''' </summary>
    Public Property EndTBO() As Integer
        Get
            Const sPROC As String = "Get EndTBO"

            Dim sEx As String = String.Empty

            Try

                EndTBO = mnEndTBO

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnEndTBO = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the price level of this pattern
    ''' </summary>
    Public Property PriceLevel() As Single
        Get
            Const sPROC As String = "Get PriceLevel"

            Dim sEx As String = String.Empty

            Try

                PriceLevel = mfPriceLevel

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As Single)
            mfPriceLevel = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the strength of this pattern
    ''' </summary>
    Public Property Strength() As ZenveLor.enuPatternPower
        Get
            Const sPROC As String = "Get Strength"

            Dim sEx As String = String.Empty

            Try

                Strength = mnStrength

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As ZenveLor.enuPatternPower)
            mnStrength = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the direction of this pattern type
    ''' </summary>
    Public Property Direction() As ZenveLor.enuPatternDirection
        Get
            Const sPROC As String = "Get Direction"

            Dim sEx As String = String.Empty

            Try

                Direction = mnDirection

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As ZenveLor.enuPatternDirection)
            mnDirection = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the term of this pattern
    ''' </summary>
    Friend Property Term() As CPatternPlotManager.enuPatternTerm
        Get
            ' Being Friend, Term is reachable only inside this assembly and is left off the COM
            ' interface that ComClass generates from public members, so it has no logging wrapper
            ' like the others.
            Term = mnTerm

        End Get
        Set(ByVal value As CPatternPlotManager.enuPatternTerm)
            mnTerm = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the location of this pattern in the current pattern array
    ''' </summary>
    Public Property Pattern() As Integer
        Get
            Const sPROC As String = "Get Pattern"

            Dim sEx As String = String.Empty

            Try

                Pattern = mnPattern

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As Integer)
            mnPattern = value
        End Set
    End Property
    ''' <summary>
    ''' Returns whether or not this pattern type has been selected
    ''' </summary>
    Public Property Selected() As Boolean
        Get
            Const sPROC As String = "Get Selected"

            Dim sEx As String = String.Empty

            Try
                ' Or evaluates all three Is Nothing tests, and any unset string clears the stored
                ' flag itself, not just the returned value. For example, a new instance set with
                ' Selected = True but never passed through SetInformation reads False. It keeps
                ' reading False until all three strings are assigned and Selected is set to True
                ' again.
                If msPatternName Is Nothing Or msPatternKey Is Nothing Or msPatternDesc Is Nothing Then mbSelected = False
                Selected = mbSelected
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            mbSelected = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the VELVALIA System plot associated with this pattern type
    ''' </summary>
    Public Property SystemPlot() As ZenveLor.CSystemPlotBase
        Get
            Const sPROC As String = "Get SystemPlot"

            Dim sEx As String = String.Empty

            Try

                ' Returns whatever plot was last stored, or Nothing if none was ever given.
                SystemPlot = moPlot

            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers, sEx)

                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal value As ZenveLor.CSystemPlotBase)
            moPlot = value
        End Set
    End Property

#End Region


End Class
