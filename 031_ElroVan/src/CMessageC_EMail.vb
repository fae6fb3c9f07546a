Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Notice message of type "C". Readers and builders share the same tags: 147 is the subject, 164
''' the unique id, 58 the data and 1 the account.
''' </summary>
Public Class CMessageC_EMail
    Inherits CMessage

    Public Overrides ReadOnly Property MsgType() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                'type=C
                Return "C"

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
                'otherwise let the outer handler or finally block do the standard processing
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing rather than an empty string if an exception is caught and logged here,
    ''' because the function result is never assigned.
    ''' </summary>
    Public Overrides Function Account() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Dim sAccount As String
            sAccount = GetField("1", "")
            ' Tag 1 wins whenever it is present. Tag 164 is used as the account only when tag 1 is
            ' empty.
            If sAccount.Length = 0 Then
                ' Subject matching ignores case, so "Position Update" also takes the fallback. Any
                ' other subject leaves the account empty.
                Select Case Subject().ToLower
                    Case "buying power update", "position update", "profit loss update"
                        sAccount = GetField("164", "")
                End Select
            End If

            Account = sAccount

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
            'otherwise let the outer handler or finally block do the standard processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return "C-EMail"

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
                'otherwise let the outer handler or finally block do the standard processing
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' This notice is never stored for resend, reprocessed as a possible duplicate, written to the
    ''' main account file or logged for OATS.
    ''' </summary>
    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
                'otherwise let the outer handler or finally block do the standard processing
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
                'otherwise let the outer handler or finally block do the standard processing
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
                'otherwise let the outer handler or finally block do the standard processing
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return False

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
                'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
                'otherwise let the outer handler or finally block do the standard processing
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' If the caught-exception path runs, this returns Nothing. Account() calls ToLower on this
    ''' result.
    ''' </summary>
    Public Function Subject() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Return GetField("147")

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
            'otherwise let the outer handler or finally block do the standard processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Tag 164 doubles as the account for the three update subjects listed in Account().
    ''' </summary>
    Public Function DataID() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Return GetField("164")

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
            'otherwise let the outer handler or finally block do the standard processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    Public Function Data() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Return GetField("58")

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
            'otherwise let the outer handler or finally block do the standard processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Summary text for logging. An empty tag shows as an empty value after its label.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sNativeInfo As String = String.Empty

        Try

            Return ToStringBase("Subject: " & GetField("147") & ", ID: " & GetField("164") & " Data: " & GetField("58"))

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
            'otherwise let the outer handler or finally block do the standard processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Minimal form with no data (58), routing (9751/9752) or account (1) tags. Account() on such a
    ''' message can only resolve through the tag 164 fallback. Every field, including the last, ends
    ''' with cFIX_DELIMITER. With "|" standing for the delimiter, subject "Position Update" and id
    ''' "ACC7" give "94=0|164=ACC7|147=Position Update|".
    ''' </summary>
    Public Shared Function CreateMsg(ByVal sSubject As String, ByVal sUniqueID As String) As String
        Dim sNativeInfo As String = String.Empty

        Try


            Return ("94=0" & cFIX_DELIMITER & "164=" & sUniqueID & _
                        cFIX_DELIMITER & "147=" & sSubject & cFIX_DELIMITER)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
            'otherwise let the outer handler or finally block do the standard processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Routing tags 9751/9752 come first. The &amp; operator writes the destination type as its
    ''' numeric enum value.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal sSubject As String, ByVal sUniqueID As String, ByVal sData As String, _
                                    ByVal nFinalDestinationType As CMessage.enuSendTo, ByVal sFinalDestination As String) As String
        Dim sNativeInfo As String = String.Empty

        Try

            ' Tag 1 is added only when routing to an account, and it repeats sFinalDestination so
            ' the receiver's Account() reads it directly. For example, with "|" as the delimiter,
            ' n as the numeric value of enuAccount, and destination "ACC1", the result is
            ' "9751=n|9752=ACC1|94=0|164=id|147=subj|58=data|1=ACC1|". Values are inserted
            ' unescaped, so a delimiter inside subject or data splits the field.
            Return "9751=" & nFinalDestinationType & cFIX_DELIMITER & "9752=" & sFinalDestination & cFIX_DELIMITER & _
                        "94=0" & cFIX_DELIMITER & "164=" & sUniqueID & _
                        cFIX_DELIMITER & "147=" & sSubject & cFIX_DELIMITER & _
                        "58=" & sData & cFIX_DELIMITER & TIIf(nFinalDestinationType = CMessage.enuSendTo.enuAccount, "1=" & sFinalDestination & cFIX_DELIMITER, "")


        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            'if an error occured filtering the caught .net exception, process it here (standard throw/catch)
            'otherwise let the outer handler or finally block do the standard processing
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function
End Class
