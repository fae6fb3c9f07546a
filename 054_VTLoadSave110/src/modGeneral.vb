' Shared helpers for the load and save providers. It holds program-wide state (program folder,
' time zone manager, an ASCII encoder, a test flag) and structures that carry file import options.
' It also has string cleanup for C-style strings and SQL literals, and ADOX catalog helpers that
' look up or add columns through an ADODB connection. Each catalog helper binds a new Catalog to
' the caller's connection, so that connection must already be open. SQLFixup depends on
' ReplaceChar, and AddField's date defaults depend on DateFormatToUS.
Imports ZenveLor
Imports ADODB
Imports ADOX

Module modGeneral

    ''' <summary>
    ''' The program folder, without a trailing separator: the providers append \Dlls\Vendors.otd
    ''' and their database files to it.
    ''' </summary>
    Public gsPath As String = VelnoMex.modAppUtils.AppPath
    Public goMouse As INSMouse
    ''' <summary>
    ''' The program's time zone manager, which its trade period manager holds.
    ''' </summary>
    Public ReadOnly Property goTZMgr As INSTimeZoneMgr
        Get
            ' Returns Nothing while the trade period manager is unset, so callers must check
            ' before use.
            Return If(VelnoMex.modUtilityMain.goTradePeriodMgr Is Nothing, Nothing, VelnoMex.modUtilityMain.goTradePeriodMgr.TimeZoneMgr)
        End Get
    End Property

    Public goAsciiEnconding As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding

    Public gbTestCLSDalriza As Boolean

    ''' <summary>
    ''' A structure, so assigning it copies every field, and changes made to a copy don't reach the
    ''' caller's value.
    ''' </summary>
    Public Structure FileImportSettings
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymType As enuSymbolType
        Dim nPeriod As enuPeriodicity
        Dim nCompression As Short
        Dim nTimeZoneID As enuNSTimeZone
        Dim bSingleFile As Boolean
        Dim sFileFullName As String
        Dim sDirectoryName As String
        Dim bCombineFiles As Boolean
        Dim bPartialFile As Boolean
        Dim dFromDate As Date
        Dim dToDate As Date
    End Structure

    Public Structure FileImportAdvancedSettings
        Dim sFileHeader As String
        Dim nTimeZoneID As enuNSTimeZone
        Dim sDecimalDelimiter As String
        Dim sGroupingSym As String
        Dim bBarTimeAtOpen As Boolean
        Dim sSeparator As String
        Dim sDateFormat As String
        Dim bAutoDetectDate As Boolean
    End Structure

    ''' <summary>
    ''' Keeps only the text before the first null character, then trims spaces from both ends; for
    ''' example "AB  " followed by a null and "xyz" gives "AB".
    ''' </summary>
    Public Function CString2VB(ByVal s1 As String) As String

        Dim nPos As Integer

        nPos = InStr(s1, vbNullChar)
        If (nPos > 0) Then
            s1 = Left(s1, nPos - 1)
        End If
        CString2VB = Trim(s1)

    End Function

    ''' <summary>
    ''' Returns the real attributes, or Normal when GetAttr throws (for example on a missing path),
    ''' so callers get a value instead of an exception.
    ''' </summary>
    Public Function SafeGetAttr(ByVal sPath As String) As FileAttribute
        Try

            SafeGetAttr = FileAttribute.Normal
            SafeGetAttr = GetAttr(sPath)

        Catch ex As Exception
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Each pass rebuilds the string around one match. With bAll, the search restarts at position
    ''' 1, so a replacement that contains sChar would match again; nCount caps this at 200
    ''' replacements. Without bAll, every match is still replaced, but the search resumes after the
    ''' inserted text. For example, "a'b'c" with "'" to "''" finds position 2 to give "a''b'c",
    ''' resumes at 4, finds 5 to give "a''b''c", and then stops.
    ''' </summary>
    Public Sub ReplaceChar(ByRef sStr As String, ByVal sChar As String, ByVal sReplace As String, ByVal nCompareMode As CompareMethod, ByVal bAll As Boolean)

        Dim nPos As Integer
        Dim nCount As Integer
        Dim sResult As String

        nCount = 0
        nPos = InStr(1, sStr, sChar, nCompareMode)
        Do While ((nPos > 0) And (nCount < 200))
            sResult = Left(sStr, nPos - 1)
            sResult = sResult + sReplace
            sResult = sResult + Mid(sStr, nPos + Len(sChar))
            sStr = sResult
            If (bAll = True) Then
                nPos = InStr(1, sStr, sChar, nCompareMode)
                nCount = nCount + 1
            Else
                ' Resumes after the inserted text, so copies of sChar inside sReplace are never
                ' matched again.
                nPos = InStr(nPos + Len(sReplace), sStr, sChar, nCompareMode)
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Turns each quote and pipe into a concatenation splice for a single-quoted SQL literal; for
    ''' example O'Neil becomes O' &amp; Chr(39)  &amp; 'Neil. The quote pass must run first: the
    ''' pipe replacement inserts quotes, and the quote pass would otherwise escape them.
    ''' </summary>
    Public Function SQLFixup(ByVal sStr As String) As String

        ReplaceChar(sStr, "'", "' & Chr(39)  & '", CompareMethod.Binary, False)
        ReplaceChar(sStr, "|", "' & Chr(124)  & '", CompareMethod.Binary, False)
        SQLFixup = sStr

    End Function

    ''' <summary>
    ''' Compares table names case-insensitively and returns False when no name matches.
    ''' </summary>
    Public Function TableExists(ByVal oConnection As ADODB.Connection, ByVal sTable As String) As Boolean

        Dim i As Integer
        Dim oCatalog As Catalog

        oCatalog = New Catalog
        oCatalog.ActiveConnection = oConnection

        For i = 0 To oCatalog.Tables.Count - 1
            If (StrComp(oCatalog.Tables.Item(i).Name, sTable, CompareMethod.Text) = 0) Then
                TableExists = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Finds the table by a case-insensitive scan, then reads its columns through Item(sTable). It
    ''' returns False if either the table or the field is missing.
    ''' </summary>
    Public Function FieldExists(ByVal oConnection As ADODB.Connection, ByVal sTable As String, ByVal sField As String) As Boolean

        Dim i As Integer
        Dim j As Integer
        Dim oCatalog As Catalog

        oCatalog = New Catalog
        oCatalog.ActiveConnection = oConnection

        For i = 0 To oCatalog.Tables.Count - 1
            If (StrComp(oCatalog.Tables.Item(i).Name, sTable, CompareMethod.Text) = 0) Then
                For j = 0 To oCatalog.Tables.Item(sTable).Columns.Count - 1
                    If (StrComp(oCatalog.Tables.Item(sTable).Columns.Item(j).Name, sField, CompareMethod.Text) = 0) Then
                        FieldExists = True
                        Exit Function
                    End If
                Next
            End If
        Next

    End Function

    ''' <summary>
    ''' The column needs the Jet OLEDB provider because of the "Allow Zero Length" property. Append
    ''' raises an error if sTable doesn't exist or the field already exists.
    ''' </summary>
    Public Sub AddField(ByVal oConnection As ADODB.Connection, ByVal sTable As String, ByVal sFieldName As String, ByVal nType As ADODB.DataTypeEnum, ByVal bNullable As Boolean, ByVal bAllowZeroLength As Boolean, ByVal vDefault As Object, ByVal sDescription As String)

        Dim oCatalog As Catalog
        Dim oColField As Column

        oCatalog = New Catalog
        oColField = New Column

        oCatalog.ActiveConnection = oConnection

        oColField.ParentCatalog = oCatalog
        oColField.Name = sFieldName
        oColField.Type = nType
        oColField.Properties.Item("Description").Value = sDescription
        oColField.Properties.Item("Nullable").Value = bNullable
        oColField.Properties.Item("Jet OLEDB:Allow Zero Length").Value = bAllowZeroLength
        ' A date default given as a string is rewritten in US order; a date default given as a
        ' Date is stored unchanged. Boolean defaults are coerced with CBool.
        If ((nType = ADODB.DataTypeEnum.adDate) And (TypeOf (vDefault) Is String)) Then
            oColField.Properties.Item("Default").Value = DateFormatToUS(CDate(vDefault))
        ElseIf (nType = ADODB.DataTypeEnum.adBoolean) Then
            oColField.Properties.Item("Default").Value = CBool(vDefault)
        Else
            oColField.Properties.Item("Default").Value = vDefault
        End If
        oCatalog.Tables.Item(sTable).Columns.Append(oColField)

    End Sub

    ''' <summary>
    ''' Gives MM/dd/yyyy HH:mm:ss with zero padding and a 24-hour clock; for example, month 3, day 5
    ''' at 14:07:09 gives "03/05/yyyy 14:07:09".
    ''' </summary>
    Public Function DateFormatToUS(ByVal dDate As Date) As String

        DateFormatToUS = Format(Month(dDate), "00") & "/" & Format(Day(dDate), "00") & "/" & Format(Year(dDate), "0000") & " " & Format(Hour(dDate), "00") & ":" & Format(Minute(dDate), "00") & ":" & Format(Second(dDate), "00")

    End Function

End Module
