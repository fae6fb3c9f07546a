' Models one symbol list: its settings, a tree of child lists, the start lists supplying candidate
' symbols, criteria rules, an optional sort rule and a set of static symbols. Compile saves
' technical and quote-based rules as formulas named ListFileName_1, ListFileName_2 (the sort rule
' as ListFileName_Sort_1) and parses fundamental rules; Evaluate binds formulas by those names, so
' rules must be compiled first. Evaluate sets this list's ListShortName column to 1 in the Symbols
' table for each passing symbol, saves the count to the Lists table, then CalcSortCriteriaValues
' fills ScanSortValues, which SQLText filters on. GetSymbols reads symbols back per list type.
Imports ZenveLor.modOTError
Imports VTVBA110.CIDE
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VTEditor110.CFileDatabase
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTVBA110

<Microsoft.VisualBasic.ComClass("50538CEA-B5D7-4E5A-BEA9-2B8A4499011C", "FDB915B0-0C69-49DD-8188-1499E3AF2216", "84309EA0-2721-4793-A2D0-C3C9216BED93")> Partial Public Class CSymbolList
    Implements IOmniScansList
    Friend msChartFormKey As String 'the key of the Chart Form
    Private mbBeingUpdated As Boolean 'this flag is used to keep track of which list is being updated
    Friend mbFired As Boolean 'this flag is used to prevent recursive calls back into lists that have been checked

    ''' <summary>
    ''' Read and written only through the Symbols property. CopyTo assigns this same DataTable
    ''' object to the copy, so both lists then share one table and changes through either are seen
    ''' by both.
    ''' </summary>
    Friend moSymbols As DataTable 'the containter in the future we'll replace the datatable with a collection or something better.
    Private msListName As String 'the name of the list
    Private msProfile As String 'the profile the list belongs to
    ''' <summary>
    ''' Held as text but used as a number in several places: IsUserList passes it to
    ''' Convert.ToInt32, SQLText, Evaluate and the sort methods splice it unquoted into SQL, and
    ''' OmniVest lists parse it from the fourth character on. It should therefore hold numeric text
    ''' for most list types.
    ''' </summary>
    Private msListID As String ' the list's unique id assigned
    Private msFolderID As String 'the folder that the list belongs to
    Private msParentListID As String 'the parent list (used only for cloned lists to keep track of the original list id)
    ''' <summary>
    ''' The constructor and every default-property setter copy the list name into it, so a new list
    ''' shows its name until something else is assigned.
    ''' </summary>
    Private msDescription As String 'now used as the screen display name

    ''' <summary>
    ''' Created lazily by StartLists. For lists that are not query based, Evaluate returns at once
    ''' when this collection is empty.
    ''' </summary>
    Private moStartLists As CSymbolListCollection 'the initial list should be the list of all the symbols from which the scan are chosen (or filtered)
    Private mcolSubListColl As CSymbolListCollection  'a list of symbol lists (used for display in TreeView)
    ''' <summary>
    ''' Filled only by the AddStartList overload that takes an id, name and profile. Unlike
    ''' moStartLists it is created in the constructor, so StartListsInfo does not return Nothing.
    ''' </summary>
    Private maoStartListsInfo As List(Of CStartListInfo)
    Private mcolCriteriaRules As CCriteriaRuleCollection 'collection of criteria rules
    ''' <summary>
    ''' When set and its RuleText is not empty, HasSortCriteria is True, which makes SQLText and
    ''' SQLTextActive add the ScanSortValues filter; Compile saves a technical sort rule as
    ''' ListFileName_Sort_1.
    ''' </summary>
    Private moSortCriteria As CCriteriaRule

    Private msScript As String
    Private mdLastEdited As Date
    Private mdLastCalculated As Date
    Private mbIsEditable As Boolean
    Private mbIsDeletable As Boolean
    Private mbIsViewable As Boolean
    Private mbIsAnalyzed As Boolean
    Private mbIsAlwaysAnalyzed As Boolean
    Private mbIsQueryBased As Boolean
    ''' <summary>
    ''' Set through BasedOn from the first character of a string. IsAnalyzable accepts only F, D or
    ''' M; the default setters assign M to custom lists, F to system lists, U to static and OmniVest
    ''' lists and G to custom groups.
    ''' </summary>
    Private mcBasedOn As Char
    Private mnListType As enuListType
    Private mnPeriodicity As enuPeriodicity
    ''' <summary>
    ''' Starts at 1 in the constructor; CopyTo copies it, but no shown method reads it for
    ''' evaluation.
    ''' </summary>
    Private mnCompression As Integer
    ''' <summary>
    ''' Number of symbols that passed the last evaluation. Count and CountText expose it, and
    ''' Evaluate and SaveCount also write it to the TotalCount column of the Lists table.
    ''' </summary>
    Private mnPassedCount As Integer

    Private msTemplate As String
    Private msFeature As String

    Private msSortCriteria As String 'only used in the current list editor as a way to keep track of the sort criteria
    Private msSortOrder As String
    ''' <summary>
    ''' How many rows SetListSymbolsUsingSortOrder keeps per list in ScanSortValues.
    ''' SetDefaultSortProperties sets it to 30.
    ''' </summary>
    Private mnTopSymbolsCount As Integer

    Private msListShortName As String 'keep just in case we need it in the future
    Private msListFileName As String 'keep just in case we need it in the future
    ''' <summary>
    ''' The list's base WHERE clause. SQLTextBasic returns it unchanged, SQLText adds the sort-value
    ''' filter, and SQLTextActive adds an active-status test as well. The constructor sets it to an
    ''' empty string because those getters read its Length.
    ''' </summary>
    Private msSQLText As String
    ''' <summary>
    ''' IsIndustryGroup parses this as a number and treats any positive value as an industry group.
    ''' The constructor does not set it, so it starts as Nothing.
    ''' </summary>
    Private msFolderLookupID As String
    Private mbUpdatePeriodically As Boolean
    Private mnUpdateInterval As Integer
    Private mbDynamicScanList As Boolean  'Indicate that that this list is from a Dynamic Script

    ''' <summary>
    ''' Built with StringComparer.OrdinalIgnoreCase, so symbols that differ only by case are one
    ''' entry: after adding "IBM", AddStaticSymbol("ibm") returns False and
    ''' DeleteStaticSymbol("ibm") removes "IBM".
    ''' </summary>
    Private moStaticSymbols As HashSet(Of String)

    ''' <summary>
    ''' A new list starts empty, daily, with no rules, start lists or static symbols.
    ''' </summary>
    Public Sub New()
        ' Chains to the two-argument constructor with an empty name and folder id.
        Me.New("", "")
    End Sub

    Public Sub New(ByVal sListName As String)
        Me.New(sListName, "")
    End Sub

    ''' <summary>
    ''' Every constructor ends here. Strings later read with Length or Substring (list id, SQL text,
    ''' script, template) are set to empty strings rather than left as Nothing. Fields not touched
    ''' here, such as msSortOrder, msFolderLookupID and the flags, keep their type defaults until a
    ''' default-property setter or caller assigns them.
    ''' </summary>
    Public Sub New(ByVal sListName As String, ByVal sFolderID As String)
        msListName = sListName
        msFolderID = sFolderID
        msDescription = sListName
        msProfile = String.Empty
        msListID = String.Empty
        msParentListID = String.Empty
        msScript = String.Empty
        msSQLText = String.Empty
        msTemplate = String.Empty
        mnPeriodicity = enuPeriodicity.enuPeriodDaily
        mnCompression = 1
        maoStartListsInfo = New List(Of CStartListInfo)
        moStaticSymbols = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Backed by msVTGroupName, declared further down. The setter accepts any non-empty name; an
    ''' empty one shows a message box and leaves the stored value as it was.
    ''' </summary>
    Public Property VTGroupName As String
        Get
            Const sFUNCTION_NAME As String = "get_VTGroupName"
            Dim sCurrentError As String = String.Empty
            Try

                Return msVTGroupName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            'If a list name has already been assigned, we should not allow anymore name changes
            If Me.IsValidListName(Value) Then
                msVTGroupName = Value
            Else
                MsgBox("Invalid List Name", MsgBoxStyle.OkOnly, "Invalid List Name")
            End If
        End Set
    End Property

    Private mcolVTSymbolGroups As Collection
    Private mColVTGroupHash As Dictionary(Of String, String)

    ''' <summary>
    ''' Backing field of VTGroupName above.
    ''' </summary>
    Private msVTGroupName As String

    Private mbIsOmniScanList As Boolean


    Private msListTitle As String

    ''' <summary>
    ''' Child lists shown in the tree. The collection is created on first read, so the recursive
    ''' walks (IsAnyChildAnalyzed, CopyTo, GetLists, the Find methods) get an empty collection
    ''' instead of Nothing for leaf lists.
    ''' </summary>
    Public ReadOnly Property Lists() As CSymbolListCollection
        Get
            Const sFUNCTION_NAME As String = "get_Lists"
            Dim sCurrentError As String = String.Empty
            Try
                If mcolSubListColl Is Nothing Then
                    mcolSubListColl = New CSymbolListCollection
                End If
                Return mcolSubListColl

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lists whose symbols are the candidates a scan filters. Created on first read like Lists;
    ''' AddStartList relies on this getter to create the field before it writes to moStartLists
    ''' directly.
    ''' </summary>
    Public ReadOnly Property StartLists() As CSymbolListCollection
        Get
            Const sFUNCTION_NAME As String = "get_StartLists"
            Dim sCurrentError As String = String.Empty
            Try
                If moStartLists Is Nothing Then
                    moStartLists = New CSymbolListCollection
                End If
                Return moStartLists

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so callers that add to it change this object.
    ''' </summary>
    Friend ReadOnly Property StartListsInfo() As List(Of CStartListInfo)
        Get
            Return maoStartListsInfo
        End Get
    End Property
    ''' <summary>
    ''' Created on first read. The setter may store Nothing; the next read of this property then
    ''' replaces it with an empty collection, while NumTechnicalCriteria, which reads the field,
    ''' reports 0.
    ''' </summary>
    Public Property CriteriaRules() As CCriteriaRuleCollection
        Get
            Const sFUNCTION_NAME As String = "get_CriteriaRules"
            Dim sCurrentError As String = String.Empty
            Try

                If mcolCriteriaRules Is Nothing Then
                    mcolCriteriaRules = New CCriteriaRuleCollection
                End If
                Return mcolCriteriaRules

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As CCriteriaRuleCollection)
            mcolCriteriaRules = Value
        End Set
    End Property

    Public Property SortCriteria() As CCriteriaRule
        Get
            Const sFUNCTION_NAME As String = "get_SortCriteria"
            Dim sCurrentError As String = String.Empty
            Try

                Return moSortCriteria

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As CCriteriaRule)
            moSortCriteria = Value
        End Set
    End Property

    ''' <summary>
    ''' A sort rule whose RuleText is empty counts as no sort rule. This flag decides whether
    ''' SQLText and SQLTextActive restrict symbols to those with a row in ScanSortValues.
    ''' </summary>
    Public ReadOnly Property HasSortCriteria() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_HasSortCriteria"
            Dim sCurrentError As String = String.Empty
            Try

                Return (moSortCriteria IsNot Nothing) AndAlso (moSortCriteria.RuleText <> String.Empty)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    Public Property SortOrder() As String
        Get
            Const sFUNCTION_NAME As String = "get_SortOrder"
            Dim sCurrentError As String = String.Empty
            Try

                Return msSortOrder

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msSortOrder = Value
        End Set
    End Property

    Public Property TopSymbolsCount() As Integer
        Get
            Const sFUNCTION_NAME As String = "get_TopSymbolsCount"
            Dim sCurrentError As String = String.Empty
            Try

                Return mnTopSymbolsCount

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnTopSymbolsCount = Value
        End Set
    End Property

    Public Property DynamicScanList() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_DynamicScanList"
            Dim sCurrentError As String = String.Empty
            Try

                Return mbDynamicScanList

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbDynamicScanList = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the rule at index Count - 1, or Nothing when there are no rules; reading
    ''' CriteriaRules here creates the collection if needed.
    ''' </summary>
    Public ReadOnly Property LastCriteriaRule() As CCriteriaRule
        Get
            Const sFUNCTION_NAME As String = "get_LastCriteriaRule"
            Dim sCurrentError As String = String.Empty
            Try

                If CriteriaRules.Count > 0 Then
                    Return CriteriaRules(CriteriaRules.Count - 1)
                Else
                    Return Nothing
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counts rules whose IsTechnicalRule is True. It reads the field rather than CriteriaRules, so
    ''' asking does not create an empty collection; with no collection it returns 0.
    ''' </summary>
    Public ReadOnly Property NumTechnicalCriteria() As Integer
        Get
            Const sFUNCTION_NAME As String = "get_NumTechnicalCriteria"
            Dim sCurrentError As String = String.Empty
            Dim nCount As Integer
            Try

                If mcolCriteriaRules Is Nothing Then
                    Return 0
                Else
                    For Each oCriteria As CCriteriaRule In mcolCriteriaRules
                        If oCriteria.IsTechnicalRule Then nCount += 1
                    Next
                    Return nCount
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sizes the ByRef array to the number of static symbols and wraps each as a stock of
    ''' GlobalCountry with an empty exchange. With an empty set, ReDim aoSymbols(-1) yields a
    ''' zero-length array and 0 is returned. Array order follows HashSet enumeration, which is not
    ''' sorted.
    ''' </summary>
    Public Function GetStaticSymbolsVB6(ByRef aoSymbols() As CNSSymbol) As Integer
        Const sFUNCTION_NAME As String = "CSymbolList.GetStaticSymbolsVB6"
        Dim sCurrentError As String = String.Empty
        Try
            Dim nCount As Integer
            Dim sSymbol As String
            ReDim aoSymbols(moStaticSymbols.Count - 1)
            For Each sSymbol In moStaticSymbols
                aoSymbols(nCount) = New CNSSymbol(sSymbol, GlobalCountry, "", enuSymbolType.enuSymbolTypeStock)
                nCount += 1
            Next
            Return nCount

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
        ' Reached only when the filter caught and logged an exception; the caller then sees a
        ' count of 0.
        Return 0
    End Function

    ''' <summary>
    ''' Returns the set itself, so symbols added by callers go through its case-insensitive comparer
    ''' and are seen by AddStaticSymbol, CopyTo and GetStaticSymbolsVB6.
    ''' </summary>
    Public ReadOnly Property StaticSymbols() As HashSet(Of String)
        Get
            Const sFUNCTION_NAME As String = "get_StaticSymbols"
            Dim sCurrentError As String = String.Empty
            Try
                Return moStaticSymbols

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    Public Property Symbols() As DataTable
        Get
            Const sFUNCTION_NAME As String = "get_Symbols"
            Dim sCurrentError As String = String.Empty
            Try
                Return moSymbols

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As DataTable)
            moSymbols = Value
        End Set
    End Property

    ''' <summary>
    ''' Implements IOmniScansList.Name. The setter stores the name only when IsValidListName
    ''' (non-empty) and SetAttributeAtDatabase both return True; an empty name is dropped silently,
    ''' unlike VTGroupName which shows a message. Description is not updated with the name.
    ''' </summary>
    Public Property ListName() As String Implements IOmniScansList.Name
        Get
            Const sFUNCTION_NAME As String = "get_ListName"
            Dim sCurrentError As String = String.Empty
            Try

                Return msListName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            'If a list name has already been assigned, we should not allow anymore name changes
            If Me.IsValidListName(Value) Then
                If SetAttributeAtDatabase(Value) Then
                    msListName = Value
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds this list's column name in the Symbols table. A negative id such as "-12" becomes
    ''' "LIST_U12"; "42" becomes "LIST_42", the same text BuildListShortName gives for the numbers.
    ''' Requires a non-empty msListID, since Substring(0, 1) throws on an empty string.
    ''' </summary>
    Public ReadOnly Property ListShortName() As String
        Get
            Const sFUNCTION_NAME As String = "get_ListShortName"
            Dim sCurrentError As String = String.Empty
            Try

                'If the list id is a negative number assigned internally to system lists
                If msListID.Substring(0, 1) = "-" Then
                    Return "LIST_U" & msListID.Substring(1)
                Else
                    Return "LIST_" & msListID
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' File name used as the base of every formula name Compile saves and Evaluate and
    ''' CalcSortCriteriaValues bind, so a list renamed after compiling looks for formulas under its
    ''' new name.
    ''' </summary>
    Public ReadOnly Property ListFileName() As String
        Get
            Const sFUNCTION_NAME As String = "get_ListFileName"
            Dim sCurrentError As String = String.Empty
            Try

                Return CSymbolList.ListFileName(msListName)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shared form that maps any list name through MakeValidVBAFileName; the instance property
    ''' passes msListName.
    ''' </summary>
    Public Shared ReadOnly Property ListFileName(ByVal sListName As String) As String
        Get
            Const sFUNCTION_NAME As String = "get_ListFileName"
            Dim sCurrentError As String = String.Empty
            Try
                Return MakeValidVBAFileName(sListName)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Appends the profile in parentheses when one is set: name "Tech" with profile "Alpha" gives
    ''' "Tech (Alpha)"; an empty profile gives just "Tech".
    ''' </summary>
    Public ReadOnly Property ListNameWithProfile() As String
        Get
            Const sFUNCTION_NAME As String = "get_ListNameWithProfile"
            Dim sCurrentError As String = String.Empty
            Try

                If msProfile = String.Empty Then
                    Return msListName
                Else
                    Return msListName & " (" & msProfile & ")"
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Implements IOmniScansList.Id; the setter stores any text without checks.
    ''' </summary>
    Public Property ListID() As String Implements IOmniScansList.Id
        Get
            Const sFUNCTION_NAME As String = "get_ListID"
            Dim sCurrentError As String = String.Empty
            Try

                Return msListID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msListID = Value
        End Set
    End Property

    ''' <summary>
    ''' Prefixes the id with a tag for its list type: a custom list with id "15" gives "CustList15".
    ''' Types not in the Select, such as pair trader and OmniVest lists, keep an empty prefix and
    ''' return the bare id.
    ''' </summary>
    Public ReadOnly Property DescriptiveID() As String
        Get
            Const sFUNCTION_NAME As String = "get_DescriptiveID"
            Dim sCurrentError As String = String.Empty
            Try
                Dim sPrefix As String = ""
                Select Case ListType
                    Case enuListType.enuSystemList
                        sPrefix = "SysList"
                    Case enuListType.enuCustomList
                        sPrefix = "CustList"
                    Case enuListType.enuIndustryGroupList
                        sPrefix = "IGList"
                    Case enuListType.enuCustomGroup
                        sPrefix = "CustGroup"
                    Case enuListType.enuStaticSymbolList
                        sPrefix = "StatList"
                End Select
                Return sPrefix & msListID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Every default-property setter copies ListID into this, so a list starts as its own parent
    ''' until a clone assigns another id.
    ''' </summary>
    Public Property ParentListID() As String
        Get
            Const sFUNCTION_NAME As String = "get_ParentListID"
            Dim sCurrentError As String = String.Empty
            Try

                Return msParentListID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msParentListID = Value
        End Set
    End Property

    Public Property FolderID() As String
        Get
            Const sFUNCTION_NAME As String = "get_FolderID"
            Dim sCurrentError As String = String.Empty
            Try

                Return msFolderID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msFolderID = Value
        End Set
    End Property

    ''' <summary>
    ''' Free text; IsIndustryGroup decides from it whether the list is an industry group.
    ''' </summary>
    Public Property FolderLookupID() As String
        Get
            Const sFUNCTION_NAME As String = "get_FolderLookupID"
            Dim sCurrentError As String = String.Empty
            Try

                Return msFolderLookupID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msFolderLookupID = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Const sFUNCTION_NAME As String = "get_Description"
            Dim sCurrentError As String = String.Empty
            Try
                Return msDescription

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    Public Property Profile() As String
        Get
            Const sFUNCTION_NAME As String = "get_Profile"
            Dim sCurrentError As String = String.Empty
            Try

                Return msProfile

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msProfile = Value
        End Set
    End Property


    Public Property Script() As String Implements IOmniScansList.Script
        Get
            Const sFUNCTION_NAME As String = "get_Script"
            Dim sCurrentError As String = String.Empty
            Try

                Return msScript

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msScript = Value
        End Set
    End Property


    ''' <summary>
    ''' Plain text kept apart from the SortCriteria rule object; nothing in this class keeps the two
    ''' in step.
    ''' </summary>
    Public Property SortCriteriaText() As String
        Get
            Const sFUNCTION_NAME As String = "get_SortCriteriaText"
            Dim sCurrentError As String = String.Empty
            Try

                Return msSortCriteria

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msSortCriteria = Value
        End Set
    End Property


    ''' <summary>
    ''' With a non-empty base and a sort rule, wraps the base and requires a row in ScanSortValues:
    ''' base "[LIST_42] &lt;&gt; 0" for list 42 gives "([LIST_42] &lt;&gt; 0) AND [Symbols].[Symbol]
    ''' IN (SELECT [Symbol] FROM [ScanSortValues] WHERE [ListId]=42)". Until CalcSortCriteriaValues
    ''' has written rows for this list, that filter matches no symbols. An empty base is returned
    ''' unchanged, without the filter.
    ''' </summary>
    Public Property SQLText() As String
        Get
            Const sFUNCTION_NAME As String = "get_SQLText"
            Dim sCurrentError As String = String.Empty
            Try

                If msSQLText.Length > 0 Then
                    If Me.HasSortCriteria Then
                        Return "(" & msSQLText & ") AND [Symbols].[Symbol] IN (SELECT [Symbol] FROM [ScanSortValues] WHERE [ListId]=" & msListID & ")"
                    Else
                        Return msSQLText
                    End If
                Else
                    Return msSQLText
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal sNewValue As String)
            msSQLText = sNewValue
        End Set
    End Property


    ''' <summary>
    ''' CalcSortCriteriaValues depends on this unfiltered form: it deletes this list's
    ''' ScanSortValues rows and then calls GetSymbols with bTopMembersOnly False, which uses
    ''' SQLTextBasic; the filtered SQLText would find no symbols at that point.
    ''' </summary>
    Friend ReadOnly Property SQLTextBasic() As String
        Get
            Return msSQLText
        End Get
    End Property

    ''' <summary>
    ''' Not read by the shown evaluation code; the default setters turn it off.
    ''' </summary>
    Public Property UpdatePeriodically() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_UpdatePeriodically"
            Dim sCurrentError As String = String.Empty
            Try
                Return mbUpdatePeriodically

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbUpdatePeriodically = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored as given; every default-property setter sets it to 300.
    ''' </summary>
    Public Property UpdateInterval() As Integer
        Get
            Const sFUNCTION_NAME As String = "get_UpdateInterval"
            Dim sCurrentError As String = String.Empty
            Try
                Return mnUpdateInterval

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnUpdateInterval = Value
        End Set
    End Property


    ''' <summary>
    ''' Like SQLText, but also keeps only rows whose Status is 'A' or Null. Base "[LIST_42] &lt;&gt;
    ''' 0" without a sort rule gives "([LIST_42] &lt;&gt; 0) AND ([Status]='A' OR [Status] IS
    ''' NULL)". Evaluate counts query-based lists with this, and GetSymbolsUsedInVb60 and
    ''' ContainsAnyField read it.
    ''' </summary>
    Public ReadOnly Property SQLTextActive() As String
        Get
            Const sFUNCTION_NAME As String = "get_SQLTextActive"
            Dim sCurrentError As String = String.Empty
            Try

                If msSQLText.Length > 0 Then
                    If Me.HasSortCriteria Then
                        Return "(" & msSQLText & ") AND ([Status]='A' OR [Status] IS NULL) AND [Symbols].[Symbol] IN (SELECT [Symbol] FROM [ScanSortValues] WHERE [ListId]=" & msListID & ")"
                    Else
                        Return "(" & msSQLText & ") AND ([Status]='A' OR [Status] IS NULL)"
                    End If
                Else
                    Return msSQLText
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    Public Property IsEditable() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsEditable"
            Dim sCurrentError As String = String.Empty
            Try

                Return mbIsEditable

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsEditable = Value
        End Set
    End Property

    Public Property IsViewable() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsViewable"
            Dim sCurrentError As String = String.Empty
            Try
                Return mbIsViewable

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsViewable = Value
        End Set
    End Property
    Public Property IsDeletable() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsDeletable"
            Dim sCurrentError As String = String.Empty
            Try

                Return mbIsDeletable

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsDeletable = Value
        End Set
    End Property

    ''' <summary>
    ''' Only lists that are not query based can be cloned, which rules out system, static and
    ''' OmniVest lists under their default settings.
    ''' </summary>
    Public ReadOnly Property IsClonable() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsClonable"
            Dim sCurrentError As String = String.Empty
            Try

                Return Not (IsQueryBased)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' While IsAlwaysAnalyzed is True, any assignment stores True, so setting False has no effect
    ''' until IsAlwaysAnalyzed is cleared.
    ''' </summary>
    Public Property IsAnalyzed() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsAnalyzed"
            Dim sCurrentError As String = String.Empty
            Try

                Return mbIsAnalyzed

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            If IsAlwaysAnalyzed Then
                mbIsAnalyzed = True
            Else
                mbIsAnalyzed = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Searches all descendants depth-first and returns True at the first analyzed one. Or
    ''' evaluates both operands, so the recursive call runs even for a child that is itself
    ''' analyzed.
    ''' </summary>
    Public ReadOnly Property IsAnyChildAnalyzed() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsAnyChildAnalyzed"
            Dim sCurrentError As String = String.Empty
            Try
                For Each oList As CSymbolList In Lists
                    If oList.IsAnalyzed Or oList.IsAnyChildAnalyzed Then Return True
                Next
                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Implements IOmniScansList.IsAlwaysAnalyzed. Setting True also sets IsAnalyzed True; setting
    ''' False leaves IsAnalyzed as it was, so a list stays analyzed after the flag is cleared.
    ''' </summary>
    Public Property IsAlwaysAnalyzed() As Boolean Implements IOmniScansList.IsAlwaysAnalyzed
        Get
            Const sFUNCTION_NAME As String = "get_IsAlwaysAnalyzed"
            Dim sCurrentError As String = String.Empty
            Try

                Return mbIsAlwaysAnalyzed

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsAlwaysAnalyzed = Value
            If mbIsAlwaysAnalyzed Then Me.IsAnalyzed = True
        End Set
    End Property

    ''' <summary>
    ''' Query-based lists are counted by SQL alone in Evaluate and are not clonable; GetDBFieldsUsed
    ''' adds the list's own column only for lists that are not query based.
    ''' </summary>
    Public Property IsQueryBased() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsQueryBased"
            Dim sCurrentError As String = String.Empty
            Try

                Return mbIsQueryBased

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsQueryBased = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored character as a one-character string. The setter keeps only the
    ''' first character, so "Fundamental" stores "F"; an empty string has no first character and
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public Property BasedOn() As String
        Get
            Const sFUNCTION_NAME As String = "get_BasedOn"
            Dim sCurrentError As String = String.Empty
            Try

                Return CStr(mcBasedOn)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            mcBasedOn = Value.ToCharArray()(0)
        End Set
    End Property

    ''' <summary>
    ''' True only for a list that is not a custom group, static or OmniVest list and whose id
    ''' converts to a negative integer: a custom list with id "-3" is a user list, one with "3" is
    ''' not. The id must convert with Convert.ToInt32, or the call throws.
    ''' </summary>
    Public ReadOnly Property IsUserList() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsUserList"
            Dim sCurrentError As String = String.Empty
            Try

                Return Not (Me.IsCustomGroup OrElse Me.IsStatic OrElse Me.IsOmniVest OrElse Convert.ToInt32(Me.ListID) >= 0)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Every list type except static lists, custom groups, pair-trader and OmniVest lists counts as
    ''' a scan, including system and custom lists.
    ''' </summary>
    Public ReadOnly Property IsOmniScan() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsOmniScan"
            Dim sCurrentError As String = String.Empty
            Try

                Return Not (Me.IsStatic OrElse Me.IsCustomGroup OrElse Me.IsPairTrader OrElse Me.IsOmniVest)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' One of four simple type tests on ListType; IsCustomGroup, IsPairTrader and IsOmniVest below
    ''' differ only in the enum value compared.
    ''' </summary>
    Public ReadOnly Property IsStatic() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsStatic"
            Dim sCurrentError As String = String.Empty
            Try

                Return (ListType = enuListType.enuStaticSymbolList)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsCustomGroup() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsCustomGroup"
            Dim sCurrentError As String = String.Empty
            Try

                Return (ListType = enuListType.enuCustomGroup)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsPairTrader() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsPairTrader"
            Dim sCurrentError As String = String.Empty
            Try

                Return (ListType = enuListType.enuPairTrader)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsOmniVest() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsOmniVest"
            Dim sCurrentError As String = String.Empty
            Try

                Return (ListType = enuListType.enuOmniVest)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when FolderLookupID holds numeric text for a positive number: "12" gives
    ''' True, "0", "abc" and "" give False. The assignment from string to Integer relies on VB's
    ''' implicit conversion. FolderLookupID must not be Nothing, since its Length is read.
    ''' </summary>
    Public ReadOnly Property IsIndustryGroup() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsIndustryGroup"
            Dim sCurrentError As String = String.Empty
            Dim nLookupID As Integer
            Try
                If FolderLookupID.Length > 0 Then
                    If IsNumeric(FolderLookupID) Then nLookupID = FolderLookupID
                End If
                Return nLookupID > 0

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' True only when there is at least one rule, every rule is technical, and any sort rule is
    ''' technical too. With no rules the answer is False even if the sort rule is technical; with no
    ''' sort rule only the criteria rules decide.
    ''' </summary>
    Public ReadOnly Property IsPureTechnical() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsPureTechnical"
            Dim sCurrentError As String = String.Empty
            Try
                If Me.SortCriteria IsNot Nothing Then
                    If Not Me.SortCriteria.IsTechnicalRule Then Return False
                End If

                If CriteriaRules.Count = 0 Then Return False

                For Each oRule As CCriteriaRule In CriteriaRules
                    If Not oRule.IsTechnicalRule Then Return False
                Next

                Return True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    Public Property Template() As String
        Get
            Const sFUNCTION_NAME As String = "get_Template"
            Dim sCurrentError As String = String.Empty
            Try
                Return msTemplate

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msTemplate = Value
        End Set
    End Property


    ''' <summary>
    ''' Implements IOmniScansList.ListType. The Is... type tests and DescriptiveID all derive from
    ''' this value.
    ''' </summary>
    Public Property ListType() As enuListType Implements IOmniScansList.ListType
        Get
            Const sFUNCTION_NAME As String = "get_ListType"
            Dim sCurrentError As String = String.Empty
            Try

                Return mnListType

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As enuListType)
            mnListType = Value
        End Set
    End Property

    Public ReadOnly Property HasChildren() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_HasChildren"
            Dim sCurrentError As String = String.Empty
            Try

                Return Lists.Count > 0

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' True as soon as one start list is neither a custom nor a system list, for example a static
    ''' list or a custom group; an empty start-list collection gives False.
    ''' </summary>
    Public ReadOnly Property HasMySymbolsStartLists() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_HasMySymbolsStartLists"
            Dim sCurrentError As String = String.Empty
            Try

                For Each oList As CSymbolList In StartLists
                    If oList.ListType <> enuListType.enuCustomList AndAlso oList.ListType <> enuListType.enuSystemList Then Return True
                Next
                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The passed count that Evaluate computes; setting it does not write to the database, unlike
    ''' SaveCount.
    ''' </summary>
    Public Property Count() As Integer
        Get
            Const sFUNCTION_NAME As String = "get_Count"
            Dim sCurrentError As String = String.Empty
            Try
                Return mnPassedCount

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnPassedCount = Value
        End Set
    End Property


    Public Property Periodicity() As enuPeriodicity
        Get
            Const sFUNCTION_NAME As String = "get_Periodicity"
            Dim sCurrentError As String = String.Empty
            Try

                Return mnPeriodicity

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As enuPeriodicity)
            mnPeriodicity = Value
        End Set
    End Property


    Public Property Compression() As Integer
        Get
            Const sFUNCTION_NAME As String = "get_Compression"
            Dim sCurrentError As String = String.Empty
            Try

                Return mnCompression

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnCompression = Value
        End Set
    End Property
    ''' <summary>
    ''' Formats the count with group separators of the current culture, so 12345 shows as "12,345"
    ''' under US settings. The setter ignores text that IsNumeric rejects.
    ''' </summary>
    Public Property CountText() As String
        Get
            Const sFUNCTION_NAME As String = "get_CountText"
            Dim sCurrentError As String = String.Empty
            Try

                Return String.Format("{0:#,##0}", mnPassedCount)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            If IsNumeric(Value) Then
                mnPassedCount = Convert.ToInt32(Value)
            End If
        End Set
    End Property


    Public Property LastEdited() As DateTime
        Get
            Const sFUNCTION_NAME As String = "get_LastEdited"
            Dim sCurrentError As String = String.Empty
            Try
                If mdLastEdited.Date = Convert.ToDateTime("#12:00:00#") Then
                    mdLastEdited = Now
                End If
                Return mdLastEdited

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As DateTime)
            mdLastEdited = Value
        End Set
    End Property


    ''' <summary>
    ''' A never-set value (DateTime.MinValue) is replaced by Now on first read, so reading the
    ''' property stores the current time in the field. CopyTo copies the field itself, before any
    ''' such replacement.
    ''' </summary>
    Public Property LastCalculated() As DateTime
        Get
            Const sFUNCTION_NAME As String = "get_LastCalculated"
            Dim sCurrentError As String = String.Empty
            Try
                If mdLastCalculated = System.DateTime.MinValue Then
                    mdLastCalculated = Now
                End If
                Return mdLastCalculated

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
        Set(ByVal Value As DateTime)
            mdLastCalculated = Value
        End Set
    End Property

    ''' <summary>
    ''' True when any rule is a technical formula or a quote-based range rule, the two kinds Compile
    ''' turns into formulas. Evaluate uses this to choose between evaluating symbols in memory and
    ''' counting purely through SQL.
    ''' </summary>
    Public ReadOnly Property ContainsTechnicalFormulas() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_ContainsTechnicalFormulas"
            Dim sCurrentError As String = String.Empty
            Try
                For Each oRule As CCriteriaRule In CriteriaRules
                    If (oRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula) OrElse IsQuoteBasedRule(oRule) Then Return True
                Next

                Return False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Shared form of ListShortName for a numeric id: -12 gives "LIST_U12", 42 gives "LIST_42".
    ''' Integer.MinValue has no positive counterpart, so Math.Abs throws OverflowException for it.
    ''' </summary>
    Public Shared Function BuildListShortName(ByVal nId As Integer) As String
        Const sFUNCTION_NAME As String = "BuildListShortName"
        Dim sCurrentError As String = String.Empty
        Try

            If nId < 0 Then
                Return "LIST_U" & Math.Abs(nId).ToString()
            Else
                Return "LIST_" & nId.ToString()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Any non-empty text passes, including text of spaces only. After a logged exception the
    ''' function returns False, its type default.
    ''' </summary>
    Public Function IsValidListName(ByVal sNewValue As String) As Boolean
        Const sFUNCTION_NAME As String = "IsValidListName"
        Dim sCurrentError As String = String.Empty
        Try
            Return sNewValue.Length > 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function


    ''' <summary>
    ''' Adds the child to Lists and returns the same object, so a caller can create, add and use a
    ''' child in one expression.
    ''' </summary>
    Public Function AddList(ByVal oSymbolList As CSymbolList) As CSymbolList
        Const sFUNCTION_NAME As String = "AddList"
        Dim sCurrentError As String = String.Empty
        Try
            Lists.AddList(oSymbolList)
            Return oSymbolList

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Only records id, name and profile in StartListsInfo; it does not load or add a list object
    ''' to StartLists.
    ''' </summary>
    Public Sub AddStartList(ByVal sListID As String, ByVal sListName As String, ByVal sProfile As String)
        Const sFUNCTION_NAME As String = "AddStartList"
        Dim sCurrentError As String = String.Empty
        Try
            maoStartListsInfo.Add(New CStartListInfo(sListID, sListName, sProfile))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without adding when the collection already contains the list, so repeated
    ''' calls cannot duplicate a start list. Reading StartLists first creates moStartLists, which
    ''' the next line uses directly.
    ''' </summary>
    Public Function AddStartList(ByVal oSymbolList As CSymbolList) As Boolean
        Const sFUNCTION_NAME As String = "AddStartList"
        Dim sCurrentError As String = String.Empty
        Try

            If StartLists.Contains(oSymbolList) Then
                Return False
            Else
                moStartLists.AddList(oSymbolList)
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns True whether or not the list was present; only an exception caught by the filter
    ''' yields the default False.
    ''' </summary>
    Public Function DeleteStartList(ByVal oSymbolList As CSymbolList) As Boolean
        Const sFUNCTION_NAME As String = "DeleteStartList"
        Dim sCurrentError As String = String.Empty
        Try

            StartLists.Remove(oSymbolList)
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False for a symbol already present under any casing and True when it was added.
    ''' </summary>
    Public Function AddStaticSymbol(ByVal sStaticSymbol As String) As Boolean
        Const sFUNCTION_NAME As String = "AddStaticSymbol"
        Dim sCurrentError As String = String.Empty
        Try

            If moStaticSymbols.Contains(sStaticSymbol) Then
                Return False
            Else
                moStaticSymbols.Add(sStaticSymbol)
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns False when no entry matches, ignoring case, and True after removing it.
    ''' </summary>
    Public Function DeleteStaticSymbol(ByVal sStaticSymbol As String) As Boolean
        Const sFUNCTION_NAME As String = "DeleteStaticSymbol"
        Dim sCurrentError As String = String.Empty
        Try
            If Not moStaticSymbols.Contains(sStaticSymbol) Then
                Return False
            Else
                moStaticSymbols.Remove(sStaticSymbol)
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function


    ''' <summary>
    ''' Counts through SQLText, so when a sort rule exists only symbols with a ScanSortValues row
    ''' are counted. Returns True only for a count above zero.
    ''' </summary>
    Public Function GetNumOfSymbols(ByRef nNumSymbols As Integer) As Boolean
        Const sFUNCTION_NAME As String = "GetNumOfSymbols"
        Dim sCurrentError As String = String.Empty
        Try
            goDBCD.GetNumSymbolSQL(enuSymbolType.enuSymbolTypeStock, Me.SQLText, True, nNumSymbols)
            Return nNumSymbols > 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills the ByRef array from one of three sources: a static list's My Symbols file, the three
    ''' OmniVest symbol sets, or a SQL query for every other type. In each case nNumSymbols holds
    ''' the number of valid entries and the result is True only when it is above zero.
    ''' </summary>
    Public Function GetSymbols(ByRef atSymbols() As TypeSymbol, ByRef nNumSymbols As Integer, ByVal bTopMembersOnly As Boolean) As Boolean
        Const sFUNCTION_NAME As String = "GetSymbols"
        Dim sCurrentError As String = String.Empty
        Try
            If Me.IsStatic Then
                Dim aoSymbols() As CNSSymbol
                Dim nCount As Integer
                Dim oGroup As CCustomGroup
                Dim oCustomGroupManager As New CCustomGroupManager
                ' The file path is the application path, "My Symbols" and the list name passed
                ' through CFileDatabase.SymbolToFile, so a renamed static list reads another file.
                oCustomGroupManager.Initialize(VelnoMex.modAppUtils.AppPath & "\My Symbols\" & CFileDatabase.SymbolToFile(msListName))
                ' Starts with 101 slots and grows by 100 when full: the 102nd symbol resizes to
                ' upper bound 201, the 202nd to 301.
                ReDim atSymbols(100)
                nNumSymbols = 0

                For Each oGroup In oCustomGroupManager.Groups.Values
                    nCount = oGroup.GetSymbols(aoSymbols)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atSymbols.Length Then
                            ReDim Preserve atSymbols(nNumSymbols + 100)
                        End If
                        atSymbols(nNumSymbols).sSymbol = aoSymbols(i).Symbol
                        atSymbols(nNumSymbols).sCountry = aoSymbols(i).Country
                        atSymbols(nNumSymbols).sExchange = aoSymbols(i).Exchange
                        atSymbols(nNumSymbols).nType = aoSymbols(i).SymbolType
                        ' Each symbol carries the name of the group it came from;
                        ' GetSymbolsMinMaxGroup groups by this field.
                        atSymbols(nNumSymbols).sSubGroup = oGroup.Name
                        nNumSymbols += 1
                    Next
                Next
                ' Trims the array to exactly nNumSymbols entries: with 150 symbols it ends at
                ' upper bound 149; with none, ReDim Preserve atSymbols(-1) leaves a zero-length
                ' array and the result is False.
                If nNumSymbols <> atSymbols.Length Then
                    ReDim Preserve atSymbols(nNumSymbols - 1)
                End If
                Return nNumSymbols > 0
            Else
                If Me.IsOmniVest Then
                    Dim aoSymbols() As ZenveLor.tSymbol
                    Dim nCount As Integer
                    ReDim atSymbols(100)
                    nNumSymbols = 0
                    ' The first three characters of ListID are skipped and the rest must parse as
                    ' an integer, or Integer.Parse throws. Symbols from closing orders, opening
                    ' orders and open positions are appended in that order, so a symbol in two
                    ' sets appears twice with different sSubGroup values. This branch does not
                    ' trim the array, so slots past nNumSymbols are unused.
                    nCount = goOmniVestManager.GetClosingOrdersSymbols(Integer.Parse(Me.ListID.Substring(3)), aoSymbols)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atSymbols.Length Then
                            ReDim Preserve atSymbols(nNumSymbols + 100)
                        End If
                        atSymbols(nNumSymbols).sSymbol = aoSymbols(i).sSymbol
                        atSymbols(nNumSymbols).sCountry = aoSymbols(i).sCountry
                        atSymbols(nNumSymbols).sExchange = aoSymbols(i).sExchange
                        atSymbols(nNumSymbols).nType = aoSymbols(i).nSymbolType
                        atSymbols(nNumSymbols).sSubGroup = "Closing Orders"
                        nNumSymbols += 1
                    Next
                    nCount = goOmniVestManager.GetOpeningOrdersSymbols(Integer.Parse(Me.ListID.Substring(3)), aoSymbols)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atSymbols.Length Then
                            ReDim Preserve atSymbols(nNumSymbols + 100)
                        End If
                        atSymbols(nNumSymbols).sSymbol = aoSymbols(i).sSymbol
                        atSymbols(nNumSymbols).sCountry = aoSymbols(i).sCountry
                        atSymbols(nNumSymbols).sExchange = aoSymbols(i).sExchange
                        atSymbols(nNumSymbols).nType = aoSymbols(i).nSymbolType
                        atSymbols(nNumSymbols).sSubGroup = "Opening Orders"
                        nNumSymbols += 1
                    Next
                    nCount = goOmniVestManager.GetOpenPositionsSymbols(Integer.Parse(Me.ListID.Substring(3)), aoSymbols)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atSymbols.Length Then
                            ReDim Preserve atSymbols(nNumSymbols + 100)
                        End If
                        atSymbols(nNumSymbols).sSymbol = aoSymbols(i).sSymbol
                        atSymbols(nNumSymbols).sCountry = aoSymbols(i).sCountry
                        atSymbols(nNumSymbols).sExchange = aoSymbols(i).sExchange
                        atSymbols(nNumSymbols).nType = aoSymbols(i).nSymbolType
                        atSymbols(nNumSymbols).sSubGroup = "Open Positions"
                        nNumSymbols += 1
                    Next
                    Return nNumSymbols > 0
                Else
                    ' bTopMembersOnly chooses SQLText, which keeps only symbols with a sort value
                    ' for this list, over SQLTextBasic, which returns every symbol matching the
                    ' base clause.
                    goDBCD.GetSymbolListSQL(GlobalCountry, enuSymbolType.enuSymbolTypeStock, If(bTopMembersOnly, SQLText, SQLTextBasic), True, atSymbols, nNumSymbols)
                    Return nNumSymbols > 0
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Same three sources as GetSymbols but fills tSymbol records; for SQL-based lists it builds
    ''' its own SELECT so the rows also carry name, group and sort value and come back ordered.
    ''' </summary>
    Public Function GetSymbolsUsedInVb60(ByRef atTSymbols() As tSymbol, ByRef nNumSymbols As Integer) As Boolean
        Const sFUNCTION_NAME As String = "GetSymbols"
        Dim sCurrentError As String = String.Empty
        Try
            If Me.IsStatic Then
                Dim aoSymbols() As CNSSymbol
                Dim nCount As Integer
                Dim oGroup As CCustomGroup
                Dim oCustomGroupManager As New CCustomGroupManager
                oCustomGroupManager.Initialize(VelnoMex.modAppUtils.AppPath & "\My Symbols\" & CFileDatabase.SymbolToFile(msListName))
                ReDim atTSymbols(100)
                nNumSymbols = 0

                For Each oGroup In oCustomGroupManager.Groups.Values
                    nCount = oGroup.GetSymbols(aoSymbols)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atTSymbols.Length Then
                            ReDim Preserve atTSymbols(nNumSymbols + 100)
                        End If
                        atTSymbols(nNumSymbols).sSymbol = aoSymbols(i).Symbol
                        atTSymbols(nNumSymbols).sCountry = aoSymbols(i).Country
                        atTSymbols(nNumSymbols).sExchange = aoSymbols(i).Exchange
                        atTSymbols(nNumSymbols).nSymbolType = aoSymbols(i).SymbolType
                        atTSymbols(nNumSymbols).sSubGroup = oGroup.Name
                        nNumSymbols += 1
                    Next
                Next
                If nNumSymbols <> atTSymbols.Length Then
                    ReDim Preserve atTSymbols(nNumSymbols - 1)
                End If
                Return nNumSymbols > 0
            Else
                If Me.IsOmniVest Then
                    Dim atSymbols() As ZenveLor.tSymbol
                    Dim abFlags() As Boolean
                    Dim nCount As Integer

                    ReDim atTSymbols(100)
                    nNumSymbols = 0

                    ' The OmniVest calls here also pass an omitted argument and a flags array; the
                    ' flags are not read afterwards.
                    nCount = goOmniVestManager.GetClosingOrdersSymbols(Integer.Parse(Me.ListID.Substring(3)), atSymbols, , abFlags)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atTSymbols.Length Then
                            ReDim Preserve atTSymbols(nNumSymbols + 100)
                        End If
                        atTSymbols(nNumSymbols).sSymbol = atSymbols(i).sSymbol
                        atTSymbols(nNumSymbols).sCountry = atSymbols(i).sCountry
                        atTSymbols(nNumSymbols).sExchange = atSymbols(i).sExchange
                        atTSymbols(nNumSymbols).nSymbolType = atSymbols(i).nSymbolType
                        atTSymbols(nNumSymbols).sSubGroup = "Closing Orders"
                        nNumSymbols += 1
                    Next

                    nCount = goOmniVestManager.GetOpeningOrdersSymbols(Integer.Parse(Me.ListID.Substring(3)), atSymbols, , abFlags)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atTSymbols.Length Then
                            ReDim Preserve atTSymbols(nNumSymbols + 100)
                        End If
                        atTSymbols(nNumSymbols).sSymbol = atSymbols(i).sSymbol
                        atTSymbols(nNumSymbols).sCountry = atSymbols(i).sCountry
                        atTSymbols(nNumSymbols).sExchange = atSymbols(i).sExchange
                        atTSymbols(nNumSymbols).nSymbolType = atSymbols(i).nSymbolType
                        atTSymbols(nNumSymbols).sSubGroup = "Opening Orders"
                        nNumSymbols += 1
                    Next

                    nCount = goOmniVestManager.GetOpenPositionsSymbols(Integer.Parse(Me.ListID.Substring(3)), atSymbols, , abFlags)
                    For i As Integer = 0 To nCount - 1
                        If nNumSymbols >= atTSymbols.Length Then
                            ReDim Preserve atTSymbols(nNumSymbols + 100)
                        End If
                        atTSymbols(nNumSymbols).sSymbol = atSymbols(i).sSymbol
                        atTSymbols(nNumSymbols).sCountry = atSymbols(i).sCountry
                        atTSymbols(nNumSymbols).sExchange = atSymbols(i).sExchange
                        atTSymbols(nNumSymbols).nSymbolType = atSymbols(i).nSymbolType
                        atTSymbols(nNumSymbols).sSubGroup = "Open Positions"
                        nNumSymbols += 1
                    Next

                    Return nNumSymbols > 0
                Else

                    Dim asSQL As String
                    Dim atSymbols() As TypeSymbol
                    Dim i As Integer

                    ' A fundamental-field sort reads its value from the Symbols column named by
                    ' the rule's RuleText and orders by the column named by FieldShortName. With
                    ' SortOrder "DESC", rows come grouped by GroupName ascending, highest values
                    ' first within each group, ties broken by symbol. A SortOrder of Nothing is
                    ' formatted as empty text, leaving the database's default ascending order.
                    If SortCriteria IsNot Nothing AndAlso SortCriteria.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalField Then
                        asSQL = String.Format("SELECT [Symbols].[Symbol] AS [Symbol], [Symbols].[Name] AS [Name], [Symbols].[Country] AS [Country], [Symbols].[Exchange] AS [Exchange], " _
                                              & "[Symbols].[Type] AS [Type], [IndustryGroups].[GroupName] AS [GroupName], " _
                                              & "[Symbols].[{0}] AS [Value], " _
                                              & "Classification, OmniDataClass, MGSECT, MG_IG2, MG_IG3 " _
                                              & "FROM ([Symbols] LEFT JOIN [IndustryGroups] ON [Symbols].[MG_IG3] = [IndustryGroups].[GroupId]) " _
                                              & "WHERE ({1}) ORDER BY [GroupName] ASC, [Symbols].[{2}] {3}, [Symbols].[Symbol] ASC", SortCriteria.RuleText, SQLTextActive, SortCriteria.FieldShortName, SortOrder)
                    Else
                        ' Any other sort takes Value from ScanSortValues for this list through a
                        ' LEFT JOIN, so symbols without a stored value still appear, with a Null
                        ' value. Both queries filter with SQLTextActive, which already adds the
                        ' sort-value filter when a sort rule exists.
                        asSQL = String.Format("SELECT [Symbols].[Symbol] AS [Symbol], [Symbols].[Name] AS [Name], [Symbols].[Country] AS [Country], [Symbols].[Exchange] AS [Exchange], " _
                                              & "[Symbols].[Type] AS [Type], [IndustryGroups].[GroupName] AS [GroupName], " _
                                              & "[ScanSortValues].[Value] AS [Value], " _
                                              & "Classification, OmniDataClass, MGSECT, MG_IG2, MG_IG3 " _
                                              & "FROM ([Symbols] LEFT JOIN [IndustryGroups] ON [Symbols].[MG_IG3] = [IndustryGroups].[GroupId]) " _
                                              & "LEFT JOIN [ScanSortValues] ON ([Symbols].[Symbol] = [ScanSortValues].[Symbol] AND [ScanSortValues].[ListId] = {0}) WHERE ({1}) ORDER BY [GroupName] ASC, [Value] {2}, [Symbols].[Symbol] ASC", ListID, SQLTextActive, SortOrder)
                    End If
                    goDBCD.GetSymbolListFullSQL(GlobalCountry, enuSymbolType.enuSymbolTypeStock, asSQL, atSymbols, nNumSymbols)
                    ' The output array is sized from the returned array's length and copied field
                    ' by field, because the two record types differ in field names such as nType
                    ' and nSymbolType.
                    ReDim atTSymbols(atSymbols.Length - 1)
                    For i = 0 To atSymbols.Length - 1
                        atTSymbols(i).nSymbolType = atSymbols(i).nType
                        atTSymbols(i).sCountry = atSymbols(i).sCountry
                        atTSymbols(i).sExchange = atSymbols(i).sExchange
                        atTSymbols(i).sGroup = atSymbols(i).sGroup
                        atTSymbols(i).sName = atSymbols(i).sName
                        atTSymbols(i).sSector = atSymbols(i).sSector
                        atTSymbols(i).sSubGroup = atSymbols(i).sSubGroup
                        atTSymbols(i).sSymbol = atSymbols(i).sSymbol
                    Next i

                    Return nNumSymbols > 0
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Limits how many symbols each sSubGroup contributes. The first pass keeps at most nMaxGroup
    ''' symbols per group in arrival order while counting every symbol of the group; the second
    ''' keeps only symbols whose group's full count is at least nMinGroup. Example: group A with 5
    ''' symbols, group B with 1, nMax 3, nMin 2 keeps A1 to A3 and drops B1, giving 3. A bound of
    ''' zero or less is not applied; both zero returns the list unchanged.
    ''' </summary>
    Public Function GetSymbolsMinMaxGroup(ByRef atSymbols() As tSymbol, ByRef nNumSymbols As Integer, ByVal nMinGroup As Integer, ByVal nMaxGroup As Integer) As Boolean
        Const sFUNCTION_NAME As String = "GetSymbolsMinMaxGroup"
        Dim sCurrentError As String = String.Empty
        Try

            If Not GetSymbolsUsedInVb60(atSymbols, nNumSymbols) Then Return False
            If nMinGroup = 0 AndAlso nMaxGroup = 0 Then Return True

            Dim nNumSymbolsInGroup1 As Integer = 0
            Dim htNumSymbolsPerG1 As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(100)
            Dim atSymbolsFromG1(nNumSymbols) As tSymbol
            Dim i, nCount As Integer
            For i = 0 To nNumSymbols - 1
                ' The count is removed and re-added under the same key to store the incremented
                ' value.
                If htNumSymbolsPerG1.ContainsKey(atSymbols(i).sSubGroup) Then
                    nCount = CInt(htNumSymbolsPerG1.Item(atSymbols(i).sSubGroup))
                    htNumSymbolsPerG1.Remove(atSymbols(i).sSubGroup)
                Else
                    nCount = 0
                End If
                nCount += 1
                If nMaxGroup <= 0 Or nCount <= nMaxGroup Then
                    atSymbolsFromG1(nNumSymbolsInGroup1) = atSymbols(i)
                    nNumSymbolsInGroup1 += 1
                End If
                htNumSymbolsPerG1.Add(atSymbols(i).sSubGroup, nCount)
            Next

            ' Results are written back into the same array, which keeps its length, so entries
            ' past nNumSymbols are leftovers and callers must rely on nNumSymbols.
            nNumSymbols = 0
            For i = 0 To nNumSymbolsInGroup1 - 1
                nCount = CInt(htNumSymbolsPerG1.Item(atSymbolsFromG1(i).sSubGroup))
                If nMinGroup <= 0 Or nCount >= nMinGroup Then
                    atSymbols(nNumSymbols) = atSymbolsFromG1(i)
                    nNumSymbols += 1
                End If
            Next

            Return nNumSymbols > 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function


    ''' <summary>
    ''' Collects the database field of every rule that is neither blank nor a technical formula,
    ''' skipping empty field names, then appends the list's own column when the list is not query
    ''' based. Duplicates are kept: two rules on "PE" in list 42 give "PE", "PE", "LIST_42". The
    ''' array grows one slot per field; with no fields it is left as passed in and 0 is returned.
    ''' </summary>
    Public Function GetDBFieldsUsed(ByRef asFields() As String) As Integer
        Const sFUNCTION_NAME As String = "GetDBFieldsUsed"
        Dim sCurrentError As String = String.Empty
        Try
            Dim oRule As CCriteriaRule
            Dim sField As String
            Dim nNumFields As Integer

            For i As Integer = 0 To CriteriaRules.Count - 1
                oRule = CriteriaRules(i)
                If oRule.CriteriaRuleType <> enuCriteriaRuleType.enuBlank AndAlso oRule.CriteriaRuleType <> enuCriteriaRuleType.enuTechnicalFormula Then
                    sField = oRule.FieldShortName
                    If sField.Length > 0 Then
                        ReDim Preserve asFields(nNumFields)
                        asFields(nNumFields) = sField
                        nNumFields += 1
                    End If
                End If
            Next
            If Not IsQueryBased Then
                ReDim Preserve asFields(nNumFields)
                asFields(nNumFields) = ListShortName
                nNumFields += 1
            End If
            Return nNumFields

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Passing -1 as the rule index sends any formatted errors through the sort-rule branch of
    ''' ReformatErrors; the two failure flags it sets are discarded.
    ''' </summary>
    Public Function Compile(ByRef sErrors As String) As Boolean
        Const sFUNCTION_NAME As String = "Compile"
        Dim sCurrentError As String = String.Empty
        Try
            Return Compile(sErrors, -1, False, False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' First removes this list's saved formulas through goTechnicalScans.DeleteList. Each technical
    ''' or quote-based rule is saved under a 1-based name; the first such rule also triggers
    ''' DeleteAllTechnicalFormulaLists, at most once per call. Quote-based range rules are turned
    ''' into formula text by BuildQuoteRuleFormula. Other rules go to
    ''' goFundamentalScans.ParseScript, which can add to sErrors.
    ''' </summary>
    Public Function Compile(ByRef sErrors As String, ByVal nCurrentRuleIndex As Integer, ByRef bCurrentRuleFailed As Boolean, ByRef bSortRuleFailed As Boolean) As Boolean
        Const sFUNCTION_NAME As String = "Compile"
        Dim sCurrentError As String = String.Empty
        Try
            Dim bAnythingFailed As Boolean = True
            Dim bTechnicalFunctionsDeleted As Boolean = False
            sErrors = ""
            goTechnicalScans.DeleteList(Me)
            Dim oRule As CCriteriaRule
            For i As Integer = 0 To CriteriaRules.Count - 1
                oRule = CriteriaRules(i)
                If oRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula OrElse IsQuoteBasedRule(oRule) Then
                    If Not bTechnicalFunctionsDeleted Then
                        goTechnicalScans.DeleteAllTechnicalFormulaLists()
                        bTechnicalFunctionsDeleted = True
                    End If
                    Dim strTechnicalFormula As String
                    If oRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula Then
                        strTechnicalFormula = oRule.RuleText
                    Else
                        strTechnicalFormula = BuildQuoteRuleFormula(oRule)
                    End If
                    ' Dynamic scan lists save rule formulas as scan formulas (enuScan in the first
                    ' commit, which the enum lacks: the technical formula that Evaluate binds as a
                    ' CVBATechnicalFormula), other lists as enuFloatArray. The rule index in the name
                    ' is 1-based.
                    goTechnicalScans.SaveFormulaToVBAPath(ListFileName, If(mbDynamicScanList, CTechnicalScans.enuScanFormulaType.enuTechnicalFormula, CTechnicalScans.enuScanFormulaType.enuFloatArray), ListFileName & "_" & (i + 1).ToString, strTechnicalFormula)
                Else
                    If Not goFundamentalScans.ParseScript(oRule, sErrors) Then
                        bAnythingFailed = False
                    End If
                End If
            Next
            ' The sort rule is compiled like a criteria rule but always as a float-array formula
            ' named ListFileName_Sort_1, the name CalcSortCriteriaValues binds; a technical sort
            ' rule with blank text is not saved.
            If moSortCriteria IsNot Nothing Then
                oRule = moSortCriteria
                If oRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula OrElse IsQuoteBasedRule(oRule) Then
                    If oRule.RuleText.Trim() <> String.Empty Then
                        If Not bTechnicalFunctionsDeleted Then
                            goTechnicalScans.DeleteAllTechnicalFormulaLists()
                            bTechnicalFunctionsDeleted = True
                        End If
                        Dim strTechnicalFormula As String
                        strTechnicalFormula = oRule.RuleText
                        goTechnicalScans.SaveFormulaToVBAPath(ListFileName, CTechnicalScans.enuScanFormulaType.enuFloatArray, ListFileName & "_Sort_1", strTechnicalFormula)
                    End If
                Else
                    If Not goFundamentalScans.ParseScript(oRule, sErrors) Then
                        bAnythingFailed = False
                    End If
                End If
            End If
            ' The VBA compile runs only when this call saved at least one formula, so a list with
            ' only fundamental rules skips it.
            If bTechnicalFunctionsDeleted Then
                Call goTechnicalScans.Compile(ListFileName, sErrors)
            End If
            ' ReformatErrors keeps only lines for this list; a non-negative index reports through
            ' bCurrentRuleFailed, -1 through bSortRuleFailed. If no line names this list, sErrors
            ' is cleared and Compile returns True.
            If sErrors.Length > 0 Then
                If nCurrentRuleIndex >= 0 Then
                    bCurrentRuleFailed = ReformatErrors(sErrors, nCurrentRuleIndex)
                Else
                    bSortRuleFailed = ReformatErrors(sErrors, nCurrentRuleIndex)
                End If
            End If
            Return sErrors Is Nothing OrElse sErrors.Length = 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Applies only to static lists; other types return at once. The list's My Symbols file is
    ''' emptied of groups and rebuilt: one group per distinct sSubGroup, named by it, holding every
    ''' symbol that carries it. With zero symbols, only the symbol count is refreshed and nothing is
    ''' saved. Count is set to nNumSymbols in memory only.
    ''' </summary>
    Public Sub UpdateSymbols(ByRef atSymbols() As tSymbol, ByVal nNumSymbols As Integer)
        Const sFUNCTION_NAME As String = "UpdateSymbols"
        Dim sCurrentError As String = String.Empty
        Try

            If Not Me.IsStatic Then Exit Sub

            Dim oCustomGroupManager As New CCustomGroupManager
            oCustomGroupManager.Initialize(VelnoMex.modAppUtils.AppPath & "\My Symbols\" & CFileDatabase.SymbolToFile(ListName))
            oCustomGroupManager.RemoveAllGroups(False)
            Count = nNumSymbols
            If nNumSymbols = 0 Then
                oCustomGroupManager.UpdateSymbolsCount()
                Exit Sub
            End If

            Dim oSymbol As CNSSymbol
            For i As Integer = 0 To nNumSymbols - 1
                If Not oCustomGroupManager.GroupExists(atSymbols(i).sSubGroup) Then
                    oCustomGroupManager.AddGroup(atSymbols(i).sSubGroup, atSymbols(i).sSubGroup)
                End If
                oSymbol = New CNSSymbol(atSymbols(i).sSymbol, atSymbols(i).sCountry, atSymbols(i).sExchange, atSymbols(i).nSymbolType)
                oCustomGroupManager.Groups.Item(atSymbols(i).sSubGroup).AddSymbol(oSymbol)
            Next
            oCustomGroupManager.Save()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the compiler output so only this list's errors remain, grouped under readable
    ''' headers, then passes the text through TL. Lines naming none of this list's formula files are
    ''' dropped. Returns True when the rule being edited (or, for index -1, the sort rule) has
    ''' errors.
    ''' </summary>
    Private Function ReformatErrors(ByRef sErrors As String, ByVal nCurrentRuleIndex As Integer) As Boolean
        Const sFUNCTION_NAME As String = "ReformatErrors"
        Dim bFirst As Boolean
        Dim i, n As Integer
        Dim sCurrentErrors As String = ""
        Dim sSortErrors As String = ""
        Dim asErrors() As String
        Dim sLine As String

        ' A match at position 0 is treated like no match; the compiler lines this method expects
        ' put "FileName: " before the file name.
        If sErrors.IndexOf(ListFileName) < 1 Then
            sErrors = ""
            Return False
        End If

        asErrors = Split(sErrors, vbCrLf)
        sErrors = ""

        ' Editing rule index 2 with errors in rules 1 and 3 yields "The current Criteria Rule:"
        ' with rule 3's lines, then "Criteria Rule #1:" with rule 1's lines; bFirst writes each
        ' header once per rule.
        If nCurrentRuleIndex >= 0 Then
            For n = 0 To CriteriaRules.Count - 1
                ' The ".txt" suffix keeps rule 1's prefix from matching rule 11: "FileName:
                ' L_1.txt" does not match lines starting "FileName: L_11.txt".
                sLine = "FileName: " & ListFileName & "_" & (n + 1) & CTechnicalScans.FORMULA_EXTENSION
                bFirst = True
                For i = 0 To asErrors.Length - 1
                    If asErrors(i).StartsWith(sLine) Then
                        If nCurrentRuleIndex = n Then
                            If bFirst Then
                                If sCurrentErrors.Length > 0 Then
                                    sCurrentErrors &= vbCrLf
                                End If
                                sCurrentErrors &= "The current Criteria Rule:" & vbCrLf
                                bFirst = False
                            End If
                            ' "FileName: L_2.txt; msg" becomes a tab followed by "msg".
                            sCurrentErrors &= asErrors(i).Replace(sLine & "; ", vbTab) & vbCrLf
                        Else
                            If bFirst Then
                                If sSortErrors.Length > 0 Then
                                    sSortErrors &= vbCrLf
                                End If
                                sSortErrors &= String.Format("Criteria Rule #{0}:{1}", (n + 1).ToString(), vbCrLf)
                                bFirst = False
                            End If
                            sSortErrors &= asErrors(i).Replace(sLine & "; ", vbTab) & vbCrLf
                        End If
                    End If
                Next
            Next
        Else
            ' In sort mode only lines for ListFileName_Sort_1 are kept, under their own header;
            ' criteria-rule errors are dropped.
            sLine = "FileName: " & ListFileName & "_Sort_1" & CTechnicalScans.FORMULA_EXTENSION
            bFirst = True
            For i = 0 To asErrors.Length - 1
                If asErrors(i).StartsWith(sLine) Then
                    If bFirst Then
                        If sCurrentErrors.Length > 0 Then
                            sCurrentErrors &= vbCrLf
                        End If
                        sCurrentErrors &= "The sort criteria rule:" & vbCrLf
                        bFirst = False
                    End If
                    sCurrentErrors &= asErrors(i).Replace(sLine & "; ", vbTab) & vbCrLf
                End If
            Next
        End If

        ' The final text puts current-rule errors before other rules' errors. Global errors from
        ' goIDE are appended only when the global module failed to compile and reported text; when
        ' nothing matched, sErrors ends empty.
        If sCurrentErrors.Length > 0 Or sSortErrors.Length > 0 Then
            sErrors = "The following compile errors occured during calculation:" & vbCrLf & vbCrLf
            If sCurrentErrors.Length > 0 Then
                sErrors &= sCurrentErrors
            End If
            If sSortErrors.Length > 0 Then
                sErrors &= sSortErrors
            End If
            If Not goIDE.GlobalCompiled AndAlso goIDE.GlobalErrorString.Length > 0 Then
                sErrors &= vbCrLf & vbCrLf & "The following are global compile errors that could be preventing the current List" & vbCrLf & "from successfully compiling:" & vbCrLf & vbCrLf & goIDE.GlobalErrorString
            End If
        Else
            sErrors = ""
        End If

        sErrors = ZenveLor.modLocalize.TL(sErrors)

        Return sCurrentErrors.Length > 0
    End Function

    ''' <summary>
    ''' Only lists based on F, D or M are evaluated: by the default setters, custom and system lists
    ''' qualify, while static lists, custom groups and OmniVest lists (U or G) do not.
    ''' </summary>
    Public ReadOnly Property IsAnalyzable() As Boolean
        Get
            Const sFUNCTION_NAME As String = "get_IsAnalyzable"
            Dim sCurrentError As String = String.Empty
            Try
                Return mcBasedOn = "F" OrElse mcBasedOn = "D" OrElse mcBasedOn = "M"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns True at once for lists IsAnalyzable rejects. Query-based lists are only counted.
    ''' Otherwise rules are applied to the start lists' symbols, either in memory when technical or
    ''' quote-based rules exist or fully in SQL, and passing symbols are marked in the list's
    ''' column. Sort values and the TotalCount row are then updated; a logged exception returns
    ''' False.
    ''' </summary>
    Public Function Evaluate() As Boolean
        Const sFUNCTION_NAME As String = "Evaluate"
        Dim sCurrentError As String = String.Empty
        Dim sSQL As String = Nothing
        Dim sList As String = Nothing
        Dim sWhere As String = Nothing
        Dim aoSymbols() As TypeSymbol
        Dim nNumSymbols As Integer
        Dim oSymbol As TypeSymbol
        Dim i, n As Integer
        Dim oCriteriaRule As CCriteriaRule
        Try

            If Not IsAnalyzable Then
                Return True
            End If

            Dim lStart As Long = Now.Ticks()
            mnPassedCount = 0

            Dim oSymbolDB As CClientDatabase
            oSymbolDB = goDBCD.GetSymbolsDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock)
            goSymbolListManager.ResetListDBField(Me, True)

            ' Counts active symbols matching the list's own clause without marking anything; an
            ' empty clause leaves the count at 0.
            If Me.IsQueryBased Then
                If Me.SQLText <> "" Then
                    sSQL = "SELECT Count(Symbol) FROM [Symbols] WHERE " & Me.SQLTextActive
                    mnPassedCount = oSymbolDB.ExecuteScalar(sSQL)
                End If
            Else
                'Reset all counts to zero
                For Each oCriteriaRule In CriteriaRules
                    oCriteriaRule.SymbolCount = 0
                Next

                ' With no start lists the method returns before CalcSortCriteriaValues and the
                ' TotalCount update, so the Lists table keeps its earlier count while
                ' mnPassedCount is 0.
                If StartLists.Count = 0 Then Return True

                Dim oList As CSymbolList
                Dim bContainsTechnicals As Boolean = ContainsTechnicalFormulas
                If bContainsTechnicals Then
                    Dim lTechnicalsStart As Long = Now.Ticks()

                    ' The numbers are initial capacities only; the collections grow as needed.
                    Dim htSymbols As New SortedList(5000)
                    Dim htPassed As New SortedList(5000)
                    Dim htStaticSymbols As New SortedList(2000)
                    Dim htResults As New SortedList(300)
                    Dim sCurrentStaticSymbols As New Collections.Specialized.StringCollection
                    Dim tCurrentSymbol As TypeSymbol
                    Dim bEvaluation As Boolean
                    Dim nManualCount As Integer
                    Dim nSymbolCount As Integer
                    Dim oVBAFormula As CVBATechnicalFormula = Nothing

                    'load all symbols for all start lists
                    For Each oList In StartLists
                        ' Builds the union of all start lists' symbols keyed by symbol text, so a
                        ' symbol in two lists is kept once, as first seen. Static lists' symbols
                        ' are also offered to the symbols database through CheckAddSymbol. Each
                        ' start list that returned symbols adds its SQLText to sWhere, joined with
                        ' OR.
                        If oList.GetSymbols(aoSymbols, nNumSymbols, False) Then
                            For i = 0 To nNumSymbols - 1
                                If Not htSymbols.Contains(aoSymbols(i).sSymbol) Then
                                    htSymbols.Add(aoSymbols(i).sSymbol, aoSymbols(i))
                                    If oList.IsStatic Then
                                        goDBCD.GetSymbolsDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock).CheckAddSymbol(aoSymbols(i), False, String.Empty)
                                    End If
                                End If
                            Next i
                            sWhere &= oList.SQLText & " OR "
                        End If
                    Next oList

                    ' Same early return as for no start lists: sort values and TotalCount are left
                    ' untouched.
                    If htSymbols.Count = 0 Then Return True

                    nSymbolCount = htSymbols.Count
                    ' Strips the trailing " OR " and wraps the rest: "A OR B OR " becomes "(A OR
                    ' B)".
                    sWhere = "(" & sWhere.Remove(sWhere.Length - 4, 4) & ")"
                    ' Rules run in order and each sees only symbols that survived the earlier
                    ' ones, so each rule's SymbolCount counts survivors at that step.
                    For n = 0 To CriteriaRules.Count - 1
                        oCriteriaRule = CriteriaRules(n)
                        If oCriteriaRule.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula OrElse IsQuoteBasedRule(oCriteriaRule) Then
                            'DOC: Note that all function names have to unique to the database, so it follows the convention List_ID_RuleID
                            'Further, criteria rules are numbered sequentially within a Symbol List, so they need to modified by the List's Name
                            'as well. Note that the sorting rule by convention is numbered 0
                            oVBAFormula = New CVBATechnicalFormula(ListFileName & "_" & (n + 1).ToString)

                            ' Starts from the count reset above; symbols that pass this rule add
                            ' to it.
                            nManualCount = oCriteriaRule.SymbolCount
                            sCurrentStaticSymbols.Clear()
                            htResults.Clear()

                            ' When the rule names a symbol, the rule is evaluated on that symbol
                            ' instead of the scanned one: special names resolve relative to the
                            ' scanned symbol, others through ResolveSymbol. Results are cached in
                            ' htResults by resolved symbol, so a "$INDEX" rule over 300 NYSE
                            ' stocks evaluates $NYA once and reuses the answer.
                            For Each oSymbol In htSymbols.Values
                                If (oCriteriaRule.Symbol.Length <> 0) Then
                                    tCurrentSymbol = New TypeSymbol(oCriteriaRule.Symbol, "", "", enuSymbolType.enuSymbolTypeInvalid)
                                    If Not ResolveSpecialSymbol(tCurrentSymbol, oSymbol, tCurrentSymbol) Then
                                        If Not htResults.Contains(tCurrentSymbol.sSymbol) AndAlso Not ResolveSymbol(tCurrentSymbol, oSymbol, tCurrentSymbol, True) Then
                                            ' An unresolvable rule symbol is cleared, so the rule
                                            ' is evaluated on the scanned symbol itself below.
                                            tCurrentSymbol.sSymbol = ""
                                        End If
                                    End If
                                Else
                                    ' tCurrentSymbol is reused across iterations, so its symbol
                                    ' must be cleared explicitly when the rule names none.
                                    tCurrentSymbol.sSymbol = ""
                                End If

                                ' htPassed holds symbols already rejected; failed technical checks
                                ' add them here and Evaluate2 receives the same collection, so
                                ' rejected symbols are not evaluated again.
                                If Not htPassed.Contains(oSymbol.sSymbol) Then
                                    If (tCurrentSymbol.sSymbol.Length <> 0) Then
                                        If htResults.Contains(tCurrentSymbol.sSymbol) Then
                                            bEvaluation = DirectCast(htResults.Item(tCurrentSymbol.sSymbol), Boolean)
                                        Else
                                            bEvaluation = goTechnicalScans.Evaluate(tCurrentSymbol, oVBAFormula)
                                            htResults.Add(tCurrentSymbol.sSymbol, bEvaluation)
                                        End If
                                    Else
                                        bEvaluation = goTechnicalScans.Evaluate(oSymbol, oVBAFormula)
                                    End If

                                    ' Failing symbols are only recorded here and removed after the
                                    ' loop, because removing from htSymbols while enumerating its
                                    ' Values would break the enumeration.
                                    If bEvaluation Then
                                        nManualCount += 1
                                    Else
                                        htPassed.Add(oSymbol.sSymbol, oSymbol)
                                        sCurrentStaticSymbols.Add(oSymbol.sSymbol)
                                    End If
                                End If
                            Next oSymbol

                            'these symbols didn't pass the technical criteria
                            For i = 0 To sCurrentStaticSymbols.Count - 1
                                htSymbols.Remove(sCurrentStaticSymbols.Item(i))
                            Next i

                            oCriteriaRule.SymbolCount = nManualCount

                            ' Each rule's formula object is disposed before the next rule creates
                            ' its own.
                            If oVBAFormula IsNot Nothing Then oVBAFormula.Dispose()
                        Else
                            ' Fundamental rules are applied by Evaluate2 against the OR of start
                            ' lists plus all earlier fundamental rules; afterwards the rule's
                            ' SQLText is ANDed on, so "(S1 OR S2)" becomes "(S1 OR S2) AND
                            ' (PE<20)" for later rules.
                            If (oCriteriaRule.CriteriaRuleType <> enuCriteriaRuleType.enuBlank) Then
                                goFundamentalScans.Evaluate2(sWhere, nSymbolCount, oCriteriaRule, htSymbols, htPassed)
                                sWhere &= " AND (" & oCriteriaRule.SQLText & ")"
                            End If
                        End If
                    Next n
                    TraceTiming(lTechnicalsStart, String.Format("{0}: EVALUATE ONLY took ", msListName))

                    ' Survivors of every rule are the passed symbols.
                    mnPassedCount = htSymbols.Count

                    If mnPassedCount > 0 Then
                        Dim lDBStart As Long = Now.Ticks()

                        ' Marks passing symbols in batches: quoted, SQLFixup-escaped symbols are
                        ' joined with commas, and once the text passes 4096 characters the
                        ' trailing comma is cut and one UPDATE runs. "'AAA','BB'," becomes IN
                        ' ('AAA','BB'). The last partial batch is flushed after the loop.
                        sList = ""
                        For Each oSymbol In htSymbols.Values
                            sList &= "'" & SQLFixup(oSymbol.sSymbol) & "',"
                            If sList.Length > 4096 Then
                                sList = sList.Remove(sList.Length - 1, 1)
                                sSQL = "UPDATE [Symbols] SET [" & Me.ListShortName & "] =1 WHERE [Symbol] IN (" & sList & ")"
                                oSymbolDB.Execute(sSQL)
                                sList = ""
                            End If
                        Next oSymbol
                        If sList.Length > 0 Then
                            sList = sList.Remove(sList.Length - 1, 1)
                            sSQL = "UPDATE [Symbols] SET [" & Me.ListShortName & "] =1 WHERE [Symbol] IN (" & sList & ")"
                            oSymbolDB.Execute(sSQL)
                        End If

                        TraceTiming(lDBStart, String.Format("{0}: SAVE ONLY took ", msListName))
                    End If
                Else
                    ' SQL-only path. Static start lists only have their symbols offered to the
                    ' database through CheckAddSymbol; only the other start lists contribute
                    ' conditions, each wrapped in parentheses and joined with OR.
                    For Each oList In StartLists
                        If oList.IsStatic Then
                            If oList.GetSymbols(aoSymbols, nNumSymbols, False) Then
                                For i = 0 To nNumSymbols - 1
                                    goDBCD.GetSymbolsDatabase(GlobalCountry, enuSymbolType.enuSymbolTypeStock).CheckAddSymbol(aoSymbols(i), False, String.Empty)
                                Next i
                            End If
                        Else
                            sList &= "(" & oList.SQLText & ") OR "
                        End If
                    Next oList
                    ' Two lists give "((([LIST_1] <> 0) OR ([LIST_2] <> 0)) AND ([Status] =
                    ' 'A'))": the start lists combined, limited to active symbols.
                    If sList <> String.Empty Then
                        'add all lists to the method dealing only with non query-based criteria
                        sList = "(" & sList.Remove(sList.Length - 4, 4) & ")"
                        'select all symbols that pass the lists
                        sList = "(" & sList & " AND ([Status] = 'A'))"
                    End If

                    ' Each non-blank rule is ANDed onto sWhere, so a rule's SymbolCount is the
                    ' number of symbols passing the start lists and every rule up to it. sWhere
                    ' starts as Nothing, which String.Format renders as empty text, so the first
                    ' rule gives " AND (rule)".
                    If CriteriaRules.Count > 0 Then
                        'process fundamentals based rules
                        For i = 0 To CriteriaRules.Count - 1
                            oCriteriaRule = CriteriaRules(i)
                            If (oCriteriaRule.CriteriaRuleType <> enuCriteriaRuleType.enuBlank) Then
                                sWhere = String.Format("{0} AND ({1})", sWhere, oCriteriaRule.SQLText)
                                sSQL = "SELECT Count(*) FROM [Symbols] WHERE (" & sList & ")" & sWhere
                                oCriteriaRule.SymbolCount = oSymbolDB.ExecuteScalar(sSQL)
                            End If
                        Next i
                    End If

                    ' The final UPDATE marks every symbol that passes the start lists and all
                    ' rules; the value Execute returns is stored as the passed count. VB compares
                    ' Nothing equal to an empty string, so with neither start-list conditions nor
                    ' rules sSQL stays Nothing and the count is 0.
                    If sList <> String.Empty Then
                        sSQL = "UPDATE [Symbols] SET [" & Me.ListShortName & "]=1 WHERE (" & sList & ")" & sWhere
                    ElseIf sWhere <> String.Empty Then
                        sSQL = "UPDATE [Symbols] SET [" & Me.ListShortName & "]=1 WHERE " & sWhere
                    End If

                    mnPassedCount = If(sSQL <> String.Empty, oSymbolDB.Execute(sSQL), 0)
                End If
            End If

            ' Runs after marking, for query-based lists too, and does nothing when no sort rule is
            ' set.
            CalcSortCriteriaValues()

            ' ListID is spliced unquoted, so it must be numeric text; the count is formatted by
            ' NumericToUS.
            sSQL = "UPDATE [Lists] SET [TotalCount] =" & NumericToUS(mnPassedCount) & " WHERE [ListID] = " & Me.ListID
            goSymbolListManager.DAOSystemLists.Execute(sSQL)

            TraceTiming(lStart, String.Format("{0}: ENTIRE EVALUATION took ", msListName))

            goProcess.ProcessMajor = TL("Done.")

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try

    End Function
    ''' <summary>
    ''' Deletes this list's ScanSortValues rows except the top mnTopSymbolsCount by Value in
    ''' msSortOrder, ties broken by symbol, then returns how many rows remain: with 50 rows, top 30
    ''' and DESC, the 30 highest stay and 30 is returned. dbFailOnError makes DAO raise an error if
    ''' the delete fails. There is no Try block here, so errors reach the caller.
    ''' </summary>
    Private Function SetListSymbolsUsingSortOrder() As Integer
        ' Long listId, Long topCount, String orderType
        Const sCurrentStoredProc As String = "DELETE FROM [ScanSortValues] WHERE [ListId]={0} AND Symbol NOT IN (SELECT TOP {1} [Symbol] FROM [ScanSortValues] WHERE [ListId] = {2} ORDER BY [Value] {3}, [Symbol] ASC)"
        Dim sSQL As String
        Dim oRS As dao.Recordset

        sSQL = String.Format(sCurrentStoredProc, ListID, NumericToUS(mnTopSymbolsCount), ListID, SQLFixup(msSortOrder))
        goSymbolListManager.DAOSystemLists.Execute(sSQL, dao.RecordsetOptionEnum.dbFailOnError)

        sSQL = String.Format("SELECT [Symbol] FROM [ScanSortValues] WHERE [ListId]={0}", ListID)
        oRS = goSymbolListManager.DAOSystemLists.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset, dao.RecordsetOptionEnum.dbReadOnly)
        If oRS.EOF Then
            Return 0
        Else
            ' A DAO dynaset's RecordCount counts only rows visited so far, so the recordset is
            ' moved to the last row before the count is read.
            oRS.MoveLast()
            Return oRS.RecordCount
        End If
    End Function
    ''' <summary>
    ''' Does nothing without a sort rule, leaving earlier ScanSortValues rows in place. Otherwise
    ''' clears this list's rows, binds the compiled formula ListFileName_Sort_1 and stores one value
    ''' per symbol of the list. Symbols whose evaluation returns False get no row, and so drop out
    ''' of SQLText's sort filter.
    ''' </summary>
    Public Sub CalcSortCriteriaValues()
        Const sFUNCTION_NAME As String = "CalcSortCriteriaValues"
        Dim sCurrentError As String = String.Empty
        Try
            If moSortCriteria Is Nothing Then Exit Sub

            'After evaluating all criteria rules, we assign a numeric value for each criteria rule.
            'This value can then be used to sort the symbols that passed so that the most highly
            'ranked symbols come first

            Dim sSQL As String
            sSQL = "DELETE * FROM [ScanSortValues] WHERE [ListId]=" & ListID
            goSymbolListManager.DAOSystemLists.Execute(sSQL)

            Dim oSortFormula = New CVBAFuncFloat(ListFileName & "_Sort_1")
            Dim aoSymbols() As TypeSymbol = Nothing
            Dim nCount As Integer
            Dim fValue As Single
            ' Uses the unfiltered SQLTextBasic (bTopMembersOnly False), because the rows SQLText
            ' would filter on were just deleted.
            If GetSymbols(aoSymbols, nCount, False) Then
                For i As Integer = 0 To nCount - 1
                    If goTechnicalScans.Evaluate(aoSymbols(i), oSortFormula, fValue) Then
                        ' The symbol is escaped by SQLFixup and the value formatted by
                        ' NumericToUS; one INSERT runs per symbol.
                        sSQL = $"INSERT INTO [ScanSortValues] ([ListId], [Symbol], [Value]) VALUES ({ListID},'{SQLFixup(aoSymbols(i).sSymbol)}',{NumericToUS(fValue)})"
                        goSymbolListManager.DAOSystemLists.Execute(sSQL)
                    End If
                Next
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the passed count in memory and in the Lists table in one call, without evaluating.
    ''' </summary>
    Public Sub SaveCount(ByVal nCount As Integer)
        Const sFUNCTION_NAME As String = "SaveCount"
        Dim sCurrentError As String = String.Empty
        Try

            mnPassedCount = nCount
            Dim sSQL = "UPDATE [Lists] SET [TotalCount] =" & NumericToUS(mnPassedCount) & " WHERE [ListID] = " & Me.ListID
            goSymbolListManager.DAOSystemLists.Execute(sSQL)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub


    ''' <summary>
    ''' Copies this list into oList. Reference types are shared, not cloned: the sort rule, each
    ''' rule object, each start list and the Symbols table end up referenced by both lists. Rules
    ''' and start lists are appended to the target's existing collections. Child lists are copied
    ''' recursively into new objects, and with bAnalyzedOnly a child is skipped only when neither it
    ''' nor any descendant is analyzed.
    ''' </summary>
    Public Sub CopyTo(ByVal oList As CSymbolList, ByVal bAnalyzedOnly As Boolean)
        Const sFUNCTION_NAME As String = "CopyTo"
        Dim sCurrentError As String = String.Empty
        Try

            ' ListName's setter ignores an empty name, so copying an unnamed list leaves the
            ' target's name as it was.
            oList.ListName = msListName
            oList.ListID = msListID
            oList.FolderID = msFolderID
            oList.FolderLookupID = msFolderLookupID
            oList.ParentListID = msParentListID
            oList.Description = msDescription
            oList.Script = msScript

            oList.SortCriteria = moSortCriteria
            oList.UpdateInterval = mnUpdateInterval
            oList.UpdatePeriodically = mbUpdatePeriodically
            oList.SQLText = msSQLText

            oList.IsDeletable = mbIsDeletable
            oList.IsEditable = mbIsEditable
            oList.IsViewable = mbIsViewable
            ' IsAnalyzed is assigned before IsAlwaysAnalyzed; setting IsAlwaysAnalyzed True
            ' afterwards forces IsAnalyzed True on the copy as well.
            oList.IsAnalyzed = mbIsAnalyzed
            oList.IsAlwaysAnalyzed = mbIsAlwaysAnalyzed
            oList.IsQueryBased = mbIsQueryBased
            oList.BasedOn = CStr(mcBasedOn)

            oList.Periodicity = mnPeriodicity
            oList.Compression = mnCompression
            oList.ListType = mnListType
            oList.LastEdited = mdLastEdited
            oList.LastCalculated = mdLastCalculated
            ' Code in the same class may write another instance's private field, so the count is
            ' copied without going through Count.
            oList.mnPassedCount = Me.mnPassedCount

            oList.Template = Me.msTemplate
            oList.Symbols = moSymbols
            oList.SortOrder = Me.msSortOrder
            oList.TopSymbolsCount = Me.mnTopSymbolsCount

            For Each oStartList As CSymbolList In StartLists
                oList.StartLists.AddList(oStartList)
            Next oStartList

            oList.SortCriteria = Me.SortCriteria
            For Each oCriteria As CCriteriaRule In CriteriaRules
                oList.CriteriaRules.Add(oCriteria)
            Next oCriteria

            Dim oChildList As CSymbolList
            Dim oNewList As CSymbolList
            For Each oChildList In Lists
                If bAnalyzedOnly Then
                    If Not oChildList.IsAnalyzed AndAlso Not oChildList.IsAnyChildAnalyzed Then
                        Continue For
                    End If
                End If
                oNewList = New CSymbolList(oChildList.ListName)
                oChildList.CopyTo(oNewList, bAnalyzedOnly)
                oList.AddList(oNewList)
            Next oChildList

            ' Static symbols go through AddStaticSymbol, so entries the target already holds under
            ' any casing are skipped.
            If moStaticSymbols.Count > 0 Then
                For Each sSymbol As String In moStaticSymbols
                    oList.AddStaticSymbol(sSymbol)
                Next
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds this list's descendants, not the list itself, to colLists in depth-first order. A list
    ''' is added when it passes both filters: analyzed (if bAnalyzedOnly) and BasedOn equal to
    ''' sBasedOn ignoring case, so "m" matches "M"; an empty sBasedOn matches all. Recursion
    ''' continues below lists that were filtered out, so analyzed children of an unanalyzed list
    ''' still appear.
    ''' </summary>
    Public Sub GetLists(ByVal colLists As CSymbolListCollection, ByVal bAnalyzedOnly As Boolean, ByVal sBasedOn As String)
        Const sFUNCTION_NAME As String = "GetLists"
        Dim sCurrentError As String = String.Empty
        Try

            Dim oList As CSymbolList
            For Each oList In Me.Lists
                If bAnalyzedOnly Then
                    If oList.IsAnalyzed Then
                        If sBasedOn = "" OrElse String.Compare(oList.BasedOn, sBasedOn, True) = 0 Then
                            colLists.AddList(oList)
                        End If
                    End If
                Else
                    If sBasedOn = "" OrElse String.Compare(oList.BasedOn, sBasedOn, True) = 0 Then
                        colLists.AddList(oList)
                    End If
                End If
                oList.GetLists(colLists, bAnalyzedOnly, sBasedOn)
            Next oList

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search of the descendants; returns the first list whose id matches and never
    ''' this list itself. Nothing means no descendant has the id.
    ''' </summary>
    Public Function FindListByID(ByVal sListID As String) As CSymbolList
        Const sFUNCTION_NAME As String = "FindListByID"
        Dim sCurrentError As String = String.Empty
        Try

            For Each oList As CSymbolList In Lists
                If oList.ListID = sListID Then Return oList
                Dim oChild As CSymbolList = oList.FindListByID(sListID)
                If oChild IsNot Nothing Then Return oChild
            Next
            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Children at the first level must match both id and name, but deeper levels are searched with
    ''' FindListByID, which matches on id alone.
    ''' </summary>
    Public Function FindListByIDForImport(ByVal sListID As String, ByVal sListName As String) As CSymbolList
        Const sFUNCTION_NAME As String = "FindListByID"
        Dim sCurrentError As String = String.Empty
        Try

            For Each oList As CSymbolList In Me.Lists
                If oList.ListID = sListID AndAlso oList.ListName = sListName Then Return oList
                Dim oChild As CSymbolList = oList.FindListByID(sListID)
                If oChild IsNot Nothing Then Return oChild
            Next
            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function
    ''' <summary>
    ''' Same depth-first search as FindListByID, on name; with duplicate names the first one reached
    ''' wins.
    ''' </summary>
    Public Function FindListByName(ByVal sListName As String) As CSymbolList
        Const sFUNCTION_NAME As String = "FindListByName"
        Dim sCurrentError As String = String.Empty
        Try

            For Each oList As CSymbolList In Lists
                If oList.ListName = sListName Then Return oList
                Dim oChild As CSymbolList = oList.FindListByName(sListName)
                If oChild IsNot Nothing Then Return oChild
            Next
            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Pair-trader lists take the custom defaults, which set ListType to custom, so ListType is set
    ''' back afterwards. Industry-group lists take the system defaults and end with ListType set to
    ''' system. Types without a case, such as OmniVest, are left unchanged;
    ''' SetDefaultOmniVestListProperties is called separately. ListID and ListName should be set
    ''' first, since SQLText, ParentListID and Description are derived from them.
    ''' </summary>
    Public Sub SetDefaultProperties(ByVal nListType As enuListType)
        Const sFUNCTION_NAME As String = "SetDefaultProperties"
        Dim sCurrentError As String = String.Empty
        Try
            Select Case nListType
                Case enuListType.enuPairTrader
                    SetDefaultCustomListProperties()
                    Me.ListType = enuListType.enuPairTrader
                Case enuListType.enuCustomList
                    SetDefaultCustomListProperties()
                Case enuListType.enuIndustryGroupList
                    SetDefaultSystemListProperties()
                Case enuListType.enuSystemList
                    SetDefaultSystemListProperties()
                Case enuListType.enuStaticSymbolList
                    SetDefaultStaticListProperties()
                Case enuListType.enuCustomGroup
                    SetDefaultGroupListProperties()
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive substring test on SQLTextActive, not a parse of field names: field "PE"
    ''' also matches a clause mentioning "PEG". An empty collection gives False.
    ''' </summary>
    Public Function ContainsAnyField(ByVal colFields As System.Collections.Specialized.StringCollection) As Boolean
        Const sFUNCTION_NAME As String = "ContainsAnyField"
        Dim sCurrentError As String = String.Empty
        Try

            Dim sField As String
            For Each sField In colFields
                If InStr(SQLTextActive, sField, CompareMethod.Text) > 0 Then Return True
            Next sField
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' enuAll matches any list. For the other filters, one matching rule makes the result True, and
    ''' with bOnlyThisTimeframe the first non-matching rule returns False at once. A list with no
    ''' rules gives False. Daily and enuPeriodAll count as end-of-day; every other periodicity
    ''' counts as intraday.
    ''' </summary>
    Public Function ContainsTimeframe(ByVal nTimeframeFilter As enuTimeframeFilter, ByVal oTimeframe As VelnoMex.CPeriod, ByVal bOnlyThisTimeframe As Boolean) As Boolean
        Const sFUNCTION_NAME As String = "ContainsTimeframe"
        Dim sCurrentError As String = String.Empty
        Try
            Dim bRet As Boolean = False

            If nTimeframeFilter = enuTimeframeFilter.enuAll Then Return True

            For i As Integer = 0 To CriteriaRules.Count - 1
                Dim oRule As CCriteriaRule = CriteriaRules(i)
                Select Case nTimeframeFilter
                    Case enuTimeframeFilter.enuSpecific
                        If oRule.Timeframe.CompareTo(oTimeframe) = 0 Then
                            bRet = True
                        ElseIf bOnlyThisTimeframe Then
                            Return False
                        End If
                    Case enuTimeframeFilter.enuAllIntraday
                        If oRule.Timeframe.Periodicity <> enuPeriodicity.enuPeriodDaily AndAlso oRule.Timeframe.Periodicity <> enuPeriodicity.enuPeriodAll Then
                            bRet = True
                        ElseIf bOnlyThisTimeframe Then
                            Return False
                        End If
                    Case enuTimeframeFilter.enuAllEndOfDay
                        If oRule.Timeframe.Periodicity = enuPeriodicity.enuPeriodDaily OrElse oRule.Timeframe.Periodicity = enuPeriodicity.enuPeriodAll Then
                            bRet = True
                        ElseIf bOnlyThisTimeframe Then
                            Return False
                        End If
                End Select
            Next i

            Return bRet

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' True as soon as one rule uses the pre-market or post-market session.
    ''' </summary>
    Public Function HasPrePostMarketCriterias() As Boolean
        Const sFUNCTION_NAME As String = "HasPrePostMarketCriterias"
        Dim sCurrentError As String = String.Empty
        Try
            Dim oRule As CCriteriaRule

            For i As Integer = 0 To CriteriaRules.Count - 1
                oRule = CriteriaRules(i)

                If oRule.TradingSession = enuTradingSession.enuPostMarket OrElse oRule.TradingSession = enuTradingSession.enuPreMarket Then
                    Return True
                End If
            Next

            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' True only if every rule uses the pre-market or post-market session; with no rules the loop
    ''' never runs and the result is True.
    ''' </summary>
    Public Function HasOnlyPrePostMarketCriterias() As Boolean
        Const sFUNCTION_NAME As String = "HasOnlyPrePostMarketCriterias"
        Dim sCurrentError As String = String.Empty
        Try
            Dim oRule As CCriteriaRule

            For i As Integer = 0 To CriteriaRules.Count - 1
                oRule = CriteriaRules(i)

                If oRule.TradingSession <> enuTradingSession.enuPostMarket AndAlso oRule.TradingSession <> enuTradingSession.enuPreMarket Then
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Only rules with time-based timeframes are considered. While the result still has periodicity
    ''' -100, the first time-based rule is taken as is; after that a rule replaces it only when
    ''' CompareTo reports it smaller. With no time-based rules the freshly created CPeriod is
    ''' returned unchanged.
    ''' </summary>
    Public Function GetMinimumTimeframe() As VelnoMex.CPeriod
        Const sFUNCTION_NAME As String = "GetMinimumTimeframe"
        Dim sCurrentError As String = String.Empty
        Try
            Dim oMinTimeframe As New VelnoMex.CPeriod
            For i As Integer = 0 To CriteriaRules.Count - 1
                Dim oRule As CCriteriaRule = CriteriaRules(i)
                If oRule.Timeframe.TimeBased Then
                    If oMinTimeframe.Periodicity = CType(-100, enuPeriodicity) OrElse oRule.Timeframe.CompareTo(oMinTimeframe) < 0 Then
                        oMinTimeframe.Initialize(oRule.Timeframe.Periodicity, oRule.Timeframe.Compression, oRule.Timeframe.Periodicity, oRule.Timeframe.Compression, "")
                    End If
                End If
            Next
            Return oMinTimeframe

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' IsAnalyzed is set before IsAlwaysAnalyzed is cleared; clearing it does not reset IsAnalyzed,
    ''' so the list stays analyzed. The SQL clause selects symbols whose column for this list is
    ''' non-zero, which is what Evaluate writes, so ListID must already be set. A default sort rule
    ''' is attached as well.
    ''' </summary>
    Private Sub SetDefaultCustomListProperties()
        Me.IsAnalyzed = True
        Me.IsAlwaysAnalyzed = False

        Me.IsEditable = True
        Me.IsDeletable = True

        Me.IsQueryBased = False
        Me.BasedOn = "M"
        Me.IsViewable = True

        Me.ListType = enuListType.enuCustomList

        Me.Count = 0
        Me.Description = Me.ListName

        Me.Script = ""

        Me.UpdateInterval = 300
        Me.UpdatePeriodically = False

        Me.ParentListID = Me.ListID

        'SQL TEXT should query the list by join the symbols where the selected list field is true
        'this is done so that additional sql clauses can be added to the SQLText later
        Me.SQLText = String.Format("[{0}] <> 0", Me.ListShortName)

        SetDefaultSortProperties()

    End Sub

    ''' <summary>
    ''' Sets a technical-formula sort rule with the formula text shown, keeps the top 30 and sorts
    ''' descending. With it, HasSortCriteria becomes True, so SQLText starts filtering on
    ''' ScanSortValues for this list.
    ''' </summary>
    Public Sub SetDefaultSortProperties()
        Const sFUNCTION_NAME As String = "SetDefaultSortProperties"
        Dim sCurrentError As String = String.Empty
        Try
            Me.SortCriteria = New CCriteriaRule("AVG(C,10)*AVG(V,10)", "", enuCriteriaRuleType.enuTechnicalFormula)
            Me.TopSymbolsCount = 30
            Me.SortOrder = "DESC"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Query based and based on F, so Evaluate only counts matching active symbols and marks
    ''' nothing. The list cannot be edited, deleted, viewed or cloned.
    ''' </summary>
    Private Sub SetDefaultSystemListProperties()
        Me.IsAnalyzed = True
        Me.IsAlwaysAnalyzed = False

        Me.IsEditable = False
        Me.IsDeletable = False

        Me.IsQueryBased = True 'this list will contain all symbols

        Me.IsViewable = False

        Me.BasedOn = "F"

        Me.ListType = enuListType.enuSystemList

        Me.Count = 0
        Me.Description = Me.ListName
        Me.Script = ""

        Me.UpdateInterval = 300
        Me.UpdatePeriodically = False

        Me.ParentListID = Me.ListID

        Me.SQLText = String.Format("[{0}] <> 0", Me.ListShortName)

    End Sub

    ''' <summary>
    ''' The clause finds symbols whose StaticLists text contains the id between pipes: id 7 gives
    ''' "[StaticLists] Like '*|7|*'", which matches "|3|7|" but not "|17|". Based on U, so Evaluate
    ''' skips it; its symbols come from goOmniVestManager in GetSymbols.
    ''' </summary>
    Public Sub SetDefaultOmniVestListProperties()
        Const sFUNCTION_NAME As String = "SetDefaultOmniVestListProperties"
        Dim sCurrentError As String = String.Empty
        Try
            Me.IsAnalyzed = False
            Me.IsAlwaysAnalyzed = False

            Me.IsEditable = False
            Me.IsDeletable = False

            Me.IsQueryBased = True

            Me.IsViewable = False

            Me.BasedOn = "U"

            Me.ListType = enuListType.enuOmniVest

            Me.Count = 0
            Me.Description = Me.ListName
            Me.Script = ""

            Me.UpdateInterval = 300
            Me.UpdatePeriodically = False

            Me.ParentListID = Me.ListID

            Me.SQLText = String.Format("[StaticLists] Like '*|{0}|*'", SQLFixup(Me.ListID))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Sub

    Private Sub SetDefaultDalrizaListProperties()
        Me.IsAnalyzed = True
        Me.IsAlwaysAnalyzed = False

        Me.IsEditable = False
        Me.IsDeletable = False

        Me.IsQueryBased = False

        Me.IsViewable = True

        Me.BasedOn = "M"

        Me.ListType = enuListType.enuSystemList

        Me.Count = 0
        Me.Description = Me.ListName
        Me.Script = ""

        Me.UpdateInterval = 300
        Me.UpdatePeriodically = False

        Me.ParentListID = Me.ListID

        Me.SQLText = String.Format("[{0}] <> 0", Me.ListShortName)

    End Sub

    ''' <summary>
    ''' Uses the same pipe-delimited StaticLists clause as OmniVest lists. BasedOn U keeps Evaluate
    ''' from analyzing it; its symbols are read from the My Symbols file and rewritten by
    ''' UpdateSymbols.
    ''' </summary>
    Private Sub SetDefaultStaticListProperties()
        Me.IsAnalyzed = False
        Me.IsAlwaysAnalyzed = False

        Me.IsEditable = True
        Me.IsDeletable = True

        Me.IsQueryBased = True

        Me.IsViewable = False

        'Might be based on Leaders or Laggards, but can't be both
        Me.BasedOn = "U"

        Me.ListType = enuListType.enuStaticSymbolList

        Me.Count = 0
        Me.Description = Me.ListName
        Me.Script = ""

        Me.UpdateInterval = 300
        Me.UpdatePeriodically = False

        Me.ParentListID = Me.ListID

        Me.SQLText = String.Format("[StaticLists] Like '*|{0}|*'", SQLFixup(Me.ListID))
    End Sub


    ''' <summary>
    ''' Like a static list but not query based and based on G, which IsAnalyzable also rejects.
    ''' </summary>
    Private Sub SetDefaultGroupListProperties()
        Me.IsAnalyzed = False
        Me.IsAlwaysAnalyzed = False

        Me.IsEditable = True
        Me.IsDeletable = True

        Me.IsQueryBased = False

        Me.IsViewable = False

        'Might be based on Leaders or Laggards, but can't be both
        Me.BasedOn = "G"

        Me.ListType = enuListType.enuCustomGroup

        Me.Count = 0
        Me.Description = Me.ListName
        Me.Script = ""

        Me.UpdateInterval = 300
        Me.UpdatePeriodically = False

        Me.ParentListID = Me.ListID


        Me.SQLText = String.Format("[StaticLists] Like '*|{0}|*'", SQLFixup(Me.ListID))
    End Sub

    ''' <summary>
    ''' tResolved is first set to the reference symbol, so on failure the caller gets that copy and
    ''' False. On success the fields come from the symbol goDPMgr returns; with bTranslate, index
    ''' and fund results are passed through VendorSymbol. Evaluate passes one variable as both
    ''' tToResolve and tResolved; this works because tToResolve is a ByVal copy of the structure
    ''' taken before tResolved is written.
    ''' </summary>
    Public Shared Function ResolveSymbol(ByVal tToResolve As TypeSymbol, ByVal tRefSymbol As TypeSymbol, _
        ByRef tResolved As TypeSymbol, ByVal bTranslate As Boolean) As Boolean
        Const sFUNCTION_NAME As String = "ResolveSymbol"
        Dim sCurrentError As String = String.Empty
        Dim tNewSymbol As tSymbol
        Try

            tResolved = tRefSymbol
            If Not goDPMgr.ResolveSymbol(tToResolve.ToOTSymbol(), tRefSymbol.ToOTSymbol(), tNewSymbol) Then Return False
            tResolved.FromOTSymbol(tNewSymbol)
            If bTranslate AndAlso (tResolved.nType = enuSymbolType.enuSymbolTypeIndex Or tResolved.nType = enuSymbolType.enuSymbolTypeFund) Then
                tResolved.sSymbol = VendorSymbol(tResolved.sSymbol, tResolved.sSymbol, tResolved.sSymbol, tResolved.nType)
            End If
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Maps placeholder names, trimmed and upper-cased so " $index " works, onto a symbol derived
    ''' from the reference symbol: $INDEX picks $XAX, $COMPQ or $NYA from the exchange, while
    ''' $SECTOR, $GROUP and $SUBGROUP use the reference symbol's sector, group or subgroup as a
    ''' group-type symbol. Exchange names must match exactly. Any other name or exchange returns
    ''' False and leaves tResolved untouched.
    ''' </summary>
    Private Function ResolveSpecialSymbol(ByVal tToResolve As TypeSymbol, ByVal tRefSymbol As TypeSymbol, ByRef tResolved As TypeSymbol) As Boolean
        Dim bResolved As Boolean = True
        Dim tNewSymbol As TypeSymbol = tRefSymbol
        Select Case tToResolve.sSymbol.ToUpper.Trim
            Case "$INDEX"
                tNewSymbol.nType = enuSymbolType.enuSymbolTypeIndex
                Select Case tRefSymbol.sExchange
                    Case "AMEX"
                        tNewSymbol.sSymbol = "$XAX"
                    Case "NASDAQ", "NASDAQ-BB", "NASDAQ-OTC"
                        tNewSymbol.sSymbol = "$COMPQ"
                    Case "NYSE"
                        tNewSymbol.sSymbol = "$NYA"
                    Case Else
                        bResolved = False
                End Select
            Case "$SECTOR"
                tNewSymbol.sSymbol = tRefSymbol.sSector
                tNewSymbol.nType = enuSymbolType.enuSymbolTypeGroup
            Case "$GROUP"
                tNewSymbol.sSymbol = tRefSymbol.sGroup
                tNewSymbol.nType = enuSymbolType.enuSymbolTypeGroup
            Case "$SUBGROUP"
                tNewSymbol.sSymbol = tRefSymbol.sSubGroup
                tNewSymbol.nType = enuSymbolType.enuSymbolTypeGroup
            Case Else
                bResolved = False
        End Select
        If bResolved Then
            tResolved = tNewSymbol
            Return True
        Else
            Return False
        End If
    End Function

    Private Function SetAttributeAtDatabase(ByVal sNewValue As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Only the three fundamental range types on the fields CLOSE, HIGH, LOW, OPEN or VOLUME, in
    ''' any case, count as quote based. Array.BinarySearch needs a sorted array, so names added to
    ''' saTypical must keep alphabetical order or lookups can miss.
    ''' </summary>
    Public Function IsQuoteBasedRule(ByVal oRule As CCriteriaRule) As Boolean
        Const sFUNCTION_NAME As String = "IsQuoteBasedRule"
        Dim sCurrentError As String = String.Empty
        Try
            Dim saTypical() As String = {"CLOSE", "HIGH", "LOW", "OPEN", "VOLUME"}
            Dim nIndex As Integer
            If (oRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeBoth Or oRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeUpperOnly _
                        Or oRule.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeLowerOnly) Then
                nIndex = Array.BinarySearch(saTypical, oRule.FieldShortName.ToUpper())
                Return nIndex >= 0
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function

    ''' <summary>
    ''' Turns a quote-based range rule into formula text. With percentages, both bounds are mapped
    ''' through the field's data points from goSymbolListManager; otherwise they are converted as
    ''' numbers. Field CLOSE with bounds 10 and 20 gives "CLOSE &gt;= 10 And CLOSE &lt;= 20";
    ''' one-sided rules keep one comparison. Other rule types throw, and Compile calls this only for
    ''' rules IsQuoteBasedRule accepts.
    ''' </summary>
    Public Function BuildQuoteRuleFormula(ByVal oRule As CCriteriaRule) As String
        Const sFUNCTION_NAME As String = "BuildQuoteRuleFormula"
        Dim sCurrentError As String = String.Empty
        Dim adBreakPoints() As Double ' to hold the breakpoints of the legend items
        Try
            Dim dLowerValue As Double
            Dim dUpperValue As Double

            If oRule.IsUsingPercentage Then
                With goSymbolListManager
                    .GetFieldDataPoints(adBreakPoints, oRule.FieldShortName)
                    dUpperValue = .GetDataPointValue(adBreakPoints, oRule.UpperValue)
                    dLowerValue = .GetDataPointValue(adBreakPoints, oRule.LowerValue)
                End With
            Else
                dUpperValue = Convert.ToDouble(oRule.UpperValue)
                dLowerValue = Convert.ToDouble(oRule.LowerValue)
            End If

            Select Case oRule.CriteriaRuleType
                Case enuCriteriaRuleType.enuFundamentalRangeBoth
                    Return oRule.FieldShortName & " >= " & NumericToUS(dLowerValue) & " And " & oRule.FieldShortName & " <= " & NumericToUS(dUpperValue)
                Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly
                    Return oRule.FieldShortName & " <= " & NumericToUS(dUpperValue)
                Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly
                    Return oRule.FieldShortName & " >= " & NumericToUS(dLowerValue)
                Case Else
                    Throw New ApplicationException("Can't build a technical formula for other criteria than fundamental range.")
            End Select

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
        End Try
    End Function
End Class
