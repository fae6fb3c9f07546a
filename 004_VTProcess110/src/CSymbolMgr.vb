' Keeps the process-wide list of CSymbol objects shared by charts and profiles, along with a cache
' of recordset field-name strings. Callers register a symbol with AddSymbolObjectReference and
' drop it with RemoveSymbolObjectReference. RemoveAllSymbolObjectReferences instead drops every
' object matching a symbol, country, exchange and type, and disposes each one. The focus-list
' methods pass one call on to each registered symbol, while SymbolStackTrace and DumpAllSymbols
' report what the list holds. RecordsetFields builds a field string once per recordset name and
' symbol type and serves it from mcolFields until ResetFields clears the cache.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports dao

<ComClass(CSymbolMgrClassID, CSymbolMgrInterfaceID)> _
Partial Public Class CSymbolMgr

    ''' <summary>
    ''' Cache of field strings keyed by "recordset name;symbol type". RecordsetFields adds entries
    ''' one at a time, and only ResetFields removes them, all at once.
    ''' </summary>
    Private mcolFields As SortedList(Of String, String)

    ''' <summary>
    ''' Creates both collections empty. mcolFields is used below without a Nothing check, and the
    ''' focus-list loops copy mcolSymbols without one, so both must stay non-Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mcolSymbols = New List(Of CSymbol)
        mcolFields = New SortedList(Of String, String)
    End Sub

    ''' <summary>
    ''' Empties the field-string cache so the next RecordsetFields call for any key rebuilds its
    ''' string from the recordset. Cached strings are never refreshed otherwise, even if a
    ''' recordset's columns change.
    ''' </summary>
    Public Sub ResetFields()

        Dim sProcName As String = String.Empty

        Try
            mcolFields.Clear()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            ' Reached only for exceptions that FilterNativeException accepted in the When clause;
            ' any other exception propagates to the caller. sProcName is passed to the filter and
            ' then appended to the logged stack text.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try

    End Sub

    ''' <summary>
    ''' Registers a symbol object at most once, because an object the list already Contains is
    ''' ignored. A single RemoveSymbolObjectReference call is therefore enough to unregister it.
    ''' </summary>
    Public Sub AddSymbolObjectReference(ByVal oSymbol As CSymbol)
        'Symbols will get removed NOT when a Profile regarding the symbol is closed, but when a chart using the symbol is closed
        'don't add if we have already added it
        Dim sProcName As String = String.Empty

        Try
            If mcolSymbols Is Nothing Then Exit Sub
            If mcolSymbols.Contains(oSymbol) Then Exit Sub

            mcolSymbols.Add(oSymbol)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unregisters and disposes every listed object whose Symbol, Country, Exchange and SymType all
    ''' equal the arguments. For example, if two objects share a symbol on one exchange and a third
    ''' has it on another, only the first two are disposed and removed.
    ''' </summary>
    Public Sub RemoveAllSymbolObjectReferences(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
        Dim oSymbol As CSymbol
        Dim oSymbolList As List(Of CSymbol)
        Dim sProcName As String = String.Empty

        Try
            If mcolSymbols Is Nothing Then Exit Sub

            ' Matches are gathered in this separate list first, because removing items from
            ' mcolSymbols while For Each is walking it would throw InvalidOperationException.
            oSymbolList = New List(Of CSymbol)

            For Each oSymbol In mcolSymbols
                ' And does not short-circuit, so all four property reads run for every object,
                ' even after an earlier comparison has already failed.
                If oSymbol.Symbol = sSymbol And _
                    oSymbol.Country = sCountry And _
                    oSymbol.Exchange = sExchange And _
                    oSymbol.SymType = nSymbolType Then
                    oSymbolList.Add(oSymbol)
                End If
            Next oSymbol

            'Remove all references.
            'If a reference has been kept in sSymbol, it means EXITSYMBOL has 
            'not been sent and the engine refuses to close the symbol.
            For Each oSymbol In oSymbolList
                If oSymbol.Symbol <> String.Empty Then
                    Log("CSymbolsMgr.RemoveAllSymbolObjectReferences: Symbol {0} still open.", sSymbol)
                End If
                ' Dispose runs before removal. If it throws and the filter catches the exception,
                ' the method exits, leaving that object and any later matches in mcolSymbols.
                oSymbol.Dispose()
                RemoveSymbolObjectReference(oSymbol)
            Next oSymbol

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' List.Remove deletes the first equal item and simply returns False when the object is not
    ''' listed, so calling this for an unregistered symbol does nothing.
    ''' </summary>
    Public Sub RemoveSymbolObjectReference(ByVal oSymbol As CSymbol)
        ' Symbols will get removed NOT when a Profile regarding the symbol is closed,
        '   but when a chart using the symbol is closed

        Dim sProcName As String = String.Empty

        Try
            If mcolSymbols Is Nothing Then Exit Sub
            mcolSymbols.Remove(oSymbol)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try

    End Sub

    ''' <summary>
    ''' Calls ReleaseFocusList on each registered symbol.
    ''' </summary>
    Public Sub SymbolsReleaseFocusList()

        'This method is called by Graphs, Graphic Scatters and Profiles.

        Dim oSymbol As CSymbol
        Dim sProcName As String = String.Empty

        Try
            ' Iterating over a copy means those calls can add or remove symbols here without
            ' breaking the loop. If mcolSymbols were Nothing, the List constructor would throw
            ' ArgumentNullException. A caught exception from one symbol skips all the ones after
            ' it.
            For Each oSymbol In New List(Of CSymbol)(mcolSymbols)
                oSymbol.ReleaseFocusList()
            Next oSymbol
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Works like SymbolsReleaseFocusList, but calls AcquireFocusList on a snapshot of the list.
    ''' </summary>
    Public Sub SymbolsAcquireFocusList()

        'This method is called by Graphs, Graphic Scatters and Profiles.

        Dim oSymbol As CSymbol
        Dim sProcName As String = String.Empty

        Try
            For Each oSymbol In New List(Of CSymbol)(mcolSymbols)
                oSymbol.AcquireFocusList()
            Next oSymbol
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try

    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Dim sProcName As String = String.Empty

            Try
                ' If this read throws and the filter catches it, the Get ends without a Return, so
                ' the property yields 0.
                Return mcolSymbols.Count
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                        & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds one text block per registered symbol, in list order. Each block is a dashed header
    ''' line holding the symbol name, then either its moStackTrace text or " Stacktrace - Nothing",
    ''' then a blank line. Two symbols give two blocks. A caught exception makes the function return
    ''' Nothing.
    ''' </summary>
    Public Function SymbolStackTrace() As String

        Dim i As Integer
        Dim lActiveSymbols As Integer
        Dim oSymbol As CSymbol
        Dim sOutput As String
        Dim sProcName As String = String.Empty

        Try
            lActiveSymbols = mcolSymbols.Count()

            sOutput = ""
            For i = 0 To lActiveSymbols - 1

                oSymbol = mcolSymbols(i)
                sOutput = sOutput & ("--- " & oSymbol.Symbol & " ---------------------------------------" & vbCrLf)

                If oSymbol.moStackTrace Is Nothing Then
                    sOutput = sOutput & (" Stacktrace - Nothing" & vbCrLf & vbCrLf)
                Else
                    sOutput = sOutput & (oSymbol.moStackTrace.ToString() & vbCrLf & vbCrLf)
                End If

            Next i

            Return sOutput
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the upper-cased, pipe-delimited field-name string for rs, computing it only on the
    ''' first request for each key. If rs is Nothing, rs.Name throws before any caching happens. A
    ''' caught exception leaves the result as Nothing.
    ''' </summary>
    Public Function RecordsetFields(ByVal rs As Recordset, ByVal nSymbolType As enuSymbolType) As String

        Dim sFields As String
        Dim sKey As String
        Dim sProcName As String = String.Empty

        Try
            ' The enum's ToString is part of the key, so the same recordset name used with two
            ' different symbol types gets two separate cache entries, even when the fields are
            ' identical.
            sKey = rs.Name & ";" & nSymbolType.ToString()

            If mcolFields.ContainsKey(sKey) Then
                RecordsetFields = mcolFields.Item(sKey)
            Else
                sFields = RecordsetSearchString(rs)
                mcolFields.Add(sKey, sFields)
                RecordsetFields = sFields
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                    & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes each field name in recordset order, upper-cased and preceded by "|", then adds a
    ''' closing "|". Fields Date and Close give "|DATE|CLOSE|", so searching for "|CLOSE|" can only
    ''' match a whole name. With no fields the result is just "|".
    ''' </summary>
    Private Function RecordsetSearchString(ByVal rs As Recordset) As String

        Dim sFields As String
        Dim i As Integer

        If rs Is Nothing = False Then
            For i = 0 To rs.Fields.Count - 1
                sFields = sFields & "|" & UCase(rs.Fields.Item(i).Name)
            Next i
            sFields = sFields & "|"
        End If

        ' When rs is Nothing, sFields is never assigned and this returns Nothing.
        Return sFields

    End Function

    ''' <summary>
    ''' Logs the number of registered objects plus one "Client.Symbol|" entry for each. For example,
    ''' two entries give "C1.AAA|C1.BBB|". This method has no exception handler, so any error
    ''' reaches the caller.
    ''' </summary>
    Friend Sub DumpAllSymbols()

        Dim oCSymbol As CSymbol
        Dim msg As String = String.Empty

        For Each oCSymbol In mcolSymbols
            msg = msg & oCSymbol.Client & "." & oCSymbol.Symbol & "|"
        Next

        Log("SymbolsManager usage: {0} symbol objects. {1}", mcolSymbols.Count, msg)

    End Sub

End Class
