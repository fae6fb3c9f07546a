' Converts instrument symbols between the internal notation and each vendor's notation, driven by
' format strings and lookup tables in a Jet database. After DBFullName is set, Open caches five
' tables as DataTables that every later translation reads, and Dispose releases them together with
' the connection. VendorSymbol and NirvSymbol switch on symbol type and hand off to per-type
' routines: index lookup for enuCorp and enuMuni, share-class templates for stocks, state-machine
' parsing plus placeholder templates for forex, comma-separated tokens for futures, and
' String.Format for options. SymbolTranslation rows override base symbols in both directions.
' Public members log exceptions accepted by modOTError.FilterNativeException and then return their
' type's default.
Imports ZenveLor
Imports VelnoMex
Imports System.Runtime.InteropServices

Public Class CVendorDB
    ''' <summary>
    ''' Vendor index compared against nVendorID in both forex paths. For this vendor, symbols with
    ''' contributor B or T use the layout contributor, pair, forward code ("%C%B%F") instead of the
    ''' ForexFormat from its VendorFormat row.
    ''' </summary>
    Const IQFEED_VENDOR_ID = 4
    ''' <summary>
    ''' Full path of the database file. Only Open reads it, as the Data Source, so changing it has
    ''' no effect until the next Open.
    ''' </summary>
    Private msDbFullName As String
    ''' <summary>
    ''' VendorFormat rows, one per vendor, found with the filter "index = &lt;nVendorID&gt;".
    ''' Columns such as ClassFormat, ForexFormat, FutureFormat, ContFormat, OptionFormat,
    ''' CurrencySeparator and ContributorSeparator drive every template-based translation, and only
    ''' the first matching row is read.
    ''' </summary>
    Private mdtVendors As DataTable
    ''' <summary>
    ''' SymbolTranslation rows pairing NirvSymbol with VendorSymbol per VendorIndex and SymbolType.
    ''' They are searched in both directions to override base symbols and currency pairs, and
    ''' ReOpenSymbolTranslationTable replaces this cached copy.
    ''' </summary>
    Private mdtTranslation As DataTable
    ''' <summary>
    ''' Indexes rows keyed by OTSymbol, with one column per vendor named by the vendor ID string.
    ''' Used for enuCorp and enuMuni symbols in both directions.
    ''' </summary>
    Private mdtIndexes As DataTable
    ''' <summary>
    ''' Live connection used by Open, ReOpenSymbolTranslationTable,
    ''' InsertRecordIntoSymbolsTranslationTable and GetTableData. The translation lookups read only
    ''' the cached tables.
    ''' </summary>
    Private moConn As CADOConnection
    ''' <summary>
    ''' Month lookup for the "mn" future token: keys are internal month codes and values are vendor
    ''' codes. BuildVendorFutureSymbol maps key to value, and DetermineMonthYearBase reads two
    ''' vendor characters and searches the values to map them back to a key.
    ''' </summary>
    Private mcolMonths As SortedList(Of String, String)
    ''' <summary>
    ''' CountrySpecificSymbols rows joined with the vendor name, filtered by VendorID, CountryCode
    ''' and SymbolType in CountrySpecificSymbols.
    ''' </summary>
    Private mdtCountrySymbols As DataTable
    ''' <summary>
    ''' VendorsList rows. GetVendorIDAndName reads the ID from column 0 and the name from column 1
    ''' by position.
    ''' </summary>
    Private mdtVendorsList As DataTable

    ''' <summary>
    ''' Opens the Jet connection to msDbFullName and loads the five cached tables, so DBFullName
    ''' must be set first. The tables load one after another, so a failure part way through leaves
    ''' the later fields Nothing and the exception goes to the logging filter.
    ''' </summary>
    Public Sub Open()
        Dim sWinError As String = String.Empty
        Try
            ' Mode=Share Deny None lets other connections open the same file while this one holds
            ' it.
            moConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                                           "Jet OLEDB:Engine Type=5;" & _
                                                           "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                                           "Jet OLEDB:Create System Database=False;" & _
                                                           "Jet OLEDB:Database Locking Mode=1;" & _
                                                           "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                                           "Jet OLEDB:Encrypt Database=False;" & _
                                                           "Jet OLEDB:Global Bulk Transactions=1;" & _
                                                           "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                                           "Jet OLEDB:Registry Path=;" & _
                                                           "Jet OLEDB:SFP=False;" & _
                                                           "Jet OLEDB:System database=;" & _
                                                           "Extended Properties=;" & _
                                                           "Mode=Share Deny None;" & _
                                                           "Persist Security Info=False;" & _
                                                           "Data Source=" & msDbFullName)
            moConn.Open()


            mdtIndexes = moConn.GetDataTable("SELECT * FROM Indexes", "indexes")
            mdtTranslation = moConn.GetDataTable("SELECT * FROM SymbolTranslation", "Translation")
            mdtVendors = moConn.GetDataTable("SELECT * FROM VendorFormat", "VendorFormat")
            ' The left join keeps every CountrySpecificSymbols row even when its vendorid has no
            ' VendorsList entry. For such a row, vendorname is null.
            Dim strCountrySymbolQuery As String = "SELECT CountrySpecificSymbols.*, vendorslist.vendorname " & _
                                                     " FROM CountrySpecificSymbols left join  vendorslist on CountrySpecificSymbols.vendorid = vendorslist.vendorid"
            mdtCountrySymbols = moConn.GetDataTable(strCountrySymbolQuery, "CountryTable")
            mdtVendorsList = moConn.GetDataTable("SELECT * FROM VendorsList", "VendorsList")
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Sub
    ''' <summary>
    ''' Discards the cached SymbolTranslation table and reloads it, so rows written through
    ''' InsertRecordIntoSymbolsTranslationTable become visible to the translation lookups. Returns
    ''' True only when a fresh table was loaded. With a closed connection the field is left Nothing
    ''' and False is returned.
    ''' </summary>
    Public Function ReOpenSymbolTranslationTable() As Boolean
        Dim sWinError As String = String.Empty
        Try
            ' The old table is disposed before any check, so a table from an earlier Open or
            ' reload must exist.
            mdtTranslation.Dispose()
            mdtTranslation = Nothing
            ' The first branch is empty, so nothing is loaded unless the connection is open.
            If Not moConn.State = ConnectionState.Open Then
            Else
                mdtTranslation = moConn.GetDataTable("SELECT * FROM SymbolTranslation", "Translation")

            End If
            If Not mdtTranslation Is Nothing Then
                Return True
            Else
                Return False
            End If
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Function
    ''' <summary>
    ''' Runs the caller's SQL text unchanged on the open connection and returns True once it
    ''' completes. Returns False without executing when there is no open connection. The cached
    ''' translation table is not refreshed here; call ReOpenSymbolTranslationTable afterwards so
    ''' lookups see the new row.
    ''' </summary>
    Public Function InsertRecordIntoSymbolsTranslationTable(ByVal sSQL As String) As Boolean
        Dim sWinError As String = String.Empty
        Try
            If moConn Is Nothing OrElse Not moConn.State = ConnectionState.Open Then
                Return False
            End If
            moConn.ExecuteNonQuery(sSQL)
            Return True

        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Function


    ''' <summary>
    ''' Clears the month list, disposes every cached table, and closes and disposes the connection,
    ''' setting each field to Nothing. The steps run in this order without Nothing checks. If a
    ''' field was never set, the first dereference of it raises an exception that goes to the
    ''' logging filter, and the remaining resources are left as they were.
    ''' </summary>
    Public Sub Dispose()
        Dim sWinError As String = String.Empty
        Try
            mcolMonths.Clear()
            mcolMonths = Nothing
            msDbFullName = Nothing
            mdtVendors.Dispose()
            mdtVendors = Nothing
            mdtTranslation.Dispose()
            mdtTranslation = Nothing
            mdtIndexes.Dispose()
            mdtIndexes = Nothing
            mdtCountrySymbols.Dispose()
            mdtCountrySymbols = Nothing
            mdtVendorsList.Dispose()
            mdtVendorsList = Nothing
            moConn.Close()
            moConn.Dispose()
            moConn = Nothing
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Sub

    ''' <summary>
    ''' The setter only stores the path; it takes effect at the next Open.
    ''' </summary>
    Public Property DBFullName() As String
        Get
            Dim sWinError As String = String.Empty
            Try
                Return msDbFullName
            Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
                modOTError.LogError(excep, _
                                    Err.Number, _
                                    Err.Description, _
                                    excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                    False)
            End Try
        End Get
        Set(ByVal value As String)
            msDbFullName = value
        End Set
    End Property

    ''' <summary>
    ''' Maps an internal symbol to a vendor symbol according to symbol type. Both ByRef outputs are
    ''' blanked first, and sVendorBaseSymbol is filled only on the future path. Returns True for
    ''' every listed type, even when the chosen routine fell back to the input symbol. Any other
    ''' type returns False with empty outputs. sCountry and sOTExchange are not read here.
    ''' </summary>
    Public Function VendorSymbol(ByVal nVendorID As Integer, _
                                ByVal sVendorID As String, _
                                ByVal sOTSymbol As String, _
                                ByVal sCountry As String, _
                                ByVal sOTExchange As String, _
                                ByVal nSymbolType As enuSymbolType, _
                                ByRef sVendorBaseSymbol As String, _
                                ByRef sVendorSymbol As String) As Boolean

        Dim sWinError As String = String.Empty
        Try
            sVendorBaseSymbol = ""
            sVendorSymbol = ""

            Select Case nSymbolType
                Case enuSymbolType.enuCorp, _
                     enuSymbolType.enuMuni

                    ' Searches the Indexes table by internal symbol; the column named by sVendorID
                    ' supplies the vendor symbol. nVendorID is not used on this path.
                    sVendorSymbol = GetVendodrSymbol(mdtIndexes, sOTSymbol, sVendorID)

                Case enuSymbolType.enuSymbolTypeFuture

                    ' Futures use VendorFormat templates. sVendorBaseSymbol receives the base root
                    ' after the SymbolTranslation override.
                    sVendorSymbol = GetVendorSymbol(mdtVendors, sOTSymbol, nVendorID, sVendorID, nSymbolType, sVendorBaseSymbol)

                Case enuSymbolType.enuSymbolTypeForex
                    sVendorSymbol = GetVendorSymbolForex(mdtVendors, sOTSymbol, nVendorID, sVendorID)

                Case enuSymbolType.enuSymbolTypeStock
                    sVendorSymbol = GetVendorSymbolStock(mdtVendors, sOTSymbol, nVendorID, sVendorID)


                Case enuSymbolType.enuSymbolTypeOption
                    sVendorSymbol = GetVendorSymbolOption(mdtVendors, sOTSymbol, nVendorID, sVendorID)

                Case enuSymbolType.enuO2, _
                     enuSymbolType.enuCurrency, _
                     enuSymbolType.enuCDS, _
                     enuSymbolType.enuSymbolTypeIndex, _
                     enuSymbolType.enuDefinedPool, _
                     enuSymbolType.enuCommDT, _
                     enuSymbolType.enuCustomBasket, _
                     enuSymbolType.enuCollateral, _
                     enuSymbolType.enuCashEq

                    ' These types are passed through as the input text for every vendor.
                    sVendorSymbol = sOTSymbol

                Case Else
                    Return False
            End Select

            Return True
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites only symbols that contain a share-class dot, using the vendor's ClassFormat. The
    ''' input is returned unchanged for a symbol without a dot, a missing table or vendor row, an
    ''' empty ClassFormat, or a failed substitution.
    ''' </summary>
    Private Function GetVendorSymbolStock(ByVal oTable As DataTable, _
                                         ByVal sOTSymbol As String, _
                                         ByVal nVendorID As Integer, _
                                         ByVal sVendorId As String) _
                                         As String

        Dim oRows() As DataRow
        Dim sSQL As String
        Dim sClassFormat As String = String.Empty

        Dim sVendorSymbol As String = sOTSymbol

        If oTable Is Nothing Then
            Return sVendorSymbol
        End If
        If sVendorSymbol.IndexOf(".") < 0 Then
            Return sVendorSymbol
        End If
        sSQL = "index = " & nVendorID
        oRows = oTable.Select(sSQL)
        If oRows Is Nothing OrElse oRows.Length = 0 Then
            Return sVendorSymbol
        End If
        ' A database null comes back as DBNull rather than Nothing. Its ToString is empty, so the
        ' length test below is what rejects it.
        If oRows(0)("ClassFormat") Is Nothing Then
            Return sVendorSymbol
        End If
        sClassFormat = oRows(0)("ClassFormat").ToString.Trim
        If sClassFormat.Length = 0 Then
            Return sVendorSymbol
        End If
        If Not TranslateStockClassByVendor(nVendorID, sVendorId, sOTSymbol, sClassFormat, sVendorSymbol) Then
            sVendorSymbol = sOTSymbol
        End If
        Return sVendorSymbol
    End Function
    ''' <summary>
    ''' Splits the internal symbol at its first dot into base and class, then substitutes them for
    ''' %B and %C in the vendor format. For example, "ABC.B" with format "%B/%C" gives base "ABC"
    ''' and class "B", and the result is "ABC/B"; "CPA.TO.CL" gives class "TO.CL". The caller
    ''' guarantees a dot exists, since without one the Substring call would throw. On False, sSymbol
    ''' still holds a partial result, which callers discard.
    ''' </summary>
    Private Function TranslateStockClassByVendor(ByVal nVendorID As Integer, _
                                                ByVal sVendorID As String, _
                                                ByVal sOTSymbol As String, _
                                                ByVal sFormat As String, _
                                                ByRef sSymbol As String) As Boolean
        Dim nPos As Integer = -1
        Dim sBase As String = String.Empty
        Dim sClass As String = String.Empty



        'AAPL.CL
        'CPA.TO.CL
        nPos = sOTSymbol.IndexOf(".")
        sBase = sOTSymbol.Substring(0, nPos)
        sClass = sOTSymbol.Substring(nPos + 1)

        'symbol format
        'B.CL
        sSymbol = sFormat


        ' Replace is case-sensitive, so lower-case placeholders stay in the text and are caught by
        ' the checks below.
        If sSymbol.IndexOf("%B") >= 0 Then
            sSymbol = sSymbol.Replace("%B", sBase)
        End If
        If sSymbol.IndexOf("%C") >= 0 Then
            sSymbol = sSymbol.Replace("%C", sClass)
        End If

        ' If the format contained neither placeholder, the result equals the format text, and the
        ' vendor row cannot express this symbol.
        If StrComp(sSymbol, sFormat, CompareMethod.Text) = 0 Then   'nothing was replaced
            Return False 'vendor data error
        End If
        ' Any remaining % marks an unrecognised placeholder. For example, "%B.%X" becomes
        ' "ABC.%X", so the translation is rejected.
        If sSymbol.IndexOf("%") >= 0 Then
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' Reads the vendor's forex settings and passes them to TranslateForexByVendor. The
    ''' SpotIndicator column travels as sExceptions and becomes the forward code used when the
    ''' symbol carries none. A missing table, a missing vendor row or a False result all yield the
    ''' input.
    ''' </summary>
    Private Function GetVendorSymbolForex(ByVal oTable As DataTable, _
                                        ByVal sOTSymbol As String, _
                                        ByVal nVendorID As Integer, _
                                        ByVal sVendorId As String) As String



        Dim oRows() As DataRow
        Dim sSQL As String

        Dim sContributorSeparator As String = String.Empty
        Dim sFormat As String = String.Empty
        Dim sDefaultContributor As String = String.Empty
        Dim sCurrencySeparator As String = String.Empty
        Dim sExceptions As String = String.Empty
        Dim sDefaultRefCurrency As String = String.Empty
        Dim sVendorSymbol As String = ""

        sVendorSymbol = sOTSymbol

        If oTable Is Nothing Then
            Return sVendorSymbol
        End If
        sSQL = "index = " & nVendorID
        oRows = oTable.Select(sSQL)
        If oRows Is Nothing OrElse oRows.Length = 0 Then
            Return sVendorSymbol
        End If


        sFormat = oRows(0)("ForexFormat").ToString.Trim
        sCurrencySeparator = oRows(0)("CurrencySeparator").ToString.Trim
        sContributorSeparator = oRows(0)("ContributorSeparator").ToString.Trim
        sExceptions = oRows(0)("SpotIndicator").ToString.Trim
        sDefaultContributor = oRows(0)("DefaultContributor").ToString.Trim

        'EUR/USD>B BFCM<CJ Comdty
        sDefaultRefCurrency = oRows(0)("DefaultRefCurrency").ToString.Trim
        If Not TranslateForexByVendor(nVendorID, sVendorId, sOTSymbol, sFormat, sCurrencySeparator, sContributorSeparator, sExceptions, sDefaultContributor, sDefaultRefCurrency, sVendorSymbol) Then
            sVendorSymbol = sOTSymbol
        End If

        Return sVendorSymbol
    End Function
    ''' <summary>
    ''' Builds a future or continuation symbol. A symbol longer than two characters that ends in
    ''' ".." is a continuation and uses ContFormat; any other symbol uses FutureFormat. For a dated
    ''' future the base is everything before the month letter and year digit that end the last digit
    ''' run, so "XYH5" gives base "XY". The base then goes through SymbolTranslation before the
    ''' template is applied, and sVendorBase returns that translated base.
    ''' </summary>
    Private Function GetVendorSymbol(ByVal oTable As DataTable, _
                                    ByVal sOTSymbol As String, _
                                    ByVal nVendorID As Integer, _
                                    ByVal sVendorId As String, _
                                    ByVal nSymbolType As enuSymbolType, _
                                    ByRef sVendorBase As String) As String



        Dim nPos As Integer
        Dim oRows() As DataRow
        Dim sSQL As String
        Dim sFormat As String


        Dim sVendorSymbol As String = ""
        Dim bIsContin As Boolean = False

        If sOTSymbol.Length > 2 AndAlso sOTSymbol.EndsWith("..") Then
            bIsContin = True
        End If
        sSQL = "index = " & nVendorID
        oRows = oTable.Select(sSQL)
        If oRows Is Nothing OrElse oRows.Length = 0 Then
            Return sOTSymbol
        End If

        If bIsContin Then
            sFormat = oRows(0)("ContFormat").ToString.Trim
        Else
            sFormat = oRows(0)("FutureFormat").ToString.Trim
        End If

        ' nPos starts at the end, or at "=" when present so that anything after it is ignored, and
        ' moves left until the character before it is a digit. It ends just after the last digit:
        ' 4 for "XYH5" and also 4 for "XYH5=Z".
        nPos = sOTSymbol.Length
        If sOTSymbol.IndexOf("=") <> -1 Then
            nPos = sOTSymbol.IndexOf("=")
        End If
        While nPos > 0 AndAlso Not Char.IsDigit(sOTSymbol.Chars(nPos - 1))
            nPos -= 1
        End While

        ' A dated future needs at least three characters before nPos (base, month, year digit),
        ' the last of them a digit, or the input is returned. Continuations skip this test because
        ' they carry no digits.
        If nPos < 3 OrElse Not Char.IsDigit(sOTSymbol.Chars(nPos - 1)) Then
            If Not bIsContin Then 'bad symbol
                Return sOTSymbol
            End If
        End If

        If Not bIsContin Then
            sVendorBase = sOTSymbol.Substring(0, nPos - 2).Trim
        Else
            ' For a continuation the trailing ".." is dropped, so "XY.." gives "XY".
            sVendorBase = sOTSymbol.Substring(0, sOTSymbol.Length - 2).Trim
        End If
        If sVendorBase.Length = 0 Then
            modOTError.Log("Future base symbol is empty")
            Return sOTSymbol
        End If

        Dim bIsTranslationInUse As Boolean
        ' Looks up the base in SymbolTranslation for this vendor and type. When no row matches the
        ' base is kept, because the lookup copies its input to the output first.
        GetVendorSpecificSymbolFromTranslation(nVendorID, sVendorId, sVendorBase, nSymbolType, sVendorBase, bIsTranslationInUse)
        If bIsContin Then
            If Not TranslateContFutureByVendor(sOTSymbol, sVendorBase, sFormat, sVendorSymbol) Then
                sVendorSymbol = sOTSymbol
            End If


        ElseIf Not TranslateFutureByVendor(sOTSymbol, sVendorBase, sFormat, sVendorSymbol) Then
            sVendorSymbol = sOTSymbol
        End If

        Return sVendorSymbol
    End Function
    ''' <summary>
    ''' Parses the option symbol with ParseOptionSymbol and passes its parts to String.Format with
    ''' the vendor's OptionFormat. The arguments are: {0} the base; {1}, {2} and {3} the same expiry
    ''' date; {4} the MonthCode result; {5} "C" or "P"; {6} the strike; {7} the strike's whole part;
    ''' {8} its fraction in thousandths. A missing row, an empty format or a failed parse returns
    ''' the input.
    ''' </summary>
    Private Function GetVendorSymbolOption(ByVal oTable As DataTable, _
                                        ByVal sOTSymbol As String, _
                                        ByVal nVendorID As Integer, _
                                        ByVal sVendorId As String) As String

        Dim bIsCall As Boolean
        Dim dtExpiration As Date
        Dim nStrike As Single
        Dim nBeforeDecimal, nAfterDecimal As Integer
        Dim oRows() As DataRow
        Dim sSQL As String
        Dim sFormat As String
        Dim sBase As String
        Dim sVendorSymbol As String = ""
        sBase = String.Empty

        sSQL = "index = " & nVendorID
        oRows = oTable.Select(sSQL)
        If oRows Is Nothing OrElse oRows.Length = 0 Then
            Return sOTSymbol
        End If
        sFormat = oRows(0)("OptionFormat").ToString.Trim
        If sFormat.Length = 0 Then
            Return sOTSymbol
        End If

        If Not ParseOptionSymbol(sOTSymbol, bIsCall, sBase, dtExpiration, nStrike) Then
            Return sOTSymbol
        End If
        ' For a strike of 12.5 the whole part is 12, and the fraction 0.5 times 1000 gives 500.
        ' Rounding to three places before multiplying keeps a single-precision value such as
        ' 0.4999999 from truncating to 499.
        nBeforeDecimal = Math.Truncate(nStrike)
        nAfterDecimal = Int(Math.Round((nStrike - nBeforeDecimal), 3) * 1000)
        sVendorSymbol = String.Format(sFormat, sBase, dtExpiration, dtExpiration, dtExpiration, _
               MonthCode(bIsCall, dtExpiration.Month), TIIf(bIsCall, "C", "P"), nStrike, nBeforeDecimal, nAfterDecimal)

        Return sVendorSymbol
    End Function

    ''' <summary>
    ''' Looks up enuCorp and enuMuni symbols in the Indexes table by OTSymbol and returns the value
    ''' in the column named by sVendorID. No matching row, or an empty cell, returns the input.
    ''' </summary>
    Private Function GetVendodrSymbol(ByVal oTable As DataTable, _
                                    ByVal sOTSymbol As String, _
                                    ByVal sVendorID As String) As String


        'we can do this one directly
        Dim oRows() As DataRow
        Dim sSQL As String
        Dim sVendorSymbol As String

        sSQL = "OTSymbol = '" & sOTSymbol & "'"
        oRows = oTable.Select(sSQL)
        If oRows Is Nothing OrElse oRows.Length = 0 Then
            Return sOTSymbol
        End If
        sVendorSymbol = oRows(0)(sVendorID).ToString.Trim
        If sVendorSymbol.Length = 0 Then
            sVendorSymbol = sOTSymbol
        End If
        Return sVendorSymbol
    End Function

    ''' <summary>
    ''' Maps a vendor symbol back to the internal notation according to symbol type. Options and
    ''' unlisted types pass through unchanged, and forex is parsed with no default contributor or
    ''' contract. Returns True whenever no exception occurs, even if the chosen routine fell back to
    ''' the input. sCountry and sExchange are not read.
    ''' </summary>
    Public Function NirvSymbol(ByVal nVendorID As Integer, _
                               ByVal sVendorID As String, _
                               ByVal sVendorSymbol As String, _
                               ByVal sCountry As String, _
                               ByVal sExchange As String, _
                               ByVal nSymbolType As enuSymbolType, _
                               ByRef sNirvSymbol As String) As Boolean


        Dim sWinError As String = String.Empty


        Try

            Select Case nSymbolType
                Case enuSymbolType.enuCorp, _
                    enuSymbolType.enuMuni

                    sNirvSymbol = GetNirvSymbol(mdtIndexes, nVendorID, sVendorID, sVendorSymbol)

                Case enuSymbolType.enuSymbolTypeFuture

                    sNirvSymbol = GetNirvSymbolFuture(mdtVendors, nVendorID, sVendorID, sVendorSymbol)

                Case enuSymbolType.enuSymbolTypeForex
                    sNirvSymbol = NirvSymbol_Forex(nVendorID, sVendorID, sVendorSymbol, "", "")


                Case enuSymbolType.enuSymbolTypeStock
                    sNirvSymbol = NirvSymbol_Stock(nVendorID, sVendorID, sVendorSymbol)

                Case enuSymbolType.enuSymbolTypeOption
                    sNirvSymbol = sVendorSymbol
                Case Else
                    sNirvSymbol = sVendorSymbol

            End Select

            Return True
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Function
    ''' <summary>
    ''' Converts a vendor share-class symbol back to the internal base.class form using the vendor's
    ''' ClassFormat. With no table, no vendor row, an empty format or a symbol that cannot be split,
    ''' the input is returned.
    ''' </summary>
    Public Function NirvSymbol_Stock(ByVal nVendorID As Integer, _
                                       ByVal sVendorID As String, _
                                       ByVal sVendorSymbol As String) As String

        Dim sWinError As String = String.Empty
        Try
            Dim oRows() As DataRow
            Dim sSQL As String
            Dim sFormat As String = String.Empty
            Dim sDalrizaSymbol As String = String.Empty

            sDalrizaSymbol = sVendorSymbol
            If mdtVendors Is Nothing Then
                Return sDalrizaSymbol
            End If
            sSQL = "index = " & nVendorID
            oRows = mdtVendors.Select(sSQL)
            If oRows Is Nothing OrElse oRows.Length = 0 Then
                Return sDalrizaSymbol
            End If
            sFormat = oRows(0)("ClassFormat").ToString.Trim
            If sFormat.Length = 0 Then
                Return sDalrizaSymbol
            End If
            If Not GetDalrizaStockClassSymbol(sVendorSymbol, sFormat, sDalrizaSymbol) Then
                sDalrizaSymbol = sVendorSymbol
            End If
            Return sDalrizaSymbol
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try

    End Function
    ''' <summary>
    ''' Reverses the class template. The text between the first two format characters and %C is
    ''' taken as the separator, and the vendor symbol is split at the separator's first occurrence.
    ''' For format "%B/%C", %C is at 3, the separator is "/", and "ABC/B" becomes "ABC.B". The first
    ''' two format characters are skipped without being checked. %C before position 2, or an empty
    ''' separator, fails.
    ''' </summary>
    Private Function GetDalrizaStockClassSymbol(ByVal sVendorSymbol As String, _
                                                ByVal sFormat As String, _
                                                ByRef sSymbol As String) As Boolean

        ' sVBSymbol:as239vb
        'sFormat : %CAS%B
        'sSymbol : as239  (internal symbol)

        Dim nPos As Integer
        Dim sBase As String = String.Empty
        Dim sClass As String = String.Empty
        Dim sSeparator As String

        sSymbol = sVendorSymbol
        nPos = sFormat.IndexOf("%C")
        If nPos < 2 Then
            Return False
        End If
        sSeparator = sFormat.Substring(2, nPos - 2)
        If sSeparator.Length = 0 Then
            Return False
        End If
        ' Fails when the separator does not occur in the vendor symbol, leaving sSymbol equal to
        ' the input.
        nPos = sVendorSymbol.IndexOf(sSeparator)
        If nPos < 0 Then
            Return False
        End If
        sBase = sVendorSymbol.Substring(0, nPos)
        sClass = sVendorSymbol.Substring(nPos + sSeparator.Length)
        sSymbol = sBase & "." & sClass
        Return True
    End Function
    ''' <summary>
    ''' Reverses a vendor future symbol in three steps. DetermineMonthYearBase splits it by the
    ''' vendor's FutureFormat into month, one-digit year and vendor base. SymbolTranslation turns
    ''' the vendor base into the internal base. The fixed format "[B],[M],[Y1]" then reassembles
    ''' base, month and year digit, so with that same vendor format "XYH5" comes back as "XYH5" when
    ''' no translation row exists. Any failure returns the input.
    ''' </summary>
    Private Function GetNirvSymbolFuture(ByVal oTable As DataTable, _
                                        ByVal nVendorId As Integer, _
                                        ByVal sVendorID As String, _
                                        ByVal sVendorSymbol As String) As String


        Dim oRows() As DataRow
        Dim sFormat As String = ""
        Dim sBase As String = ""
        Dim sYear As String = ""
        Dim sMonth As String = ""
        Dim bSuccess As Boolean
        Dim sVBSymbol As String
        Dim sSymbolFormat As String = ""
        Dim sVendor As String = ""

        sVBSymbol = sVendorSymbol
        oRows = oTable.Select("Index = " & nVendorId)
        If oRows Is Nothing OrElse oRows.Length = 0 Then   'error
            Return sVBSymbol
        End If
        ' FutureFormat is used untrimmed here, unlike on the outbound path.
        sFormat = oRows(0)("FutureFormat").ToString

        If Not DetermineMonthYearBase(sFormat, sVendorSymbol, sMonth, sYear, sVendor) Then
            Return sVBSymbol
        End If
        'determine actual base
        GetDalrizaSpecificSymbolFromTranslation(nVendorId, _
                                       sVendor, _
                                       enuSymbolType.enuSymbolTypeFuture, _
                                       sBase, _
                                       bSuccess)

        ' The internal future layout is always base, month code and single year digit, whatever
        ' the vendor layout.
        sSymbolFormat = "[B],[M],[Y1]"

        If Not BuildVendorFutureSymbol(sMonth, sYear, sBase, "", sSymbolFormat, sVBSymbol) Then
            sVBSymbol = sVendorSymbol
        End If
        Return sVBSymbol

    End Function

    ''' <summary>
    ''' Reverse Indexes lookup for enuCorp and enuMuni. Finds the row whose column named by
    ''' sVendorID holds the vendor symbol and returns its OTSymbol. Returns the input if there is no
    ''' row or the cell is empty.
    ''' </summary>
    Private Function GetNirvSymbol(ByVal oTable As DataTable, _
                                ByVal nVendorId As Integer, _
                                ByVal sVendorID As String, _
                                ByVal sVendorSymbol As String) As String

        Dim oRows() As DataRow
        Dim sNirvSymbol As String

        sNirvSymbol = sVendorSymbol
        oRows = oTable.Select(sVendorID & " = '" & sVendorSymbol & "'")
        If oRows Is Nothing OrElse oRows.Length = 0 Then
            Return sNirvSymbol
        End If

        sNirvSymbol = oRows(0)("OTSymbol").ToString.Trim
        If sNirvSymbol.Length = 0 Then
            sNirvSymbol = sVendorSymbol
        End If

        Return sNirvSymbol
    End Function

    ''' <summary>
    ''' Parses a vendor forex symbol with the vendor's ForexFormat and rebuilds it in the internal
    ''' layout "%B%S%C %F": currency base, contributor separator and contributor, then a space and
    ''' the contract code. Contributor and contract are dropped when they equal their defaults, and
    ''' a SymbolTranslation row may replace the currency pair. Any parse or build failure returns
    ''' the input.
    ''' </summary>
    Public Function NirvSymbol_Forex(ByVal nVendorID As Integer, _
                                    ByVal sVendorID As String, _
                                    ByVal sVendorSymbol As String, _
                                    ByVal sDefaultContributor As String, _
                                    ByVal sDefaultContract As String) As String

        Dim sWInError As String = String.Empty
        Dim nChar As Integer = 0

        Try
            Dim bIsTranslated As Boolean = False
            Dim nVendorIndex As Integer
            Dim oRows() As DataRow
            Dim sCurrBase As String = String.Empty
            Dim sFormat As String = String.Empty
            Dim sFirstCurr As String = String.Empty
            Dim sSeparator As String = String.Empty
            Dim sNirvSymbol As String
            Dim sSecondCurr As String = String.Empty
            Dim sContributorSeparator As String = String.Empty
            Dim sContributor As String = String.Empty
            Dim sVendorDefaultContributor As String = String.Empty
            Dim sContract As String = String.Empty
            Dim sSQL As String
            Dim sVBSymbol As String = String.Empty
            sNirvSymbol = String.Empty


            sNirvSymbol = sVendorSymbol
            If mdtVendors Is Nothing OrElse mdtTranslation Is Nothing Then
                Return sNirvSymbol
            End If

            sSQL = "index = " & nVendorID

            oRows = mdtVendors.Select(sSQL)
            If oRows Is Nothing OrElse oRows.Length = 0 Then
                Return sNirvSymbol
            End If
            sFormat = oRows(0)("ForexFormat").ToString().Trim()
            ' For this vendor, a run of at least seven leading letters starting with B or T is
            ' read as a one-letter contributor followed by a six-letter pair. For example,
            ' "BEURUSD" counts seven letters and switches the format to "%C%B%F", the layout
            ' TranslateForexByVendor produces for this vendor.
            If nVendorID = IQFEED_VENDOR_ID Then
                For nVendorIndex = 0 To sVendorSymbol.Length - 1
                    If Not Char.IsLetter(sVendorSymbol.Chars(nVendorIndex)) Then
                        Exit For
                    End If
                    nChar += 1
                Next

                If nChar >= 7 Then
                    If Char.ToUpper(sVendorSymbol.Chars(0)) = "B"c OrElse Char.ToUpper(sVendorSymbol.Chars(0)) = "T"c Then
                        sFormat = "%C%B%F"
                    End If
                End If

            End If

            sSeparator = oRows(0)("CurrencySeparator").ToString().Trim()
            sContributorSeparator = oRows(0)("ContributorSeparator").ToString.Trim
            sVendorDefaultContributor = oRows(0)("DefaultContributor").ToString.Trim

            ' Fills the two currencies, the contributor and the contract from the symbol according
            ' to sFormat. A False result returns the input.
            If Not ParseVendorForexSymbol(sFormat, sSeparator, sContributorSeparator, sVendorSymbol, sVendorSymbol.Length, sFirstCurr, sSecondCurr, sContributor, sContract, 32) Then
                Return sNirvSymbol
            End If
            ' For the vendor ID string compared here, the two-letter contributor codes BC and TN
            ' are shortened to their one-letter forms.
            If sVendorID.ToUpper = "DTN" Then
                Select Case sContributor.ToUpper
                    Case "BC"
                        sContributor = "B"
                    Case "TN"
                        sContributor = "T"
                End Select
            End If

            'If the vendor default contributor is the same as the given default contributor,
            'clear both the symbol contributor and the default contributor

            If (Not sDefaultContributor Is Nothing) Then
                ' A non-empty caller default replaces the vendor row's DefaultContributor for the
                ' comparison below.
                If (sDefaultContributor.Length <> 0) Then
                    sVendorDefaultContributor = sDefaultContributor
                End If
            End If

            ' A contributor equal to the default, compared case-insensitively, is cleared along
            ' with the default, so neither appears in the result. An empty contributor against an
            ' empty default also counts as equal.
            If StrComp(sContributor, sVendorDefaultContributor, CompareMethod.Text) = 0 Then
                sContributor = ""
                sDefaultContributor = ""
            End If

            ' With no contract in the symbol, the caller's default contract is used. Otherwise the
            ' default falls back to "A0" and a matching contract is removed. NirvSymbol passes an
            ' empty default, so a parsed "A0" is dropped on that path.
            If sContract.Length = 0 AndAlso sDefaultContract.Length > 0 Then
                sContract += sDefaultContract

            Else

                If sDefaultContract.Length = 0 Then sDefaultContract = "A0"
                If StrComp(sContract, sDefaultContract, CompareMethod.Text) = 0 Then
                    sContract = ""
                End If
            End If

            'determine actual base
            sVBSymbol = sFirstCurr & sSeparator & sSecondCurr

            ' The pair joined with the vendor's currency separator, for example "EUR/USD" for
            ' separator "/", is looked up in SymbolTranslation. Without a row the base is the two
            ' currencies joined directly, "EURUSD".
            GetDalrizaSpecificSymbolFromTranslation(nVendorID, sVBSymbol, enuSymbolType.enuSymbolTypeForex, sCurrBase, bIsTranslated)

            If Not bIsTranslated Then
                sCurrBase = sFirstCurr & sSecondCurr
            End If
            ' The contract is passed both as forward code and as spot indicator, so an empty
            ' contract leaves %F empty and the trailing space is trimmed. For example, base
            ' "EURUSD" with no contributor and no contract gives "EURUSD".
            If Not BuildVendorForexSymbol("%B%S%C %F", sCurrBase, sContributor, sContributorSeparator, sContract, sContract, sDefaultContributor, sVBSymbol) Then
                Return sNirvSymbol
            End If
            sNirvSymbol = sVBSymbol
            Return sNirvSymbol

        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWInError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWInError, _
                                False)
        End Try
    End Function

    ''' <summary>
    ''' Fills the code and description arrays from the ForexContributors table through GetTableData.
    ''' Returns False when the table has no rows.
    ''' </summary>
    Public Function GetForexContributors(ByRef asCode() As String, _
                                     ByRef asDescription() As String, _
                                     ByRef nNumContributors As Integer) As Boolean


        Dim sWInError As String = String.Empty
        Try
            Return GetTableData("ForexContributors", asCode, asDescription, nNumContributors)
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWInError)
            modOTError.LogError(excep, _
                            Err.Number, _
                            Err.Description, _
                            excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWInError, _
                            False)
        End Try
    End Function

    ''' <summary>
    ''' Works like GetForexContributors, but reads the ForexSpotForwardCodes table.
    ''' </summary>
    Public Function GetForexSpotForwardRateCodes(ByRef asCode() As String, _
                                        ByRef asDescription() As String, _
                                        ByRef nNumStopForwardRateCodes As Integer) As Boolean

        Dim sWInError As String = String.Empty
        Try
            Return GetTableData("ForexSpotForwardCodes", asCode, asDescription, nNumStopForwardRateCodes)
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWInError)
            modOTError.LogError(excep, _
                            Err.Number, _
                            Err.Description, _
                            excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWInError, _
                            False)
        End Try
    End Function

    ''' <summary>
    ''' Applies a vendor future template to a dated symbol. Despite the local names, the last digit
    ''' before "=" or the end is the year argument and the character before it is the month
    ''' argument. Text from "=" onward is passed as a suffix. For "XYH5", format "[B],[M],[Y1]"
    ''' gives "XYH5", and "[B],[M],[Y2]" gives "XYH" plus two digits from GetContractYear. Too-short
    ''' symbols, continuations and blank bases are returned unchanged with True.
    ''' </summary>
    Protected Function TranslateFutureByVendor(ByVal sOTSymbol As String, _
                                        ByVal sVendorBase As String, _
                                        ByVal sVendorformat As String, _
                                    ByRef sVendorSymbol As String) As Boolean

        Dim nMonIdx As Integer
        Dim sContinuationMonth As String
        Dim sMonCodeOT As String
        Dim sContinuationLastDigit As String
        Dim sVendorBaseLocal As String


        If sOTSymbol.Length = 0 OrElse sVendorformat.Length = 0 OrElse sVendorBase.Length = 0 Then
            Return False
        End If
        sVendorSymbol = sOTSymbol

        If sOTSymbol.Length < 3 Then
            Return True
        End If
        If sOTSymbol.EndsWith("..") Then
            Return True
        End If
        If sVendorBase.Trim.Length = 0 Then
            Return True
        End If

        If sOTSymbol.IndexOf("=") <> -1 Then
            ' The suffix keeps the "=" itself, so "XYH5=Z" ends in "=Z" after building.
            sContinuationLastDigit = sOTSymbol.Substring(sOTSymbol.IndexOf("="))
            nMonIdx = sOTSymbol.IndexOf("=")
        Else
            nMonIdx = sOTSymbol.Length
            While nMonIdx > 0 AndAlso Not Char.IsDigit(sOTSymbol.Chars(nMonIdx - 1))
                nMonIdx -= 1
            End While
            ' Without "=", the suffix is whatever follows the last digit, often nothing.
            sContinuationLastDigit = sOTSymbol.Substring(nMonIdx)
        End If

        sContinuationMonth = sOTSymbol.Substring(nMonIdx - 1, 1)
        sMonCodeOT = sOTSymbol.Substring(nMonIdx - 2, 1)
        sVendorBaseLocal = sOTSymbol.Substring(0, nMonIdx - 2)

        ' Empty bases were rejected on entry, so here the caller's translated base always replaces
        ' the one cut from the symbol.
        If sVendorBase.Length > 0 Then
            sVendorBaseLocal = sVendorBase
        End If

        If Not BuildVendorFutureSymbol(sMonCodeOT, _
                                       sContinuationMonth, _
                                       sVendorBaseLocal, _
                                       sContinuationLastDigit, _
                                       sVendorformat, _
                                       sVendorSymbol) Then
            Return False
        End If

        Return True
    End Function

    Protected Function TranslateContFutureByVendor(ByVal sOTSymbol As String, _
                                                      ByVal sVendorBase As String, _
                                                      ByVal sVendorformat As String, _
                                                      ByRef sVendorSymbol As String) As Boolean


        Dim sPrefix, sSuffix As String
        Dim bIsPrefixExist As Boolean
        If sOTSymbol.Length = 0 OrElse sVendorformat.Length = 0 OrElse sVendorBase.Length = 0 Then
            Return False
        End If

        sVendorSymbol = sOTSymbol

        If sOTSymbol.Length < 3 Then
            Return True
        End If

        If sVendorformat.IndexOf("%NC") <> -1 Then
            Return True
        End If


        sPrefix = GetPrefixSuffix(sVendorformat, True, bIsPrefixExist)
        sSuffix = GetPrefixSuffix(sVendorformat, False, bIsPrefixExist)

        sVendorSymbol = sPrefix & sVendorBase & sSuffix


        Return True
    End Function

    ''' <summary>
    ''' Assembles a symbol from comma-separated format items. Each item is stripped of its first and
    ''' last character and lower-cased, so "[B]" becomes "b", and its first character picks the
    ''' part: b adds the base; y1 the raw year digit; y2 or y4 the contract year from
    ''' GetContractYear as two or four digits; mn the mcolMonths code; m the raw month; s nothing.
    ''' Any other item is appended as literal lower-case text, and sSuffix is added last. An empty
    ''' format or an mn month missing from mcolMonths returns False.
    ''' </summary>
    Protected Function BuildVendorFutureSymbol(ByVal sMonth As String, _
                                        ByVal sYear As String, _
                                        ByVal sBase As String, _
                                        ByVal sSuffix As String, _
                                        ByVal sVendorformat As String, _
                                        ByRef sVendorSymbol As String) As Boolean

        Dim asSymbolFormat() As String
        Dim nIdx As Integer
        Dim nYearPosition As Integer
        Dim nContractYear As Integer
        Dim sItem As String

        sVendorformat = sVendorformat

        If sVendorformat.Length = 0 Then
            Return False
        End If

        sVendorSymbol = ""
        If sVendorformat.IndexOf(",") = -1 Then
        End If

        asSymbolFormat = sVendorformat.Split(","c)

        If asSymbolFormat.Length = 0 Then
            sVendorSymbol = sVendorSymbol & sSuffix
            Return True
        End If


        sVendorSymbol = ""
        ' Each item must be at least two characters long, or the Substring length becomes
        ' negative.
        For nIdx = 0 To asSymbolFormat.Length - 1
            'cut off % and trailing space
            sItem = (asSymbolFormat(nIdx).Trim()).Substring(1, asSymbolFormat(nIdx).Trim.Length - 2).ToLower()
            Select Case sItem.Chars(0)
                Case "b"c
                    sVendorSymbol = sVendorSymbol & sBase
                Case "y"c
                    ' Only the digit after y is read. Any digit other than 1, 2 or 4 matches no
                    ' case and adds nothing.
                    nYearPosition = CInt(sItem.Chars(1).ToString)
                    Select Case nYearPosition
                        Case 2
                            nContractYear = GetContractYear(Integer.Parse(sYear))
                            ' Mod 100 keeps the last two digits of the contract year, padded to
                            ' two places.
                            sVendorSymbol = sVendorSymbol & (nContractYear Mod 100).ToString("00")
                        Case 4
                            nContractYear = GetContractYear(Integer.Parse(sYear))
                            sVendorSymbol = sVendorSymbol & nContractYear.ToString("0000")
                        Case 1
                            sVendorSymbol = sVendorSymbol & sYear
                    End Select
                Case "m"c
                    If sItem.Length > 1 AndAlso sItem.Chars(1) = "n"c Then
                        If mcolMonths.ContainsKey(sMonth) Then
                            sVendorSymbol = sVendorSymbol & mcolMonths.Item(sMonth)
                        Else
                            Return False
                        End If
                    Else
                        sVendorSymbol = sVendorSymbol & sMonth
                    End If

                Case "s"c
                    'nothing to do
                Case Else
                    sVendorSymbol = sVendorSymbol & sItem
            End Select

        Next
        sVendorSymbol = sVendorSymbol & sSuffix
        Return True

    End Function

    ''' <summary>
    ''' Converts an internal forex symbol to the vendor form. ParseOTForexSymbol splits the symbol;
    ''' a lone currency becomes the second currency with DefaultRefCurrency first, so "JPY" with
    ''' reference "USD" becomes USD and JPY. The pair joined without a separator is looked up in
    ''' SymbolTranslation, or else joined with the vendor's currency separator.
    ''' BuildVendorForexSymbol then fills the format with the pair, the contributor and the contract
    ''' or spot indicator.
    ''' </summary>
    Protected Function TranslateForexByVendor(ByVal nVendorID As Integer, _
                                              ByVal sVendorId As String, _
                                              ByVal sOTSymbol As String, _
                                              ByVal sVendorformat As String, _
                                              ByVal sCurrencySeparator As String, _
                                              ByVal sContributorSeparator As String, _
                                              ByVal sSpotIndicator As String, _
                                              ByVal sDefaultContributor As String, _
                                              ByVal sDefaultRefCurrency As String, _
                                              ByRef sVendorSymbol As String) As Boolean

        Dim sFirstCurr As String = String.Empty
        Dim sSecondCurr As String = String.Empty
        Dim sContract As String = String.Empty
        Dim sContributor As String = String.Empty
        Dim sSearchTerm As String
        Dim sSpotForwardRateCode As String = ""
        Dim bIsTranslationInUse As Boolean

        If sVendorformat.Length = 0 OrElse sOTSymbol.Length = 0 Then
            Return False
        End If
        sVendorSymbol = sOTSymbol

        If sOTSymbol.Length < 3 Then
            Return True
        End If
        If Not ParseOTForexSymbol(sOTSymbol, sFirstCurr, sSecondCurr, sContributor, sContract) Then
            Return False
        End If

        If sSecondCurr.Length = 0 Then
            sSecondCurr = sFirstCurr
            sFirstCurr = sDefaultRefCurrency
        End If


        sSearchTerm = sFirstCurr & sSecondCurr
        GetVendorSpecificSymbolFromTranslation(nVendorID, sVendorId, sSearchTerm, enuSymbolType.enuSymbolTypeForex, sSpotForwardRateCode, bIsTranslationInUse)
        If Not bIsTranslationInUse Then
            sSpotForwardRateCode = sFirstCurr & sCurrencySeparator & sSecondCurr
        End If


        ' For this vendor, contributors BC and TN shorten to B and T. A B or T contributor, or an
        ' empty one whose default is B or T, forces the "%C%B%F" layout. For example, "EURUSD@B"
        ' becomes "BEURUSD" when the currency separator and spot indicator are empty.
        If nVendorID = IQFEED_VENDOR_ID Then
            Select Case sContributor.ToUpper
                Case "BC"
                    sContributor = "B"
                Case "TN"
                    sContributor = "T"
            End Select

            If sContributor.ToUpper = "B" OrElse sContributor.ToUpper = "T" OrElse (sContributor = "" And (sDefaultContributor = "B" Or sDefaultContributor = "T")) Then
                sVendorformat = "%C%B%F"
            End If
        End If

        If Not BuildVendorForexSymbol(sVendorformat, sSpotForwardRateCode, sContributor, sContributorSeparator, sContract, sSpotIndicator, sDefaultContributor, sVendorSymbol) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the internal forex layout with a state machine. The first currency is exactly three
    ''' letters and the second up to three; the second is absent if a non-letter follows the first
    ''' at once. Next come an optional "@" with an alphanumeric contributor, then optional
    ''' whitespace and an alphanumeric forward code, so "EURUSD@BC 1M" gives EUR, USD, BC and 1M.
    ''' Inputs under three characters, a non-letter in the first currency, or a second currency cut
    ''' short by a non-letter return False. Text after the parsed parts is ignored.
    ''' </summary>
    Friend Function ParseOTForexSymbol(ByVal sOTSymbol As String, _
                                      ByRef sFirstCurr As String, _
                                      ByRef sSecondCurr As String, _
                                      ByRef sContributor As String, _
                                      ByRef sSpotForwardRateCode As String) As Boolean
        Dim eState As enuForexSymbolState
        Dim nCurrencyCharCount As Integer
        Dim nCode As Integer
        If sOTSymbol.Length < 3 Then
            Return False
        End If


        eState = enuForexSymbolState.enuFirstCurrency

        nCurrencyCharCount = 0
        nCode = 0
        sFirstCurr = ""
        sSecondCurr = ""
        sContributor = ""
        sSpotForwardRateCode = ""

        ' The loop stops at the end of the text or once a state marks the symbol complete. Every
        ' state either consumes a character or moves to a later state.
        While nCode < sOTSymbol.Length AndAlso eState <> enuForexSymbolState.enuEndOfSymbol
            Select Case eState
                Case enuForexSymbolState.enuFirstCurrency
                    If nCode = sOTSymbol.Length Then
                        Return False
                    End If

                    If Not Char.IsLetter(sOTSymbol.Chars(nCode)) Then
                        Return False
                    End If
                    sFirstCurr &= sOTSymbol.Chars(nCode)
                    nCurrencyCharCount += 1
                    nCode += 1
                    If nCurrencyCharCount = 3 Then
                        nCurrencyCharCount = 0
                        eState = enuForexSymbolState.enuSecondCurrency
                    End If

                Case enuForexSymbolState.enuSecondCurrency
                    If nCode = sOTSymbol.Length Then
                        Exit While
                    End If
                    If Not Char.IsLetter(sOTSymbol.Chars(nCode)) Then
                        ' A non-letter straight after the first currency means there is no second
                        ' currency. That character is then examined by the contributor separator
                        ' state.
                        If nCurrencyCharCount = 0 Then
                            eState = enuForexSymbolState.enuContributorSeparator
                            Exit Select
                        End If
                        Return False
                    End If
                    sSecondCurr &= sOTSymbol.Chars(nCode)
                    nCurrencyCharCount += 1
                    nCode += 1
                    If nCurrencyCharCount = 3 Then
                        nCurrencyCharCount = 0
                        eState = enuForexSymbolState.enuContributorSeparator
                    End If

                Case enuForexSymbolState.enuContributorSeparator
                    If sOTSymbol.Chars(nCode) = "@"c Then
                        nCode += 1
                        eState = enuForexSymbolState.enuContributor
                    Else
                        eState = enuForexSymbolState.enuForwardRateSeparator
                    End If

                Case enuForexSymbolState.enuContributor
                    If nCode = sOTSymbol.Length Then
                        Exit While
                    End If
                    ' Contributor and forward code are each limited to 31 characters; the counter
                    ' is reset when the contributor ends.
                    If nCurrencyCharCount >= 31 Then
                        'contributor length error
                        Return False
                    End If
                    If Not (Char.IsLetterOrDigit(sOTSymbol.Chars(nCode))) Then
                        nCurrencyCharCount = 0
                        eState = enuForexSymbolState.enuForwardRateSeparator
                    Else
                        sContributor &= sOTSymbol.Chars(nCode)
                        nCurrencyCharCount += 1
                        nCode += 1
                    End If

                Case enuForexSymbolState.enuForwardRateSeparator
                    If Char.IsWhiteSpace(sOTSymbol.Chars(nCode)) Then
                        nCode += 1
                        eState = enuForexSymbolState.enuForwardRate
                    Else
                        eState = enuForexSymbolState.enuEndOfSymbol
                    End If

                Case enuForexSymbolState.enuForwardRate
                    If nCode = sOTSymbol.Length Then
                        Exit While
                    End If
                    If nCurrencyCharCount >= 31 Then
                        'forward rate length error
                        Return False
                    End If
                    If Not Char.IsLetterOrDigit(sOTSymbol.Chars(nCode)) Then
                        eState = enuForexSymbolState.enuEndOfSymbol
                    Else
                        sSpotForwardRateCode &= sOTSymbol.Chars(nCode)
                        nCurrencyCharCount += 1
                        nCode += 1
                    End If
                Case enuForexSymbolState.enuEndOfSymbol
            End Select
        End While


        Return True
    End Function

    ''' <summary>
    ''' Fills the vendor format's placeholders: %B with the currency base, which is required; %C
    ''' with the contributor or else the default; %S with the contributor separator, but only when a
    ''' contributor was inserted; %F with the forward code or else the spot indicator. The format is
    ''' upper-cased first, so placeholders match in either case but literal format text is
    ''' upper-cased too, while inserted values keep their case. Trailing whitespace is trimmed from
    ''' the result.
    ''' </summary>
    Protected Function BuildVendorForexSymbol(ByVal sVendorformat As String, _
                                           ByVal sCurrBase As String, _
                                           ByVal sContributor As String, _
                                           ByVal sContributorSeparator As String, _
                                           ByVal sSpotForwardRateCode As String, _
                                           ByVal sSpotIndicator As String, _
                                           ByVal sDefaultContributor As String, _
                                           ByRef sVendorSymbol As String) As Boolean


        Dim nVendorSymbolLen As Integer


        ' The 32-character limit counts base, contributor and forward code plus four, measured
        ' before defaults are substituted. For example, a six-letter base with a two-letter
        ' contributor and a two-character code counts 14.
        nVendorSymbolLen = sCurrBase.Length + sContributor.Length + sSpotForwardRateCode.Length + 4
        If nVendorSymbolLen > 32 Then
            Return False
        End If

        If sContributor.Length = 0 Then
            sContributor = sDefaultContributor
        End If

        If sSpotForwardRateCode.Length = 0 Then
            sSpotForwardRateCode = sSpotIndicator
        End If


        sVendorSymbol = sVendorformat

        Dim sVendor As String
        Dim bContributorExists As Boolean

        sVendor = sVendorSymbol.ToUpper

        If sVendor.IndexOf("%B") >= 0 Then
            sVendor = sVendor.Replace("%B", sCurrBase)
        Else
            Return False
        End If

        bContributorExists = False
        If sVendor.IndexOf("%C") >= 0 Then
            If sContributor.Length > 0 Then
                sVendor = sVendor.Replace("%C", sContributor)
                bContributorExists = True
            Else
                sVendor = sVendor.Replace("%C", "")
            End If
        End If
        If sVendor.IndexOf("%S") >= 0 Then
            If bContributorExists Then
                sVendor = sVendor.Replace("%S", sContributorSeparator)
            Else
                sVendor = sVendor.Replace("%S", "")
            End If
        End If

        If sVendor.IndexOf("%F") >= 0 Then
            If sSpotForwardRateCode.Length > 0 Then
                sVendor = sVendor.Replace("%F", sSpotForwardRateCode)
            Else
                sVendor = sVendor.Replace("%F", "")
            End If
        End If

        sVendor = sVendor.TrimEnd()
        sVendorSymbol = sVendor

        Return True
    End Function

    ''' <summary>
    ''' Walks the vendor format and the symbol together. Literal format characters are skipped
    ''' without consuming symbol text. %B reads three letters, an optional currency separator and up
    ''' to three more letters; %S reads one contributor separator and then the contributor; %C reads
    ''' an alphanumeric contributor; %F skips whitespace and reads an alphanumeric code. Parsing
    ''' ends with True when either the symbol or the format is used up, so format "%B%S%C" with
    ''' separators "/" and "@" turns "EUR/USD@BC" into EUR, USD and BC.
    ''' </summary>
    Protected Function ParseVendorForexSymbol(ByVal sFormat As String, _
                                                    ByVal sCurrencySeparator As String, _
                                                    ByVal sContributorSeparator As String, _
                                                    ByVal sVendorSymbol As String, _
                                                    ByVal nSymbolLen As Integer, _
                                                    ByRef sFirstCurr As String, _
                                                    ByRef sSecondCurr As String, _
                                                    ByRef sContributor As String, _
                                                    ByRef sSpotForwardRateCode As String, _
                                                    ByVal nBufLen As Integer) As Boolean


        Dim nFormatLen As Integer
        Dim nCharCount As Integer = 0
        Dim eState As enuForexSymbolState = enuForexSymbolState.enuNone
        Dim nVendorSym As Integer = 0
        Dim nFormat As Integer = 0
        If nSymbolLen < 3 Then
            Return False
        End If

        nFormatLen = sFormat.Length
        sFirstCurr = ""
        sSecondCurr = ""
        sContributor = ""
        sSpotForwardRateCode = ""
        While nFormat <= nFormatLen AndAlso nVendorSym < nSymbolLen AndAlso eState <> enuForexSymbolState.enuEndOfSymbol
            Select Case eState
                Case enuForexSymbolState.enuNone
                    If nFormat >= nFormatLen AndAlso nVendorSym < nSymbolLen Then
                        Return True
                    End If
                    If sFormat.Chars(nFormat) = "%"c Then
                        nFormat += 1
                        If nFormat >= nFormatLen Then
                            Return False
                        End If
                        ' Other placeholder letters match no case and leave nFormat on the letter,
                        ' which the next pass skips as literal text.
                        Select Case Char.ToUpper(sFormat.Chars(nFormat))
                            Case "B"c
                                eState = enuForexSymbolState.enuFirstCurrency
                                nFormat += 1
                            Case "S"c
                                eState = enuForexSymbolState.enuContributorSeparator
                                nFormat += 1
                            Case "C"c
                                eState = enuForexSymbolState.enuContributor
                                nFormat += 1
                            Case "F"c
                                eState = enuForexSymbolState.enuForwardRate
                                nFormat += 1
                            Case "D"c, "E"c, "G"c, "I"c, "J"c, "K"c, "L"c, "M"c, "N"c, "O"c, "P"c, "Q"c, "R"c
                            Case Else
                        End Select
                    Else
                        nFormat += 1
                    End If

                Case enuForexSymbolState.enuFirstCurrency
                    'currency check
                    If nVendorSym = nSymbolLen Then
                        Return False
                    End If

                    If Not Char.IsLetter(sVendorSymbol.Chars(nVendorSym)) Then
                        Return False
                    End If
                    sFirstCurr &= sVendorSymbol.Chars(nVendorSym)
                    nCharCount += 1
                    nVendorSym += 1
                    If nCharCount = 3 Then
                        nCharCount = 0
                        eState = enuForexSymbolState.enuCurrencySeparator
                    End If

                ' When a separator is configured but missing from the symbol, control returns to
                ' the format without reading a second currency. With no separator configured, the
                ' second currency follows directly.
                Case enuForexSymbolState.enuCurrencySeparator
                    If sCurrencySeparator.Length > 0 Then
                        If sVendorSymbol.Chars(nVendorSym) = sCurrencySeparator Then
                            nVendorSym += 1
                            eState = enuForexSymbolState.enuSecondCurrency
                        Else
                            eState = enuForexSymbolState.enuNone
                        End If
                    Else
                        eState = enuForexSymbolState.enuSecondCurrency
                    End If

                Case enuForexSymbolState.enuSecondCurrency
                    If nVendorSym = nSymbolLen Then
                        Exit While
                    End If

                    If Not Char.IsLetter(sVendorSymbol.Chars(nVendorSym)) Then
                        If nCharCount = 0 Then
                            eState = enuForexSymbolState.enuNone
                            Exit Select
                        End If
                        Return False
                    End If
                    sSecondCurr &= sVendorSymbol.Chars(nVendorSym)
                    nCharCount += 1
                    nVendorSym += 1
                    If nCharCount = 3 Then
                        nCharCount = 0
                        eState = enuForexSymbolState.enuNone
                    End If

                Case enuForexSymbolState.enuContributorSeparator
                    If nVendorSym = nSymbolLen Then
                        Exit While
                    End If
                    If sVendorSymbol.Chars(nVendorSym) = sContributorSeparator Then
                        nVendorSym += 1
                        eState = enuForexSymbolState.enuContributor
                    Else
                        eState = enuForexSymbolState.enuNone
                    End If

                Case enuForexSymbolState.enuContributor
                    If nVendorSym = nSymbolLen Then
                        Exit While
                    End If
                    If nCharCount >= 31 Then
                        Return False
                    End If
                    If Not Char.IsLetterOrDigit(sVendorSymbol.Chars(nVendorSym)) Then
                        nCharCount = 0
                        eState = enuForexSymbolState.enuNone
                    Else
                        sContributor &= sVendorSymbol.Chars(nVendorSym)
                        nCharCount += 1
                        nVendorSym += 1
                        ' With no contributor separator, a contributor at the very start of the
                        ' symbol is one character long and the first currency follows. For
                        ' "%C%B%F", "BEURUSD" gives contributor B, then EUR and USD.
                        If sContributorSeparator.Length = 0 AndAlso nVendorSym = 1 Then
                            nCharCount = 0
                            eState = enuForexSymbolState.enuFirstCurrency
                        End If
                    End If
                ' Whitespace is skipped anywhere inside %F, and any other non-alphanumeric
                ' character ends the code.
                Case enuForexSymbolState.enuForwardRate
                    If nVendorSym = nSymbolLen Then
                        Exit While
                    End If
                    If nCharCount >= 31 Then
                        Return False
                    End If
                    If Char.IsWhiteSpace(sVendorSymbol.Chars(nVendorSym)) Then
                        nVendorSym += 1
                    Else
                        If Not Char.IsLetterOrDigit(sVendorSymbol.Chars(nVendorSym)) Then
                            eState = enuForexSymbolState.enuNone
                        Else
                            sSpotForwardRateCode &= sVendorSymbol.Chars(nVendorSym)
                            nCharCount += 1
                            nVendorSym += 1
                        End If
                    End If

                Case enuForexSymbolState.enuEndOfSymbol
            End Select
        End While

        Return True

    End Function

    ''' <summary>
    ''' Splits a vendor future symbol by its format into month, year digit and base. The first pass
    ''' runs the items from the front until it meets the base item, consuming characters for items
    ''' before it. The second pass reverses the whole format text and strips items from the end back
    ''' to the base, and what remains is the base. Success needs a non-empty base and exactly one
    ''' month and one year character.
    ''' </summary>
    Protected Function DetermineMonthYearBase(ByVal sVendorFormat As String, _
                                            ByVal sVendorSymbol As String, _
                                            ByRef sMonth As String, _
                                            ByRef sYear As String, _
                                            ByRef sBase As String) As Boolean

        Dim asSymbolFormat() As String
        Dim nIdx As Integer
        Dim bBaseSymbolChecked As Boolean
        Dim nIncr As Integer
        Dim sCurrentSymbol As String
        Dim nYearPosition As Integer
        Dim arr() As Char
        Dim sItem As String
        Dim sMonthCode As String


        bBaseSymbolChecked = False
        sMonth = ""
        sYear = ""
        sCurrentSymbol = sVendorSymbol


        asSymbolFormat = sVendorFormat.Split(","c)
        If asSymbolFormat Is Nothing OrElse asSymbolFormat.Length = 0 Then
            Return False
        End If

        nIncr = 0
        For nIdx = 0 To asSymbolFormat.Length - 1
            If bBaseSymbolChecked Then
                Exit For
            End If

            'Parse Symbol from the beginning
            If sCurrentSymbol.Length < 1 Then
                Return False
            End If
            ' At the front, y2 and y4 skip to their last digit so only the unit year digit is
            ' kept. m takes one character, a literal skips one, and s consumes nothing.
            sItem = (asSymbolFormat(nIdx).Trim()).Substring(1, asSymbolFormat(nIdx).Trim.Length - 2).ToLower()
            Select Case sItem.Chars(0)
                Case "b"c
                    bBaseSymbolChecked = True
                Case "y"c
                    nYearPosition = CInt(sItem.Chars(1).ToString)
                    If nYearPosition = 4 Then
                        If sCurrentSymbol.Length < 4 Then
                            Return False
                        End If
                        nIncr += 3
                    ElseIf nYearPosition = 2 Then
                        If sCurrentSymbol.Length < 2 Then
                            Return False
                        End If
                        nIncr += 1
                    End If
                    sYear &= sCurrentSymbol.Chars(nIncr)
                    nIncr += 1
                Case "m"c
                    sMonth &= sCurrentSymbol.Chars(nIncr)
                    nIncr += 1
                Case "s"c
                Case Else
                    nIncr += 1
            End Select
        Next

        ' Drops the characters taken by items before the base.
        sCurrentSymbol = sCurrentSymbol.Substring(nIncr)

        bBaseSymbolChecked = False
        ' Reversing the text also reverses each item, so "[B],[M],[Y1]" reads as "1y", "m", "b",
        ' "[Y2]" becomes "2y" and "[MN]" becomes "nm". The cases below test for these reversed
        ' spellings.
        arr = sVendorFormat.ToCharArray()
        Array.Reverse(arr)
        sVendorFormat = New String(arr)

        If sVendorFormat.Length = 0 Then
            Return False
        End If
        asSymbolFormat = sVendorFormat.Split(","c)

        For nIdx = 0 To asSymbolFormat.Length - 1

            sItem = (asSymbolFormat(nIdx).Trim()).Substring(1, asSymbolFormat(nIdx).Trim.Length - 2).ToLower()
            If sItem.Length = 0 Then
                Exit For
            End If

            If bBaseSymbolChecked Then
                Exit For
            End If
            'Parse symbol from the end

            If sCurrentSymbol.Length < 1 Then
                Return False
            End If

            ' From the end: 1y takes one year digit; 2y and 4y take their last digit but drop two
            ' or four characters; nm takes two characters and maps them back through mcolMonths; m
            ' takes one month character; s or a literal drops one character. For "XYH5" with
            ' "[B],[M],[Y1]" this gives year 5, month H and base XY.
            Select Case sItem.Chars(0)
                Case "b"c
                    bBaseSymbolChecked = True
                    'nothing
                Case "1"c
                    If sItem.Chars(1) = "y"c Then
                        sYear &= sCurrentSymbol.Chars(sCurrentSymbol.Length - 1)
                        sCurrentSymbol = sCurrentSymbol.Substring(0, sCurrentSymbol.Length - 1)
                    End If
                Case "2"c
                    If sItem.Chars(1) = "y"c Then
                        If sCurrentSymbol.Length <= 2 Then
                            Return False
                        End If
                        sYear &= sCurrentSymbol.Substring(sCurrentSymbol.Length - 1, 1)
                        sCurrentSymbol = sCurrentSymbol.Substring(0, sCurrentSymbol.Length - 2)
                    End If
                Case "4"c
                    If sItem.Chars(1) = "y"c Then
                        If sCurrentSymbol.Length <= 4 Then
                            Return False
                        End If
                        sYear &= sCurrentSymbol.Substring(sCurrentSymbol.Length - 1, 1)
                        sCurrentSymbol = sCurrentSymbol.Substring(0, sCurrentSymbol.Length - 4)
                    End If
                Case "n"c
                    If sCurrentSymbol.Length <= 2 Then
                        Return False
                    End If
                    If sItem.Chars(1) = "m"c Then
                        ' The two vendor characters are looked up among the mcolMonths values and
                        ' replaced by the matching key.
                        sMonthCode = sCurrentSymbol.Substring(sCurrentSymbol.Length - 2, 2)
                        sCurrentSymbol = sCurrentSymbol.Substring(0, sCurrentSymbol.Length - 2)
                        'now convert it back to XA notation
                        sMonth &= mcolMonths.Keys(mcolMonths.IndexOfValue(sMonthCode))
                    End If
                Case "m"c
                    'one digit month
                    sMonth &= sCurrentSymbol.Substring(sCurrentSymbol.Length - 1)
                    sCurrentSymbol = sCurrentSymbol.Substring(0, sCurrentSymbol.Length - 1)
                Case "s"c
                    sCurrentSymbol = sCurrentSymbol.Substring(0, sCurrentSymbol.Length - 1)
                Case Else
                    sCurrentSymbol = sCurrentSymbol.Substring(0, sCurrentSymbol.Length - 1)
            End Select
        Next

        sBase = sCurrentSymbol
        If sBase.Length <= 0 Then
            Return False
        End If

        ' Exactly one month and one year character are required in total, so a format naming the
        ' month or the year twice fails.
        If sMonth.Length <> 1 OrElse sYear.Length <> 1 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Looks up the vendor form of an internal symbol in SymbolTranslation for this vendor and
    ''' type. The output starts as the input, so with no row it is unchanged and bFoundVendorSymbol
    ''' is False; otherwise the first matching row's VendorSymbol is used. Returns True on both
    ''' paths. The table must have been loaded by Open.
    ''' </summary>
    Protected Function GetVendorSpecificSymbolFromTranslation(ByVal nVendorID As Integer, _
                                                  ByVal sVendorId As String, _
                                                  ByVal sNirvSymbol As String, _
                                                  ByVal nSymbolType As enuSymbolType, _
                                                  ByRef sVendorSymbol As String, _
                                                  ByRef bFoundVendorSymbol As Boolean) As Boolean

        Dim oTable As DataTable
        Dim oRows() As DataRow
        Dim sSQL As String


        sVendorSymbol = sNirvSymbol


        oTable = mdtTranslation
        'select row from translationDB for a given NirDADsymbol/exchange
        'pair:


        sSQL = "NirvSymbol = '" & sNirvSymbol & "' AND VendorIndex = " & _
                nVendorID & " AND SymbolType = " & nSymbolType
        oRows = oTable.Select(sSQL)

        If oRows Is Nothing OrElse oRows.Length = 0 Then
            bFoundVendorSymbol = False
            Return True
        End If
        sVendorSymbol = oRows(0)("VendorSymbol").ToString()
        bFoundVendorSymbol = True
        Return True
    End Function

    ''' <summary>
    ''' Reverse of GetVendorSpecificSymbolFromTranslation. Finds the first row whose VendorSymbol
    ''' matches and returns its NirvSymbol; with no match it returns the input and bFoundNirvSymbol
    ''' is False.
    ''' </summary>
    Protected Function GetDalrizaSpecificSymbolFromTranslation(ByVal nVendorID As Integer, _
                                                               ByVal sVendorSymbol As String, _
                                                               ByVal nSymbolType As enuSymbolType, _
                                                               ByRef sNirvSymbol As String, _
                                                               ByRef bFoundNirvSymbol As Boolean) As Boolean

        Dim oTable As DataTable
        Dim oRows() As DataRow
        Dim sSQL As String

        bFoundNirvSymbol = False
        sNirvSymbol = sVendorSymbol

        oTable = mdtTranslation
        'select row from translationDB for a given NirDADsymbol/exchange
        'pair:

        sSQL = "VendorSymbol = '" & sVendorSymbol & "' AND VendorIndex = " & _
            nVendorID & " AND SymbolType = " & nSymbolType
        oRows = oTable.Select(sSQL)
        If oRows Is Nothing OrElse oRows.Length = 0 Then
            bFoundNirvSymbol = False
            Return True
        End If
        sNirvSymbol = oRows(0)("NirvSymbol").ToString()
        bFoundNirvSymbol = True
        Return True

    End Function

    ''' <summary>
    ''' Overload that returns every NirvSymbol mapped to the vendor symbol. With no match, the array
    ''' holds only the input and bFoundNirvSymbol is False. Unlike the scalar overload, it is public
    ''' and logs failures through the shared filter.
    ''' </summary>
    Public Function GetDalrizaSpecificSymbolFromTranslation(ByVal nVendorID As Integer, _
                                                            ByVal sVendorSymbol As String, _
                                                            ByVal nSymbolType As enuSymbolType, _
                                                            ByRef asNirvSymbol() As String, _
                                                            ByRef bFoundNirvSymbol As Boolean) As Boolean


        Dim sWInError As String = String.Empty
        Try
            Dim oTable As DataTable
            Dim oRows() As DataRow
            Dim sSQL As String
            Dim nIndex As Integer

            bFoundNirvSymbol = False


            oTable = mdtTranslation
            sSQL = "VendorSymbol = '" & sVendorSymbol & "' AND VendorIndex = " & _
                    nVendorID & " AND SymbolType = " & nSymbolType
            oRows = oTable.Select(sSQL)
            If oRows Is Nothing OrElse oRows.Length = 0 Then
                ReDim asNirvSymbol(0)
                asNirvSymbol(0) = sVendorSymbol
                bFoundNirvSymbol = False
                Return True
            Else
                ReDim asNirvSymbol(oRows.Length - 1)
                For nIndex = 0 To oRows.Length - 1
                    asNirvSymbol(nIndex) = oRows(nIndex).Item("NirvSymbol").ToString
                Next
                bFoundNirvSymbol = True
                Return True
            End If
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWInError)
            modOTError.LogError(excep, _
                            Err.Number, _
                            Err.Description, _
                            excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWInError, _
                            False)
        End Try
    End Function

    ''' <summary>
    ''' Splits a format around its first "%B%". bPrefix selects the text before the marker;
    ''' otherwise the text after its three characters is returned, so "@%B%#" gives "@" and "#".
    ''' Without the marker both calls return an empty string and bFound is False.
    ''' </summary>
    Protected Function GetPrefixSuffix(ByVal sVendorFormat As String, _
                                       ByVal bPrefix As Boolean, _
                                       ByRef bFound As Boolean) As String

        Dim nIndex As Integer
        Dim sResult As String

        'looks for prefix or suffix '%B%' from the given vendor format
        'string
        nIndex = sVendorFormat.IndexOf("%B%")
        If nIndex < 0 Then
            bFound = False
            Return ""
        End If
        If bPrefix Then
            sResult = sVendorFormat.Substring(0, nIndex)
        Else
            sResult = sVendorFormat.Substring(nIndex + 3)
        End If

        bFound = True
        Return sResult

    End Function

    ''' <summary>
    ''' Reads all rows of sTable through the live connection, copying column 0 into asCodes and
    ''' column 1 into asDescription. The arrays are sized with Count as the upper bound, so each
    ''' holds one extra element left Nothing, and nNumRec gives the real row count. With no rows it
    ''' returns False and the outputs are untouched.
    ''' </summary>
    Protected Function GetTableData(ByVal sTable As String, _
        ByRef asCodes() As String, _
        ByRef asDescription() As String, _
        ByRef nNumRec As Integer) As Boolean

        Dim dtData As DataTable
        Dim orows As DataRowCollection
        Dim nRow As Integer

        'run select query
        dtData = moConn.GetDataTable("SELECT * FROM " + sTable, "TableData")
        orows = dtData.Rows
        If orows Is Nothing OrElse orows.Count = 0 Then
            Return False
        End If
        ReDim asCodes(orows.Count)
        ReDim asDescription(orows.Count)

        For nRow = 0 To orows.Count - 1
            asCodes(nRow) = orows.Item(nRow).Item(0).ToString
            asDescription(nRow) = orows.Item(nRow).Item(1).ToString
        Next

        nNumRec = orows.Count

        Return True
    End Function

    ''' <summary>
    ''' Wraps an internal symbol in a country-specific prefix and suffix taken from the first
    ''' CountrySpecificSymbols row for vendor, country and type. The pieces are added only when the
    ''' symbol lacks them, as decided below. For example, suffix ".X" turns "ABC" into "ABC.X" but
    ''' leaves "ABC.X" as given. Returns True only when no row exists; when a row is applied the
    ''' result is False.
    ''' </summary>
    Public Function CountrySpecificSymbols(ByVal nVendorID As Integer, _
             ByVal sOTSymbol As String, _
             ByVal sCountry As String, _
             ByVal nType As enuSymbolType, _
             ByRef sCountrySymbol As String) As Boolean

        Dim bCheckSuffix As Boolean = False
        Dim sWinError As String = String.Empty

        Try
            Dim asRes() As String
            Dim bCheckPrefix As Boolean = True
            Dim oRows() As DataRow
            Dim sCond As String
            Dim sPrefix, sSuffix, sReplacement As String


            sCond = "VendorID = " & nVendorID & " AND CountryCode = '" & sCountry & "'" & _
                    " AND SymbolType = " & CStr(nType)

            sCountrySymbol = sOTSymbol


            oRows = mdtCountrySymbols.Select(sCond)
            If (oRows Is Nothing) OrElse (oRows.Length = 0) Then
                Return True
            End If
            sPrefix = oRows(0)("Prefix").ToString()
            sSuffix = oRows(0)("Suffix").ToString()
            sReplacement = oRows(0)("Replacement").ToString()

            Dim sNirvSymbol As String = sOTSymbol

            ' A configured prefix found in the symbol is cut off, together with everything before
            ' its first occurrence, and does not by itself call for a rebuild. An empty prefix
            ' never calls for one.
            If sPrefix.Length > 0 Then
                If sOTSymbol.IndexOf(sPrefix) > -1 Then
                    bCheckPrefix = False
                    sNirvSymbol = sOTSymbol.Substring(sOTSymbol.IndexOf(sPrefix) + sPrefix.Length)
                End If
            Else
                bCheckPrefix = False
            End If

            ' When a suffix is configured, its presence decides the outcome. If it is found, the
            ' symbol stays as given even when the prefix was missing; if it is absent, prefix and
            ' suffix are both applied around the stripped symbol. Without a suffix, the prefix
            ' check alone decides.
            If sSuffix.Length > 0 Then
                If sOTSymbol.IndexOf(sSuffix) > -1 Then
                    bCheckPrefix = bCheckPrefix And bCheckSuffix
                    sNirvSymbol = sNirvSymbol.Substring(0, sNirvSymbol.IndexOf(sSuffix))
                Else
                    bCheckPrefix = True
                End If
            End If


            If bCheckPrefix Then
                sCountrySymbol = sPrefix & sNirvSymbol & sSuffix
            End If

            'replace characters

            If sReplacement.Length > 0 Then
                ' Replacement holds "old|new", and every occurrence of the first part is replaced
                ' by the second. This runs whenever a row exists, whether or not prefix and suffix
                ' were applied.
                asRes = sReplacement.Split("|"c)
                sCountrySymbol = sCountrySymbol.Replace(asRes(0), asRes(1))
            End If

            Return False
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a vendor name by ID when bGetName is True, otherwise an ID by name, in the cached
    ''' VendorsList. When no row matches, the ByRef argument is left unchanged.
    ''' </summary>
    Public Sub GetVendorIDAndName(ByVal bGetName As Boolean, ByRef sVendorName As String, ByRef nVendorID As Integer)

        Dim sWinError As String = String.Empty
        Try
            Dim oRows() As DataRow
            If bGetName Then
                oRows = mdtVendorsList.Select("VendorID = " & nVendorID)
                If oRows Is Nothing OrElse oRows.Length = 0 Then
                    Return
                End If
                sVendorName = oRows(0)(1).ToString
            Else
                oRows = mdtVendorsList.Select("VendorName = '" & sVendorName & "'")
                If oRows Is Nothing OrElse oRows.Length = 0 Then
                    Return
                End If
                nVendorID = CInt(oRows(0)(0))
            End If
        Catch excep As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sWinError)
            modOTError.LogError(excep, _
                                Err.Number, _
                                Err.Description, _
                                excep.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sWinError, _
                                False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a one-digit year into a full year by scanning ten consecutive years, from one year
    ''' before now to eight years after, for the one whose last digit matches. If the current year
    ''' ends in 3, digit 2 gives last year, 4 gives next year and 1 gives the year eight ahead. A
    ''' value outside 0 to 9 matches nothing, so dtRefDate stays Date.MinValue and the current year
    ''' is returned.
    ''' </summary>
    Private Function GetContractYear(ByVal n1DigitYear As Integer) As Integer

        Dim dtRefDate As Date
        Dim dtCurr As Date
        Dim dtCur As Date

        dtCur = Now
        dtCurr = dtCur.AddYears(-1)
        While dtCurr <= dtCur.AddYears(8)
            If dtCurr.Year Mod 10 = n1DigitYear Then
                dtRefDate = dtCurr
                Exit While
            End If
            dtCurr = dtCurr.AddYears(1)
        End While

        If dtRefDate = Date.MinValue Then
            dtRefDate = dtCur
        End If

        Return dtRefDate.Year
    End Function

End Class
