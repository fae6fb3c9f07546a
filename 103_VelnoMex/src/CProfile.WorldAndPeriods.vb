' Shared helpers for bar periods (a periodicity plus a compression) and for checking new profile
' names, alongside a few IWorld members of CProfile. Period lookups read the globals goVote,
' goIDataServer and goTradePeriodMgr, and fall back to a one-minute base or False when these are
' not set. GetDefaultTP builds on GetBasePeriodicity, while GetPeriodVB6 and GetPeriodDescription
' build on GetPeriod. Every member wraps its body in the same exception filter: when the filter
' accepts an exception, it is logged and the member returns its type's default value.
Option Strict Off
Option Explicit On


Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modAppUtils
Imports ZenveLor.modSystemSettings
Imports ZenveLor.modEnumerations
Imports ZenveLor.modTypeDefs
Imports ZenveLor.modMain
Imports ZenveLor.modProfileConfig

Imports System.IO
Imports System.Runtime.InteropServices


Partial Public Class CProfile
    Implements IDisposable
    Implements IWorld

#Region "IWorld Functions"

    Public Function DataLastBar(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date Implements IWorld.DataLastBar
        Dim sEMsg As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            '*** Unhandled errors come here...
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)
        End Try
    End Function
#End Region

#Region "Public properties and functions for MD-US"
    ''' <summary>
    ''' Returns its results through the ByRef arguments. When goVote is Nothing or holds no matching
    ''' period, the caller gets a one-minute base with empty parameters.
    ''' </summary>
    Public Shared Sub GetBasePeriodicity(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef nBasePeriodicity As enuPeriodicity, ByRef nBaseCompression As Short, ByRef sParameters As String)
        Dim sEMsg As String = String.Empty
        Dim oPeriod As CPeriod

        Try
            ' Defaults are set first so that every early Exit Sub, and the logged-error path,
            ' leaves the outputs defined.
            sParameters = String.Empty
            nBasePeriodicity = enuPeriodicity.enuPeriodMinutes
            nBaseCompression = 1

            If goVote Is Nothing Then Exit Sub

            ' This is a linear scan, and the first entry matching both periodicity and compression
            ' wins, so later duplicates are never seen.
            For i As Integer = 0 To goVote.NumPeriods - 1
                If nPeriodicity = goVote(i).Periodicity AndAlso nCompression = goVote(i).Compression Then
                    oPeriod = goVote(i)
                    Exit For
                End If
            Next

            If oPeriod Is Nothing Then Exit Sub

            ' A tick base always reports compression 1, whatever BaseCompression holds. For
            ' example, a stored base of Ticks with compression 5 comes back as Ticks/1.
            If oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodTicks Then
                nBasePeriodicity = enuPeriodicity.enuPeriodTicks
                nBaseCompression = 1
            Else
                nBasePeriodicity = oPeriod.BasePeriodicity
                nBaseCompression = oPeriod.BaseCompression
            End If

            sParameters = oPeriod.Parameters

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)

        End Try
    End Sub

    ''' <summary>
    ''' This method is only used from VB60!
    ''' Use CProfile.GetPeriod() instead directly.
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Use static period of CProfile directly. This method is only used from VB60!")>
    Public Function GetPeriodVB6(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CPeriod
        Dim sEMsg As String = String.Empty

        Try
            ' If GetPeriod logs an error, it returns Nothing, and this method passes that on.
            GetPeriodVB6 = GetPeriod(nPeriodicity, nCompression)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)

        End Try
    End Function

    Public Shared Function GetPeriod(nPeriodicity As enuPeriodicity, nCompression As Short) As CPeriod
        Dim sEMsg As String = String.Empty

        Try
            ' Without a data server, a period is built on the spot with the same one-minute base
            ' and empty parameters that GetBasePeriodicity uses as its default.
            If goIDataServer Is Nothing Then
                Return New CPeriod(nPeriodicity, nCompression, enuPeriodicity.enuPeriodMinutes, 1, String.Empty)
            End If

            ' If a filtered exception is logged below, the function falls through and returns
            ' Nothing.
            Return goIDataServer.Period(nPeriodicity, nCompression)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)

        End Try
    End Function

    Public Shared Function PeriodExists(nPeriodicity As enuPeriodicity, nCompression As Short) As Boolean
        Dim sEMsg As String = String.Empty

        Try
            ' With no data server nothing counts as loaded, and a logged exception also ends in
            ' the Boolean default, False.
            If goIDataServer Is Nothing Then Return False

            Return goIDataServer.PCLoadedEx(nPeriodicity, nCompression)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)

        End Try
    End Function

    Public Shared Function GetPeriodDescription(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As String
        Dim sEMsg As String = String.Empty

        Try
            ' If GetPeriod has logged an error and returned Nothing, reading Description raises a
            ' new exception. That exception goes through this method's own filter.
            GetPeriodDescription = GetPeriod(nPeriodicity, nCompression).Description

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)

        End Try

    End Function

    Public Shared Function GetDefaultTP(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As ZenveLor.INSTradePeriodPC
        Dim sEMsg As String = String.Empty
        Dim nBasePeriodicity As ZenveLor.enuPeriodicity
        Dim nBaseCompression As Short

        Try
            ' Time-based periods act as their own base. Other periods are mapped through goVote,
            ' so a period missing from goVote falls back to the trade period for minutes/1.
            If CPeriod.IsTimeBased(nPeriodicity) Then
                nBasePeriodicity = nPeriodicity
                nBaseCompression = nCompression
            Else
                ' Passing Nothing for the ByRef sParameters makes VB use a temporary, so the
                ' parameter string is thrown away.
                GetBasePeriodicity(nPeriodicity, nCompression, nBasePeriodicity, nBaseCompression, Nothing)
            End If

            Return goTradePeriodMgr(nBasePeriodicity, nBaseCompression)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)

        End Try
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and the first one that fails shows a message box and
    ''' returns False. A Nothing name makes .Length throw, which is handled by the filter below.
    ''' </summary>
    Public Shared Function ValidateProfileName(sProfileName As String) As Boolean
        Dim sEMsg As String = String.Empty
        Dim nInvalidFileNameChars() As Char
        Dim sInvalidChars As String
        Dim i As Integer, j As Integer

        Try
            '*** No empty strings!
            If sProfileName.Length = 0 Then
                MsgBox(TL("Please enter a profile name."), MsgBoxStyle.Exclamation, TL("Invalid profile name"))
                Return False
            End If

            '*** Not longer than the maximum length!
            If sProfileName.Length > MAX_PROFILE_LEN Then
                MsgBox(TL("The profile name is too long. The maximum length is %1 characters.", MAX_PROFILE_LEN), MsgBoxStyle.Exclamation, TL("Invalid profile name"))
                Return False
            End If

            '*** No leading underscores!
            If sProfileName.StartsWith("_") Then
                MsgBox(TL("Profile you create cannot begine with an '_' character!"), MsgBoxStyle.Exclamation, TL("Invalid profile name"))
                Return False
            End If

            '*** Can't copy over a profile.
            If File.Exists(AppPath() & "\PROFILES\" & sProfileName & ".vtp") Then
                MsgBox(TL("A profile by that name already exists. Please select a different profile name."), MsgBoxStyle.Exclamation, TL("Profile already exists!"))
                Return False
            End If

            '*** File Name specific checks...
            nInvalidFileNameChars = Path.GetInvalidFileNameChars

            ' As soon as any invalid file-name character is found, the message lists every invalid
            ' character, not just the one that was found.
            For i = 0 To nInvalidFileNameChars.Length - 1
                If sProfileName.Contains(nInvalidFileNameChars(i)) Then
                    sInvalidChars = ""
                    For j = 0 To nInvalidFileNameChars.Length - 1
                        ' Control characters are left out of the list because they cannot be shown
                        ' in the message. Each remaining character is followed by a space.
                        If Char.IsControl(nInvalidFileNameChars(j)) = False Then sInvalidChars = sInvalidChars & nInvalidFileNameChars(j) & " "
                    Next
                    ' The built list is passed to TL as the value for the %1 placeholder.
                    MsgBox(TL("The profile name cannot contain any of the following characters:\n\t\t%1", sInvalidChars), MsgBoxStyle.Exclamation, TL("Invalid characters in profile!"))
                    Return False
                End If
            Next i

            '*** If you get to here all is well!
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)

        End Try
    End Function

#End Region

    Public Sub LoadIndicatorColumns()
        Dim sEMsg As String = String.Empty

        Try
            ' This goes through LoadIndicatorColumnsVT, so its errors are logged by this method's
            ' filter.
            LoadIndicatorColumnsVT()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
            '*** Unhandled errors come here...
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)
        End Try
    End Sub

    Public ReadOnly Property AnalysisComplete As Boolean Implements IWorld.AnalysisComplete
        Get
            Dim sEMsg As String = String.Empty

            Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
                '*** Unhandled errors come here...
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property AnalysisQueueIsEmpty As Boolean Implements IWorld.AnalysisQueueIsEmpty
        Get
            Dim sEMsg As String = String.Empty

            Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEMsg)
                '*** Unhandled errors come here...
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEMsg, False)
            End Try
        End Get
    End Property
End Class
