' Reads and writes market-state definitions in the MarketState section of an ini file through
' CIni. NumMarketStates holds the count, and each state n has MarketState_n, VBACondition_n and
' VBAMarketSymbol_n entries. Both loaders seed a single state named Default when the count is 0,
' and GetMarketStateCondition reloads every state before searching. The savers write either one
' state's condition fields at its StateIndex or the whole set renumbered from 0. Errors accepted
' by FilterNativeException are logged, after which the functions return Nothing.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Imports ZenveLor

Public Class CPrivoTraMarketStates

    Public Shared Function GetMarketStates(ByVal oIni As CIni) As SortedList(Of Integer, String)
        Dim sNative As String = String.Empty

        Try
            Dim nNumStates As Integer
            Dim sValue As String
            Dim nLoop As Integer

            Dim colMarketStates As New SortedList(Of Integer, String)

            ' We store the market states on a separate String so that the
            ' parameters don't get saved when we save the ini file.
            nNumStates = oIni.LoadData("MarketState", "NumMarketStates", 0)
            ' A count of 0, which is also the default passed to LoadData, makes state 0 "Default"
            ' and saves it, so a single state is read back afterwards.
            If nNumStates = 0 Then
                nNumStates = 1
                oIni.SaveData("MarketState", "NumMarketStates", 1)
                oIni.SaveData("MarketState", "MarketState_" & CStr(0), "Default")
            End If

            For nLoop = 0 To nNumStates - 1
                sValue = oIni.LoadData("MarketState", "MarketState_" & CStr(nLoop), "")
                ' Keys run from 0 to count-1, so the list's order matches the file's slot order;
                ' "" is passed as the default for a missing name.
                colMarketStates.Add(nLoop, sValue)
            Next nLoop

            GetMarketStates = colMarketStates

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    Public Shared Function GetMarketStateConditions(ByVal oIni As CIni) As SortedList(Of String, CPrivoTraMarketState)
        Dim sNative As String = String.Empty

        Try
            Dim nNumStates As Integer
            Dim nLoop As Integer

            Dim colMarketStates As New SortedList(Of String, CPrivoTraMarketState)

            ' We store the market states on a separate String so that the
            ' parameters don't get saved when we save the ini file.
            nNumStates = oIni.LoadData("MarketState", "NumMarketStates", 0)
            ' Same seeding as GetMarketStates, repeated because this loader reads the file
            ' independently.
            If nNumStates = 0 Then
                nNumStates = 1
                oIni.SaveData("MarketState", "NumMarketStates", 1)
                oIni.SaveData("MarketState", "MarketState_" & CStr(0), "Default")
            End If

            For nLoop = 0 To nNumStates - 1
                Dim oMarketState As New CPrivoTraMarketState
                oMarketState.StateIndex = nLoop
                oMarketState.MarketStateName = oIni.LoadData("MarketState", "MarketState_" & CStr(nLoop), "")
                oMarketState.VBAIndicator = oIni.LoadData("MarketState", "VBACondition_" & CStr(nLoop), "")
                oMarketState.MarketSymbol = oIni.LoadData("MarketState", "VBAMarketSymbol_" & CStr(nLoop), "")
                ' Keyed by name, so the result is sorted alphabetically rather than by slot, and a
                ' repeated name makes Add throw ArgumentException; StateIndex keeps each state's
                ' slot in the file.
                colMarketStates.Add(oMarketState.MarketStateName, oMarketState)
            Next nLoop

            GetMarketStateConditions = colMarketStates

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    Public Shared Function GetMarketStateCondition(ByVal oIni As CIni, ByVal sMarketState As String) As CPrivoTraMarketState
        Dim sNative As String = String.Empty

        Try
            Dim colMarketStates As New SortedList(Of String, CPrivoTraMarketState)

            ' Every state is re-read from the file on each call, so the search sees the latest
            ' saved data.
            colMarketStates = GetMarketStateConditions(oIni)
            For Each oMarketState As CPrivoTraMarketState In colMarketStates.Values
                ' Returns the first state whose name matches; the assignment after the loop gives
                ' Nothing when none matches.
                If oMarketState.MarketStateName = sMarketState Then
                    GetMarketStateCondition = oMarketState
                    Exit Function
                End If
            Next

            GetMarketStateCondition = Nothing

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    Public Shared Sub SaveMarketStateCondition(ByVal oIni As CIni, ByVal oMarketState As CPrivoTraMarketState)
        Dim sNative As String = String.Empty

        Try
            ' Only the condition and symbol at the existing StateIndex are written, while the name
            ' and NumMarketStates are left alone, so StateIndex must match the file's current
            ' numbering.
            oIni.SaveData("MarketState", "VBACondition_" & CStr(oMarketState.StateIndex), oMarketState.VBAIndicator)
            oIni.SaveData("MarketState", "VBAMarketSymbol_" & CStr(oMarketState.StateIndex), oMarketState.MarketSymbol)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    Public Shared Sub SaveMarketStateConditions(ByVal oIni As CIni, ByVal colMarketStates As SortedList(Of String, CPrivoTraMarketState))
        Dim sNative As String = String.Empty

        Try
            Dim colSortedMarketStates As New SortedList(Of Integer, CPrivoTraMarketState)
            Dim nIndex As Integer = 0

            For Each oMarketState As CPrivoTraMarketState In colMarketStates.Values
                ' Re-sorting by StateIndex keeps the file's original relative order; with a
                ' repeated StateIndex, only the last state with that index survives.
                colSortedMarketStates(oMarketState.StateIndex) = oMarketState
            Next

            ' We must delete all market states if the state has already been deleted (i.e. different number of states, 
            ' to keep everything in sync, we cannot remove a state without removing all the market states and reassigning.
            oIni.SaveData("MarketState", "NumMarketStates", colMarketStates.Count())
            ' States go to consecutive slots from 0, which closes gaps: states with StateIndex 0,
            ' 2 and 3 give a count of 3 and land in slots 0, 1 and 2. The StateIndex values on the
            ' objects are not updated.
            For Each nConditionIndex As Integer In colSortedMarketStates.Keys
                Dim oMarketState As CPrivoTraMarketState = colSortedMarketStates(nConditionIndex)

                oIni.SaveData("MarketState", "MarketState_" & CStr(nIndex), oMarketState.MarketStateName)
                oIni.SaveData("MarketState", "VBACondition_" & CStr(nIndex), oMarketState.VBAIndicator)
                oIni.SaveData("MarketState", "VBAMarketSymbol_" & CStr(nIndex), oMarketState.MarketSymbol)

                nIndex += 1
            Next
            ' Removes the entries of the slot just past those written, which is the slot left over
            ' when the set has shrunk by one state since the last save.
            oIni.DeleteItem("MarketState", "MarketState_" & CStr(nIndex))
            oIni.DeleteItem("MarketState", "VBACondition_" & CStr(nIndex))
            oIni.DeleteItem("MarketState", "VBAMarketSymbol_" & CStr(nIndex))

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

End Class
