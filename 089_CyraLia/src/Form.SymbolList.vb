' Works out a contract date from a three-word rule and a trade date, splits text into words, and
' renames a profile group. CalcFND reads the rule through GenToken, sharing a cursor passed by
' reference so each call returns the next word. The rename handler updates the database rows
' before the list entry, because the SQL reads the old name from the list. Each routine logs any
' exception that FilterNativeException accepts.
Imports ZenveLor
Imports VelnoMex

Partial Public Class frmSymbolList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The rule is an ordinal (FIRST, LAST or leading digits), a day word whose first two letters
    ''' pick calendar days (DA) or a weekday, and a month word where a leading C means the trade
    ''' month and anything else the month before. For example, LAST FRIDAY C with a March 2024 trade
    ''' gives 29 March 2024.
    ''' </summary>
    Public Function CalcFND(ByVal sFND As String, ByVal dTrade As Date) As Date
        Dim sNativeError As String = String.Empty
        Try
            Dim nMonth As Integer
            Dim nYear As Integer
            Dim SearchDate As Date
            Dim Base As Date
            Dim j As Integer
            Dim nSpace As Integer
            Dim nDay As Integer
            Dim NewMonth As Integer
            Dim NewYear As Integer
            Dim sSearch As String
            Dim sList(2) As String

            'Get the current year and month
            nYear = CInt(Strings.Right(CStr(Year(Now)), 2))
            nMonth = Month(Now)

            'Get the month of the trade date
            nMonth = Month(dTrade)
            ' Only the last two year digits are kept; below, 00-49 become 20xx and 50-99 become
            ' 19xx.
            nYear = CInt(Strings.Right(CStr(Year(dTrade)), 2))

            If nYear < 50 Then
                nYear = nYear + 2000
            Else
                nYear = nYear + 1900
            End If

            'Save prev month
            If nMonth = 1 Then
                ' January rolls back to December of the year before.
                NewMonth = 12
                NewYear = nYear - 1
            Else
                NewMonth = nMonth - 1
                NewYear = nYear
            End If

            ' For a two-word rule the third call returns the second word again, because GenToken
            ' leaves the cursor in place on the final word.
            nSpace = 1
            For j = 0 To 2
                sList(j) = UCase(GenToken(sFND, nSpace, " "))
                If sList(j) = "" Then GoTo CalcFND_InvalidDate
            Next j

            Dim DayOfWeek As Integer

            'Get the week number from list
            If sList(0) = "FIRST" Then
                nDay = 1
            ElseIf sList(0) = "LAST" Then
                ' LAST becomes 31 so both searches below run to month end.
                nDay = 31
            Else
                ' Only leading digits count, so 3RD gives 3.
                For j = 0 To Len(sList(0)) - 1
                    sSearch = sList(0).Substring(j, 1)
                    If Asc(sSearch) < 48 Or Asc(sSearch) > 57 Then Exit For
                Next j
                If j = 0 Then GoTo CalcFND_InvalidDate
                nDay = CInt(Strings.Left(sList(0), j))
            End If

            ' MO to SU map to 1 to 7, matching Weekday with Monday first; DA (0) counts calendar
            ' days.
            Select Case UCase(Strings.Left(sList(1), 2))
                Case "DA"
                    DayOfWeek = 0
                Case "MO"
                    DayOfWeek = 1
                Case "TU"
                    DayOfWeek = 2
                Case "WE"
                    DayOfWeek = 3
                Case "TH"
                    DayOfWeek = 4
                Case "FR"
                    DayOfWeek = 5
                Case "SA"
                    DayOfWeek = 6
                Case "SU"
                    DayOfWeek = 7
                Case Else
                    GoTo CalcFND_InvalidDate
            End Select

            'First try the current month
            If Strings.Left(sList(2), 1) = "C" Then
                Base = DateSerial(nYear, nMonth, 1)
            Else
                Base = DateSerial(NewYear, NewMonth, 1)
            End If

            'Now find the FND
            If DayOfWeek = 0 Then
                ' Steps nDay-1 days from the 1st and backs off one day on crossing into the next
                ' month, so LAST DAY in February 2024 gives the 29th.
                nMonth = Month(Base)

                For j = 2 To nDay
                    Base = Base.AddDays(1)
                    If Month(Base) <> nMonth Then
                        'We went past the end of month
                        Base = Base.AddDays(-1)
                        Exit For
                    End If
                Next j

                CalcFND = Base
            Else
                j = 0
                nMonth = Month(Base)
                SearchDate = Base

                'Loop thru month
                Do While Month(Base) = nMonth
                    ' SearchDate keeps the latest match, so an ordinal beyond the month falls back
                    ' to the last such weekday.
                    If Weekday(Base, FirstDayOfWeek.Monday) = DayOfWeek Then
                        'We found one, is it the nth
                        SearchDate = Base
                        j = j + 1
                        If j = nDay Then
                            CalcFND = Base
                            Exit Function
                        End If
                    End If
                    Base = Base.AddDays(1)
                Loop

                'We didn't get it. Make sure we went beyond FND, if so
                'return last day of month
                If SearchDate <> Base Then
                    CalcFND = SearchDate
                Else
' Parsing failures jump here and return the 1st of the trade month.
CalcFND_InvalidDate:
                    CalcFND = DateSerial(nYear, nMonth, 1)
                End If
            End If

            Exit Function

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            ' When the filter accepts, the exception is logged and the default Date is returned.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try

    End Function

    ''' <summary>
    ''' Scans s from 1-based position J for sep or CRLF and returns the text before it, moving J
    ''' past the separator (two characters for CRLF); adjacent separators give an empty word. With
    ''' no separator left, the rest of s is returned and J stays unchanged; past the end the result
    ''' is empty.
    ''' </summary>
    Public Function GenToken(ByVal s As String, ByRef J As Integer, ByVal sep As String) As String
        Dim sNativeError As String = String.Empty
        Try
            Dim i As Integer
            Dim sChar As String

            For i = J To Len(s)
                sChar = Mid(s, i, 1)
                If sChar = sep Then
                    GenToken = Mid(s, J, i - J)
                    J = i + 1
                    Exit Function
                ElseIf Mid(s, i, 2) = vbCrLf Then
                    GenToken = Mid(s, J, i - J)
                    J = i + 2
                    Exit Function
                End If
            Next i

            If J <= Len(s) Then
                GenToken = Strings.Right(s, Len(s) - J + 1)
            Else
                GenToken = ""
            End If

            Exit Function

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    Private Sub mnuPopupGroups_Click(ByVal sParentId As String, ByVal sId As String) Handles mnuPopupGroups.Click
        Dim sNativeError As String = String.Empty
        Try
            If Not mbAdding Then

                Dim lResp As Integer
                Dim sResp As String
                Dim sSQL As String

                sResp = InputBox(TL("Enter the new name of the group."), TL("Rename Group '%1'", otlProfile.List(otlProfile.ListIndex)), "")
                If Len(sResp) = 0 Then Exit Sub

                ' The old name is read from the list here, so the list entry may only change after
                ' this update.
                sSQL = "UPDATE FocusListEdit SET NVIndustry = '" & SQLFixup(sResp) & "' WHERE NVIndustry = '" & SQLFixup(otlProfile.List(otlProfile.ListIndex)) & "'"
                goGlobals.gdbProfile.Execute(sSQL)
                lResp = goGlobals.gdbProfile.RecordsAffected

                otlProfile.List(otlProfile.ListIndex) = sResp
                mbDirty = True

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
End Class
