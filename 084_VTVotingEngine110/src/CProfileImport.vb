' Builds a new strategy file from an old profile database. ImportProfile picks a free file name in
' the Strategies folder and copies the template there. It lets two strategy blocks load settings
' against that file, then opens both databases and copies system flags and parameters, plus stop
' enablement and parameter defaults, into the new tables. Those tables are named after each
' block's UniqueID, so LoadSettings must run before the copy helpers query them. Stop data comes
' from a model file that the old profile names in its INI table.
Option Explicit On
Imports System.io
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Imports ZenveLor.modOTError
Imports VelnoMex.modUtility
Imports VelnoMex.modAppUtils

<ComClass("231D3244-E215-4E44-9F75-C7D564B0DA58", "0DFE0F01-276B-4DFE-965C-0F4852DF2963")> _
Public Class CProfileImport

    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)> _
    Public Sub ImportProfile(sOldProfileLocation As String, sOldProfileName As String, sModelsPath As String)

        Dim sError As String = String.Empty

        Try

            '--Create new Business Card Strategy File
            Dim sPath As String
            Dim sUniqueStrategyName As String
            sPath = AppPath & "\Strategies\"
            sUniqueStrategyName = sOldProfileName
            ' sUniqueStrategyName is passed ByRef and comes back changed to a name whose .ots file
            ' does not yet exist. The counter starts at 0.
            GetUniqueStrategyName(sPath, sUniqueStrategyName, 0)
            sPath = sPath & sUniqueStrategyName & ".ots"
            FileSystem.FileCopy(AppPath & "\Strategies\Template\Classic OT.ots", sPath)

            '--Create CBlockOrders and CBlockSystemTesting Objects - These will attempt to load settings - and upon failing will create SpecDefnStorage
            '--Was manually copying spec defn files over - but now will rely on LoadSettings() and CreateSpecDefnStorage()
            Dim oSystemTesting As ZenveLor.CStrategyBlockBase = New CBlockSystemTesting
            Dim oStops As ZenveLor.CStrategyBlockBase = New CBlockStops
            ' These UniqueIDs become the table-name prefixes (for example
            ' "<name>_SystemTesting_Systems") that CopySystems and CopyStops later query.
            oSystemTesting.UniqueID = sUniqueStrategyName & "_SystemTesting"
            oStops.UniqueID = sUniqueStrategyName & "_Orders"

            oSystemTesting.LoadSettings(sPath, "", "", "")
            oStops.LoadSettings(sPath, "", "", "")

            '--DAO wasn't able to read/write to the tables it just created - bug, use DBENGINE instead
            Dim oDBNewStrategy As DAO.Database = goDBEngine.OpenDatabase(sPath, False, False)
            ' The old profile is opened read/write without exclusive access. The DAO Database
            ' objects are released in the Finally block even if a copy step throws.
            Dim oDBOldProfile As DAO.Database = goDBEngine.OpenDatabase(sOldProfileLocation, False, False)

            Try
                '--Copy SystemTesting Stuff
                CopySystems(oDBNewStrategy, oDBOldProfile, oSystemTesting.UniqueID)

                '--Copy Orders Stuff
                CopyStops(oDBNewStrategy, oDBOldProfile, oStops.UniqueID, sModelsPath)
            Finally
                oDBNewStrategy.Close()
                oDBOldProfile.Close()
            End Try
            oDBNewStrategy = Nothing
            oDBOldProfile = Nothing

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' Errors are only logged, so a failed import can leave a partly filled strategy file
            ' behind.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    '--Increments strategy name if it already exists
    '--A user could never create another strategy with the same name
    Private Sub GetUniqueStrategyName(ByVal sStrategyPath As String, ByRef sStrategyName As String, nIncrement As Integer)

        ' Recursion continues until a name with no existing .ots file is found. For example, if
        ' "Alpha.ots" and "Alpha_0.ots" exist, the first call turns "Alpha" into "Alpha_0". The
        ' next call replaces the "_0" suffix, giving "Alpha_1".
        Dim fiStrategy As New FileInfo(sStrategyPath & sStrategyName & ".ots")
        If fiStrategy.Exists Then

            ' The nIncrement - 1 suffix only matches when this call is itself a recursive step. On
            ' the first call (0) the test looks for "_-1", so a suffix is always appended there.
            If Not sStrategyName.EndsWith("_" & CType(nIncrement - 1, String)) Then
                sStrategyName = sStrategyName & "_" & CType(nIncrement, String)
            Else
                ' Replaces only the trailing old suffix.
                sStrategyName = sStrategyName.Substring(0, sStrategyName.Length - ("_" & CType(nIncrement - 1, String)).Length) & "_" & nIncrement.ToString
            End If

            GetUniqueStrategyName(sStrategyPath, sStrategyName, nIncrement + 1)
        End If

    End Sub


    ''' <summary>
    ''' Matches rows by Name, both for the system rows and for the per-parameter rows. Old rows with
    ''' no counterpart in the new tables are skipped silently.
    ''' </summary>
    Private Sub CopySystems(oDBStrategy As DAO.Database, oDBOldProfile As DAO.Database, sUniqueID As String)

        Dim sSQL As String
        sSQL = "Select * From Systems Order By [Name] Asc"
        Dim rsOldSystems As DAO.Recordset = oDBOldProfile.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Dim sFind As String
        sSQL = "Select * From [" & sUniqueID & "_Systems] Order By [Name] Asc"
        Dim rsSystems As DAO.Recordset = oDBStrategy.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        While rsOldSystems.EOF = False
            ' Single quotes are doubled so that names containing apostrophes still form a valid
            ' FindFirst criterion.
            sFind = "[Name] = '" & Replace(CStr(rsOldSystems("Name").Value), "'", "''") & "'"
            rsSystems.FindFirst(sFind)
            If rsSystems.NoMatch = False Then
                rsSystems.Edit()
                ' The old profile stores flags as 1. These are written as -1/0, the Jet true/false
                ' values. Any value other than 1 becomes false.
                rsSystems("Enabled").Value = IIf(CInt(rsOldSystems("Test").Value) = 1, -1, 0)
                rsSystems("Optimize").Value = IIf(CInt(rsOldSystems("Optimize").Value) = 1, -1, 0)
                rsSystems("Force").Value = IIf(CInt(rsOldSystems("Force").Value) = 1, -1, 0)
                rsSystems.Update(1, False)
            End If
            rsOldSystems.MoveNext()
        End While

        sSQL = "Select * From [" & sUniqueID & "_Parameters] Order By [Name] Asc"
        rsSystems.Close()
        rsSystems = oDBStrategy.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        ' rsOldSystems is already at EOF after the first loop, but FindFirst searches the whole
        ' recordset, so it can still be reused as the lookup.
        While rsSystems.EOF = False
            sFind = "[Name] = '" & Replace(CStr(rsSystems("Name").Value), "'", "''") & "'"
            rsOldSystems.FindFirst(sFind)
            If rsOldSystems.NoMatch = False Then
                rsSystems.Edit()
                ' The old profile keeps parameters in numbered columns. A new row with Parameter =
                ' 2 reads OptParam2 and FixParam2 from the matching old system.
                rsSystems("Optimize").Value = IIf(CType(rsOldSystems("OptParam" & CStr(rsSystems("Parameter").Value)).Value, Integer) = 1, -1, 0)
                rsSystems("DefaultValue").Value = rsOldSystems("FixParam" & CStr(rsSystems("Parameter").Value)).Value
                rsSystems.Update(1, False)
            End If
            rsSystems.MoveNext()
        End While

        rsOldSystems.Close()
        rsSystems.Close()

        rsOldSystems = Nothing
        rsSystems = Nothing

    End Sub

    ''' <summary>
    ''' Does nothing if the old profile's INI table has no Global/Model entry. sModelsPath must
    ''' already end with a path separator, because the model name and ".otm" are appended directly.
    ''' </summary>
    Private Sub CopyStops(oDBStrategy As DAO.Database, oDBOldProfile As DAO.Database, sUniqueID As String, sModelsPath As String)

        Dim sSQL As String
        sSQL = "Select [DataString] From [INI] Where [Section] = 'Global' And [Item] = 'Model'"
        Dim rsOld As DAO.Recordset = oDBOldProfile.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

        Dim oDBModel As DAO.Database
        Dim rsModel As DAO.Recordset
        Dim rsStrategy As DAO.Recordset

        If rsOld.EOF = False Then

            oDBModel = goDBEngine.OpenDatabase(sModelsPath & CStr(rsOld("DataString").Value) & ".otm")

            Dim sFind As String

            sSQL = "Select * From [INI] Where [Item] = 'Enabled' Order By [Section] Asc"
            rsModel = oDBModel.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

            sSQL = "Select * From [" & sUniqueID & "_Stops] Order By [Stop] Asc"
            rsStrategy = oDBStrategy.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

            While rsModel.EOF = False
                ' Each model INI section that has an Enabled item is matched to the stop row of
                ' the same name.
                sFind = "[Stop] = '" & Replace(CStr(rsModel("Section").Value), "'", "''") & "'"
                rsStrategy.FindFirst(sFind)
                If rsStrategy.NoMatch = False Then
                    rsStrategy.Edit()
                    ' DataBoolean is written as an integer, so a Jet true is stored as -1.
                    rsStrategy.Fields("Enabled").Value = CInt(rsModel("DataBoolean").Value)
                    rsStrategy.Update(1, False)
                End If
                rsModel.MoveNext()
            End While

            sSQL = "Select * From [INI] Order By [Section] Asc"
            rsModel.Close()
            rsModel = oDBModel.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

            sSQL = "Select * From [" & sUniqueID & "_Parameters] Order By [Stop] Asc"
            rsStrategy.Close()
            rsStrategy = oDBStrategy.OpenRecordset(sSQL, DAO.RecordsetTypeEnum.dbOpenDynaset)

            While rsStrategy.EOF = False
                ' Each strategy parameter row is looked up by its stop as the Section and by
                ' "Parameter_" plus its parameter identifier as the Item. For example, Stop
                ' "Trail" and Parameter 1 look for Item "Parameter_1".
                sFind = "[Section] = '" & Replace(CStr(rsStrategy.Fields("Stop").Value), "'", "''") & "' AND [Item] = 'Parameter_" & Replace(CStr(rsStrategy.Fields("Parameter").Value), "'", "''") & "'"
                rsModel.FindFirst(sFind)
                If rsModel.NoMatch = False Then
                    rsStrategy.Edit()
                    ' The model's single-precision value becomes the new default. Rows with no
                    ' matching INI item keep their template default.
                    rsStrategy.Fields("DefaultValue").Value = rsModel.Fields("DataSingle").Value
                    rsStrategy.Update(1, False)
                End If
                rsStrategy.MoveNext()
            End While

            rsStrategy.Close()
            rsModel.Close()

            oDBModel.Close()

        End If

        ' rsOld is opened whether or not a model entry was found, so it is closed outside the If.
        rsOld.Close()

        oDBModel = Nothing
        rsOld = Nothing
        rsStrategy = Nothing
        rsModel = Nothing

    End Sub

End Class
