Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

''' <summary>
''' Single shared library of criteria rules, kept in step with the named-formula manager. Only
''' non-technical rules are stored in the CriteriaLibrary table. Technical rules exist only in
''' memory and are rebuilt from named formulas when the library loads.
''' </summary>
Public Class CCriteriaRuleLibrary
    Inherits CCriteriaRuleCollection

    #Region "Private Members"
        Private WithEvents mfrmCriteriaLibrary As frmCriteriaLibrary
        ''' <summary>
        ''' The manager is shared and is assigned on the first LoadCriteriaLibrary. AddSavedRule,
        ''' UpdateScript, UpdateRule, RenameRule, DeleteRule and the name fix-up all use it, so the
        ''' library must be loaded before they run.
        ''' </summary>
        Private Shared WithEvents moNamedFormulaMgr As CNamedFormulaMgr

        Private Shared moCriteriaLibrary As CCriteriaRuleLibrary

        Private Shared mcolTechnicalBlocks As SortedList
            
        Private Shared msSQLCriteriaLibraryTable As String = "CriteriaLibrary"

        Private Shared moDBCriteriaLibrary As CADOConnection
    #End Region

    #Region "Properties"
        ''' <summary>
        ''' The DB used for OmniVest - Criteria Libraries
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared ReadOnly Property DBCriteriaLibrary() As CADOConnection
            Get
                ' The connection object is created on first use and is never reset here.
                If moDBCriteriaLibrary Is Nothing Then
                    Dim sDataSource As String = modDataGlobal.goDBCD.GetSymbolsDatabaseName("US", ZenveLor.enuSymbolType.enuSymbolTypeStock)
                    ' The file path comes from the symbols database name for "US" and the
                    ' criteria-library symbol type. Mode=Share Deny None leaves the file open to
                    ' other connections.
                    moDBCriteriaLibrary = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sDataSource)
                End If
                Return moDBCriteriaLibrary

            End Get
        End Property
    #End Region

    #Region "Public Functions"
        ''' <summary>
        '''   Returns the single instance of the Criteria Rule Library.
        ''' </summary>
        Public Shared Function GetInstance() As CCriteriaRuleLibrary
            Const sPROCEDURE_NAME As String = "GetInstance"

            Dim sNativeStack As String = String.Empty
            Try

                ' Created on the first call and reused until Dispose clears it. A new instance
                ' starts empty until LoadCriteriaLibrary fills it.
                If moCriteriaLibrary Is Nothing Then
                    moCriteriaLibrary = New CCriteriaRuleLibrary
                End If

                Return moCriteriaLibrary

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   By default, the SQL Expression actually contains the description of the Named
        '''          Formula. However, if you pass your version of sFormulaText, then you can specify
        '''          exactly what you want for a SQL Expression text.
        ''' </summary>
        ''' <param name="sRuleName">
        ''' </param>
        ''' <param name="oCriteriaRule">
        ''' </param>
        ''' <param name="sFormulaText">
        '''   Change the actual function text. (Example: You dont want the user to
        '''          be able to see the actual formula text)
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function AddSavedRule(ByVal sRuleName As String, ByVal oCriteriaRule As CCriteriaRule, ByVal sFormulaText As String) As Boolean
            ' Saves a rule under sRuleName. A non-technical rule is inserted into the table first.
            ' Every rule then gets a named formula with sFormulaText as its text and joins the
            ' collection. Returns False when the insert fails, or when an exception is caught and
            ' logged.
            Const sPROCEDURE_NAME As String = "AddSavedRule"

            Dim sNativeStack As String = String.Empty
            Try

                Dim sSQLUpdate As String = ""
                Dim oNamedFormula As CNamedFormula

                ' The name is set before the INSERT is built, because the statement reads it from
                ' the rule.
                oCriteriaRule.Name = sRuleName
                If Not oCriteriaRule.IsTechnicalRule Then
                    Dim sSQL As String
                    ' Normal procedure...any rule that is not TECHNICAL gets saved to the DB
                    sSQL = "INSERT INTO [{0}] ([RuleName],[Script],[IsEditable],[IsViewable],[IsDeletable],[TotalCount],[LastEdited]) VALUES ('{1}','{2}',{3},{4},{5},{6},#{7}#)"
                    ' Text fields pass through SQLFixup because they are embedded in quotes. The
                    ' Boolean flags are formatted with their default text here, whereas UpdateRule
                    ' writes -1 and 0. LastEdited is a US-formatted date inside Jet's #
                    ' delimiters.
                    sSQLUpdate = String.Format(sSQL, msSQLCriteriaLibraryTable, modDBUtils.SQLFixup(oCriteriaRule.Name), modDBUtils.SQLFixup(oCriteriaRule.Script), oCriteriaRule.IsEditable, oCriteriaRule.IsViewable, oCriteriaRule.IsDeletable, oCriteriaRule.SymbolCount, modDBUtils.DateFormatToUS(Now))
                    ' Attempt to save the set
                    If Not goSymbolListManager.UpdateDBWithListInfo(sSQLUpdate, ZenveLor.IOmniScansList.enuListType.enuSystemList) Then
                        ' An empty name marks the rule as not saved. Nothing has been added to the
                        ' manager or to the collection at this point.
                        oCriteriaRule.Name = ""
                        Return False
                    End If
                End If

                ' Add the User Defined Function to the NamedFormulaMgr
                With oCriteriaRule
                    ' The formula text can differ from the rule's own RuleText. CloneRule passes
                    ' the original rule's text here.
                    oNamedFormula = New CNamedFormula("", .Name, sFormulaText, .Description, "") : oNamedFormula.IsEditable = .IsEditable : oNamedFormula.IsDeletable = .IsDeletable : oNamedFormula.IsClonable = .IsClonable : oNamedFormula.IsTechnical = .IsTechnicalRule
                    ' An existing formula with the same name is left as it is, so its text is not
                    ' replaced by sFormulaText.
                    If Not moNamedFormulaMgr.NameExists(.Name) Then moNamedFormulaMgr.AddNamedFormula(oNamedFormula)
                End With

                ' Add to our internal collection of CriteriaRule objects
                Me.Add(oCriteriaRule)

                Return True

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Simplified version. Uses the rule text of the rule as the formula text.
        ''' </summary>
        ''' <param name="sRuleName">
        ''' </param>
        ''' <param name="oCriteriaRule">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function AddSavedRule(ByVal sRuleName As String, ByVal oCriteriaRule As CCriteriaRule) As Boolean
            Const sPROCEDURE_NAME As String = "AddSavedRule"

            Dim sNativeStack As String = String.Empty
            Try

                Return AddSavedRule(sRuleName, oCriteriaRule, oCriteriaRule.RuleText)

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Updates the description of the rule and saves its script.
        ''' </summary>
        ''' <param name="sRuleName">
        ''' </param>
        ''' <param name="sDescription">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function UpdateScript(ByVal sRuleName As String, ByVal sDescription As String) As Boolean
            Const sPROCEDURE_NAME As String = "UpdateScript"

            Dim sNativeStack As String = String.Empty
            Try

                Dim sSQLUpdate As String = ""

                Dim oCriteriaRule As CCriteriaRule

                ' Update the description of this CriteriaRule
                oCriteriaRule = FindRuleByName(sRuleName)
                ' The description is changed in memory before the DB write. A failed write
                ' therefore returns False with the new description already set, while the symbols
                ' and the named formula keep the old one.
                oCriteriaRule.Description = sDescription

                If Not oCriteriaRule.IsTechnicalRule Then
                    ' Only non-TECHNICAL rules are written to the DB
                    Dim sSQL As String = "UPDATE [{0}] SET [Script]='{1}',[LastEdited]=#{2}# WHERE [RuleName]='{3}'"
                    sSQLUpdate = String.Format(sSQL, msSQLCriteriaLibraryTable, modDBUtils.SQLFixup(oCriteriaRule.Script), modDBUtils.DateFormatToUS(Now), modDBUtils.SQLFixup(sRuleName))
                    If Not goSymbolListManager.UpdateDBWithListInfo(sSQLUpdate, ZenveLor.IOmniScansList.enuListType.enuSystemList) Then
                        Return False
                    End If
                End If

                ' Update the description in all symbols that use this Rule
                goSymbolListManager.UpdateSavedCriteriaRuleDescription(sRuleName, sDescription)
                ' Sends the current RuleText to the named formula together with the new
                ' description.
                moNamedFormulaMgr.EditNamedFormula(sRuleName, oCriteriaRule.RuleText, oCriteriaRule.Description)

                Return True

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   If the Criteria has changed, then the user can change the criteria name overriding
        '''          the old list. If the name of the criteria did not change then the user can change 
        '''          the description of the criteria.
        ''' </summary>
        ''' <param name="sOldName">
        ''' </param>
        ''' <param name="oNewCriteriaRule">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function UpdateRule(ByVal sOldName As String, ByVal oNewCriteriaRule As CCriteriaRule) As Boolean
            ' Overwrites the rule named sOldName with the contents of oNewCriteriaRule, including
            ' its name. It then updates the DB row found under the old name and every symbol that
            ' uses the rule.
            Const sPROCEDURE_NAME As String = "UpdateRule"

            Dim sNativeStack As String = String.Empty
            Try

                Dim sSQLUpdate As String = ""

                Dim oCriteriaRule As CCriteriaRule

                ' Update this CriteriaRule by changing its name and script
                oCriteriaRule = FindRuleByName(sOldName)
                ' The stored object is overwritten in place, so the collection and any other
                ' holder of it see the new values without a remove and re-add.
                oNewCriteriaRule.CopyTo(oCriteriaRule, True)

                ' Technical rules are neither written to the DB here nor pushed back to the
                ' named-formula manager below. NamedFormulaEdited calls UpdateRule only for
                ' technical formulas, so skipping EditNamedFormula for them keeps the two from
                ' calling each other in turn.
                If Not oNewCriteriaRule.IsTechnicalRule Then
                    ' Only non-TECHNICAL rules are written to the DB
                    Dim sSQL As String = "UPDATE [{0}] SET [RuleName]='{1}',[Script]='{2}',[IsEditable]={3},[IsViewable]={4},[IsDeletable]={5},[TotalCount]={6},[LastEdited]=#{7}# WHERE [RuleName]='{8}'"
                    ' Flags are written as -1 and 0, the values Jet uses for True and False. The
                    ' WHERE clause uses the old name because the row has not been renamed yet.
                    sSQLUpdate = String.Format(sSQL, msSQLCriteriaLibraryTable, modDBUtils.SQLFixup(oCriteriaRule.Name), modDBUtils.SQLFixup(oCriteriaRule.Script), IIf(oCriteriaRule.IsEditable, -1, 0), IIf(oCriteriaRule.IsViewable, -1, 0), IIf(oCriteriaRule.IsDeletable, -1, 0), oCriteriaRule.SymbolCount, modDBUtils.DateFormatToUS(Now), modDBUtils.SQLFixup(sOldName))
                    If Not goSymbolListManager.UpdateDBWithListInfo(sSQLUpdate, ZenveLor.IOmniScansList.enuListType.enuSystemList) Then
                        oCriteriaRule.Name = ""
                        Return False
                    End If
                End If

                ' Set the cursor to the Hourglass
                goMouse.Busy()

                ' Update all symbols that use this Rule
                goSymbolListManager.UpdateSavedCriteriaRule(sOldName, oCriteriaRule)

                ' Restore the cursor
                goMouse.Done()

                ' Update the NamedFormula containing the User Defined Function
                If Not oCriteriaRule.IsTechnicalRule Then moNamedFormulaMgr.EditNamedFormula(sOldName, oCriteriaRule.RuleText, oCriteriaRule.Description)

                RaiseEvent RefreshCurrentList()

                Return True

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Clone the specified rule.
        ''' </summary>
        ''' <param name="sNewName">
        '''   OUTPUT: new name
        ''' </param>
        ''' <param name="oOrigCriteriaRule">
        '''   BYVAL: rule to clone
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function CloneRule(ByRef sNewName As String, ByVal oOrigCriteriaRule As CCriteriaRule) As Boolean
            ' sNewName receives the generated name even when the add fails. For example, cloning
            ' "Breakout" gives "Breakout2", or "Breakout3" if "Breakout2" is taken too.
            Const sPROCEDURE_NAME As String = "CloneRule"

            Dim sNativeStack As String = String.Empty
            Try

                Dim oClonedCriteriaRule As New CCriteriaRule("")

                ' Get the new name for the rule
                sNewName = FindNewRuleName(oOrigCriteriaRule.Name, False)

                ' Clone the rule
                oOrigCriteriaRule.CopyTo(oClonedCriteriaRule, True)

                ' A technical clone's rule text calls the new name, e.g. "Breakout2()". The named
                ' formula added below gets the original rule's text as its definition.
                If oClonedCriteriaRule.IsTechnicalRule Then
                    ' TECHNICAL rules are cloned and given an empty definition
                    oClonedCriteriaRule.RuleText = sNewName & "()"
                End If

                If AddSavedRule(sNewName, oClonedCriteriaRule, oOrigCriteriaRule.RuleText) Then
                    Return True
                Else
                    Return False
                End If

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Rename a Rule
        ''' </summary>
        ''' <param name="sOldName">
        ''' </param>
        ''' <param name="sNewName">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function RenameRule(ByVal sOldName As String, ByVal sNewName As String) As Boolean
            ' Renames in the symbols first, then in memory, then in the DB row found under the old
            ' name, and last in the named-formula manager. The caller must make sure sNewName is
            ' not already in use, because no check is made here.
            Const sPROCEDURE_NAME As String = "RenameRule"

            Dim sNativeStack As String = String.Empty
            Try

                Dim sSQLUpdate As String = ""

                Dim oCriteriaRule As CCriteriaRule

                oCriteriaRule = FindRuleByName(sOldName)
                Call goSymbolListManager.RenameSavedCriteriaRule(sOldName, sNewName)
                If oCriteriaRule.IsTechnicalRule Then
                    ' For a technical rule, the symbols' description becomes the call text. For
                    ' example, renaming to "Momentum" sets it to "Momentum()".
                    goSymbolListManager.UpdateSavedCriteriaRuleDescription(sNewName, sNewName & "()")
                End If
                ' change the name of this CriteriaRule
                oCriteriaRule.Name = sNewName
                ' The rule already carries the new name at this point. If NamedFormulaRenamed runs
                ' for the RenameNamedFormula call below, its FindRuleByName on the old name finds
                ' nothing, so RenameRule is not entered a second time. Keep the name change ahead
                ' of the formula rename.
                If Not oCriteriaRule.IsTechnicalRule Then
                    ' Only non-TECHNICAL rules are written to the DB
                    Dim sSQL As String = "UPDATE [{0}] SET [RuleName]='{1}', [Script]='{2}', [LastEdited]=#{3}#WHERE [RuleName]='{4}'"
                    ' The Script column is rewritten from the rule object along with the name.
                    sSQLUpdate = String.Format(sSQL, msSQLCriteriaLibraryTable, modDBUtils.SQLFixup(sNewName), modDBUtils.SQLFixup(oCriteriaRule.Script), modDBUtils.DateFormatToUS(Now), modDBUtils.SQLFixup(sOldName))
                    If Not goSymbolListManager.UpdateDBWithListInfo(sSQLUpdate, ZenveLor.IOmniScansList.enuListType.enuSystemList) Then
                        Return False
                    End If
                End If
                ' Rename the User Defined Function (NamedFormula) in the NamedFormulaMgr
                moNamedFormulaMgr.RenameNamedFormula(sOldName, sNewName)

                RaiseEvent RefreshCurrentList()

                Return True

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Just calls the 2 parameter version.
        ''' </summary>
        ''' <param name="sRuleName">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function DeleteRule(ByVal sRuleName As String) As Boolean
            Const sPROCEDURE_NAME As String = "DeleteRule"

            Dim sNativeStack As String = String.Empty
            Try

                Return DeleteRule(sRuleName, "")

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   If the Criteria is a Technical Rule, then this function will delete the criteria
        '''          list in the specified logbook from the symbols that contain the specified list. This
        '''          function is called when the Logbook is being deleted.
        '''   If the Criteria is not a Technical Rule, then this function will remove the criteria
        '''          rule from the criteria library list.
        ''' </summary>
        ''' <param name="sRuleName">
        '''   Rule Name. NOTE: If the Criteria is not a Technical Rule, then the criteria rule is
        '''          deleted in all logbooks.
        ''' </param>
        ''' <param name="sRuleText">
        '''   If the Criteria is a Technical Rule, the criteria list is cleared from the symbol
        '''          that contains the specified criteria in the specified database.NOTE: Will not
        '''          clear/change any criteria if the criteria is not within the specified database.
        '''          
        '''          Rule String used if sRuleName is a technical rule
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function DeleteRule(ByVal sRuleName As String, ByVal sRuleText As String) As Boolean
            Const sPROCEDURE_NAME As String = "DeleteRule"

            Dim sNativeStack As String = String.Empty
            Try

                Dim oCriteriaRule As CCriteriaRule
                Dim sSQLUpdate As String

                ' Get the CriteriaRule object for this RuleName
                oCriteriaRule = FindRuleByName(sRuleName)
                ' When no rule has this name, nothing is removed from the symbols or the DB. The
                ' named formula is still deleted and RefreshCurrentList is still raised.
                If oCriteriaRule IsNot Nothing Then
                    ' For a technical rule, the symbols first get the given formula text and only
                    ' then have the rule name cleared, so they keep the formula text. With an
                    ' empty sRuleText, only the name is cleared.
                    If oCriteriaRule.IsTechnicalRule AndAlso sRuleText.Length > 0 Then
                        goSymbolListManager.UpdateSavedCriteriaRuleFormula(sRuleName, sRuleText)
                    End If
                    Call goSymbolListManager.RenameSavedCriteriaRule(sRuleName, "")
                    ' Remove the CriteriaRule object from the internal collection
                    moCriteriaLibrary.Remove(oCriteriaRule)
                    ' The rule has already left the collection. If NamedFormulaDeleted runs for
                    ' the DeleteNamedFormula call below, FindRuleByName finds nothing and
                    ' DeleteRule is not entered again. A failed DB delete returns False before the
                    ' named formula and the list refresh are touched.
                    If Not oCriteriaRule.IsTechnicalRule Then
                        ' Only non-TECHNICAL rules are written to the DB
                        sSQLUpdate = String.Format("DELETE FROM [{0}] WHERE [RuleName]='{1}'", msSQLCriteriaLibraryTable, modDBUtils.SQLFixup(sRuleName))
                        If Not goSymbolListManager.UpdateDBWithListInfo(sSQLUpdate, ZenveLor.IOmniScansList.enuListType.enuSystemList) Then
                            Return False
                        End If
                    End If
                End If
                ' Delete the User Defined Function (NamedFormula) from the NamedFormulaMgr
                moNamedFormulaMgr.DeleteNamedFormula(sRuleName)

                ' Request the GUI to update the datagrid
                RaiseEvent RefreshCurrentList()

                Return True

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Loads the Criteria Library from the Criteria Library Database.
        ''' </summary>
        ''' <param name="oDBCriteriaLibrary">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Shared Function LoadCriteriaLibrary(ByRef oDBCriteriaLibrary As CADOConnection) As Boolean
            ' Rebuilds the library from the given connection, then adds a technical rule for every
            ' named formula that no rule matches. GetInstance must have run first, because the
            ' shared instance is cleared and refilled here. Returns False when the table is
            ' missing, and also when an exception is caught and logged.
            Const sPROCEDURE_NAME As String = "LoadCriterialibrary"

            Dim sNativeStack As String = String.Empty
            Try

                Dim oRS As OleDb.OleDbDataReader

                Dim oCriteriaRule As CCriteriaRule
                Dim i As Integer
                Dim oNamedFormula As CNamedFormula
                Dim sXMLScript As String
                Dim sSQL As String
                Dim xml As New System.Xml.XmlDocument
                ' With no resolver, DTDs or external entities in a stored script are not fetched
                ' while parsing.
                xml.XmlResolver = Nothing

                If Not oDBCriteriaLibrary.TableExists(msSQLCriteriaLibraryTable) Then
                    Call ZenveLor.modOTError.Log(sPROCEDURE_NAME, "{0}: Table does not exists. Upgrade to OmniScan with dbu files.", msSQLCriteriaLibraryTable)
                    Return False
                End If

                If moNamedFormulaMgr Is Nothing Then
                    moNamedFormulaMgr = CNamedFormulaMgr.GetInstance
                End If

                ' The manager is initialized before the rows are read, because the row loop checks
                ' names against it and the second pass walks its formula collection.
                moNamedFormulaMgr.Initialize()
                moCriteriaLibrary.Clear()

                ' load the saved rules
                sSQL = String.Format("SELECT * FROM {0}", msSQLCriteriaLibraryTable)
                oRS = oDBCriteriaLibrary.GetDataReader(sSQL)
                Do While oRS.Read
                    sXMLScript = Convert.ToString(oRS.Item("Script"))
                    ' Rows with an empty Script are skipped. A row whose XML fails to parse or to
                    ' build a rule is dropped by the inner Try without logging.
                    If sXMLScript.Length > 0 Then
                        Try
                            xml.LoadXml(sXMLScript)
                            oCriteriaRule = goSymbolListManager.CreateCriteriaRuleFromXML(xml.DocumentElement, False)
                            ' Technical rules found in the table are not loaded. Technical rules
                            ' come only from the named formulas in the second pass.
                            If oCriteriaRule IsNot Nothing AndAlso Not oCriteriaRule.IsTechnicalRule Then
                                ' Set the flags of the rule from the DB
                                oCriteriaRule.IsEditable = Convert.ToBoolean(oRS.Item("IsEditable"))
                                oCriteriaRule.IsDeletable = Convert.ToBoolean(oRS.Item("IsDeletable"))
                                oCriteriaRule.IsViewable = Convert.ToBoolean(oRS.Item("IsViewable"))

                                ' Rename the rule if its name
                                ' contains invalid characters
                                Dim sNewName As String = Nothing
                                ' The rule must be in the collection before any fix-up, because
                                ' RenameRule finds it with FindRuleByName. RenameRule also
                                ' rewrites the rule's DB row and the symbols that use it.
                                moCriteriaLibrary.Add(oCriteriaRule)
                                If (moCriteriaLibrary.NameFixupNeeded(oCriteriaRule.Name, sNewName)) Then
                                    moCriteriaLibrary.RenameRule(oCriteriaRule.Name, sNewName)
                                    oCriteriaRule.Name = sNewName
                                End If

                                ' Add the User Defined Function (NamedFormula) to the NamedFormulaMgr
                                With oCriteriaRule
                                    oNamedFormula = New CNamedFormula("", .Name, .RuleText, .Description, "") : oNamedFormula.IsEditable = .IsEditable : oNamedFormula.IsDeletable = .IsDeletable : oNamedFormula.IsClonable = .IsClonable : oNamedFormula.IsTechnical = .IsTechnicalRule
                                    If Not moNamedFormulaMgr.NameExists(.Name) Then
                                        moNamedFormulaMgr.AddNamedFormula(oNamedFormula)
                                    End If
                                End With
                            End If
                        Catch
                            ' Ignore any XML errors and keep going.
                        End Try
                    End If
                Loop

                ' Now see if a Named Formula was added that is not
                ' in the Criteria Library. If so, then we need to
                ' create a new Criteria Rule based on that function.
                For i = 0 To moNamedFormulaMgr.NamedFormulaCollection.Count - 1
                    ' A named formula with no rule of the same name (ignoring case, as in
                    ' RuleNameExists) becomes a technical formula rule held only in memory. The
                    ' formula's IsTechnical flag is not consulted here.
                    oNamedFormula = moNamedFormulaMgr.NamedFormulaCollection.GetByIndex(i)
                    If Not moCriteriaLibrary.RuleNameExists(oNamedFormula.FormulaName) Then
                        oCriteriaRule = moCriteriaLibrary.AddRule_TechnicalFormula(oNamedFormula.FormulaText)
                        oCriteriaRule.Name = oNamedFormula.FormulaName
                        oCriteriaRule.Description = oNamedFormula.Description
                        oCriteriaRule.IsDeletable = oNamedFormula.IsDeletable
                        oCriteriaRule.IsEditable = oNamedFormula.IsEditable
                    End If
                Next i

                oRS.Close()

                Return True

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        ''' Builds formula building blocks for technical rules only, keyed by rule name. For a
        ''' repeated name the first rule wins. Returns a new list on each call, or Nothing if an
        ''' exception is caught and logged.
        ''' </summary>
        Public Function GetTechnicalBlocks() As SortedList
            Const sPROCEDURE_NAME As String = "GetTechnicalBlocks"

            Dim sNativeStack As String = String.Empty
            Try

                Dim oFormulaBB As CFormulaBuildingBlock
                Dim oCriteriaRule As CCriteriaRule
                Dim colBlocks As SortedList

                colBlocks = New SortedList()

                For Each oCriteriaRule In moCriteriaLibrary
                    If oCriteriaRule.IsTechnicalRule Then
                        oFormulaBB = New CFormulaBuildingBlock("Criteria Library", oCriteriaRule.Name, oCriteriaRule.Name, oCriteriaRule.RuleText, oCriteriaRule.RuleText, Editor.CProperty.enuLongsShorts.Item_TECHNICAL_FORMULA, "", "", False, "", MemberTypes.Method)
                        If Not colBlocks.Contains(oCriteriaRule.Name) Then
                            colBlocks.Add(oCriteriaRule.Name, oFormulaBB)
                        End If
                    End If
                Next

                Return colBlocks

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Get the CriteriaRule object based in the RuleName. Will return
        '''          NOTHING if not found.
        ''' </summary>
        ''' <param name="sNewName">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function GetRuleByName(ByVal sNewName As String) As CCriteriaRule
            Const sPROCEDURE_NAME As String = "GetRuleByName"

            Dim sNativeStack As String = String.Empty
            Try

                Dim oCriteriaRule As CCriteriaRule

                Dim sNameFixedUp As String = modDBUtils.SQLFixup(sNewName)
                For Each oCriteriaRule In moCriteriaLibrary
                    ' Matches ignoring case, or when both names are equal after SQLFixup.
                    ' FindRuleByName, used by the edit methods, compares exactly, so a name found
                    ' here may not be found there.
                    If String.Compare(oCriteriaRule.Name, sNewName, True) = 0 OrElse String.Compare(modDBUtils.SQLFixup(oCriteriaRule.Name), sNameFixedUp, True) = 0 Then
                        Return oCriteriaRule
                    End If
                Next

                Return Nothing

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Launch the Criteria Rule Editor
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Public Sub ShowCriteriaLibrary()
            Const sPROCEDURE_NAME As String = "ShowCriteriaLibrary"

            Dim sNativeStack As String = String.Empty
            Try

                ' The form is held in the WithEvents field only while the modal dialog is open, so
                ' its button events reach the handlers below. Clearing the field after ShowDialog
                ' unhooks them.
                mfrmCriteriaLibrary = New frmCriteriaLibrary()
                mfrmCriteriaLibrary.Initialize(True)
                mfrmCriteriaLibrary.ShowDialog()
                mfrmCriteriaLibrary = Nothing

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Sub

        Public Function FindRuleByName(ByVal sRuleName As String) As CCriteriaRule
            Const sPROCEDURE_NAME As String = "FindRuleByName"

            Dim sNativeStack As String = String.Empty
            Try

                For Each oRule As CCriteriaRule In moCriteriaLibrary
                    ' Exact, case-sensitive match; returns Nothing when no rule has the name.
                    ' UpdateScript, UpdateRule and RenameRule use the result directly, so they
                    ' need a name that exists.
                    If oRule.Name = sRuleName Then
                        Return oRule
                    End If
                Next
                Return Nothing

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Finds a valid new Name for a NEW criteria rule. Appends a number if the name exists
        '''          in the list.
        ''' </summary>
        ''' <param name="sDefaultName">
        '''   The name to start from.
        ''' </param>
        ''' <param name="bForCopy">
        ''' </param>
        ''' <returns>
        '''   Return a valid new Name that can be used for a CREATE or COPY of a new criteria rule.
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function FindNewRuleName(ByVal sDefaultName As String, ByVal bForCopy As Boolean) As String
            Const sPROCEDURE_NAME As String = "FindNewRuleName"

            Dim sNativeStack As String = String.Empty
            Try

                ' Find a good default name
                Dim iCount As Integer = 1
                Dim sName As String
                Dim bNewFormatNeeded As Boolean
                Dim sNewFormat As String

                sName = sDefaultName
                bNewFormatNeeded = False

                sNewFormat = "{0}{1}"
                ' Numbering starts at 2, and the default name is returned unchanged when it is
                ' free. For example, if "RSI" is taken the result is "RSI2", and then "RSI3" if
                ' that is taken too. Uniqueness follows RuleNameExists, so case is ignored.
                While RuleNameExists(sName)
                    iCount += 1
                    sName = String.Format(sNewFormat, sDefaultName, iCount)
                End While

                Return sName

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function

        ''' <summary>
        '''   Does a RULE exist in the collection?
        ''' </summary>
        ''' <param name="sNewName">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function RuleNameExists(ByVal sNewName As String) As Boolean
            Const sPROCEDURE_NAME As String = "RuleNameExists"

            Dim sNativeStack As String = String.Empty
            Try

                For Each oCriteriaRule As CCriteriaRule In moCriteriaLibrary
                    ' Same matching as GetRuleByName: names are equal ignoring case, or equal
                    ' after SQLFixup.
                    If String.Compare(oCriteriaRule.Name, sNewName, True) = 0 OrElse String.Compare(modDBUtils.SQLFixup(oCriteriaRule.Name), modDBUtils.SQLFixup(sNewName), True) = 0 Then
                        Return True
                    End If
                Next

                Return False

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Function
    #End Region

    #Region "Private Functions"
        ''' <summary>
        ''' Returns False, leaving sNewName untouched, when the manager accepts the current name.
        ''' Otherwise sNewName gets the name with every character outside A-Z, a-z and 0-9 removed;
        ''' for example, "My Rule-1" becomes "MyRule1".
        ''' </summary>
        Private Function NameFixupNeeded(ByVal sCurrentName As String, ByRef sNewName As String) As Boolean
            If moNamedFormulaMgr.IsValidName(sCurrentName) Then Return False

            ' Try to just remove the extra characters.
            sNewName = Regex.Replace(sCurrentName, "[^A-Za-z0-9]", "")

            ' Add check to see if the repaired name is too long.
            If moNamedFormulaMgr.IsValidName(sCurrentName) Then
                sNewName = FindNewRuleName("NewCriteria", False)
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing for a non-technical formula. A technical formula gives a rule whose text
        ''' calls the formula by name, e.g. "Breakout()", with the description and flags copied
        ''' over.
        ''' </summary>
        Private Shared Function CreateRuleFromNamedFormula(ByVal oNamedFormula As CNamedFormula) As CCriteriaRule
            Dim oCriteriaRule As CCriteriaRule = Nothing

            With oNamedFormula
                If oNamedFormula.IsTechnical Then
                    oCriteriaRule = New CCriteriaRule(.FormulaName & "()")
                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                    oCriteriaRule.Name = .FormulaName
                    oCriteriaRule.Description = .Description
                    oCriteriaRule.IsDeletable = .IsDeletable
                    oCriteriaRule.IsEditable = .IsEditable
                End If
            End With

            Return oCriteriaRule
        End Function
    #End Region

    #Region "EVENT HANDLERS"
        Private Sub AddFundamentalClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mfrmCriteriaLibrary.AddFundamentalClick
            ' Runs only while ShowCriteriaLibrary's dialog is open, because mfrmCriteriaLibrary is
            ' used after the editor closes.
            Const sPROCEDURE_NAME As String = "AddFundamentalClick"

            Dim sNativeStack As String = String.Empty
            Try

                Dim frmFundamental As New frmFundamentalRuleEditor
                Dim oCriteriaRule As New CCriteriaRule("")

                If oCriteriaRule IsNot Nothing Then
                    frmFundamental.Initialize(oCriteriaRule, True)
                End If

                frmFundamental.ShowDialog()

                'Most of the time the functions are just being added already in the criteria library manager.
                'We just need to update both so use the popup's criteria (which holds both).
                'File a bug if the two get out of sync or we start using the add function outside of the
                'criteria library manager.
                mfrmCriteriaLibrary.UpdateFundamentalFormulas(frmFundamental.CurrentCriteriaRule.Name)


            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub

        Private Sub InsertLibraryRuleClick(ByVal sender As Object, ByVal e As NamedFormulaEventArgs) Handles mfrmCriteriaLibrary.InsertButtonClick
            Const sPROCEDURE_NAME As String = "InsertLibraryRuleClick"

            Dim sNativeStack As String = String.Empty
            Try

                Dim oCriteriaRule As CCriteriaRule = GetRuleByName(e.NamedFormula.FormulaName)
                If oCriteriaRule IsNot Nothing Then
                    RaiseEvent InsertRule(oCriteriaRule)
                End If

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub

        Private Sub EditFundamentalClick(ByVal sRuleName As String) Handles mfrmCriteriaLibrary.EditFundamentalClick
            Const sPROCEDURE_NAME As String = "EditFundamentalClick"

            Dim sNativeStack As String = String.Empty
            Try

                Dim frmFundamental As New frmFundamentalRuleEditor
                Dim oCriteriaRule As CCriteriaRule

                oCriteriaRule = moCriteriaLibrary.GetRuleByName(sRuleName)
                If oCriteriaRule IsNot Nothing Then
                    frmFundamental.Initialize(oCriteriaRule, True)
                End If

                frmFundamental.ShowDialog()

                'Most of the time the functions are just being added already in the criteria library manager.
                'We just need to update both so use the popup's criteria (which holds both).
                'File a bug if the two get out of sync or we start using the add function outside of the
                'criteria library manager.
                mfrmCriteriaLibrary.UpdateFundamentalFormulas(sRuleName)


            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub

        ''' <summary>
        ''' These shared handlers all work on the shared instance, so GetInstance must have run
        ''' before the manager raises any of these events.
        ''' </summary>
        Private Shared Sub NamedFormulaAdded(ByVal sender As Object, ByVal e As NamedFormulaEventArgs) Handles moNamedFormulaMgr.NamedFormulaAdded
            Const sPROCEDURE_NAME As String = "NamedFormulaAdded"

            Dim sNativeStack As String = String.Empty
            Try

                ' Only technical formulas become rules here; non-technical formulas are paired
                ' with a rule by AddSavedRule or LoadCriteriaLibrary. The name check, which
                ' ignores case, stops a second rule from being added under an existing name.
                If e.NamedFormula.IsTechnical AndAlso _
                Not moCriteriaLibrary.RuleNameExists(e.NamedFormula.FormulaName) Then
                    'Only care about technical names added because
                    'they won't already exist as a rule formula
                    'should always be set before the name.
                    Dim oCriteriaRule As CCriteriaRule = CreateRuleFromNamedFormula(e.NamedFormula)
                    If oCriteriaRule IsNot Nothing Then
                        moCriteriaLibrary.Add(oCriteriaRule)
                    End If
                End If

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub

        Private Shared Sub NamedFormulaDeleted(ByVal sender As Object, ByVal e As NamedFormulaEventArgs) Handles moNamedFormulaMgr.NamedFormulaDeleted
            Const sPROCEDURE_NAME As String = "NamedFormulaDeleted"

            Dim sNativeStack As String = String.Empty
            Try

                'NOTE: Technicals are never editable or deletable
                'so we don't check that the symbol can be deleted
                'during a technical rule.
                If moCriteriaLibrary.FindRuleByName(e.NamedFormula.FormulaName) IsNot Nothing Then
                    ' The formula text is passed on so that the symbols using a technical rule
                    ' keep it (see DeleteRule).
                    moCriteriaLibrary.DeleteRule(e.NamedFormula.FormulaName, e.NamedFormula.FormulaText)
                End If

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub

        Private Shared Sub NamedFormulaDescChange(ByVal sender As Object, ByVal e As NamedFormulaEventArgs) Handles moNamedFormulaMgr.NamedFormulaDescChange
            Const sPROCEDURE_NAME As String = "NamedFormulaDescChange"

            Dim sNativeStack As String = String.Empty
            Try

                ' UpdateScript writes the DB row for non-technical rules and calls
                ' EditNamedFormula on the manager with the new description.
                If moCriteriaLibrary.FindRuleByName(e.NamedFormula.FormulaName) IsNot Nothing Then
                    moCriteriaLibrary.UpdateScript(e.NamedFormula.FormulaName, e.NamedFormula.Description)
                End If

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub

        Private Shared Sub NamedFormulaEdited(ByVal sender As Object, ByVal e As NamedFormulaEventArgs) Handles moNamedFormulaMgr.NamedFormulaEdited
            Const sPROCEDURE_NAME As String = "NamedFormulaEdited"

            Dim sNativeStack As String = String.Empty
            Try

                If moCriteriaLibrary.FindRuleByName(e.NamedFormula.FormulaName) IsNot Nothing Then
                    ' Edits to non-technical formulas are not copied back here. The rebuilt rule
                    ' replaces the stored one through UpdateRule, which does not call
                    ' EditNamedFormula for technical rules.
                    If e.NamedFormula.IsTechnical Then
                        Dim oCriteriaRule As CCriteriaRule = CreateRuleFromNamedFormula(e.NamedFormula)
                        If oCriteriaRule IsNot Nothing Then
                            moCriteriaLibrary.UpdateRule(e.NamedFormula.FormulaName, oCriteriaRule)
                        End If
                    End If
                End If

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub

        Private Shared Sub NamedFormulaRenamed(ByVal sender As Object, ByVal e As NamedFormulaEventArgs) Handles moNamedFormulaMgr.NamedFormulaRenamed
            Const sPROCEDURE_NAME As String = "NamedFormulaRenamed"

            Dim sNativeStack As String = String.Empty
            Try

                ' Looks up the old name. The rule is found only if it has not already been
                ' renamed, which is not the case when the rename started in RenameRule.
                If moCriteriaLibrary.FindRuleByName(e.OldName) IsNot Nothing Then
                    moCriteriaLibrary.RenameRule(e.OldName, e.NamedFormula.FormulaName)
                End If

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack), True)
            End Try
        End Sub
    #End Region

    #Region "FORM EVENTS"
        ''' <summary>
        ''' Protected, so instances come from GetInstance or from a derived class.
        ''' </summary>
        Protected Sub New()

        End Sub

        Public Sub Dispose()
            Const sPROCEDURE_NAME As String = "Dispose"

            Dim sNativeStack As String = String.Empty
            Try

                ' Only the shared reference is dropped. The connection, the named-formula manager
                ' and its event wiring stay as they are.
                moCriteriaLibrary = Nothing

            Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

                ' Display the error information.
                modOTError.LogError(oEx, Err.Number, Err.Description, _
                    String.Concat(oEx.StackTrace, vbNewLine, vbNewLine, "NATIVE EXCEPTION INFO/STACK:", vbNewLine, sNativeStack))
            End Try

        End Sub
    #End Region

    #Region "EVENTS"
        ''' <summary>
        ''' Raised after a successful UpdateRule, RenameRule or DeleteRule so the library grid can
        ''' reload. AddSavedRule does not raise it.
        ''' </summary>
        Public Event RefreshCurrentList()
        Public Event InsertRule(ByVal oCriteriaRule As CCriteriaRule)
    #End Region
End Class
