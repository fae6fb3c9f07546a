Imports System.Math
Imports ZenveLor
Partial Public Class CNeuralNetwork
    Implements System.Runtime.Serialization.ISerializable


    '@category used in CLTraining and CSTraining too
    '//Loads the data from the specified network file which were recorded as the traning process ran
    'sPath:         Database path of the Network
    'sUniqueId:     Network Id (GUID)
    'bLong:         If looking at long training or short
    'sSymbol:       If global it will be empty. Otherwise there is a specific symbol
    'dDate:         If looking at a specific date it will be rather than datenull
    'nIndividual:   If cluster analysis is being performed this will be an nIndividual number, Otherwise -1
    'nCount:        the number of epochs we have gone
    'fCertainty:    Value of the certainty
    'fValCertainty: Value of the certainty validation
    'fGenerCertainty:   Value of the certainty generalization
    Private Sub GetFinalCertainty(ByVal sPath As String, _
                                    ByVal sUniqueID As String, _
                                    ByVal bLong As Boolean, _
                                    ByVal sSymbol As String, _
                                    ByVal dDate As Date, _
                                    ByVal nIndividual As Integer, _
                                    ByRef nCount As Integer, _
                                    ByRef fCertainty As Single, _
                                    ByRef fValCertainty As Single, _
                                    ByRef fGenerCertainty As Single)

        Dim dDateNull As Date = #1/1/1970#   'In case dDate isn't given (because it's looking for a symbol)
        Dim oDS As DataTable        'Contains the information for the specified network
        Dim oConn As VelnoMex.CADOConnection 'Connection to the database at sPath location
        Dim sSQL As String 'SQL code for data to retrieve
        Dim sTableName As String    'Table being opened
        Dim n As Integer            'the index variable

        ' Mode=Share Deny None lets other connections to the same file stay open alongside this
        ' one.
        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
        oConn.Open()

        'Modify the statement here and in GetNoOfIterations
        'also need to change the nIteration+1 to simply nIteration for
        'subscripting...since we're only getting a certainty
        If bLong Then
            sTableName = sUniqueID & LONG_INFO_TABLE
        Else
            sTableName = sUniqueID & SHORT_INFO_TABLE
        End If
        ' The brackets are needed because the table name holds '-' from the suffix.
        sSQL = "SELECT * FROM [" & sTableName & "]"
        sSQL = sSQL & AddWhereStatement(sSymbol, dDateNull, dDate, nIndividual, False)
        sSQL = sSQL & " ORDER BY Epoch ASC"

        'Retrieve the symbols data into our DataTable
        oDS = oConn.GetDataTable(sSQL, sTableName)

        If Not oDS Is Nothing Then  'If the data exists
            ' With no matching rows the ByRef outputs keep the values the caller set.
            If oDS.Rows.Count = 0 Then
                bLong = False
            Else
                'Set the row information to the necessary parameters
                For n = 0 To (oDS.Rows.Count - 1)
                    ' Every row overwrites the outputs, so with rows in ascending Epoch order the
                    ' values left are those of the highest epoch; e.g. epochs 1 to 40 leave nCount
                    ' = 40.
                    nCount = CInt(oDS.Rows(n)("Epoch"))
                    fCertainty = CSng(oDS.Rows(n)("Certainty"))
                    ' The validation and generalization outputs are only written when those modes
                    ' are on; otherwise they keep the caller's values.
                    If mbValidation Then
                        fValCertainty = CSng(oDS.Rows(n)("ValidationCertainty"))
                    End If
                    If mbGeneralization Then
                        fGenerCertainty = CSng(oDS.Rows(n)("GeneralizationCertainty"))
                    End If
                Next n
            End If

            oDS.Dispose()
            oDS = Nothing
        End If

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

    End Sub

    ' Determines whether the network is trained
    Public Function IsTrainedSymbol(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, _
                              ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            Dim asTrainedSymbols As String()
            ' Only the symbol list is requested, so the date and individual arguments are Nothing.
            ' The result is False when the symbol is absent, when no nets are found, or when an
            ' exception is caught.
            If GetTrainedNets(oConn, sUniqueID, CNeuralNetwork.enuNetworkType.enuSymbol, asTrainedSymbols, Nothing, Nothing) Then
                For Each sSym As String In asTrainedSymbols
                    If sSym = sSymbol Then
                        Return True
                    End If
                Next
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ' Determines whether the network is trained
    Private Function IsTrainedDate(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, _
                              ByVal dDate As Date) As Boolean
        Dim dTrainedDates As Date()
        If GetTrainedNets(oConn, sUniqueID, CNeuralNetwork.enuNetworkType.enuDate, Nothing, dTrainedDates, Nothing) Then
            For Each d As Date In dTrainedDates
                ' Exact Date equality, so any time of day in either value must match as well.
                If d = dDate Then
                    Return True
                End If
            Next
        End If
    End Function

    ' Unifies code that builds the array of trained networks that exist
    Public Function GetTrainedNets(ByVal oConn As VelnoMex.CADOConnection, _
                                     ByVal sUniqueID As String, _
                                     ByVal nNetworkType As enuNetworkType, _
                             ByRef asSymbols As String(), _
                             ByRef adDates As Date(), _
                             ByRef anIndividuals As Integer()) As Boolean

        Dim asSymbolsLong() As String = Nothing
        Dim asSymbolsShort() As String = Nothing
        Dim adDatesLong As Date() = Nothing
        Dim adDatesShort As Date() = Nothing
        Dim anIndLong() As Integer = Nothing
        Dim anIndShort() As Integer = Nothing
        Dim bInLong As Boolean
        Dim bInShort As Boolean

        Dim sNativeInfo As String = String.Empty
        Try

            ' Only asSymbols is cleared here; adDates and anIndividuals keep what the caller
            ' passed until a merged list is assigned, including on a False return.
            asSymbols = Nothing

            ' Criteria of what is run
            Dim bEpochLong As Boolean
            Dim bEpochShort As Boolean
            Dim bTrainLong As Boolean
            Dim bTrainShort As Boolean

            CheckNetworkExistance(oConn, sUniqueID, bInLong, bInShort, bTrainLong, bTrainShort, bEpochLong, bEpochShort)
            If Not (bInLong Or bInShort Or bTrainLong Or bTrainShort) Then
                Return False
            End If

            If (bInLong Or bTrainLong) Then
                ' The lists are read from the file at msPath through GetNetArrays' own
                ' connections; oConn is only used for the existence check above.
                GetNetArrays(msPath, sUniqueID, True, nNetworkType, asSymbolsLong, adDatesLong, anIndLong)
            End If
            If (bInShort Or bTrainShort) Then
                GetNetArrays(msPath, sUniqueID, False, nNetworkType, asSymbolsShort, adDatesShort, anIndShort)
            End If

            Select Case nNetworkType

                Case enuNetworkType.enuDate
                    ' False when neither side produced a list, e.g. both sides skipped through
                    ' mnTrainFor or no rows matched.
                    If adDatesLong Is Nothing AndAlso adDatesShort Is Nothing Then Return False

                    If adDatesShort Is Nothing Then
                        adDates = adDatesLong
                    ElseIf adDatesLong Is Nothing Then
                        adDates = adDatesShort
                    Else
                        ' Start from the long list and append each short value it lacks,
                        ' recomputing UBound each pass because the array grows. Long values keep
                        ' their order and short-only values follow: long {A, B} and short {B, C}
                        ' give {A, B, C}.
                        adDates = adDatesLong

                        Dim nUBoundArr As Integer
                        For Each dDate As Date In adDatesShort
                            nUBoundArr = UBound(adDates)
                            If System.Array.IndexOf(adDates, dDate) < 0 Then
                                ReDim Preserve adDates(nUBoundArr + 1)
                                adDates(nUBoundArr + 1) = dDate
                            End If
                        Next

                    End If

                Case enuNetworkType.enuSymbol
                    If asSymbolsLong Is Nothing AndAlso asSymbolsShort Is Nothing Then Return False

                    If asSymbolsShort Is Nothing Then
                        asSymbols = asSymbolsLong
                    ElseIf asSymbolsLong Is Nothing Then
                        asSymbols = asSymbolsShort
                    Else
                        ' Same merge as for dates: long values first, then short-only values.
                        asSymbols = asSymbolsLong

                        Dim nUBoundArr As Integer
                        For Each sSym As String In asSymbolsShort
                            nUBoundArr = UBound(asSymbols)
                            If System.Array.IndexOf(asSymbols, sSym) < 0 Then
                                ReDim Preserve asSymbols(nUBoundArr + 1)
                                asSymbols(nUBoundArr + 1) = sSym
                            End If
                        Next

                    End If

                Case enuNetworkType.enuIndividual
                    If anIndLong Is Nothing AndAlso anIndShort Is Nothing Then Return False

                    If anIndShort Is Nothing Then
                        anIndividuals = anIndLong
                    ElseIf anIndLong Is Nothing Then
                        anIndividuals = anIndShort
                    Else
                        ' Same merge as for dates: long values first, then short-only values.
                        anIndividuals = anIndLong

                        Dim nUBoundArr As Integer
                        For Each nInd As Integer In anIndShort
                            nUBoundArr = UBound(anIndividuals)
                            If System.Array.IndexOf(anIndividuals, nInd) < 0 Then
                                ReDim Preserve anIndividuals(nUBoundArr + 1)
                                anIndividuals(nUBoundArr + 1) = nInd
                            End If
                        Next

                    End If

            End Select

            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ' Datamining requires extra data processing to gather the net arrays
    Private Sub GetNetArrays(ByVal sPath As String, _
                             ByVal sUniqueID As String, _
                             ByVal bLong As Boolean, _
                             ByVal nNetworkType As enuNetworkType, _
                             ByRef asSymbols As String(), _
                             ByRef adDates As Date(), _
                             ByRef anIndividuals As Integer())

        ' Fills only the array matching nNetworkType, with the distinct Symbol, Date or Individual
        ' values of one side (long or short) in query order; the other two arrays are not touched.
        Dim oConn As VelnoMex.CADOConnection = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath) 'Database connection
        Dim dsTemp As DataTable       'DataSet containing desired htable documents
        Dim sSQL As String            'SQL statement
        Dim sTableName As String      'Table being accessed
        Dim n As Integer

        Dim nCount As Integer
        Dim sSymbol As String
        Dim dDate As Date
        Dim nIndiv As Integer

        ' Count of distinct values added so far. It starts at 0 and ReDim Preserve grows the array
        ' to nNCount + 1, so the array being filled must be Nothing on entry or its earlier
        ' contents get cut back.
        Dim nNCount As Integer 'to look at the tables which exist

        'If iTrainFor is enuBoth but the user wants just one training table, make sure that file is even there
        If CBool(IIf(bLong, mnTrainFor = enuTrainFor.enuShort, mnTrainFor = enuTrainFor.enuLong)) Then
            ' Reached for a long request when mnTrainFor is enuShort, or a short request when it
            ' is enuLong; enuBoth always goes on. The array arguments are left untouched and the
            ' connection is never opened.
            Exit Sub
        End If
        oConn.Open()

        'Get data for newly selected Date
        If mbDataMining Then
            ' Filtering to Bin = 1 or Epoch = 1 cuts the rows read to a single bin or epoch; any
            ' repeats that remain are dropped by the IndexOf checks below.
            sTableName = sUniqueID & CStr(IIf(bLong, "_Stats1-L", "_Stats1-S"))
            sSQL = "SELECT * FROM [" & sTableName & "] WHERE Bin = 1"
        Else
            sTableName = sUniqueID & CStr(IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE))
            sSQL = "SELECT * FROM [" & sTableName & "] WHERE Epoch = 1"
        End If
        ' Each ORDER BY part must open with " ORDER BY " if it comes first and with ", "
        ' otherwise. Symbol is added only for non-global nets, so Date and Individual check what
        ' came before them. E.g. not global, dynamic and cluster gives " ORDER BY Symbol ASC, Date
        ' ASC, Individual ASC"; global with only cluster gives " ORDER BY Individual ASC"; global
        ' with neither adds no ORDER BY.
        If Not mbGlobal Then
            sSQL = sSQL & " ORDER BY Symbol ASC"
        End If
        If mbDynamic Then
            sSQL = sSQL & CStr(IIf(mbGlobal, " ORDER BY ", ", ")) & "Date ASC"
        End If
        If mbCluster Then
            sSQL = sSQL & CStr(IIf(mbGlobal And Not mbDynamic, " ORDER BY ", ", ")) & "Individual ASC"
        End If

        dsTemp = oConn.GetDataTable(sSQL, sTableName)
        If dsTemp Is Nothing Then
            oConn.Close()
            oConn.Dispose()
            Exit Sub
        End If

        For n = 0 To dsTemp.Rows.Count - 1
            'need to look at this array - if bLong = TRUE then look at long time iteration, else look at short
            Select Case nNetworkType
                Case enuNetworkType.enuDate
                    dDate = CDate(dsTemp.Rows(n)("Date"))
                    ' IndexOf uses Date equality, so dates that differ only in time of day count
                    ' as distinct.
                    If adDates Is Nothing OrElse System.Array.IndexOf(adDates, dDate) < 0 Then
                        ReDim Preserve adDates(nNCount)
                        adDates(nNCount) = dDate
                        nNCount += 1
                    End If

                Case enuNetworkType.enuSymbol
                    sSymbol = CStr(dsTemp.Rows(n)("Symbol"))
                    If asSymbols Is Nothing OrElse System.Array.IndexOf(asSymbols, sSymbol) < 0 Then
                        ReDim Preserve asSymbols(nNCount)
                        asSymbols(nNCount) = sSymbol
                        nNCount += 1
                    End If

                Case enuNetworkType.enuIndividual
                    nIndiv = CInt(dsTemp.Rows(n)("Individual"))
                    If anIndividuals Is Nothing OrElse System.Array.IndexOf(anIndividuals, nIndiv) < 0 Then
                        ReDim Preserve anIndividuals(nNCount)
                        anIndividuals(nNCount) = nIndiv
                        nNCount += 1
                    End If

            End Select

        Next n
        dsTemp.Dispose()
        dsTemp = Nothing
        oConn.Close()
        oConn.Dispose()
        oConn = Nothing
    End Sub

    'Gets the certainty of networks
    'sPath: Path of the current network file
    'sUniqueID: Unique ID of network
    '@category used in CLTraining and CSTraining
    Public Sub GetCertainty(ByVal sPath As String, _
                            ByVal sUniqueID As String, _
                            ByVal bGlobal As Boolean, _
                            ByVal sSymbol As String, _
                            ByVal dDate As Date, _
                            ByVal nIndividual As Integer, _
                            ByRef nLongIterations As Integer, _
                            ByRef afCertaintyLong() As Single, _
                            ByRef afCertValLong() As Single, _
                            ByRef nShortIterations As Integer, _
                            ByRef afCertaintyShort() As Single, _
                            ByRef afCertValShort() As Single)

        'This Function gets the certainty and validation of the symbol
        'since the symbol is trained for short or long term prediction
        'it must get certainty information for both
        'Next it calculates all of the certainties for a global symbol

        Dim sNativeInfo As String = String.Empty
        Try

            ' This connection stays open while GetNoOfIterations and GetInfo open their own on the
            ' same file, which Mode=Share Deny None in the string permits.
            Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oConn.Open()

            '****Get Certainty****
            If oConn.TableExists(sUniqueID & LONG_INFO_TABLE) Or oConn.TableExists(sUniqueID & SHORT_INFO_TABLE) Then
                'Get the certainty of long symbols
                nLongIterations = GetNoOfIterations(sPath, sUniqueID, True, sSymbol, dDate, nIndividual)
                ' With 0 or 1 epochs the arrays keep whatever the caller passed and GetInfo is not
                ' called.
                If nLongIterations > 1 Then 'If there are symbols
                    ' ReDim to the last Epoch gives last Epoch + 1 slots, 0 to last Epoch, to
                    ' match GetInfo's n + 1 indexing; e.g. a run ending at epoch 50 gets 51 slots
                    ' with slot 0 unused. GetInfo needs the filtered row count to be no more than
                    ' this value.
                    ReDim afCertaintyLong(nLongIterations)
                    ' Validation arrays are only resized when validation is on, and GetInfo writes
                    ' them under the same flag, so they exist whenever they are written.
                    If mbValidation Then
                        ReDim afCertValLong(nLongIterations)
                    End If
                    GetInfo(sPath, sUniqueID, True, sSymbol, dDate, nIndividual, afCertaintyLong, afCertValLong)
                End If

                'Get the certainty of short symbols
                nShortIterations = GetNoOfIterations(sPath, sUniqueID, False, sSymbol, dDate, nIndividual)
                If nShortIterations > 1 Then 'If there are symbols
                    ReDim afCertaintyShort(nShortIterations)
                    If mbValidation Then  'If there is a Validation
                        ReDim afCertValShort(nShortIterations)
                    End If
                    GetInfo(sPath, sUniqueID, False, sSymbol, dDate, nIndividual, afCertaintyShort, afCertValShort)
                End If
            Else
                ' Neither table exists: both counts are 0 and the arrays are left as passed in.
                nLongIterations = 0
                nShortIterations = 0
            End If


            oConn.Close()
            oConn.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    'Get the number of iterations so far in the given bLong array
    '@category used in CNeuralNetworkTest
    Public Function GetNoOfIterations(ByVal sPath As String, ByVal sUniqueID As String, _
                                            ByVal bLong As Boolean, ByVal sSymbol As String, _
                                            ByVal dDate As Date, ByVal nIndividual As Integer) As Integer

        ' Returns the highest Epoch recorded for the side and filter, or 0 when the table is
        ' missing or no rows match; if an exception is caught, the Integer default 0 comes back as
        ' well.
        Dim dDateNull As Date = #1/1/1970#   'In case dDate isn't given (because it's looking for a symbol)
        '// Set OLEDB.4.0 as the provider
        '// Create the Connection object and connect to it
        '// Declare other variables
        Dim oConn As VelnoMex.CADOConnection 'Database connection
        Dim tblDoc As DataTable       'DataSet containing desired htable documents
        Dim sSQL As String            'SQL statement
        Dim sTableName As String      'Table being accessed
        Dim bAns As Boolean           'Exists or not
        Dim n As Integer
        Dim nAns As Integer


        '//////////////////////////////////////////////////////////////////////////
        Dim sNativeInfo As String = String.Empty
        Try
            'Connect to the Access database
            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)
            oConn.Open()

            'Modify the statement here and in GetFinalCertainty
            'Since we're starting at 0, need to use + 1 in the indexing

            sTableName = sUniqueID & CStr(IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE))
            bAns = oConn.TableExists(sTableName)

            If bAns Then

                sSQL = "SELECT * FROM [" & sTableName & "]"

                'Modify to include symbol, date,
                'if the database is from generalizing or from actual training
                sSQL = sSQL & AddWhereStatement(sSymbol, dDateNull, dDate, nIndividual, False)
                sSQL = sSQL & " ORDER BY Epoch ASC"

                'Retrieve the symbols data into our DataTable
                tblDoc = oConn.GetDataTable(sSQL, sTableName)

                If tblDoc Is Nothing Then
                    oConn.Close()
                    oConn.Dispose()
                    Return 0
                End If

                ' Keeps only the last row's Epoch, which the ascending sort makes the highest.
                For n = 0 To tblDoc.Rows.Count - 1
                    nAns = CInt(tblDoc.Rows(n)("Epoch"))
                Next n

                tblDoc.Dispose()
                tblDoc = Nothing
            Else
                nAns = 0 'if the table hasn't been created yet means no iterations have occurred
            End If

            oConn.Close()
            oConn.Dispose()

            Return nAns
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    'Gets the certainty and Validation of the entire network
    '@category used in CLTraining and CSTraining
    Public Sub GetInfo(ByVal sPath As String, ByVal sUniqueID As String, _
                       ByVal bLong As Boolean, ByVal sSymbol As String, _
                       ByVal dDate As Date, ByVal nIndividual As Integer, _
                       ByRef afCertainty() As Single, ByRef afCertaintyValidation() As Single)

        Dim dDateNull As Date = #1/1/1970#   'In case dDate isn't given (because it's looking for a symbol)
        Dim oDS As DataTable        'Contains the information for the specified network
        Dim oConn As VelnoMex.CADOConnection 'Connection to the database at sPath location
        Dim sSQL As String 'SQL code for data to retrieve
        Dim sTableName As String    'Table being opened
        Dim n As Integer            'the index variable

        Dim sNativeInfo As String = String.Empty
        Try
            ' Connect to the Access database
            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)

            'When looking at time intervals, must input a DateNull value because there is not
            'necessarily a stock symbol associated with the date
            oConn.Open()

            'Open the information table
            sTableName = sUniqueID & CStr(IIf(bLong, LONG_INFO_TABLE, SHORT_INFO_TABLE))

            'Modify this SQL command here and in GetNoOfIterations
            sSQL = "SELECT * FROM [" & sTableName & "]"

            'Modify to include symbol, date,
            'if the database is from generalizing or from actual training
            sSQL = sSQL & AddWhereStatement(sSymbol, dDateNull, dDate, nIndividual, False)

            sSQL = sSQL & " ORDER BY Epoch ASC"

            'Retrieve the symbols data into our DataTable
            oDS = oConn.GetDataTable(sSQL, sTableName)

            If oDS Is Nothing Then
                oConn.Close()
                oConn.Dispose()
                Exit Sub
            End If

            ' Set the individual information's certainty to the
            ' value found in the table and increment variables
            For n = 0 To (oDS.Rows.Count - 1)
                ' Row n goes to slot n + 1, so slot 0 stays unused and slot k holds the k-th row
                ' in epoch order. The caller must size the arrays to more than the row count,
                ' which GetCertainty does from the last Epoch number.
                afCertainty(n + 1) = CSng(oDS.Rows(n)("Certainty"))
                If mbValidation Then
                    afCertaintyValidation(n + 1) = CSng(oDS.Rows(n)("ValidationCertainty"))
                End If
            Next n

            oDS.Dispose()
            oDS = Nothing
            oConn.Close()
            oConn.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ' Set up manBins from anTypes array given and the values in the settings
    Public Sub SetBinArray(ByVal anInputTypes() As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nInput As Integer

            ' Rebuilt with one entry per input; anInputTypes must have at least mnNumInputs
            ' entries, and mnNumInputs = 0 leaves an empty array. mnGridPoints and mnMaxBins are
            ' only raised here, never reset, so larger values from before carry over.
            ReDim manBins(mnNumInputs - 1)
            For nInput = 0 To mnNumInputs - 1

                ' Type 1 gives 2 bins, type 2 gives 3, and any other type gives mnNumBins with
                ' mnNumBins - 1 grid points, so mnGridPoints can exceed 3. E.g. mnNumBins = 5 and
                ' types {1, 2, 0}, starting from 0, give manBins {2, 3, 5}, mnGridPoints 4 and
                ' mnMaxBins 5.
                Select Case anInputTypes(nInput)
                    Case 1    'This if-else is slightly confusing but
                        manBins(nInput) = 2                 'however this just makes the grid have points constantly
                        mnGridPoints = Max(mnGridPoints, 2) 'for their respective points 2 or 3
                    Case 2
                        manBins(nInput) = 3
                        mnGridPoints = Max(mnGridPoints, 3)
                    Case Else
                        manBins(nInput) = mnNumBins
                        mnGridPoints = Max(mnGridPoints, mnNumBins - 1)
                End Select

                'Set the value of mnMaxBins to the values of manBins
                mnMaxBins = Max(mnMaxBins, manBins(nInput))

            Next nInput

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    'Initializes data and array values
    Public Sub InitializeSettings()
        Dim sNativeInfo As String = String.Empty
        Try
            'Defaults
            mbAutomatic = True
            mbGlobal = False
            mbDynamic = False
            mnDynamicStep = enuDynamicStepType.enuQuarterly
            mnRescaleMethod = enuRescaleMethod.enuLinear
            ' enuBoth makes GetNetArrays read both the long and the short tables.
            mnTrainFor = enuTrainFor.enuBoth
            mbBackTest = True
            ' Today carries no time of day.
            mdLastDate = Today
            mnBarsPriorTo = 1000

            ' Must run after mnNumInputs is set, since the automatic settings are derived from it.
            SetAutomaticSettings()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Sizes the net from mnNumInputs, so that must be set first. Hidden neurons are 1.5 times the
    ''' inputs, and CShort rounds a .5 to the nearest even number: 5 inputs give 8 and 3 give 4. The
    ''' sample cap is 5 × hidden × (inputs + 1), at least 500: 10 inputs give 15 hidden and 825
    ''' samples; 4 inputs give 6 hidden and 150, raised to 500.
    ''' </summary>
    Public Sub SetAutomaticSettings()
        Dim sNativeInfo As String = String.Empty
        Try
            ' Set Optimum Settings
            mnNumHiddenNeurons = CShort(1.5 * mnNumInputs)
            mnNumHiddenNeuronsTwo = 0
            mbExtraLayer = False
            ' Uses the hidden count set above, so these two assignments must keep their order.
            mnMaxSamples = 5 * mnNumHiddenNeurons * (mnNumInputs + 1)
            If mnMaxSamples < 500 Then mnMaxSamples = 500
            mfLearningRate = 0.05
            mbAdaptive = True
            mfMomentum = 0.75
            mfMaxError = 5
            mfOutlierStDev = 5
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
End Class
