' Wraps one OLE DB connection and runs queries, fills DataSets, DataTables and DataViews, writes
' DataTable changes back, and checks or upgrades a database schema. The connection is either built
' from a Jet or SQL Server connection string or borrowed from a caller, and mbExternalConnection
' records which, so Close and Dispose leave a borrowed one alone. Each method that runs SQL text
' first passes it through ConvertSQLToANSI92 and uses moConnection, which must already be open;
' GetDataReader and CopyTable instead open connections of their own. UpdateDatabaseDef reads a
' separated-text script line by line and drives the Build* helpers, TableExists, FieldExists and
' ExecuteNonQuery. Most methods share one error pattern: OleDbException details are logged by
' DumpException and rethrown, then an outer filter decides whether OTError logs the exception and
' the method returns its type's default.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports ZenveLor
Imports OTError = ZenveLor.modOTError
Imports OleDb
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Public Class CADOConnection
    Implements IDisposable

#Region "Members"


    ''' <summary>
    ''' The one connection every instance method works on. Init sets it and nothing else reassigns
    ''' it, so it is Nothing only when no connection, connection string or password was given.
    ''' </summary>
    Private moConnection As OleDbConnection

    ''' <summary>
    ''' True when the connection came from the caller. Close and Dispose then skip it, so opening,
    ''' closing and disposing stay with its owner.
    ''' </summary>
    Private mbExternalConnection As Boolean

    ''' <summary>
    ''' Template for FormatDSNSQL: {0} server, {1} catalog, {2} user, {3} password, {4} the name
    ''' AppName returns. Persist Security Info=True keeps the password in ConnectionString after
    ''' Open, and GetDataReader relies on that when it copies the string to open a second
    ''' connection.
    ''' </summary>
    Private Const msDSN_SQL As String = "Provider=SQLOLEDB;Network Library=DBNETLIB;Data Source={0};Initial Catalog={1};User ID={2};Password={3};Persist Security Info=True;Connect Timeout=15;Application Name={4};"

    ''' <summary>
    ''' Template for FormatDSNJET, with {0} as the database file path. Mode=Share Deny None lets
    ''' other connections open the same file at the same time. CopyTable builds its source
    ''' connection from the same text with the path appended.
    ''' </summary>
    Private Const msDSN_JET As String = "Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;" & "Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;" & "Persist Security Info=False;Data Source={0}"

#End Region

#Region "Properties"


    ''' <summary>
    ''' Hands out the wrapped connection object itself, so callers can build their own commands or
    ''' begin transactions on it. Closing or disposing it through this property goes around the
    ''' ownership check in Close and Dispose.
    ''' </summary>
    Public ReadOnly Property Connection() As OleDbConnection
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Connection = moConnection
            Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Reached only when the filter returns True. The filter runs before the stack
                ' unwinds and fills sNativeInfo, which is appended to the logged stack trace. The
                ' exception is then swallowed and the property returns Nothing.
                OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Database() As String

        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' This is the provider's name for the current database. If moConnection is
                ' Nothing, the resulting exception goes through the same filter.
                Database = moConnection.Database

            Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)


            End Try
        End Get
    End Property

    Public ReadOnly Property State() As ConnectionState
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Lets callers test for ConnectionState.Open before using the query methods, which
                ' never open moConnection themselves.
                State = moConnection.State

            Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

                OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get
    End Property

#End Region

#Region "private methods"

    ''' <summary>
    ''' Shared body of the three constructors. A connection object, when given, wins over any
    ''' connection string; otherwise a new, still closed connection is built from the string.
    ''' Example: Init("Data Source=a.mdb", "x", Nothing) builds from "Data Source=a.mdb;Jet
    ''' OLEDB:Database Password=x;".
    ''' </summary>
    Private Sub Init(ByVal sConnectionString As String, ByVal sPassWord As String, ByVal oConnection As OleDbConnection)

        Try

            ' The password is added under the Jet key whatever the provider. It is appended even
            ' when the string is Nothing, in which case the string becomes just that key.
            If sPassWord IsNot Nothing Then

                sConnectionString &= ";Jet OLEDB:Database Password=" & sPassWord & ";"

            End If

            ' With an external connection, the string and password are ignored and ownership stays
            ' with the caller.
            If oConnection IsNot Nothing Then

                moConnection = oConnection
                mbExternalConnection = True

            ElseIf sConnectionString IsNot Nothing Then

                ' The new connection starts closed, so Open or Open(String) must run before any
                ' query method.
                moConnection = New OleDbConnection(sConnectionString)

            End If
        Catch ex1 As OleDbException
            ' The connection string is logged after MaskPassword has replaced the password value
            ' with asterisks. The exception then goes on to the constructor's caller.
            DumpException(ex1, MaskPassword(sConnectionString))

            Throw ex1
        End Try
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Builds an owned connection from sConnectionString with a Jet database password appended.
    ''' </summary>
    Public Sub New(ByVal sConnectionString As String, ByVal sPassWord As String)

        Init(sConnectionString, sPassWord, Nothing)
    End Sub

    ''' <summary>
    ''' Builds an owned connection from sConnectionString as given.
    ''' </summary>
    Public Sub New(ByVal sConnectionString As String)

        Init(sConnectionString, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Wraps a connection the caller owns; this instance never closes or disposes it.
    ''' </summary>
    Public Sub New(ByVal oConnection As OleDbConnection)

        Init(Nothing, Nothing, oConnection)

    End Sub

    ''' <summary>
    ''' Opens moConnection with its current connection string and traces that string with the
    ''' password masked. OleDb error details are logged by DumpException and rethrown. The outer
    ''' filter then decides whether OTError logs and swallows the error; if it does, the caller sees
    ''' no exception and the connection stays closed.
    ''' </summary>
    Public Sub Open()

        Dim sNativeInfo As String = String.Empty
        Try
            Try

                OTError.TraceInfo("CADOConnection.Open(). ConnectionString=" & MaskPassword(moConnection.ConnectionString))
                'open the connection object
                moConnection.Open()

            Catch ex1 As OleDbException
                DumpException(ex1)

                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Public Sub Open(ByVal sConnectionString As String)

        Dim sNativeInfo As String = String.Empty
        Try
            Try

                ' ConnectionString may only be set while the connection is closed. On an external
                ' connection this also changes the caller's object.
                moConnection.ConnectionString = sConnectionString

                OTError.TraceInfo("CADOConnection.Open(). ConnectionString=" & MaskPassword(moConnection.ConnectionString))
                moConnection.Open()

            Catch ex1 As OleDbException
                ' Logs the argument rather than moConnection.ConnectionString; both are masked
                ' before they are written.
                DumpException(ex1, MaskPassword(sConnectionString))
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Public Sub Close()

        Dim sNativeInfo As String = String.Empty
        Try
            Try

                ' A borrowed connection is left open for its owner. Closing an owned connection
                ' that is already closed does nothing.
                If mbExternalConnection = False Then

                    moConnection.Close()

                End If

            Catch ex1 As OleDbException
                DumpException(ex1)

                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Turns a C line into CREATE TABLE text. The slots are: 1 table name, 2 key flag, 3 column
    ''' count, then four slots per column from slot 4 on (name, type letter, length, modifier). It
    ''' returns True whenever it returns; a bad type or modifier letter throws from the column
    ''' builders.
    ''' </summary>
    Private Function BuildCreateTableStatement(ByVal asValues() As String, ByVal bSQLDB As Boolean, ByRef sSQL As String) As Boolean
        Dim nColumn As Integer
        Dim nColStart As Integer
        Dim nFieldPos As Integer
        Dim sColumn As String
        Dim sPrimaryKey As String = ""

        sColumn = ""
        Dim sColumnStmt As String = ""
        Dim sTable As String
        Dim sPrimaryKeyType As String

        'first get the name of the table
        sTable = asValues(1).Trim

        'now set the primary key if any.
        If asValues(2).Length > 0 Then

            ' Only the first letter counts. A flag starting with P, in any case, puts every column
            ' of the table into one PRIMARY KEY clause; any other letter gives no key.
            sPrimaryKeyType = asValues(2).Trim.ToUpper.Substring(0, 1)

            Select Case sPrimaryKeyType

                Case "P"
                    sPrimaryKey = "PRIMARY KEY("
                Case Else
                    sPrimaryKey = ""
            End Select

        End If
        'at this point the table name, and primary keys (if any) have been extracted.
        'next step, move through the column definitions

        If asValues(3).Length > 0 Then

            ' The count slot holds the number of columns, so "3" gives nColumn 2 and the loop
            ' visits columns 0 to 2. Text that is not a number makes CType throw.
            nColumn = CType(asValues(3).Trim.ToString(), Integer) - 1

            For nFieldPos = 0 To nColumn

                ' Each column takes four slots after the first four, so column 0 starts at slot 4,
                ' column 1 at slot 8 and column 2 at slot 12.
                nColStart = (nFieldPos * 4) + 4

                If bSQLDB Then
                    ' SQL Server columns always read all four slots at fixed offsets from
                    ' nColStart.
                    BuildSQLServerTableColumn(asValues, nColStart, sColumn)
                Else

                    ' Chooses what to hand BuildJETColumnStmt. S and T pass the whole array at
                    ' nColStart. Other types pass a three-slot copy {name, type, modifier} read
                    ' from offset 0, for example slots 8, 9 and 11 for column 1.
                    Select Case asValues(nColStart + 1).Trim.ToUpper.Substring(0, 1)
                        Case "S", "T"
                            BuildJETColumnStmt(asValues, nColStart, sColumn, Nothing)
                        Case Else
                            ' Only S/T read the length slot, so it is left out for other types.
                            BuildJETColumnStmt(New String() {asValues(nColStart), asValues(nColStart + 1), asValues(nColStart + 3)}, 0, sColumn, Nothing)
                    End Select

                End If

                'add the column to the list
                sColumnStmt &= " " & sColumn & ","
                'build a primary key list
                If sPrimaryKey.Length > 0 Then sPrimaryKey &= "[" & asValues(nColStart).Trim & "],"

            Next

            'close out the column statement list
            sColumnStmt = "( " & sColumnStmt

            'closeout the primary key list
            If sPrimaryKey.Length > 0 Then
                ' Drops the last comma of the key list and closes both the key list and the column
                ' list. The comma left after the last column then separates the columns from the
                ' key clause. Example with ID and Name, spacing shortened: "( [ID] Integer ,
                ' [Name] Text(50) ," followed by "PRIMARY KEY([ID],[Name] ))".
                sPrimaryKey = sPrimaryKey.Substring(0, sPrimaryKey.Length - 1) & " ))"
            Else
                ' Without a key, the trailing comma after the last column is replaced by the
                ' closing parenthesis.
                sColumnStmt = sColumnStmt.Substring(0, sColumnStmt.Length - 1) & " )"
            End If

        End If

        ' The table name is inserted as given, without brackets, unlike the column names that the
        ' Jet builder brackets.
        sSQL = "CREATE TABLE " & sTable & " " & sColumnStmt & " " & sPrimaryKey

        Return True

    End Function

    ''' <summary>
    ''' Builds ALTER TABLE &lt;slot 1&gt; DROP &lt;slot 2&gt;, with both values trimmed and
    ''' unbracketed; it returns True whenever it returns.
    ''' </summary>
    Private Function BuildDropColumnStatement(ByVal asValues() As String, ByRef sSQL As String) As Boolean

        sSQL = "ALTER TABLE " & asValues(1).Trim & " DROP " & asValues(2).Trim

        Return True

    End Function

    ''' <summary>
    ''' Appends a DEFAULT clause, chosen by type, to the text of a Jet column that got no default
    ''' from its modifier: 0 for B, F, I, L and N, NULL for M, S and T, and a fixed date for D. The
    ''' first character is compared as it stands, so a lower-case letter or a leading space throws.
    ''' Example: "I" turns "[Qty] Integer  " into "[Qty] Integer   DEFAULT 0 ".
    ''' </summary>
    Private Function BuildJETDefaultValue(ByVal sColumnType As String, ByRef sDefault As String) As Boolean

        Dim sType As String

        sType = sColumnType.Substring(0, 1)

        Select Case sType

            Case "B"
                sDefault &= " DEFAULT 0 "
            Case "D"
                ' The date is written as a Jet #...# literal, read as month/day/year.
                sDefault &= " DEFAULT #1/1/1900# "
            Case "F"
                sDefault &= " DEFAULT 0 "
            Case "M"
                sDefault &= " DEFAULT NULL "
            Case "S", "T"
                sDefault &= " DEFAULT NULL "
            Case "I"
                sDefault &= " DEFAULT 0 "
            Case "L"
                sDefault &= " DEFAULT 0 "
            Case "N"
                sDefault &= " DEFAULT 0 "

            Case Else

                ' An unknown letter throws ApplicationException, which ends the script run in
                ' UpdateDatabaseDef.
                Throw New ApplicationException(TL("Invalid field type specified %1:", sColumnType.Substring(0, 1)))

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Builds one Jet column definition starting at nColPos. The slots read are: name, type letter,
    ''' a length slot only for S and T, a modifier slot, and for modifier D one more slot holding
    ''' the default. It returns True only when a D modifier supplied a default, which also comes
    ''' back in sDefaultValue, wrapped in # for dates and ' for memo and text.
    ''' </summary>
    Private Function BuildJETColumnStmt(ByVal asValues() As String, ByVal nColPos As Integer, ByRef sColumnStmt As String, ByRef sDefaultValue As String) As Boolean

        Dim sType As String
        Dim sColumnModifier As String = ""
        Dim sModifierType As String
        Dim bHasDefault As Boolean = False
        Dim bDelimit As Boolean
        Dim chType As Char
        Dim bAllowQuotedDefault As Boolean
        Dim sName As String
        ' Dates are the one type whose default is kept out of the column text; the value still
        ' comes back through sDefaultValue.
        bAllowQuotedDefault = True
        sName = asValues(nColPos).Trim

        ' nColPos moves forward one slot for each piece read, so the modifier and default
        ' positions depend on the type letter.
        nColPos += 1

        'first get the column type
        Select Case asValues(nColPos).Trim.ToUpper.Substring(0, 1)

            Case "B"
                sType = "Bit"
            Case "D"
                sType = "Date"
                ' Dates are delimited with #, the Jet date literal form.
                chType = "#"
                bDelimit = True
                bAllowQuotedDefault = False
            Case "F"
                sType = "Single"
            Case "M"
                sType = "Memo"
                chType = "'"
                bDelimit = True
            Case "S", "T"

                ' Text columns take an extra length slot, copied as it stands into Text(n), so
                ' "50" gives Text(50).
                nColPos += 1
                sType = "Text(" & asValues(nColPos) & ")"
                chType = "'"
                bDelimit = True
            Case "I"
                sType = "Integer"
            Case "L"
                sType = "Long"
            Case "N"
                sType = "Double"

            Case Else
                Throw New ApplicationException(TL("Invalid field type specified %1:", asValues(nColPos).Trim.ToUpper.Substring(0, 1)))
        End Select

        ' nColPos now points at the modifier slot: name+2 for most types, name+3 for S and T. An
        ' empty slot means no modifier, while a missing slot makes the index throw.
        nColPos += 1

        If asValues(nColPos).Length > 0 Then

            ' Only the first letter is read and upper-cased, so "not null" and "N" both give NOT
            ' NULL.
            sModifierType = asValues(nColPos).Substring(0, 1).ToUpper

            Select Case sModifierType

                ' A maps to the Jet AUTOINCREMENT keyword; the SQL Server builder maps the same
                ' letter to IDENTITY.
                Case "A"
                    sColumnModifier = "AUTOINCREMENT"
                Case "F"
                    sColumnModifier = "FOREIGN KEY"
                Case "U"
                    sColumnModifier = "UNIQUE"
                Case "N"
                    sColumnModifier = "NOT NULL"
                Case "D"
                    ' The default value sits in the slot after the modifier. Example with the name
                    ' at slot 2: {.., "Code", "S", "10", "D", "X"} gives sDefaultValue 'X' and the
                    ' column text [Code] Text(10)  DEFAULT 'X'.
                    nColPos += 1
                    If bDelimit Then
                        sDefaultValue = chType & asValues(nColPos) & chType
                    Else
                        sDefaultValue = asValues(nColPos)
                    End If

                    If bAllowQuotedDefault Then
                        sColumnModifier = "DEFAULT " & sDefaultValue
                    End If
                    ' bHasDefault is set for every D modifier, dates included. UpdateDatabaseDef
                    ' therefore still writes a date default into existing rows even though it is
                    ' left out of the column text.
                    bHasDefault = True
                Case Else
                    ' Any other first letter throws, while an empty modifier slot is not an error.
                    Throw New ApplicationException(TL("Invalid Column modifier specified: %1", sModifierType))

            End Select

        End If

        ' Only the name goes through SQLFixup and gets brackets; type and modifier are used as
        ' built. With no modifier the text ends in spaces, and BuildJETDefaultValue may append to
        ' it.
        sColumnStmt = "[" & SQLFixup(sName) & "] " & sType & "  " & sColumnModifier

        'return the default value indicator
        Return bHasDefault

    End Function

    ''' <summary>
    ''' SQL Server counterpart of the Jet builder, but with four fixed slots from nPos: name, type
    ''' letter, length and modifier. The length slot is read only for S and T, yet the modifier is
    ''' always at nPos+3, so each line needs the length slot even when it is empty. There is no D
    ''' modifier here, and A becomes IDENTITY.
    ''' </summary>
    Private Function BuildSQLServerTableColumn(ByVal asValues() As String, ByVal nPos As Integer, ByRef sColumnStmt As String) As Boolean

        Dim sColumnModifier As String = ""
        Dim sModifierType As String
        Dim sName As String = ""
        Dim sColumnType As String

        sName = asValues(nPos).Trim
        sColumnType = asValues(nPos + 1).Trim.ToUpper

        Dim sType As String
        ' An empty type slot makes Substring(0, 1) throw before any letter is compared.
        Select Case sColumnType.Substring(0, 1)

            Case "B"

                sType = "Bit"
            Case "D"
                sType = "datetime"
            Case "F"
                sType = "Real"
            Case "S", "T"
                ' S and T map to fixed-length nchar(n), with n copied from the length slot as it
                ' stands.
                sType = "nchar(" & asValues(nPos + 2) & ")"
            Case "I"
                sType = "Int"
            Case "L"
                sType = "Bigint"
            Case "N"
                sType = "Numeric"
            Case Else
                Throw New ApplicationException(TL("Invalid field type specified %1:", sColumnType.Substring(0, 1)))
        End Select

        If asValues(nPos + 3).Length > 0 Then

            sModifierType = asValues(nPos + 3).Substring(0, 1).ToUpper

            Select Case sModifierType

                Case "A"
                    sColumnModifier = "IDENTITY"
                Case "F"
                    sColumnModifier = "FOREIGN KEY"
                Case "U"
                    sColumnModifier = "UNIQUE"
                Case "N"
                    sColumnModifier = "NOT NULL"
                Case Else
                    Throw New ApplicationException(TL("Invalid Column modifier specified: %1 ", sModifierType))
            End Select

        End If

        ' Unlike the Jet builder, this one does not bracket the column name, so a name that needs
        ' quoting must arrive already quoted.
        sColumnStmt = sName & "  " & sType & "  " & sColumnModifier

        Return True

    End Function

#End Region

#Region "Update Database Def"

    ''' <summary>
    ''' Applies a schema-upgrade script to the open connection. The first line is a header that only
    ''' has to exist; each later line is split on macLineSeps into slots: 0 operator, 1 table, 2
    ''' column name or key flag, then column details. A adds a missing column, C creates a missing
    ''' table, M alters an existing column or adds it, and any other operator stops the run with an
    ''' exception.
    ''' </summary>
    Public Sub UpdateDatabaseDef(ByVal oReader As StringReader, ByVal macLineSeps As Char)

        Dim sNativeInfo As String = String.Empty
        Try

            Dim bSQLDB As Boolean = False
            Dim asValues() As String
            Dim sNextLine As String = Nothing
            Dim bHasDefaultValue As Boolean = False
            Dim sDefaultValue As String = Nothing
            Dim nRecordCount As Integer
            Dim sRecordCount As String = ""

            Dim sSQL As String = Nothing
            Dim sOperator As String = Nothing
            Dim sColumnDef As String = Nothing
            Dim sTable As String = Nothing
            Dim sColumn As String = Nothing

            Try

                ' The provider name is matched exactly and with case. SQLOLEDB selects the SQL
                ' Server builders; any other provider, Jet included, gets the Jet builders.
                If moConnection.Provider.CompareTo("SQLOLEDB") = 0 Then

                    bSQLDB = True

                End If

                sNextLine = oReader.ReadLine

                ' An empty reader is treated as a corrupt file; the text of the header line is
                ' never examined.
                If sNextLine Is Nothing Then

                    Throw New ApplicationException(TL("Header missing. Possible corrupted Database Upgrade file."))

                End If

                Do
                    sNextLine = oReader.ReadLine

                    ' Reaching the end of the script ends the loop normally, and the Finally below
                    ' still closes the reader.
                    If sNextLine Is Nothing Then

                        Exit Do

                    End If

                    asValues = sNextLine.Split(macLineSeps)
                    sOperator = asValues(0).Trim.ToUpper
                    ' Slots 1 and 2 are read before the operator is checked, so each line needs at
                    ' least three fields; a blank line splits into one field and throws here.
                    sTable = asValues(1).Trim
                    sColumn = asValues(2).Trim
                    sColumnDef = ""

                    Select Case sOperator

                        Case "A"

                            'before performing the opeartion, verify that the table exists,
                            If TableExists(sTable) = False Then

                                ' A missing table is logged and then reported with the
                                ' unknown-operator message, which stops the remaining lines.
                                Log("{0}: Alter table operation with no table present. operation aborted.", sTable)

                                Throw New ApplicationException(TL("Invalid operation {%1}", sOperator))
                            End If

                            sRecordCount = String.Format("SELECT COUNT(*) FROM {0}", sTable)

                            ' Rows are counted before the column is added, because the count
                            ' decides below whether existing rows get the default value.
                            nRecordCount = CType(ExecuteScalar(sRecordCount), Integer)

                            ' An existing column is left untouched, so rerunning the script skips
                            ' A lines that were already applied.
                            If FieldExists(sTable, sColumn) = False Then

                                If bSQLDB Then

                                    BuildSQLServerTableColumn(asValues, 2, sColumnDef)
                                    ' The SQL Server column text is unbracketed and has no
                                    ' default. Example: {"A","T","Qty","I","","N"} gives ALTER
                                    ' TABLE T ADD Qty  Int  NOT NULL.
                                    sSQL = "ALTER TABLE " & sTable & " ADD " & sColumnDef
                                    ExecuteNonQuery(sSQL)
                                Else

                                    ' On the Jet path, a D modifier both returns True and fills
                                    ' sDefaultValue; without one, a type-based default is appended
                                    ' instead. Example: {"A","T","Qty","I",""} gives ALTER TABLE T
                                    ' ADD [Qty] Integer   DEFAULT 0.
                                    bHasDefaultValue = BuildJETColumnStmt(asValues, 2, sColumnDef, sDefaultValue)

                                    If bHasDefaultValue = False Then
                                        BuildJETDefaultValue(asValues(3), sColumnDef)
                                    End If

                                    sSQL = "ALTER TABLE " & sTable & " ADD " & sColumnDef
                                    ExecuteNonQuery(sSQL)

                                    'IF THERE ARE ANY RECORDS IN THIS TABLE AND THE COLUMN DEFINITION HAS A
                                    'DEFAULT VALUE, NOW'S THE TIME TO PUT IT IN.
                                    If bHasDefaultValue And nRecordCount > 0 Then

                                        ' This UPDATE runs only for a D-modifier default, never
                                        ' for a type-based one, and names the column without
                                        ' brackets, for example UPDATE T SET Code = 'X'.
                                        sSQL = "UPDATE " & sTable & " SET " & sColumn & " = " & sDefaultValue
                                        ExecuteNonQuery(sSQL)

                                    End If

                                End If
                            End If


                        Case "C" 'Create Table.

                            ' An existing table is only logged, so rerunning the script skips C
                            ' lines that were already applied.
                            If TableExists(sTable) = True Then

                                Log("{0}: Create table operation with a table that already exists. column not inserted.", sTable)

                            ElseIf BuildCreateTableStatement(asValues, bSQLDB, sSQL) Then

                                ' The statement runs outside any transaction, so each script line
                                ' commits on its own and earlier lines stay applied if a later one
                                ' fails.
                                ExecuteNonQuery(sSQL)

                            Else

                                Log("{0}: Failed to build the create table query.{1}{2}{3}", sTable, vbNewLine, vbTab, sNextLine)

                            End If

                        Case "M" 'Modify a table.

                            ' M uses the same slot layout as A, but adds neither a type-based
                            ' default nor an UPDATE of existing rows.
                            If bSQLDB Then

                                BuildSQLServerTableColumn(asValues, 2, sColumnDef)

                            Else

                                BuildJETColumnStmt(asValues, 2, sColumnDef, Nothing)

                            End If

                            ' An existing column gets ALTER TABLE t ALTER <column text>, a missing
                            ' one ADD, for both providers. M lines therefore run again every time
                            ' the script is applied.
                            If FieldExists(sTable, sColumn) Then

                                sSQL = "ALTER TABLE " & sTable & " ALTER " & sColumnDef

                            Else

                                sSQL = "ALTER TABLE " & sTable & " ADD " & sColumnDef

                            End If

                            ExecuteNonQuery(sSQL)

                        Case Else

                            ' Operators are matched after Trim and ToUpper, so "c" works like "C";
                            ' the first unrecognised operator stops the run.
                            Throw New ApplicationException(TL("Invalid operation {%1}", sOperator))

                    End Select

                Loop

            Finally
                ' The reader is closed on every exit, exceptions included, so the caller cannot
                ' read it again afterwards.
                oReader.Close()

            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

#End Region

#Region "These functions will return OLEDB recordsets"

    ''' <summary>
    ''' Returns a new table with the same schema holding copies of every row not marked Deleted.
    ''' Deleted rows are skipped because reading their ItemArray throws. Each copy enters as Added,
    ''' whatever its state in dtSource.
    ''' </summary>
    Public Shared Function CopyAdd(dtSource As DataTable) As DataTable

        Dim sNativeInfo As String = String.Empty
        Try

            Dim oRecordset As DataTable
            Dim nRow As Integer

            Try

                ' Clone copies the columns, constraints and primary key, but no rows.
                oRecordset = dtSource.Clone

                For nRow = 0 To dtSource.Rows.Count - 1

                    If dtSource.Rows(nRow).RowState <> DataRowState.Deleted Then

                        ' ItemArray yields the current values, so pending edits are copied but
                        ' their original values are not.
                        oRecordset.Rows.Add(dtSource.Rows(nRow).ItemArray)
                    End If
                Next

                Return oRecordset

            Catch ex1 As OleDbException
                DumpException(ex1)

                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Puts dtParent into a new DataSet, then lets the other overload add dtChild and the relation.
    ''' A DataTable can belong to only one DataSet, so Tables.Add throws if either table already
    ''' sits in another one.
    ''' </summary>
    Public Shared Function ConnectTables(ByVal sRelationName As String, _
                                  ByVal dtParent As DataTable, ByVal sParentColumn As String, _
                                  ByVal dtChild As DataTable, ByVal sChildColumn As String) As DataSet
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                Dim oRelations As DataSet

                oRelations = New DataSet
                oRelations.Tables.Add(dtParent)

                ConnectTables(oRelations, sRelationName, dtParent, sParentColumn, dtChild, sChildColumn)

                Return oRelations

            Catch ex1 As OleDbException
                DumpException(ex1)

                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Adds dtChild to dsData, which must already hold dtParent, and links the named columns with a
    ''' DataRelation called sRelationName. Creating the relation also adds constraints, so parent
    ''' values must be unique and child values must match a parent. A column name that does not
    ''' exist gives Nothing and makes the DataRelation constructor throw.
    ''' </summary>
    Public Shared Sub ConnectTables(ByVal dsData As DataSet, ByVal sRelationName As String, _
                               ByVal dtParent As DataTable, ByVal sParentColumn As String, _
                               ByVal dtChild As DataTable, ByVal sChildColumn As String)
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                Dim oRelation As DataRelation

                ' dtChild has to join dsData first, because a relation can only link tables of the
                ' same DataSet.
                dsData.Tables.Add(dtChild)

                oRelation = New DataRelation(sRelationName, dtParent.Columns(sParentColumn), dtChild.Columns(sChildColumn))

                dsData.Relations.Add(oRelation)

            Catch ex1 As OleDbException
                DumpException(ex1)

                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Logs each entry of e.Errors as four lines: message, source, native error number and
    ''' SQLSTATE. An exception with an empty Errors collection logs nothing.
    ''' </summary>
    Public Shared Sub DumpException(ByVal e As OleDbException)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sErrors As String
            Dim nErrNum As Integer

            For nErrNum = 0 To e.Errors.Count - 1
                ' NativeError is the provider's own error number, and SQLState is the
                ' five-character standard state code.
                sErrors = e.Errors(nErrNum).Message & vbNewLine & e.Errors(nErrNum).Source & vbNewLine & e.Errors(nErrNum).NativeError & vbNewLine & e.Errors(nErrNum).SQLState

                Log(sErrors)

            Next

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Works like the other overload but logs sSQL before each error, so an exception with three
    ''' errors logs sSQL three times. Callers pass SQL text, a masked connection string or a table
    ''' name.
    ''' </summary>
    Public Shared Sub DumpException(ByVal e As OleDbException, ByVal sSQL As String)

        Dim sNativeInfo As String = String.Empty
        Try
            Dim sErrors As String
            Dim nErrNum As Integer

            For nErrNum = 0 To e.Errors.Count - 1

                Log("Other info during exception: " & sSQL)
                sErrors = e.Errors(nErrNum).Message & vbNewLine & e.Errors(nErrNum).Source & vbNewLine & e.Errors(nErrNum).NativeError & vbNewLine & e.Errors(nErrNum).SQLState

                Log(sErrors)
            Next
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Forwards to OTError.Log; callers pass either a format with arguments or finished text on its
    ''' own.
    ''' </summary>
    Private Shared Sub Log(sFormat As String, ByVal ParamArray aoArg As Object())

        OTError.Log(sFormat, aoArg)

    End Sub

    ''' <summary>
    ''' Runs sSQL on moConnection, which must already be open, and returns the provider's count of
    ''' affected rows. ConvertSQLToANSI92 replaces sSQL in place, so DumpException logs the
    ''' converted text rather than the caller's. Returns 0 if the filter swallows an error.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sSQL As String) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Try

                Dim nCount As Integer

                ConvertSQLToANSI92(sSQL)

                Dim oCommand As New OleDbCommand(sSQL, moConnection)
                nCount = oCommand.ExecuteNonQuery()
                oCommand.Dispose()

                Return nCount

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Transaction variant of ExecuteNonQuery. oTransaction must belong to moConnection, because
    ''' while a local transaction is pending, OleDb requires every command on that connection to
    ''' carry it.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal sSQL As String, ByVal oTransaction As OleDbTransaction) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Try

                Dim nCount As Integer

                ConvertSQLToANSI92(sSQL)

                Dim oCommand As New OleDbCommand(sSQL, moConnection, oTransaction)
                nCount = oCommand.ExecuteNonQuery()
                oCommand.Dispose()

                Return nCount

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Returns the first column of the first row: DBNull for a null value, or Nothing when there
    ''' are no rows. UpdateDatabaseDef uses it for its row count. The connection must already be
    ''' open.
    ''' </summary>
    Public Function ExecuteScalar(ByVal sSQL As String) As Object
        Dim sNativeInfo As String = String.Empty
        Try
            Try

                ConvertSQLToANSI92(sSQL)

                Dim oCommand As New OleDbCommand(sSQL, moConnection)
                Dim oValue As Object = oCommand.ExecuteScalar()

                oCommand.Dispose()

                Return oValue


            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Transaction variant of ExecuteScalar; oTransaction must be Nothing or belong to
    ''' moConnection.
    ''' </summary>
    Public Function ExecuteScalar(ByVal sSQL As String, ByVal oTransaction As OleDbTransaction) As Object

        Dim sNativeInfo As String = String.Empty
        Try
            Try

                ConvertSQLToANSI92(sSQL)

                Dim oCommand As New OleDbCommand(sSQL, moConnection, oTransaction)
                Dim oValue As Object = oCommand.ExecuteScalar()
                oCommand.Dispose()

                Return oValue

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Opens a second connection from the same connection string and returns a reader over it, so
    ''' moConnection stays free for other commands while the reader is in use.
    ''' CommandBehavior.CloseConnection closes that second connection when the caller closes the
    ''' reader. The caller must therefore close the reader, since this method keeps no other
    ''' reference to the connection.
    ''' </summary>
    Public Function GetDataReader(ByVal sSQL As String) As OleDbDataReader
        Dim sNativeInfo As String = String.Empty
        Try
            Try

                'want to have a new oConnection that is not bound to the Module level
                'datareader via command.
                Dim oConnectionEx As New OleDbConnection(moConnection.ConnectionString)

                ConvertSQLToANSI92(sSQL)

                Dim oCommand As New OleDbCommand(sSQL, oConnectionEx)

                OTError.TraceInfo("CADOConnection.GetDataReader(). ConnectionString=" & MaskPassword(moConnection.ConnectionString))

                'open the connection.
                oConnectionEx.Open()
                'execute the reader. Note: the close connection option. (Don't close the command.)
                Try
                    Return oCommand.ExecuteReader(CommandBehavior.CloseConnection)
                Catch
                    ' If the reader cannot be created, nothing else holds the new connection, so
                    ' it is closed here before the exception is rethrown.
                    oConnectionEx.Close()
                    Throw
                End Try

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Returns a reader over moConnection itself. The connection must be open, and it stays open
    ''' after the caller closes the reader.
    ''' </summary>
    Public Function GetDataReaderEx(ByVal sSQL As String) As OleDbDataReader
        Dim sNativeInfo As String = String.Empty
        Try
            Try

                ConvertSQLToANSI92(sSQL)

                Dim oCommand As New OleDbCommand(sSQL, moConnection)

                Return oCommand.ExecuteReader(CommandBehavior.Default)

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Fills a DataSet named sTable; the adapter names the table it creates Table, not sTable.
    ''' FillSchema with AddWithKey first copies columns and the primary key, which the command
    ''' builder in Update needs for UPDATE and DELETE. Fill opens and closes a closed moConnection
    ''' by itself and leaves an open one open.
    ''' </summary>
    Public Function GetDataSet(ByVal sSQL As String, ByVal sTable As String) As DataSet
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                Dim oDataSet As New DataSet(sTable)

                ConvertSQLToANSI92(sSQL)

                Dim oAdapter As New OleDbDataAdapter(sSQL, moConnection)
                oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                oAdapter.FillSchema(oDataSet, SchemaType.Source)
                oAdapter.Fill(oDataSet)
                oAdapter.Dispose()

                Return oDataSet

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Works like GetDataSet but fills a standalone DataTable named sTable, whose columns and
    ''' primary key come from FillSchema before the rows are loaded.
    ''' </summary>
    Public Function GetDataTable(ByVal sSQL As String, ByVal sTable As String) As DataTable
        Dim sNativeInfo As String = String.Empty
        Try
            Try
                Dim oDataTable As New DataTable(sTable)

                ConvertSQLToANSI92(sSQL)

                Dim oAdapter As New OleDbDataAdapter(sSQL, moConnection)
                oAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                oAdapter.FillSchema(oDataTable, SchemaType.Source)
                oAdapter.Fill(oDataTable)
                oAdapter.Dispose()

                Return oDataTable

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Wraps the table from GetDataTable in an unfiltered, unsorted DataView. sSQL is converted
    ''' here and converted again inside GetDataTable.
    ''' </summary>
    Public Function GetDataView(ByVal sSQL As String, ByVal sTable As String) As DataView
        Dim sNativeInfo As String = String.Empty
        Try
            Try


                ConvertSQLToANSI92(sSQL)

                Dim oTable As DataTable = GetDataTable(sSQL, sTable)
                Dim oView As New DataView(oTable)

                Return oView

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Writes dtData's pending changes without a transaction.
    ''' </summary>
    Public Sub Update(ByVal dtData As DataTable, ByVal sSQL As String)

        Dim sNativeInfo As String = String.Empty
        Try

            Update(dtData, sSQL, Nothing)

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' Writes the Added, Modified and Deleted rows of dtData back to the table named in sSQL.
    ''' OleDbCommandBuilder derives INSERT, UPDATE and DELETE from the SELECT, which needs a primary
    ''' key or unique column for UPDATE and DELETE. Bracket quoting keeps names containing spaces or
    ''' reserved words valid. After a successful update the adapter accepts the changes, so each row
    ''' is written once.
    ''' </summary>
    Public Sub Update(ByVal dtData As DataTable, ByVal sSQL As String, ByVal oTransaction As OleDbTransaction)

        Dim sNativeInfo As String = String.Empty
        Try
            Try

                ConvertSQLToANSI92(sSQL)

                Dim oAdapter As New OleDbDataAdapter(sSQL, moConnection)
                ' The builder watches the adapter and produces its commands while Update runs, so
                ' it has to stay alive until Update returns.
                Dim oBuilder As New OleDbCommandBuilder(oAdapter)

                oBuilder.QuotePrefix = "["
                oBuilder.QuoteSuffix = "]"

                ' Attaches oTransaction to whichever adapter commands are already set; Nothing
                ' leaves them outside any transaction.
                If Not oAdapter.SelectCommand Is Nothing Then
                    oAdapter.SelectCommand.Transaction = oTransaction
                End If

                If Not oAdapter.DeleteCommand Is Nothing Then
                    oAdapter.DeleteCommand.Transaction = oTransaction
                End If

                If Not oAdapter.InsertCommand Is Nothing Then
                    oAdapter.InsertCommand.Transaction = oTransaction
                End If

                If Not oAdapter.UpdateCommand Is Nothing Then
                    oAdapter.UpdateCommand.Transaction = oTransaction
                End If


                ' Rows are sent one at a time. A failed row, or one that changes no row, raises
                ' OleDbException or DBConcurrencyException and stops the update, and rows sent
                ' before it stay written unless oTransaction is rolled back.
                oAdapter.Update(dtData)
                oAdapter.Dispose()
                oBuilder.Dispose()

            Catch ex1 As OleDbException
                DumpException(ex1, sSQL)
                Throw ex1
            End Try
        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

#End Region

#Region "These functions perform shared information functions"

    ''' <summary>
    ''' The restrictions are catalog, schema, table name and table type; TABLE limits the match to
    ''' user tables and leaves views and system tables out. The Finally disposes the schema table
    ''' after the return value has been computed.
    ''' </summary>
    Public Function TableExists(ByVal sTable As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oTable As DataTable = Nothing
            Dim oRestrictions As Object()

            oRestrictions = New Object(3) {Nothing, Nothing, sTable, "TABLE"}

            Try
                oTable = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, oRestrictions)

                Return oTable.Rows.Count > 0

            Catch ex1 As OleDbException
                DumpException(ex1, sTable)
                Throw ex1

            Finally

                If Not oTable Is Nothing Then oTable.Dispose()

            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Looks up one column by table and column name in the provider's Columns schema and returns
    ''' True when any row matches; name matching follows the provider's rules.
    ''' </summary>
    Public Function FieldExists(ByVal sTable As String, ByVal sField As String) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            Dim oColumns As DataTable = Nothing
            Dim oRestrictions As Object()

            oRestrictions = New Object(3) {Nothing, Nothing, sTable, sField}

            Try
                oColumns = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, oRestrictions)

                Return oColumns.Rows.Count > 0

            Catch ex1 As OleDbException
                DumpException(ex1, sTable & "." & sField)
                Throw ex1

            Finally

                If Not oColumns Is Nothing Then oColumns.Dispose()

            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Counts user tables only, because the type restriction is TABLE; returns 0 if the filter
    ''' swallows an error.
    ''' </summary>
    Public Function NumTables() As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oTable As DataTable = Nothing
            Dim oRestrictions As Object()

            oRestrictions = New Object(3) {Nothing, Nothing, Nothing, "TABLE"}

            Try
                oTable = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, oRestrictions)

                Return oTable.Rows.Count

            Catch ex1 As OleDbException
                DumpException(ex1)
                Throw ex1

            Finally

                If Not oTable Is Nothing Then oTable.Dispose()

            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Compares the table's column count with nNumFields and logs the actual and expected counts on
    ''' a mismatch. A table that does not exist yields zero columns, so it fails unless nNumFields
    ''' is 0.
    ''' </summary>
    Public Function NumFieldCheck(ByVal sTable As String, ByVal nNumFields As Integer) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            Dim oColumns As DataTable = Nothing
            Dim oRestrictions As Object()
            Dim sError As String

            oRestrictions = New Object(3) {Nothing, Nothing, sTable, Nothing}

            Try
                oColumns = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, oRestrictions)

                If oColumns.Rows.Count <> nNumFields Then

                    sError = TL("Invalid number of columns in table [%1]: %2 should be %3!", sTable, oColumns.Rows.Count, nNumFields)

                    Log(sError)

                    Return False

                End If

                Return True

            Catch ex1 As OleDbException

                DumpException(ex1, sTable)
                Throw ex1

            Finally

                If Not oColumns Is Nothing Then oColumns.Dispose()

            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Function GetFieldCount(ByVal sTable As String) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oColumns As DataTable = Nothing
            Dim oRestrictions As Object()

            oRestrictions = New Object(3) {Nothing, Nothing, sTable, Nothing}

            Try
                oColumns = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, oRestrictions)

                ' The result is assigned to the function name, so it survives the Finally that
                ' disposes the schema table. A missing table gives 0.
                GetFieldCount = oColumns.Rows.Count

            Catch ex1 As OleDbException

                DumpException(ex1, sTable)
                Throw ex1

            Finally

                If Not oColumns Is Nothing Then oColumns.Dispose()

            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Checks one column's type, nullability, default flag, string length and default value,
    ''' stopping at the first failed check and logging its message. Values come from the schema
    ''' row's DATA_TYPE, IS_NULLABLE, COLUMN_HASDEFAULT, CHARACTER_MAXIMUM_LENGTH and
    ''' COLUMN_DEFAULT. Example: a WChar column expected with nLength 10 fails, with 20 and 10
    ''' logged, when the schema reports 20.
    ''' </summary>
    Public Function FieldTypeCheck(ByVal sTable As String, ByVal sColumn As String, ByVal nDBType As OleDbType, ByVal nLength As Integer, ByVal bRequired As Boolean, ByVal bHasDefaultValue As Boolean, ByVal oDefault As Object) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            Dim bOK As Boolean
            Dim oColumns As DataTable
            Dim oRestrictions As Object()
            Dim sError As String = ""

            oRestrictions = New Object(3) {Nothing, Nothing, sTable, sColumn}

            Try
                oColumns = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, oRestrictions)
                'default to true, turn on if we check something that's bad.
                bOK = True

                ' With no schema row, bOK becomes False, and each later check requires bOK, so
                ' Rows(0) is never read.
                If bOK And oColumns.Rows.Count = 0 Then

                    sError = TL("The column [%1] is not found in table [%2]!", sColumn, sTable)

                    bOK = False

                End If

                'Data type, is null.
                If bOK AndAlso Not (CInt(oColumns.Rows(0)("DATA_TYPE")) = nDBType And CBool(oColumns.Rows(0)("IS_NULLABLE")) = (Not bRequired) And CBool(oColumns.Rows(0)("COLUMN_HASDEFAULT")) = bHasDefaultValue) Then

                    ' Reached when any of three tests fails: DATA_TYPE equals nDBType, IS_NULLABLE
                    ' equals Not bRequired, and COLUMN_HASDEFAULT equals bHasDefaultValue. The
                    ' message lists the actual values, then the expected ones.
                    sError = TL("Wrong properties for column [%1] in table [%2]: %3, %4, %5 should be %6, %7, %8.", sColumn, sTable, CType(oColumns.Rows(0)("DATA_TYPE"), OleDbType), IIf(CType(oColumns.Rows(0)("IS_NULLABLE"), Boolean), "AllowNull", "Required"), IIf(CType(oColumns.Rows(0)("COLUMN_HASDEFAULT"), Boolean), "HasDefault", "NoDefaultValue"), nDBType, IIf(bRequired = False, "AllowNull", "Required"), IIf(bHasDefaultValue, "HasDefault", "noDefaultValue"))

                    bOK = False

                End If

                'Length.
                If bOK And IsDBStringType(nDBType) Then

                    ' Length is checked only for the types IsDBStringType accepts; every other
                    ' type ignores nLength.
                    If CType(oColumns.Rows(0)("CHARACTER_MAXIMUM_LENGTH"), Integer) <> nLength Then

                        sError = TL("Invalid string maximum length for column [%1] in table [%2]. %3 should be %4", sColumn, sTable, CInt(oColumns.Rows(0)("CHARACTER_MAXIMUM_LENGTH")), nLength)

                        bOK = False

                    End If

                End If

                'Default value.
                If bOK And bHasDefaultValue Then

                    ' Defaults are compared according to type: string defaults as text, numeric
                    ' ones as Double so "0" and 0 match, and all other types pass unchecked.
                    If IsDBStringType(nDBType) Then

                        bOK = CStr(oColumns.Rows(0)("COLUMN_DEFAULT")) = CStr(oDefault)

                    ElseIf IsDBNumericType(nDBType) Then

                        bOK = CDbl(oColumns.Rows(0)("COLUMN_DEFAULT")) = CDbl(oDefault)

                    Else

                        bOK = True

                    End If

                    If Not bOK Then
                        'This one's not really fool-proof; we don't know the default value for
                        'date/time fields, and boolean fields are reported back as an integer
                        'value from JET.
                        sError = TL("Wrong default value for column " & "[%1] in table [%2]. %3 should be %4.", sColumn, sTable, CStr(oColumns.Rows(0)("COLUMN_DEFAULT")), oDefault.ToString)

                    End If

                End If

                oColumns.Clear()
                oColumns.Dispose()
                oColumns = Nothing

                If bOK Then

                    Return True

                Else

                    ' Only the first failing check's message is logged, because each later check
                    ' requires bOK.
                    Log(sError)

                    Return False

                End If


            Catch ex1 As OleDbException
                DumpException(ex1, sTable & "." & sColumn)
                Throw ex1
            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Checks that the primary key has exactly as many columns as asColumns and that each name in
    ''' asColumns is among them, ignoring case. Each name is searched across every key row, so
    ''' position is not compared, and a duplicate in asColumns can match one key column twice:
    ''' {"ID","ID"} passes against a key of ID and Code.
    ''' </summary>
    Public Function PrimaryKeyCheck(ByVal sTable As String, ByVal asColumns As String()) As Boolean

        Dim sNativeInfo As String = String.Empty
        Try

            Dim bFound As Boolean
            Dim nColumn As Integer
            Dim nRecord As Integer
            Dim sError As String
            Dim oColumns As DataTable = Nothing

            Dim oRestrictions As Object()

            oRestrictions = New Object(2) {Nothing, Nothing, sTable}

            Try
                oRestrictions = New Object(2) {Nothing, Nothing, sTable}

                ' The restrictions are catalog, schema and table, and the result has one row per
                ' key column.
                oColumns = moConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Primary_Keys, oRestrictions)

                If oColumns.Rows.Count <> asColumns.Length Then

                    sError = TL("Primary key on table [%1] is missing, or has wrong number of fields (%2 vs %3).", sTable, oColumns.Rows.Count, asColumns.Length)
                    Log(sError)
                    Return False

                End If

                'Then we want to verify the the column names are the same and in the same order.
                For nColumn = 0 To asColumns.Length - 1

                    bFound = False

                    For nRecord = 0 To oColumns.Rows.Count - 1

                        ' StrComp with CompareMethod.Text ignores case, so "id" matches a key
                        ' column named ID.
                        If StrComp(CType(oColumns.Rows(nRecord)("Column_Name"), String), asColumns(nColumn), CompareMethod.Text) = 0 Then

                            bFound = True

                        End If

                    Next

                    If bFound = False Then

                        sError = TL("Primary key does not include specified column '%1'.", asColumns(nColumn))
                        Log(sError)
                        Return False

                    End If

                Next

                Return True

            Catch ex1 As OleDbException
                DumpException(ex1, sTable)
                Throw ex1
            Finally

                If Not oColumns Is Nothing Then oColumns.Dispose()

            End Try

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Copies all rows of sSourceTable in the Jet file sDBPathSource into sDestinationTable of this
    ''' database. It appends when the destination exists and otherwise creates the destination with
    ''' SELECT INTO. The statement runs on a separate Jet connection to the source file, and a
    ''' missing source table leaves everything unchanged.
    ''' </summary>
    Public Sub CopyTable(ByVal sDBPathSource As String, ByVal sSourceTable As String, ByVal sDestinationTable As String)

        Dim sNativeInfo As String = String.Empty
        Try
            'If not destination table, insert into the destination table?
            'implies destination table should be created in the caller function.

            Dim oSource As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;" & "Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;" & "Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;" & "Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;" & "Persist Security Info=False;Data Source=" & sDBPathSource)
            Dim bPointingAtSameFile As Boolean
            Dim sSQL As String

            ' Paths are compared as plain text, ignoring case, with no normalising;
            ' moConnection.DataSource is this database's file path.
            bPointingAtSameFile = StrComp(sDBPathSource, moConnection.DataSource, vbTextCompare) = 0

            OTError.TraceInfo("CADOConnection.CopyTable(). ConnectionString=" & MaskPassword(moConnection.ConnectionString))
            oSource.Open()

            If oSource.TableExists(sSourceTable) Then

                ' An existing destination receives INSERT INTO ... SELECT *; a missing one is
                ' created from the source's columns by SELECT INTO.
                If TableExists(sDestinationTable) Then

                    If bPointingAtSameFile Then

                        sSQL = "INSERT INTO [" & sDestinationTable & "] " & "SELECT * FROM [" & sSourceTable & "]"

                    Else

                        ' When the files differ, the IN clause names this database as the target.
                        ' Example: INSERT INTO [Dest] IN 'b.mdb' SELECT * FROM [Src] runs on the
                        ' source file and writes into b.mdb.
                        sSQL = "INSERT INTO [" & sDestinationTable & "] IN '" & moConnection.DataSource & "' " & "SELECT * FROM [" & sSourceTable & "]"

                    End If
                Else

                    If bPointingAtSameFile Then
                        sSQL = "SELECT * INTO [" & sDestinationTable & "] FROM [" & sSourceTable & "]"

                    Else
                        sSQL = "SELECT * INTO [" & sDestinationTable & "] IN '" & moConnection.DataSource & "' " & "FROM [" & sSourceTable & "]"

                    End If

                End If
                oSource.ExecuteNonQuery(sSQL)
            End If
            oSource.Close()

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    ''' <summary>
    ''' BSTR, VarChar, VarWChar, Char and WChar count as strings for the length and default checks
    ''' in FieldTypeCheck; LongVarChar and LongVarWChar do not.
    ''' </summary>
    Private Function IsDBStringType(ByVal nDBType As OleDbType) As Boolean

        Return nDBType = OleDbType.BSTR Or nDBType = OleDbType.VarChar Or nDBType = OleDbType.VarWChar Or nDBType = OleDbType.Char Or nDBType = OleDbType.WChar

    End Function

    ''' <summary>
    ''' These are the types whose default FieldTypeCheck compares as Double. Decimal, Currency,
    ''' UnsignedSmallInt and Boolean are not in the list, so their defaults go unchecked.
    ''' </summary>
    Private Function IsDBNumericType(ByVal nDBType As OleDbType) As Boolean

        Return nDBType = OleDbType.Numeric Or nDBType = OleDbType.Integer Or nDBType = OleDbType.BigInt Or nDBType = OleDbType.SmallInt Or nDBType = OleDbType.TinyInt Or nDBType = OleDbType.UnsignedBigInt Or nDBType = OleDbType.UnsignedInt Or nDBType = OleDbType.UnsignedTinyInt Or nDBType = OleDbType.Single Or nDBType = OleDbType.Double


    End Function

#End Region

    ''' <summary>
    ''' Fills msDSN_SQL with server, catalog, user and password in that order, plus AppName as the
    ''' application name; returns Nothing if the filter swallows an error.
    ''' </summary>
    Public Shared Function FormatDSNSQL(ByVal sServer As String, ByVal sCatalog As String, _
                                        ByVal sUser As String, ByVal sPassword As String) As String

        Dim sNativeInfo As String = String.Empty
        Try

            Return String.Format(msDSN_SQL, sServer, sCatalog, sUser, sPassword, AppName)

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    ''' <summary>
    ''' Fills msDSN_JET with the database path, giving a string the String constructors accept.
    ''' </summary>
    Public Shared Function FormatDSNJET(ByVal sDatabasePath As String) As String

        Dim sNativeInfo As String = String.Empty
        Try

            Return String.Format(msDSN_JET, sDatabasePath)

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try


    End Function

    ''' <summary>
    ''' Names the process's entry assembly when there is one. GetEntryAssembly returns Nothing when
    ''' managed code is started from unmanaged code, so the assembly holding this class is named
    ''' instead.
    ''' </summary>
    Private Shared Function AppName() As String
        If Not Assembly.GetEntryAssembly() Is Nothing Then
            Return Assembly.GetEntryAssembly.GetName().Name
        Else
            Return Assembly.GetExecutingAssembly.GetName.Name
        End If
    End Function

    ''' <summary>
    ''' Replaces the value after any Password= or Pwd= key with ****, up to the next ';', ignoring
    ''' case and spaces around '='. Example: "Data Source=a.mdb;Jet OLEDB:Database Password=x;"
    ''' becomes "Data Source=a.mdb;Jet OLEDB:Database Password=****;". Nothing is returned as
    ''' Nothing.
    ''' </summary>
    Private Shared Function MaskPassword(ByVal sConnectionString As String) As String
        If sConnectionString Is Nothing Then Return Nothing
        Return Regex.Replace(sConnectionString, "((?:Password|Pwd)\s*=\s*)[^;]*", "$1****", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Passes the caller's variable by reference to CUtility.ConvertSQLToANSI92Shared, so whatever
    ''' text that routine leaves in it is what the query methods run and log. If the filter swallows
    ''' an error, sSQL keeps the value it had at that point.
    ''' </summary>
    Public Sub ConvertSQLToANSI92(ByRef sSQL As String)
        Dim sNativeInfo As String = String.Empty
        Try
            CUtility.ConvertSQLToANSI92Shared(sSQL)

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Releases only an owned connection, which also closes it; a borrowed connection is left to
    ''' its owner.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty
        Try

            If mbExternalConnection = False Then
                moConnection.Dispose()
            End If

        Catch ex As Exception When OTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            OTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub
#End Region

End Class
