' Keeps the brokerage settings: broker accounts are rows of the Brokers table in the Brokerage
' database, while global options and the static-broker choice are stored through CIni in that
' database's INI table. Each instance opens its own connection in the constructor and creates the
' Brokers table if it is missing. Dispose closes that connection, and the other methods need it
' open. EditSettings loads the rows and options into the settings dialog and writes them back only
' on OK, replacing every stored row in one transaction. SetDefaultBroker and GetDefaultBroker
' share the Default column and the static-broker INI items, so the default is either one table row
' or a static broker name.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex
Imports VelnoMex.modDBUtils
Imports VelnoMex.modCommGlobal
Imports VelnoMex.CADOConnection
Imports VelnoMex.CDBUtils

''' <summary>
''' Exposed to COM under fixed class and interface GUIDs, so changing them breaks clients registered
''' against them.
''' </summary>
<ComClass("52BB6A22-7424-47EA-8AC4-1390469BBA72", "938B8C9A-25F6-42A5-8BD8-5C16312A7EE0")> _
Public Class CBrokerSettings
    Implements IDisposable

    Private Const BROKERS_TABLE As String = "Brokers"
    Private Const ORDER_TRANSLATION_TABLE As String = "OrderTranslation"

    Private Const INI_SECTION_OPTIONS As String = "Brokerage Options"
    ''' <summary>
    ''' This section holds whether a static broker is the default and which one was chosen last;
    ''' SetDefaultBroker writes it and GetDefaultBroker reads it.
    ''' </summary>
    Private Const INI_SECTION_STATIC_BROKER As String = "Static Broker"
    Private Const INI_ITEM_AUTO_ENTER As String = "Auto Enter Trade"
    Private Const INI_ITEM_DEFAULT_BROKER As String = "Default Broker"
    Private Const INI_ITEM_LAST_BROKER As String = "Last Broker"
    Private Const INI_ITEM_AUTO_CONNECT As String = "Auto Connect On Startup"
    Private Const INI_ITEM_VALIDATE_BROKER_STOP As String = "Validate Broker Stop"
    Private Const INI_ITEM_IGNORE_PAPER_WARNINGS As String = "Ignore Paper Broker Warnings"

    Private moBrokerageDB As CADOConnection
    ''' <summary>
    ''' Tells Dispose whether this object closes moBrokerageDB; both constructors set it to True.
    ''' </summary>
    Private mbOwnDatabase As Boolean

    ''' <summary>
    ''' The settings kept in the Brokerage database at sDBPath (its Brokers table and INI): opens a
    ''' connection of its own, closed by Dispose, and makes the Brokers table when it is missing.
    ''' </summary>
    Public Sub New(ByVal sDBPath As String)
        moBrokerageDB = New CADOConnection
        moBrokerageDB.Open(CADOConnection.FormatDSNJET(sDBPath))
        mbOwnDatabase = True
        CreateTables()
    End Sub

    ''' <summary>
    ''' The settings of the program's Brokerage database (CDBUtils.BrokerageDBPath).
    ''' </summary>
    Public Sub New()
        Me.New(VelnoMex.CDBUtils.BrokerageDBPath())
    End Sub

    ''' <summary>
    ''' Closes the connection once, and clearing moBrokerageDB makes a second Dispose do nothing and
    ''' makes SaveBrokers return early. Only exceptions the native filter accepts are caught and
    ''' logged; any others propagate.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNatStack As String = String.Empty

        Try

            If mbOwnDatabase Then
                If moBrokerageDB IsNot Nothing Then
                    moBrokerageDB.Close()
                    moBrokerageDB = Nothing
                End If
            End If

            System.GC.SuppressFinalize(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the broker rows and three global options, shows the dialog modally, and saves only
    ''' when it closes with OK; on cancel nothing in the database or INI changes. Returns True
    ''' whenever it finishes.
    ''' </summary>
    Friend Function EditSettings(ByVal colBrokers As IBrokerClientCollection,
                                 ByVal colForexSpotCodes As SortedList,
                                 ByVal colForexContributors As SortedList) As Boolean
        Dim oBrokers As DataTable
        Dim oResult As DialogResult
        Dim bAutoTrade As Boolean
        Dim bAutoConnect As Boolean
        Dim bIgnorePaper As Boolean
        ' Each option reads as False when its INI item is missing.
        Dim oIni As New CIni(VelnoMex.CDBUtils.BrokerageDBPath(), VelnoMex.CDBUtils.INITableName)
        Dim ofrmSettings As New frmBrokerageSettings

        'Load Brokers
        oBrokers = LoadBrokers()

        'Load Global Options
        bAutoConnect = oIni.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_CONNECT, False)
        bAutoTrade = oIni.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_ENTER, False)
        bIgnorePaper = oIni.LoadData(INI_SECTION_OPTIONS, INI_ITEM_IGNORE_PAPER_WARNINGS, False)

        ofrmSettings.Initialize(colBrokers, colForexSpotCodes, colForexContributors, oBrokers, bAutoTrade, bAutoConnect, bIgnorePaper)

        'Show a dialog to edit the settings
        oResult = ofrmSettings.ShowDialog()

        ' The edited rows come back through oBrokers and the Booleans from GetValues, and those
        ' are what get saved.
        If oResult = DialogResult.OK Then
            'Update values
            ofrmSettings.GetValues(oBrokers, bAutoTrade, bAutoConnect, bIgnorePaper)

            'Save Brokers
            SaveBrokers(oBrokers)

            'Save global options
            oIni.SaveData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_CONNECT, bAutoConnect)
            oIni.SaveData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_ENTER, bAutoTrade)
            oIni.SaveData(INI_SECTION_OPTIONS, INI_ITEM_IGNORE_PAPER_WARNINGS, bIgnorePaper)
        End If

        ' Both objects are disposed whether or not the dialog was accepted.
        oIni.Dispose()
        ofrmSettings.Dispose()

        Return (True)
    End Function

    Friend Sub SetDefaultBroker(ByVal sName As String)
        Dim sSql As String
        Dim oIni As New CIni(VelnoMex.CDBUtils.BrokerageDBPath(), VelnoMex.CDBUtils.INITableName)

        'Update database
        sSql = "Update [" & BROKERS_TABLE & "] Set [Default] = False"

        ' Name is the primary key, so clearing every row first means at most one row is marked
        ' default after the update below.
        moBrokerageDB.ExecuteNonQuery(sSql)

        ' GXTrader and DalveDex are never marked in the Brokers table; they are kept only in the
        ' INI static-broker section. Because every row was just cleared, no table row stays
        ' default while one of these is chosen.
        If StrComp(sName, "GXTrader", CompareMethod.Text) = 0 OrElse StrComp(sName, "DalveDex", CompareMethod.Text) = 0 Then
            oIni.SaveData(INI_SECTION_STATIC_BROKER, INI_ITEM_DEFAULT_BROKER, True)
            oIni.SaveData(INI_SECTION_STATIC_BROKER, INI_ITEM_LAST_BROKER, sName)
        Else
            ' For any other name only the matching row is marked. A name with no row leaves no
            ' default at all, and GetDefaultBroker then falls back to Paper.
            sSql = "Update [" & BROKERS_TABLE & "] Set [Default] = True " & _
                   "Where [Name] = '" & SQLFixup(sName) & "'"

            moBrokerageDB.ExecuteNonQuery(sSql)

            oIni.SaveData(INI_SECTION_STATIC_BROKER, INI_ITEM_DEFAULT_BROKER, False)
        End If
        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Reads the two options EditSettings stores, with False for a missing item; the paper-warning
    ''' option is not returned here.
    ''' </summary>
    Friend Sub GetGlobalOptions(ByRef bAutoTrade As Boolean,
                                ByRef bAutoConnect As Boolean)
        Dim oIni As New CIni(VelnoMex.CDBUtils.BrokerageDBPath(), VelnoMex.CDBUtils.INITableName)

        bAutoTrade = oIni.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_ENTER, False)
        bAutoConnect = oIni.LoadData(INI_SECTION_OPTIONS, INI_ITEM_AUTO_CONNECT, False)
        oIni.Dispose()

    End Sub

    Friend Function GetDefaultBroker() As String
        Dim sSql As String
        Dim oRead As OleDb.OleDbDataReader
        Dim sName As String
        Dim bStaticBroker As Boolean
        Dim oIni As New CIni(VelnoMex.CDBUtils.BrokerageDBPath(), VelnoMex.CDBUtils.INITableName)
        Dim sLastBroker As String

        sName = Nothing

        ' When the static flag is set, the INI name is returned as stored, even if it is empty.
        ' The Paper fallback applies only to the table path.
        bStaticBroker = oIni.LoadData(INI_SECTION_STATIC_BROKER, INI_ITEM_DEFAULT_BROKER, False)
        sLastBroker = oIni.LoadData(INI_SECTION_STATIC_BROKER, INI_ITEM_LAST_BROKER, "")
        oIni.Dispose()

        If bStaticBroker Then
            sName = sLastBroker
        Else
            sSql = "Select [Name] From [" & BROKERS_TABLE & "]" & _
                " Where [Default] = True"

            oRead = moBrokerageDB.GetDataReaderEx(sSql)
            ' Only the first marked row is read.
            If oRead.HasRows = True Then
                oRead.Read()
                sName = CStr(oRead("Name"))
            End If

            'Close
            oRead.Close()

            ' No marked row or an empty name both give Paper.
            If sName Is Nothing OrElse sName.Length = 0 Then
                sName = "Paper"
            End If
        End If

        Return sName
    End Function

    ''' <summary>
    ''' Grows the array by one slot per row with ReDim Preserve and returns the row count. For
    ''' example, three rows fill indexes 0 to 2 and return 3. With no rows the caller's array is
    ''' left as it was and 0 is returned. A caught exception also returns 0, though some names may
    ''' already be in the array.
    ''' </summary>
    Function GetNames(ByRef asBrokerNames() As String) As Integer
        Dim sNatStack As String = String.Empty
        Dim nRows As Integer

        Try
            Dim sSql As String
            Dim oRead As OleDb.OleDbDataReader

            sSql = "Select [Name] From [" & BROKERS_TABLE & "]"

            oRead = moBrokerageDB.GetDataReaderEx(sSql)

            Do While oRead.Read()
                ReDim Preserve asBrokerNames(nRows)
                asBrokerNames(nRows) = CStr(oRead("Name"))
                nRows = nRows + 1
            Loop

            'Close
            oRead.Close()

            'Done
            GetNames = nRows
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)
        End Try

    End Function


    Friend Function GetBroker(ByVal sName As String) As String

        Dim sSql As String
        Dim oRead As OleDb.OleDbDataReader
        Dim sBroker As String

        sBroker = Nothing

        ' The six built-in names match regardless of case and are returned exactly as passed,
        ' without a lookup. Any other name returns its row's Broker column, or Nothing when no row
        ' has that name.
        If StrComp(sName, "Paper", CompareMethod.Text) = 0 Or StrComp(sName, "Simulation", CompareMethod.Text) = 0 Or StrComp(sName, "SimulationMode", CompareMethod.Text) = 0 Or StrComp(sName, "Paper-GameMode", CompareMethod.Text) = 0 Or StrComp(sName, "GXTrader", CompareMethod.Text) = 0 Or StrComp(sName, "DalveDex", CompareMethod.Text) = 0 Then
            Return sName
        End If

        sSql = "Select [Broker] From [" & BROKERS_TABLE & "]" & _
            " Where [Name] = '" & SQLFixup(sName) & "'"

        oRead = moBrokerageDB.GetDataReaderEx(sSql)
        If oRead.HasRows = True Then
            oRead.Read()
            sBroker = CStr(oRead("Broker"))
        End If

        'Close
        oRead.Close()

        Return sBroker
    End Function

    ''' <summary>
    ''' Fills the ByRef values from the row named sName. When there is no such row, every value
    ''' keeps the caller's input except nTimeout.
    ''' </summary>
    Friend Sub GetBrokerInfo(ByVal sName As String,
                             ByRef sUserID As String,
                             ByRef sPassword As String,
                             ByRef sHost As String,
                             ByRef nPort As Integer,
                             ByRef nClientID As Integer,
                             ByRef nTimeout As Integer,
                             ByRef fMaxLeverage As Single,
                             ByRef sForexSpotCode As String,
                             ByRef sForexContributor As String,
                             ByRef sPrimaryExchange As String,
                             ByRef sDefaultCurrency As String)
        Dim sSql As String
        Dim oRead As OleDb.OleDbDataReader

        sSql = "Select * From [" & BROKERS_TABLE & "]" &
            " Where [Name] = '" & SQLFixup(sName) & "'"

        oRead = moBrokerageDB.GetDataReaderEx(sSql)
        If oRead.HasRows = True Then
            oRead.Read()
            ' UserID and Password are stored as Base64 text and turned back into bytes before
            ' decryption.
            sUserID = DecryptTripleDES(Convert.FromBase64String(CStr(oRead("UserID"))))
            sPassword = DecryptTripleDES(Convert.FromBase64String(CStr(oRead("Password"))))
            nTimeout = CInt(oRead("Timeout"))
            sHost = CStr(oRead("Host"))
            nPort = CInt(oRead("Port"))
            nClientID = CInt(oRead("ClientID"))
            fMaxLeverage = CSng(oRead("MaxLeverage"))
            sForexSpotCode = CStr(oRead("ForexSpotCode"))
            sForexContributor = CStr(oRead("ForexContributor"))
            sPrimaryExchange = CStr(oRead("PrimaryExchange"))
            sDefaultCurrency = CStr(oRead("DefaultCurrency"))

            ' For rows whose Broker column matches this name, ignoring case, a blank exchange or
            ' currency is filled from the trade-period manager's default country.
            If String.Compare(CStr(oRead("Broker")), "Interactive Brokers", True) = 0 Then
                If sPrimaryExchange = String.Empty Then
                    If goTradePeriodMgr.DefaultCountry = "AU" Then
                        sPrimaryExchange = "ASX"
                    Else
                        sPrimaryExchange = "ISLAND"
                    End If
                End If

                If sDefaultCurrency = String.Empty Then
                    If goTradePeriodMgr.DefaultCountry = "AU" Then
                        sDefaultCurrency = "AUD"
                    Else
                        sDefaultCurrency = "USD"
                    End If
                End If
            End If

        End If

        'Close
        oRead.Close()

        ' This runs even when no row was found: a stored or passed-in timeout of 0 or -5 becomes
        ' 60.
        If nTimeout <= 0 Then nTimeout = 60

    End Sub

    ''' <summary>
    ''' Builds the table only when it is absent, so an existing table is never altered. Name as
    ''' primary key stops two brokers sharing a name.
    ''' </summary>
    Private Sub CreateTables()
        Dim sSql As String

        If moBrokerageDB.TableExists(BROKERS_TABLE) = False Then
            sSql = "CREATE TABLE [Brokers] (" & _
                "[Name]      TEXT(255) NOT NULL, " & _
                " [Broker]    TEXT(255) NOT NULL, " & _
                " [UserID]    TEXT(255) NOT NULL, " & _
                " [Password]  TEXT(255) NOT NULL, " & _
                " [Default]   BIT NOT NULL, " & _
                "Primary Key ([Name]))"

            moBrokerageDB.ExecuteNonQuery(sSql)

        End If

    End Sub

    ''' <summary>
    ''' Reads every row into a DataTable named after the table; this is what the settings dialog
    ''' edits.
    ''' </summary>
    Private Function LoadBrokers() As DataTable
        Dim sSql As String
        Dim oTable As DataTable

        'Load values from the database
        sSql = "Select * From [" & BROKERS_TABLE & "]"

        oTable = moBrokerageDB.GetDataTable(sSql, BROKERS_TABLE)

        Return (oTable)
    End Function

    ''' <summary>
    ''' Runs on a second connection opened from the same connection string, so the transaction
    ''' belongs to that connection alone. Every stored row is deleted, then the edited table is
    ''' written with Update against a Select of the same table. The commit happens only if both
    ''' steps succeed.
    ''' </summary>
    Private Sub SaveBrokers(ByVal dtBrokers As DataTable)
        Dim sSql As String
        Dim oDB As New CADOConnection
        Dim oTransaction As OleDb.OleDbTransaction

        ' After Dispose the connection is Nothing, so nothing is saved.
        If moBrokerageDB Is Nothing Then Return

        oDB.Open(moBrokerageDB.Connection.ConnectionString)

        'Replace all stored brokers with the edited ones, in one transaction
        oTransaction = oDB.Connection.BeginTransaction()
        Try
            sSql = "Delete From [" & BROKERS_TABLE & "]"
            oDB.ExecuteNonQuery(sSql, oTransaction)

            sSql = "Select * From [" & BROKERS_TABLE & "]"
            oDB.Update(CopyAdd(dtBrokers), sSql, oTransaction)
            oTransaction.Commit()
        Catch
            ' A failed update undoes the delete too, so the stored brokers stay as they were.
            oTransaction.Rollback()
            ' After the rollback the error passes on to the caller of EditSettings.
            Throw
        End Try

        oDB.Close()
        oDB.Dispose()

    End Sub

End Class
