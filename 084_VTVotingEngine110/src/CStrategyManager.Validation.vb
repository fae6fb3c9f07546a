Imports ZenveLor
Imports ZenveLor.modConvert
Imports ZenveLor.modOTMessage
Imports VelnoMex.modUtility
Imports VelnoMex.modAppUtils
Imports VelnoMex.modUtilityMain
Imports VTReportingEngine110
Imports VTReportingEngine110.modReportingMain
Imports System.IO
Imports OleDb
Imports System.Runtime.InteropServices
Imports VelnoMex
Imports dao

Partial Public Class CStrategyManager
  Inherits CStrategyBlockBase
  Implements IStrategyManager


#Region " CStrategyManager Events Declarations "

#End Region

#Region " CStrategyManager Class Private Variables "

  'This variable is can be used to hold information about invalid systems detected in these strategies.

#End Region

#Region " CStrategyManager Private Database Methods "

  Public Sub DeleteStrategyOrders(ByVal sProfileName As String, ByVal sStrategyName As String)
    Dim sMsg As String = String.Empty

    Try
      DeleteStrategyOrdersInternal(sProfileName, sStrategyName, goDBResults)
      ' The DSS results database is cleared only when the profile processes DSS.
      If goProfile.ProcessDSS Then
        DeleteStrategyOrdersInternal(sProfileName, sStrategyName, goDBResultsDSS)
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
    End Try
  End Sub

  Private Sub DeleteStrategyOrdersInternal(ByVal sProfileName As String, ByVal sStrategyName As String, ByVal oDBResults As Database)
    Dim oOrders As COrders = Nothing
    Dim TAS As TypeAnalyzeSettings

    Try
      oOrders = New COrders(oDBResults)
      ' TAS is passed with all its fields at their default values.
      oOrders.Initialize(sStrategyName, TAS, String.Empty)
      oOrders.DeleteAllOrders()
    Finally
      If Not (oOrders Is Nothing) Then oOrders.Dispose()
    End Try
  End Sub

  Public Function GetStrategyNames(ByRef asStrategyNames() As String) As Integer Implements IStrategyManager.GetStrategyNames
    Dim sMsg As String = String.Empty
    Dim lReturn As Integer
    Dim oStrategy As CStrategyMain
    Dim iIDX As Integer, iCountStrategies As Integer


    Try
      ' With no strategies this makes an empty array and the method returns 0. Names come out in
      ' the sorted key order of the list.
      ReDim asStrategyNames(mcolStrategies.Count - 1)
      For Each oStrategy In mcolStrategies.Values
        asStrategyNames(iIDX) = oStrategy.UniqueID
        iIDX += 1
      Next

      iCountStrategies = iIDX
      lReturn = iCountStrategies

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
    End Try

    Return lReturn
  End Function

#End Region

#Region " CStrategyManager Initializer and Properties "

  Public Property BestStrategy() As String Implements IStrategyManager.BestStrategy
    Get
      Dim sResults As String
      Dim sMsg As String = String.Empty

      Try
        ' The key defaults to "" when the profile has no best strategy.
        sResults = goProfileIni.LoadData("General", "BestStrategy", "")
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
      End Try

      Return sResults
    End Get
    Set(ByVal sValue As String)
      Dim sCurr As String

      ' The stored value is read first. Setting the same value again writes nothing and raises no
      ' event.
      sCurr = BestStrategy
      If sCurr <> sValue Then
        goProfileIni.SaveData("General", "BestStrategy", sValue)
        RaiseEvent BestStrategyChanged()
      End If
    End Set
  End Property

#End Region

#Region " CStrategyManager Private helper methods "

  ''' <summary>
  ''' Validates strategy systems.  Executes the same code as the other overload per strategy: Opens VT, GetsAllStrategies
  ''' and then calls VTUtility.ValidateStrategySystems(NULL, NULL, bSilent) to execute a form that validates all of the systems.
  ''' </summary>
  ''' <param name="sStrategyPath"></param>
  ''' <param name="sStrategyPassWord"></param>
  ''' <param name="bSilent"></param>
  ''' <returns>False if one or more invalid systems are found or the _VotingTree has changed due to a copy of a systems without a version break.
  ''' </returns>
  ''' <remarks>
  ''' Behavior Outline
  ''' 1. Determine if bSilent is false and if so load the ISAM UpdateSystems form.
  ''' 2. Open each strategy.
  ''' 3. Get the systems for this strategy.
  ''' 4. Iterate through each system and check if it is not found in KSE, set bValidSystem to False,
  '''    update the outout string, and create an entry in the log.
  ''' </remarks>
  Public Function ValidateStrategySystems(ByVal sStrategyPath As String, _
                                          ByVal sStrategyPassWord As String) As Boolean Implements IStrategyManager.ValidateStrategySystems
    Dim sMsg As String = String.Empty
    Dim bReturn As Boolean

    Try
      ' This runs the non-silent check and passes no database or connection, so the path is used
      ' to open both.
      bReturn = ValidateStrategySystems(sStrategyPath, sStrategyPassWord, False, Nothing, Nothing)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
    End Try

    Return bReturn
  End Function

  Public Function ValidateStrategySystems(ByVal sStrategyPath As String, _
                                          ByVal sStrategyPassWord As String, _
                                          ByVal bSilent As Boolean) As Boolean Implements IStrategyManager.ValidateStrategySystems
    Dim sMsg As String = String.Empty
    Dim bReturn As Boolean

    Try
      bReturn = ValidateStrategySystems(sStrategyPath, sStrategyPassWord, bSilent, Nothing, Nothing)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
    End Try

    Return bReturn
  End Function

  ''' <summary>
  ''' Validates strategy systems.  Executes the same code as the other overload per strategy: Opens VT, GetsAllStrategies
  ''' and then calls VTUtility.ValidateStrategySystems(NULL, NULL, bSilent) to execute a form that validates all of the systems.
  ''' </summary>
  ''' <param name="sStrategyPath"></param>
  ''' <param name="sStrategyPassWord"></param>
  ''' <param name="bSilent"></param>
  ''' <returns>False if one or more invalid systems are found or the _VotingTree has changed due to a copy of a systems without a version break.
  ''' </returns>
  ''' <remarks>
  ''' Behavior Outline
  ''' 1. Determine if bSilent is false and if so load the ISAM UpdateSystems form.
  ''' 2. Open each strategy.
  ''' 3. Get the systems for this strategy.
  ''' 4. Iterate through each system and check if it is not found in KSE, set bValidSystem to False,
  '''    update the outout string, and create an entry in the log.
  ''' </remarks>
  Public Function ValidateStrategySystems(ByVal sStrategyPath As String, _
                                          ByVal sStrategyPassWord As String, _
                                          ByVal bSilent As Boolean, _
                                          ByVal oDB As Database, _
                                          ByVal oADOConn As OleDbConnection) As Boolean
    Dim sMsg As String = String.Empty
    Dim bReturn As Boolean
    Dim colStrategies As SortedList, bValidStrategy As Boolean, bValid As Boolean
    Dim oVotingTree As CVotingTree
    Dim s As String, oStrategy As CStrategyBlockBase, oConnection As CADOConnection
    Dim sTriStateOut As String
    Dim vNames As Object
    Dim sUniqueID As String

    Try

      oVotingTree = New CVotingTree
      colStrategies = New SortedList
      bValid = True : bValidStrategy = True

      ' GetBadSystemNames returns "" until this flag has been set by a run of this method.
      mbValidateStrategySystemsCalled = True
      ' When an open DAO database is passed in, its name is used, so the voting tree reads the
      ' same file as the caller.
      If oDB Is Nothing Then
        s = sStrategyPath
      Else
        s = oDB.Name
      End If

      oVotingTree = New CVotingTree

      'First open the strategy and load its strategies
      oVotingTree.Load(s, "_VotingTree", sStrategyPassWord, oDB)
      colStrategies = oVotingTree.GetStrategies

      ' A connection is built from the path only when the caller did not pass one. A passed
      ' connection is wrapped instead.
      If oADOConn Is Nothing Then
        oConnection = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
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
                                         "Data Source=" & sStrategyPath, sStrategyPassWord)
      Else
        oConnection = New CADOConnection(oADOConn)
      End If


      ' A connection supplied by the caller may already be open. Opening it again would fail.
      If oConnection.State = ConnectionState.Closed Then
        oConnection.Open()
      End If

      For Each oStrategy In colStrategies.Values
        sUniqueID = oStrategy.UniqueID
        bValid = ValidateStrategy(sUniqueID, oConnection, bSilent)
        ' Once any block fails, the result stays False. The loop still visits every block so that
        ' all bad names are gathered.
        bValidStrategy = bValidStrategy And bValid

        If Not bValid Then
          sTriStateOut &= msBadSystemNames
        End If
      Next

      If Not bValidStrategy Then
        ' The settings date is stamped only when at least one block was invalid.
        Me.StrategyManagerSettingsDate = Now()
      End If

      ' This replaces the last block's list with the combined list for all blocks, one "ID: names"
      ' line per invalid block.
      Me.msBadSystemNames = sTriStateOut

      'tidy up
      colStrategies.Clear()
      colStrategies = Nothing

      oVotingTree = Nothing

      bReturn = bValidStrategy

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
    Finally
      ' A wrapped connection of the caller is left open: CADOConnection.Dispose leaves it alone.
      If oConnection IsNot Nothing Then oConnection.Dispose()
    End Try

    Return bReturn
  End Function

  Public Function GetBadSystemNames() As String
    Dim sMsg As String = String.Empty

    Try
      If mbValidateStrategySystemsCalled Then
        Return Me.msBadSystemNames
      Else
        Return ""
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
    End Try

  End Function

  Private Function GetAllProfileFilePaths(ByRef asPaths() As String) As Integer
    '****
    ' Gets a list of all the strategies
    '****
    Dim sFile As String
    Dim lCount As Integer

    sFile = Dir(UserAppPath & "\PROFILES\*.vtp")
    lCount = 0
    Do While Len(sFile) > 0
      ReDim Preserve asPaths(lCount)
      asPaths(lCount) = UserAppPath & "\PROFILES\" & sFile
      lCount += 1
      ' Calling Dir() with no argument continues the search started above. A Dir call with a
      ' pattern inside this loop would restart it.
      sFile = Dir()
    Loop

    Return lCount
  End Function

  Private Function ValidateStrategy(ByVal sUniqueID As String, _
                                    ByVal oConnection As CADOConnection, _
                                    Optional ByVal bSilent As Boolean = False) As Boolean
    '****
    ' For a single strategy validates the systems.  Checks the KSE for system id to see if the system
    ' exists.  An invalid system may be one that no longer exists in the KSE or one that has had its id changed.  The user
    ' has the ability to change the ID in the KSE.
    '****
    Dim bValidStrategy As Boolean
    Dim ors As OleDbDataReader
    Dim sName As String
    Dim sStrategy As String
    Dim sSQL As String
    Dim sSystemID As String
    Dim sTopic As String

    Try
      ' This is reset for every block. The calling loop must read it right after each call, before
      ' the next block clears it.
      msBadSystemNames = ""
      bValidStrategy = True

      ' A block with no Systems table has nothing to check, so it counts as valid.
      If Not oConnection.TableExists(sUniqueID & "_Systems") Then
        Return True
      End If

      ' The block ID is placed inside square brackets, so any "]" in it is doubled to keep the
      ' whole ID inside the bracketed table name. Sorting by Name puts the bad system names in
      ' alphabetical order.
      sSQL = "SELECT [Name], System, Enabled FROM [" & Replace(sUniqueID, "]", "]]") & "_Systems] ORDER BY Name ASC"
      ors = oConnection.GetDataReaderEx(sSQL)
      While (ors.Read())
        sName = ors.GetString(0)
        sSystemID = ors.GetString(1)


        ' A system missing from the system list makes the block invalid only when its row is
        ' enabled. Disabled missing systems are skipped without a log entry.
        If Not gcolAllSystems.ContainsKey(sSystemID) Then
          'Check if Enabled, if so then its an error.
          If ors.GetBoolean(2) Then
            bValidStrategy = False
            sStrategy = oConnection.Connection.DataSource.ToString
            msBadSystemNames += sName & ", "
            Log("[Info] System Missing: " & sName & " is enabled in block(" & sUniqueID & ") of Strategy(" & sStrategy & ") can not be located.")
          End If
        End If

      End While

      If Not bValidStrategy Then
        ' The text ends in ", " here, so the last two characters are cut off. This branch runs
        ' only after at least one name was appended, so the length is at least 2. Example: "A, B,
        ' " becomes "A, B", then "Blk1: A, B" plus a new line.
        msBadSystemNames = Left(msBadSystemNames, msBadSystemNames.Length - 2)
        msBadSystemNames = sUniqueID & ": " & msBadSystemNames & vbNewLine
      End If

      'tidy up
      ors.Close()
      ors = Nothing

      Return bValidStrategy
    Catch ex As Exception
      If ors IsNot Nothing Then ors.Close()
      ' The failing block ID is logged before the exception is rethrown to the calling overload.
      Log("ValidateStrategy failure: sUniqueID = " & sUniqueID & _
          "  Message: " & ex.Message)
      Throw ex
    End Try
  End Function

  Private Function GetAllStrategyFilePaths(ByRef asPaths() As String) As Integer
    '****
    ' Gets a list of all the strategies
    '****

    Dim asStrategies() As String
    Dim iKO As Integer
    Dim iCountStrategies As Integer
    Dim iLenIDX As Integer
    Dim sFile As String
    Dim lCount As Integer

    sFile = Dir(UserAppPath & "\Strategies\*.ots")
    lCount = 0
    Do While Len(sFile) > 0
      ' A Windows wildcard on a three-letter extension can also return longer extensions. This
      ' keeps only exact ".ots" files, ignoring case.
      If StrComp(Path.GetExtension(sFile), ".ots", CompareMethod.Text) = 0 Then
        ' The slot is added before the name is checked. A rejected name leaves its slot to be
        ' overwritten, and the last one may stay empty. Callers must therefore use the returned
        ' count, not the array length.
        ReDim Preserve asStrategies(lCount)

        Dim sStrategyFileName As String = Path.GetFileNameWithoutExtension(sFile)

        ' The value 34 must match the upper bound of the sort loop below. A longer accepted name
        ' would never be copied into asPaths.
        If Len(sStrategyFileName) > 34 Then
          Log(TL("Strategy name is too long. Limit to %1 characters. Ignoring strategy %2", _
                 34, sStrategyFileName))
        ElseIf Len(sStrategyFileName) <> Len(Trim(sStrategyFileName)) Then
          Log(TL("Strategy name contains superseding or trailing spaces. Ignoring strategy %1", _
                 sStrategyFileName))
        Else
          asStrategies(lCount) = UserAppPath & "\Strategies\" & sFile
          lCount += 1
        End If
      End If
      sFile = Dir()
    Loop

    ' No .ots file was found, so asPaths is left unchanged.
    If asStrategies Is Nothing Then
      Return 0
    End If

    'Now put the names in ascending order with respect to name length with the shortest
    'id strategies first.
    ReDim asPaths(asStrategies.Length - 1)
    iKO = 0
    ' This orders the names by length from 1 to 34. Names of the same length keep their directory
    ' order. A name of length 0 is never copied, so the returned count can be lower than the
    ' number accepted.
    For iLenIDX = 1 To 34
      For iCountStrategies = 0 To lCount - 1
        If (Path.GetFileNameWithoutExtension(asStrategies(iCountStrategies)).Length) = iLenIDX Then
          asPaths(iKO) = asStrategies(iCountStrategies)
          iKO += 1
        End If
      Next
    Next

    Return iKO
  End Function

  '*************************************************************************************************************
  Private Sub UpdateTimeFrameEnabledData(ByVal sStrategy As String, ByVal oDB As Database)
    'Purpose: To copy the TimeFrameEnabled section from strategy INI file to profile INI file
    '         only if any TimeFrame is selected as disabled.
    '         This is so that upon loading the profile, these TiemeFrames will be turned off.
    '
    'Called by: LoadVerifyCompileStrategy
    '************************************************************************************************************
    Dim oStrategyIni As CIni
    Dim bExistTimeFrameSection As Boolean
    Dim sTimeFrameEnabled As String
    Dim bActive As Boolean
    Dim sSectionName As String
    Dim colTimeFrameEnabled As SortedList

    oStrategyIni = New CIni(oDB.Name, "INI", "", oDB)

    bExistTimeFrameSection = IsExistTimeFrameSectionStrategy(oStrategyIni, sStrategy)

    If bExistTimeFrameSection Then

      sSectionName = "TimeFrameEnabled_" & sStrategy

      oStrategyIni.GetItemListInSection(sSectionName, colTimeFrameEnabled)
      ' Only entries whose value differs from the profile are written, so profile keys that
      ' already match stay untouched.
      For lIDX As Integer = 0 To colTimeFrameEnabled.Count - 1

        sTimeFrameEnabled = CStr(colTimeFrameEnabled.GetKey(lIDX))

        bActive = oStrategyIni.LoadData(sSectionName, sTimeFrameEnabled, False)

        If bActive <> goProfileIni.LoadData(sSectionName, sTimeFrameEnabled, False) Then
          goProfileIni.SaveData(sSectionName, sTimeFrameEnabled, bActive)
        End If
      Next

    End If

    oStrategyIni.Dispose()
    oStrategyIni = Nothing

  End Sub

  Private Sub FileAddExtension_ContainSystemNotFound(ByVal sOrigFile As String)
    Dim sNewFile As String

    sNewFile = sOrigFile & ".ContainSystemNotFound"

    Dim lFilelen As Integer
    Dim sFile As String

    sFile = Dir(sOrigFile)
    lFilelen = Len(sFile)

    If lFilelen > 0 Then

      ' If the target name already exists, that file is renamed first with one more suffix,
      ' because File.Move fails when the destination exists. Example: "a.ots" goes to
      ' "a.ots.ContainSystemNotFound" after that file becomes
      ' "a.ots.ContainSystemNotFound.ContainSystemNotFound".
      FileAddExtension_ContainSystemNotFound(sNewFile)

      File.Move(sOrigFile, sNewFile)
    End If

  End Sub

  Private Sub LoadVerifyCompileStrategies(ByVal sBestStrategy As String, ByRef colValidStrategies As ArrayList, ByRef colStrategies As SortedList)
    Dim asStrategies() As String
    Dim iStrategyIDX As Integer
    Dim iCountStrategies As Integer
    Dim iStep As Integer

    Try
      'Carefully load the stategies. This step loads the BestMetricSystem all systems from the indicator.ini file.
      'If these systems are not valid then the strategy is disabled.
      'This step causes the indicators script to be compiled and tested for compile errors.
      iStep = 1
      ' iStep records which stage was running, so the failure log can name it.
      iCountStrategies = GetAllStrategyFilePaths(asStrategies)

      iStep = 2
      For iStrategyIDX = 0 To iCountStrategies - 1
        LoadVerifyCompileStrategy(asStrategies(iStrategyIDX), sBestStrategy, colValidStrategies, colStrategies)
      Next

    Catch ex As Exception
      Log("LoadVerifyCompileStrategies failure. Step=" & iStep)
      Throw ex
    End Try
  End Sub

  '****
  ' Called by FormMain.Initialize(), LoadStrategies.Execute().  Loads the strategies, assigns
  ' the UniqueIDs, loads the systems, and checks to verify that the sytems exist in KSIncr.
  ' If the system does not exist it is disabled at this point.
  '****

  Private Sub LoadVerifyCompileStrategy(ByVal sStrategyPath As String, _
                                        ByVal sBestStrategy As String, _
                                        ByRef colValidStrategies As ArrayList, _
                                        ByRef colStrategies As SortedList)
    Dim iStep As Integer
    Dim bValid As Boolean
    Dim oConnection As OleDbConnection
    Dim oDB As Database
    Dim sStrategy As String = ""

    Try
      iStep = 2
      ' Without a DAO engine, nothing is loaded and no error is raised.
      If goDBEngine Is Nothing Then Exit Sub

      sStrategy = Path.GetFileNameWithoutExtension(sStrategyPath)

      'P3 1160 - if not enable dont bother to validate it and doesnt waste your time
      iStep = 3
      ' Disabled strategies are never opened or validated. Only their scripts are cleaned.
      If IsStrategyEnabled(sStrategy) Then
        iStep = 4
        oDB = goDBEngine.OpenDatabase(sStrategyPath, False, False)
        oConnection = New OleDbConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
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
                                          "Data Source=" & oDB.Name)
        oConnection.Open()
        'Now see if the ValidStrategy collection contains it. This collection stores the previously validated strategys 
        'this instance of profile.
        If Not colValidStrategies.Contains(sStrategyPath) Then
          iStep = 5
          bValid = ValidateStrategySystems(sStrategyPath, "", False, oDB, oConnection)
        Else
          bValid = True
        End If

        If bValid Then
          iStep = 6
          UpdateTimeFrameEnabledData(sStrategy, oDB)

          iStep = 7
          Dim oStrategy As CStrategyMain = AddStrategy(sStrategyPath, oDB, oConnection)
          ' SortedList.Add throws if this name is already a key. The catch below logs the failure
          ' and rethrows it.
          colStrategies.Add(sStrategy, oStrategy)

          iStep = 8
          oStrategy.CompileStrategy(sStrategy, False)
        End If

        oConnection.Close()
        oConnection.Dispose()
        oConnection = Nothing

        oDB.Close()
        oDB = Nothing

        ' An invalid strategy is cleaned and disabled only after its connection and database have
        ' been closed.
        If Not bValid Then
          iStep = 9
          CleanStrategyScripts(sStrategy)

          iStep = 10
          DisableStrategy(sStrategy)

          Log("[Info] Disabled strategy: " & sStrategy)
          Exit Sub
        End If

      Else
        iStep = 11
        CleanStrategyScripts(sStrategy) 'P2-426 & P2-432
      End If

    Catch ex As Exception
      ' The log records the stage reached, the saved and current best strategy, and the open
      ' database and connection.
      Log("LoadVerifyCompileStrategy failure. Step=" & iStep & _
          vbNewLine & vbTab & "Strategy=" & sStrategy & ", BestStrategy Saved=" & sBestStrategy & ", BestStrategy Current=" & BestStrategy & _
          vbNewLine & vbTab & "oDB-" & If(oDB Is Nothing, "", oDB.Name) & vbTab & "ADO-" & If(oConnection Is Nothing, "", oConnection.ConnectionString))
      If oConnection IsNot Nothing Then oConnection.Dispose()
      If oDB IsNot Nothing Then oDB.Close()
      Throw ex
    End Try
  End Sub

#End Region

End Class
