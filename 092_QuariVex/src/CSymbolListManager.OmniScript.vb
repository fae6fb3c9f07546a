' Converts symbol-list definitions between CSymbolList objects and an XML script rooted at an
' OmniScript element, and keeps a per-list analyzed flag in a DAO recordset. CreateOmniScript and
' its three writer helpers serialize a list's settings, start lists, criteria rules and sort rule,
' and UpdateOmniScript stores that text into the list table with a SQL UPDATE. LoadOmniScript goes
' the other way: it reads the header attributes with defaults and resolves the start lists. It
' then hands the CriteriaRules and SortCriterias sections to loaders that build each rule with
' CreateCriteriaRuleFromXML. The public routines share one error pattern: an exception filter
' decides whether to log, and the function then returns its type's default.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modDBUtils
Imports ZenveLor.modOTError
Imports VelnoMex.modUtility
Imports VelnoMex.modXmlUtils
Imports ZenveLor.enuPeriodicity
Imports ZenveLor.enuTradingSession
Imports ZenveLor.enuListType
Imports ZenveLor.enuOmniVestApplicationID
Imports dao
Partial Public Class CSymbolListManager

#Region "List Update"

    ''' <summary>
    ''' Records whether a profile list has been analyzed, creating the row on first use. When no
    ''' user database is configured it writes nothing and still reports True. Every path that
    ''' completes returns True, so callers cannot use the result to detect a skipped write.
    ''' </summary>
    Private Function SetProfileListAnalyzed(ByVal sListId As String, ByVal bIsAnalyzed As Boolean) As Boolean

        If msUserDatabase.Length = 0 Then
            Return True
        End If

        ' First save in the Dao db
        mrsProfileLists.Seek("=", sListId)
        ' A missing row is added with its key, while an existing row is opened for editing only
        ' when the stored flag differs. Unchanged rows return early, so no Update is issued for
        ' them.
        If mrsProfileLists.NoMatch Then
            mrsProfileLists.AddNew()
            mrsProfileLists.Fields("ListId").Value = sListId
        Else
            If CType(mrsProfileLists.Fields("IsAnalyzed").Value, Boolean) <> bIsAnalyzed Then
                mrsProfileLists.Edit()
            Else
                Return True
            End If
        End If
        ' Reached only after AddNew or Edit, which Update needs as a preceding call on the
        ' recordset.
        mrsProfileLists.Fields("IsAnalyzed").Value = bIsAnalyzed
        mrsProfileLists.Update()

        Return True

    End Function

    ''' <summary>
    ''' Reads the flag written by SetProfileListAnalyzed, treating both "no user database" and "no
    ''' row for this id" as not analyzed.
    ''' </summary>
    Private Function GetProfileListAnalyzed(ByVal sListId As String) As Boolean

        If msUserDatabase.Length = 0 Then
            Return False
        End If

        mrsProfileLists.Seek("=", sListId)
        If mrsProfileLists.NoMatch Then
            Return False
        Else
            Return CType(mrsProfileLists.Fields("IsAnalyzed").Value, Boolean)
        End If

    End Function

#End Region

#Region "OmniScript Conversion Functions"

    ''' <summary>
    ''' Regenerates the list's script from its current in-memory state and writes it to the list
    ''' table. OmniVest lists are refused with False. Otherwise the result comes from
    ''' UpdateDBWithListInfo, which receives the list type along with the statement.
    ''' </summary>
    Public Function UpdateOmniScript(ByVal oSymbolList As CSymbolList, ByVal bKeepLastEdited As Boolean) As Boolean

        Dim strSQLUpdate As String = String.Empty
        Dim strOldScript As String = String.Empty

        Try

            If oSymbolList.IsOmniVest Then Return False

            ' The script is rebuilt with an XML declaration, so the stored text starts with
            ' "<?xml" and passes the prefix check in LoadOmniScript.
            oSymbolList.Script = CreateOmniScript(oSymbolList, True)

            ' Update the database
            If bKeepLastEdited Then
                ' Only the script changes here, leaving the stored LastEdited value alone. The
                ' script is passed through SQLFixup because it is embedded between single quotes.
                strSQLUpdate = String.Format("UPDATE [{0}] SET [Script] = '{1}' WHERE [ListID]={2}", msSQLSymbolListTable, SQLFixup(oSymbolList.Script), oSymbolList.ListID)
            Else
                ' The in-memory timestamp is set first so that the object and the row carry the
                ' same value. The value is written as a #-delimited date literal in US format.
                oSymbolList.LastEdited = Now()
                strSQLUpdate = String.Format("UPDATE [{0}] SET [Script] = '{1}', [LastEdited] = #{2}# WHERE [ListID]={3}", msSQLSymbolListTable, SQLFixup(oSymbolList.Script), DateFormatToUS(oSymbolList.LastEdited), oSymbolList.ListID)
            End If
            Return UpdateDBWithListInfo(strSQLUpdate, oSymbolList.ListType)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strOldScript)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strOldScript, False)
        End Try

    End Function

    ''' <summary>
    ''' This function will load the given Omni script into the provided Symbollist object
    ''' </summary>
    ''' <param name="sOmniScript">The omni script.</param>
    ''' <param name="oSymbolList">The CSymbolList class object.</param>
    ''' <param name="bIsInitializing">If true, only the ids of the StartList and profiles list are collected.</param>
    ''' <returns>Returns true on successful load.</returns>
    Public Function LoadOmniScript(ByVal sOmniScript As String, ByVal oSymbolList As CSymbolList, ByVal bIsInitializing As Boolean) As Boolean

        ' Passed to the exception filter and appended to the logged text under the
        ' native-exception heading.
        Dim strOldScript As String = String.Empty

        Try

            Dim oXmlDoc As New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the script are not
            ' fetched while parsing.
            oXmlDoc.XmlResolver = Nothing
            ' Only text that begins with an XML declaration or directly with the OmniScript root
            ' is parsed. Anything else falls through and the function returns False without
            ' touching the list.
            If sOmniScript.Length > 0 AndAlso (sOmniScript.StartsWith("<?xml") Or sOmniScript.StartsWith("<OmniScript")) Then
                Try
                    ' Parse errors are swallowed here. A failed load leaves the document empty,
                    ' and the InnerXml length check below turns that into a False result.
                    oXmlDoc.LoadXml(sOmniScript)
                Catch
                End Try
                If oXmlDoc.InnerXml.Length > 0 Then

                    ' These collections are cleared so that reloading a script replaces its
                    ' contents rather than appending to them. SortCriteria is not reset here and
                    ' keeps its old value unless the script supplies a new one.
                    oSymbolList.StartLists.Clear()
                    oSymbolList.StartListsInfo.Clear()
                    oSymbolList.CriteriaRules.Clear()

                    'Reading Script XML Document Node
                    Dim xmlDocumentNode As XmlNode = oXmlDoc.SelectSingleNode("/OmniScript")
                    Dim sAttributeValue As String

                    'UpdateInterval
                    sAttributeValue = modXmlUtils.GetXMLValue(xmlDocumentNode, "@updateInterval")
                    ' Missing header attributes fall back to defaults: an update interval of 300,
                    ' ascending sort order and 50 top members.
                    If sAttributeValue <> String.Empty Then
                        oSymbolList.UpdateInterval = StringToIntegerUS(sAttributeValue)
                    Else
                        oSymbolList.UpdateInterval = 300 'Default value
                    End If

                    'Update Periodically
                    sAttributeValue = modXmlUtils.GetXMLValue(xmlDocumentNode, "@updatePeriodically")
                    If sAttributeValue <> String.Empty Then
                        ' Any nonzero integer enables periodic updates; for example "0" gives
                        ' False while "1" or "2" give True. When the attribute is absent, it
                        ' defaults to True only for lists based on "T" or "M".
                        oSymbolList.UpdatePeriodically = (StringToIntegerUS(sAttributeValue) <> 0)
                    Else
                        oSymbolList.UpdatePeriodically = TIIf(oSymbolList.BasedOn = "T" Or oSymbolList.BasedOn = "M", True, False)
                    End If

                    'Sort order
                    sAttributeValue = modXmlUtils.GetXMLValue(xmlDocumentNode, "@sortOrder")
                    If sAttributeValue <> String.Empty Then
                        oSymbolList.SortOrder = sAttributeValue
                    Else
                        oSymbolList.SortOrder = "ASC" 'Default value
                    End If

                    'Top Members Count
                    sAttributeValue = modXmlUtils.GetXMLValue(xmlDocumentNode, "@topMembers")
                    If sAttributeValue <> String.Empty Then
                        oSymbolList.TopSymbolsCount = StringToIntegerUS(sAttributeValue)
                    Else
                        oSymbolList.TopSymbolsCount = 50 'Default value
                    End If

                    'Getting All StartLists
                    For Each xmlStartListElement As XmlElement In oXmlDoc.SelectNodes("OmniScript/StartLists/StartList[@listID]")
                        Dim sStartListID As String = GetXMLValue(xmlStartListElement, "@listID")
                        Dim sStartListName As String = GetXMLValue(xmlStartListElement, "@listName")
                        Dim sProfilesListID As String = GetXMLValue(xmlStartListElement, "@profile")

                        ' During initialization, only the ids, names and profile ids are recorded.
                        ' Afterwards, each id is resolved to a loaded list in Me.Folders. Ids that
                        ' cannot be found are skipped silently, so the start list count can shrink
                        ' without any error being raised.
                        If bIsInitializing Then
                            oSymbolList.AddStartList(sStartListID, sStartListName, sProfilesListID)
                        Else
                            Dim oStartList As CSymbolList = FindListByID(Me.Folders, sStartListID) 'Locates the StartLists using the SymbolListManager
                            If oStartList IsNot Nothing Then
                                oSymbolList.StartLists.AddList(oStartList)
                            End If
                        End If

                    Next

                    'Getting Criteria Rules
                    LoadOmniScriptCriteriaRules(oXmlDoc.SelectSingleNode("OmniScript/CriteriaRules"), oSymbolList, False)

                    'Getting Sort Criteria
                    LoadOmniScriptSortCriteria(oXmlDoc.SelectSingleNode("OmniScript/SortCriterias"), oSymbolList, False)

                    Return True
                End If

            End If

            ' Reached only when nothing was loaded, and the function then returns its default of
            ' False.
            oXmlDoc = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strOldScript)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strOldScript, False)
        End Try

    End Function

    ''' <summary>
    ''' Appends one rule per CriteriaRule child that has a type attribute, in document order. It
    ''' stops at the first element that yields no rule and returns False. Rules added before that
    ''' point stay in the list. For example, with three rules where the second is blank, the first
    ''' is added, False is returned and the third is never read.
    ''' </summary>
    Public Function LoadOmniScriptCriteriaRules(ByVal xmlCriteriaRulesNode As XmlNode, ByRef oSymbolList As CSymbolList, ByVal bImportingList As Boolean) As Boolean

        Dim strOldScript As String = String.Empty

        Try

            For Each xmlCriteriaRuleElement As XmlElement In xmlCriteriaRulesNode.SelectNodes("CriteriaRule[@type]")

                Dim oCriteriaRule As CCriteriaRule = CreateCriteriaRuleFromXML(xmlCriteriaRuleElement, bImportingList)

                If oCriteriaRule IsNot Nothing Then
                    oSymbolList.CriteriaRules.Add(oCriteriaRule)
                Else
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strOldScript)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strOldScript, False)
        End Try

    End Function

    ''' <summary>
    ''' Uses only the first CriteriaRule child that has a type attribute as the list's single sort
    ''' rule. A missing section returns False. A section with no typed child returns True and leaves
    ''' SortCriteria unchanged.
    ''' </summary>
    Public Function LoadOmniScriptSortCriteria(ByVal xmlCriteriaRulesNode As XmlNode, ByRef oSymbolList As CSymbolList, ByVal bImportingList As Boolean) As Boolean

        Dim strOldScript As String = String.Empty

        Try

            If xmlCriteriaRulesNode Is Nothing Then Return False

            For Each xmlCriteriaRuleElement As XmlElement In xmlCriteriaRulesNode.SelectNodes("CriteriaRule[@type]")

                Dim oCriteriaRule As CCriteriaRule = CreateCriteriaRuleFromXML(xmlCriteriaRuleElement, bImportingList)

                If oCriteriaRule IsNot Nothing Then
                    oSymbolList.SortCriteria = oCriteriaRule

                    ' Returning inside the loop means any further CriteriaRule elements in the
                    ' section are ignored.
                    Return True
                Else
                    'Import Failed to import One Critria for Sorting.
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strOldScript)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strOldScript, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds one rule from an element whose type attribute selects the kind. Unlisted types and
    ''' the blank type return Nothing, which both loaders treat as failure. When bValidateNamedRules
    ''' is set, a named rule is reconciled with the shared rule library.
    ''' </summary>
    Public Function CreateCriteriaRuleFromXML(ByVal oXmlElement As XmlNode, ByVal bValidateNamedRules As Boolean) As CCriteriaRule

        Dim strOldScript As String = String.Empty

        Try
            Dim bUsePercent As Boolean
            Dim dtUpperValue, dtLowerValue As Decimal
            Dim strOperatorSQL As String
            Dim strOperatorDisplay As String
            Dim oCriteriaRule As CCriteriaRule = Nothing

            'Reads the list type
            Dim _eCriteriaRuleType As enuCriteriaRuleType = GetXMLValue(oXmlElement, "@type")

            Select Case _eCriteriaRuleType

                Case enuCriteriaRuleType.enuFundamentalFormula
                    oCriteriaRule = New CCriteriaRule("")

                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalFormula
                    ' Formula rules keep the element's inner text as both their SQL text and their
                    ' display text.
                    oCriteriaRule.SQLText = oXmlElement.InnerText
                    oCriteriaRule.RuleText = oXmlElement.InnerText
                    ' A non-numeric or missing count becomes 0. IIf evaluates both branches, so
                    ' the attribute is read twice either way.
                    oCriteriaRule.SymbolCount = IIf(IsNumeric(GetXMLValue(oXmlElement, "@count")), GetXMLValue(oXmlElement, "@count"), 0)
                    oCriteriaRule.Description = GetXMLValue(oXmlElement, "@desc")
                    oCriteriaRule.Symbol = GetXMLValue(oXmlElement, "@symbol")
                    oCriteriaRule.Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)

                Case enuCriteriaRuleType.enuTechnicalFormula
                    oCriteriaRule = New CCriteriaRule("")

                    oCriteriaRule.SQLText = oXmlElement.InnerText
                    oCriteriaRule.RuleText = oXmlElement.InnerText
                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
                    oCriteriaRule.Description = GetXMLValue(oXmlElement, "@desc")
                    oCriteriaRule.Symbol = GetXMLValue(oXmlElement, "@symbol")

                    Dim sAttributeValue As String = GetXMLValue(oXmlElement, "@periodicity")

                    ' Periodicity and compression are parsed strictly. A script that gives a
                    ' periodicity must therefore also give a numeric compression, because
                    ' Short.Parse throws on empty text. Without a periodicity the timeframe is
                    ' daily with a compression of 1.
                    If sAttributeValue <> String.Empty Then
                        oCriteriaRule.Timeframe = New CPeriod(Integer.Parse(sAttributeValue), _
                                                              Short.Parse(GetXMLValue(oXmlElement, "@compression")))
                    Else
                        oCriteriaRule.Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                    End If

                    sAttributeValue = GetXMLValue(oXmlElement, "@currentSessionOnly")

                    If sAttributeValue <> String.Empty Then
                        ' Any integer other than 0 restricts the rule to the current session.
                        oCriteriaRule.UseCurrentSessionOnly = TIIf((Integer.Parse(sAttributeValue) = 0), False, True)

                    Else
                        oCriteriaRule.UseCurrentSessionOnly = False
                    End If

                    sAttributeValue = GetXMLValue(oXmlElement, "@tradingSession")

                    If sAttributeValue <> String.Empty Then
                        oCriteriaRule.TradingSession = Integer.Parse(sAttributeValue)
                    Else
                        ' Without a tradingSession attribute the rule uses the RTH session.
                        oCriteriaRule.TradingSession = enuTradingSession.enuRTH
                    End If

                    oCriteriaRule.SymbolCount = IIf(IsNumeric(GetXMLValue(oXmlElement, "@count")), GetXMLValue(oXmlElement, "@count"), 0)


                Case enuCriteriaRuleType.enuFundamentalRangeBoth

                    ' Non-numeric or missing bounds are replaced with "0" before conversion. For
                    ' example, upperValue="abc" with lowerValue="5" gives an upper bound of 0 and
                    ' a lower bound of 5.
                    dtUpperValue = StringToDecimalUS(TIIf(IsNumeric(GetXMLValue(oXmlElement, "@upperValue")), _
                                                                GetXMLValue(oXmlElement, "@upperValue"), "0"))
                    dtLowerValue = StringToDecimalUS(TIIf(IsNumeric(GetXMLValue(oXmlElement, "@lowerValue")), _
                                                                GetXMLValue(oXmlElement, "@lowerValue"), "0"))
                    ' Only the exact text "1" turns percentage mode on; "true" or "2" leave it
                    ' off.
                    bUsePercent = Convert.ToBoolean(IIf(GetXMLValue(oXmlElement, "@usePercent") = "1", True, False))
                    strOperatorSQL = GetXMLValue(oXmlElement, "@field")
                    strOperatorDisplay = GetXMLValue(oXmlElement, "@fieldDisplay")
                    ' When no display name is given, the SQL field name doubles as the label shown
                    ' to the user.
                    If strOperatorDisplay.Length = 0 Then strOperatorDisplay = strOperatorSQL

                    oCriteriaRule = New CCriteriaRule(strOperatorSQL, strOperatorDisplay, dtUpperValue, dtLowerValue, bUsePercent)

                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeBoth
                    oCriteriaRule.Description = GetXMLValue(oXmlElement, "@desc")
                    oCriteriaRule.Symbol = GetXMLValue(oXmlElement, "@symbol")
                    oCriteriaRule.Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                    oCriteriaRule.SymbolCount = IIf(IsNumeric(GetXMLValue(oXmlElement, "@count")),
                                                    GetXMLValue(oXmlElement, "@count"), 0)

                Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly

                    dtLowerValue = StringToDecimalUS(TIIf(IsNumeric(GetXMLValue(oXmlElement, "@lowerValue")),
                                                                GetXMLValue(oXmlElement, "@lowerValue"), "0"))
                    strOperatorSQL = GetXMLValue(oXmlElement, "@field")
                    strOperatorDisplay = GetXMLValue(oXmlElement, "@fieldDisplay")
                    bUsePercent = Convert.ToBoolean(IIf(GetXMLValue(oXmlElement, "@usePercent") = "1", True, False))
                    If strOperatorDisplay.Length = 0 Then strOperatorDisplay = strOperatorSQL

                    ' The lower-only and upper-only cases call the same constructor. The only
                    ' difference is the Boolean fourth argument, which is False here and True in
                    ' the upper-only branch.
                    oCriteriaRule = New CCriteriaRule(strOperatorSQL, strOperatorDisplay, dtLowerValue,
                                                      False, bUsePercent)

                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeLowerOnly
                    oCriteriaRule.Description = GetXMLValue(oXmlElement, "@desc")
                    oCriteriaRule.Symbol = GetXMLValue(oXmlElement, "@symbol")
                    oCriteriaRule.Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                    oCriteriaRule.SymbolCount = IIf(IsNumeric(GetXMLValue(oXmlElement, "@count")),
                                                    GetXMLValue(oXmlElement, "@count"), 0)

                ' Field rules carry no bounds and no count attribute is read, so SymbolCount keeps
                ' whatever the constructor set.
                Case enuCriteriaRuleType.enuFundamentalField

                    strOperatorSQL = GetXMLValue(oXmlElement, "@field")
                    strOperatorDisplay = GetXMLValue(oXmlElement, "@fieldDisplay")
                    If strOperatorDisplay.Length = 0 Then strOperatorDisplay = strOperatorSQL

                    oCriteriaRule = New CCriteriaRule(strOperatorSQL, strOperatorDisplay)

                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalField
                    oCriteriaRule.Description = GetXMLValue(oXmlElement, "@desc")
                    oCriteriaRule.Symbol = GetXMLValue(oXmlElement, "@symbol")
                    oCriteriaRule.Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)

                Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly

                    dtUpperValue = StringToDecimalUS(TIIf(IsNumeric(GetXMLValue(oXmlElement, "@upperValue")),
                                                                GetXMLValue(oXmlElement, "@upperValue"), "0"))
                    strOperatorSQL = GetXMLValue(oXmlElement, "@field")
                    strOperatorDisplay = GetXMLValue(oXmlElement, "@fieldDisplay")
                    bUsePercent = Convert.ToBoolean(IIf(GetXMLValue(oXmlElement, "@usePercent") = "1", True, False))
                    If strOperatorDisplay.Length = 0 Then strOperatorDisplay = strOperatorSQL

                    oCriteriaRule = New CCriteriaRule(strOperatorSQL, strOperatorDisplay, dtUpperValue, True, bUsePercent)

                    oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeUpperOnly
                    oCriteriaRule.Description = GetXMLValue(oXmlElement, "@desc")
                    oCriteriaRule.Symbol = GetXMLValue(oXmlElement, "@symbol")
                    oCriteriaRule.Timeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
                    oCriteriaRule.SymbolCount = IIf(IsNumeric(GetXMLValue(oXmlElement, "@count")), GetXMLValue(oXmlElement, "@count"), 0)

                Case enuCriteriaRuleType.enuBlank
                    'Do nothing

            End Select

            ' The name is applied to every rule that was built, even when library validation is
            ' not requested.
            If Not oCriteriaRule Is Nothing Then
                oCriteriaRule.Name = GetXMLValue(oXmlElement, "@name")
                If bValidateNamedRules Then ValidateCriteriaName(oCriteriaRule)
            End If

            Return oCriteriaRule

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strOldScript)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strOldScript, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns the value of the first node matched by the XPath, or an empty string when nothing
    ''' matches. Unqualified GetXMLValue calls in this class bind to this member rather than the
    ''' imported module's version, because class members take precedence in name lookup.
    ''' </summary>
    Private Function GetXMLValue(ByVal nodXmlNode As XmlNode, ByVal sXPath As String) As String

        For Each oNode As XmlNode In nodXmlNode.SelectNodes(sXPath)

            Return oNode.Value

        Next

        Return ""

    End Function

    ''' <summary>
    ''' Keeps the shared rule library consistent with imported names. A new name is registered with
    ''' this rule. A name already used for different rule text is removed from this rule, with the
    ''' comparison ignoring case. When the text matches, the rule keeps its name and nothing is
    ''' added.
    ''' </summary>
    Private Sub ValidateCriteriaName(ByVal oCriteriaRule As CCriteriaRule)

        Dim sRuleName As String = oCriteriaRule.Name
        Dim oNamedCriteria As CCriteriaRule = CCriteriaRuleLibrary.GetInstance.GetRuleByName(sRuleName)

        ' The library lookup above has already run, but an unnamed rule leaves here without any
        ' change.
        If sRuleName.Length = 0 Then
            Exit Sub
        ElseIf oNamedCriteria Is Nothing Then
            CCriteriaRuleLibrary.GetInstance.AddSavedRule(sRuleName, oCriteriaRule)

        ElseIf String.Compare(oCriteriaRule.RuleText, oNamedCriteria.RuleText, True) <> 0 Then
            oCriteriaRule.Name = ""

        End If

    End Sub


    ''' <summary>
    ''' This will create the OmniScript in the form of an Xml Document
    ''' </summary>
    ''' <param name="oSymbolList"></param>
    Public Shared Function CreateOmniScript(ByVal oSymbolList As CSymbolList, ByVal bIncludeStartDoc As Boolean) As String

        Dim strOldScript As String = String.Empty

        Try

            Dim ms As New MemoryStream
            Dim strXmlAsText As String
            Dim srReader As StreamReader
            Dim xmlOmniScript As New XmlTextWriter(ms, Encoding.UTF8)

            With xmlOmniScript

                If bIncludeStartDoc Then .WriteStartDocument()

                .WriteStartElement("OmniScript")
                .WriteAttributeString("name", oSymbolList.ListName)
                .WriteAttributeString("id", oSymbolList.ListID)
                .WriteAttributeString("updateInterval", NumericToUS(oSymbolList.UpdateInterval))
                ' Written as "1" or "0", which matches the nonzero test used when loading.
                .WriteAttributeString("updatePeriodically", TIIf(oSymbolList.UpdatePeriodically, "1", "0"))
                .WriteAttributeString("sortOrder", oSymbolList.SortOrder)
                .WriteAttributeString("topMembers", NumericToUS(oSymbolList.TopSymbolsCount))

                AddStartListXML(oSymbolList.StartLists, xmlOmniScript)

                AddCriteriaRuleXML(oSymbolList.CriteriaRules, xmlOmniScript)

                If oSymbolList.SortCriteria IsNot Nothing Then
                    AddSortCriteriaXML(oSymbolList.SortCriteria, xmlOmniScript)
                End If

                .WriteEndElement()

                If bIncludeStartDoc Then .WriteEndDocument()

            End With

            ' Flushing pushes buffered output into the stream before it is read. The stream is
            ' then rewound, because writing left its position at the end.
            xmlOmniScript.Flush()

            srReader = New StreamReader(ms)
            ms.Seek(0, SeekOrigin.Begin)
            strXmlAsText = srReader.ReadToEnd

            ' Closing the writer after the text has been read also closes the underlying memory
            ' stream.
            xmlOmniScript.Close()

            Return strXmlAsText

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strOldScript)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strOldScript, False)
        End Try

    End Function

    ''' <summary>
    ''' Each start list is written with an empty profile attribute, so lists loaded back from this
    ''' output during initialization get empty profile ids.
    ''' </summary>
    Private Shared Sub AddStartListXML(ByVal oStartLists As CSymbolListCollection, ByRef xmlOmniScript As XmlTextWriter)

        With xmlOmniScript
            .WriteStartElement("StartLists")

            For Each oList As CSymbolList In oStartLists

                .WriteStartElement("StartList")
                .WriteAttributeString("listID", oList.ListID)
                .WriteAttributeString("listName", oList.ListName)
                .WriteAttributeString("profile", String.Empty)
                .WriteEndElement()

            Next

            .WriteEndElement()
        End With
    End Sub

    ''' <summary>
    ''' Each rule's own Script is inserted verbatim with no escaping, and blank rules are left out.
    ''' LoadOmniScript reads back only CriteriaRule children that carry a type attribute.
    ''' </summary>
    Private Shared Sub AddCriteriaRuleXML(ByVal oCriteriaRules As CCriteriaRuleCollection, ByRef xmlOmniScript As XmlTextWriter)

        With xmlOmniScript

            .WriteStartElement("CriteriaRules")

            For Each oRule As CCriteriaRule In oCriteriaRules

                If Not oRule.IsBlankRule Then
                    .WriteRaw(oRule.Script)
                End If

            Next

            .WriteEndElement()

        End With

    End Sub

    ''' <summary>
    ''' Writes the single sort rule in the same raw form as the criteria rules, wrapped in the
    ''' SortCriterias element that LoadOmniScriptSortCriteria reads.
    ''' </summary>
    Private Shared Sub AddSortCriteriaXML(ByVal oSortCriteria As CCriteriaRule, ByRef xmlOmniScript As XmlTextWriter)

        With xmlOmniScript
            .WriteStartElement("SortCriterias")
            .WriteRaw(oSortCriteria.Script)
            .WriteEndElement()

        End With

    End Sub


#End Region

End Class
