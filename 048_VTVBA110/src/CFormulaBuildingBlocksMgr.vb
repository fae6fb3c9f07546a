Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports Editor
Imports VelnoMex

''' <summary>
''' Singleton catalogue of formula building blocks. mcolCategories maps a category name to a
''' SortedList of blocks keyed by short name. The "All" category holds every block, and each block
''' is also stored, as the same object, in its own category's list. Short names are unique across
''' the whole catalogue because AddBlock checks only the "All" list. Initialize must run before
''' blocks are added or looked up, since "All" only exists after it.
''' </summary>
Public Class CFormulaBuildingBlocksMgr

    '********************************************************************************************************
    '*Execeptions for making blocks
    '********************************************************************************************************
    Public Const ALL_CATEGORY As String = "All"


    '********************************************************************************************************
    '********************************************************************************************************
    Private Enum enumClassType
        CMovingAverageEnvelope
        CMovingAverateAdaptive
        CStandardErrorbands
    End Enum

    '********************************************************************************************************
    '*Properties
    '********************************************************************************************************
    Private Shared moFormulaBuildingBlocks As CFormulaBuildingBlocksMgr
    ''' <summary>
    ''' Created on the first GetInstance call and kept for the lifetime of the class.
    ''' </summary>
    Private Shared moTextEditorControl As TextEditorControl
    ''' <summary>
    ''' Shared keyword list from the editor, replaced on every GetInstance call.
    ''' AddLanguageKeywords, GetShortName and GetClassNameFromShortName read it, so GetInstance must
    ''' have run first; obtaining an instance ensures that.
    ''' </summary>
    Private Shared mcolVBAAttributeList As SortedList
    ''' <summary>
    ''' Created here so Categories and GetBlockCollection can be called before Initialize; until
    ''' then there are no categories. The 10 is only the starting capacity.
    ''' </summary>
    Private mcolCategories As SortedList = New SortedList(10)
    ''' <summary>
    ''' Read only by IsIgnoreClassNames, which callers use to test a class name against this list.
    ''' </summary>
    Private masIgnorsClassNames() As String = {"CEquityCurve", "CPivotPoints", _
                                               "CPointAndFigure", "CVotedSignalsInd", _
                                               "CDSRInd", "CDARInd", "CDANInd", "CGMMAInd"}
    ''' <summary>
    ''' Class names that IsSpecialCase translates into formula text. Matching ignores case,
    ''' surrounding spaces and any namespace prefix. A name added here also needs a Case in
    ''' GetShortNameAndParamsArray and GetRightFullName, otherwise its translation comes back empty.
    ''' </summary>
    Private masSpecialsClassNames() As String = {"CHighestVolume", _
                                                 "CLinearRegressionMA", _
                                                 "CVolumeMA", _
                                                 "CVolumeROC", _
                                                 "CGapCounter", _
                                                 "CIndMovingAverageOfRSIIndicator"}
    ''' <summary>
    ''' Classes whose final parameter is left out of the default parameter string built by
    ''' BuildDefaultParametersString.
    ''' </summary>
    Private masIgnoreLastParam() As String = {"CShiftedMA", _
                                              "CMoneyZone", _
                                              "CValueLine", _
                                              "CVolumeAtPrice", _
                                              "CVolumeHeatIndicator", _
                                              "CIntrinsicTrendIndLine", _
                                              "CMarketStrength"}

    ''' <summary>
    ''' Set True by Initialize and never cleared.
    ''' </summary>
    Private mbIsInitialized As Boolean
    Private WithEvents moNamedFormulaMgr As CNamedFormulaMgr

    '********************************************************************************************************
    '*Properties
    '********************************************************************************************************
    Public ReadOnly Property IsInitialized() As Boolean
        Get
            Dim sNativeError As String = String.Empty

            Try

                'get the data
                IsInitialized = mbIsInitialized

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                ' Reached only when FilterNativeException returns True for the exception;
                ' otherwise it propagates to the caller. The filter runs before the stack unwinds,
                ' which is when the native exception pointers can still be read. After logging,
                ' the member returns its default value, here False.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Categories() As String()
        Get
            Dim sNativeError As String = String.Empty
            Dim sCategories() As String
            Dim i As Integer

            Try
                ' With no categories, as before Initialize, this gives a zero-length array. Keys
                ' come out in the list's sort order, not the order in which the categories were
                ' added.
                ReDim sCategories(mcolCategories.Count - 1)

                For i = 0 To mcolCategories.Count - 1
                    sCategories(i) = mcolCategories.GetKey(i)
                Next

                'add them to the output array
                Categories = sCategories

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                ' On a handled error Categories returns Nothing, not an empty array.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
    End Property

    '********************************************************************************************************
    '********************************************************************************************************
    Private Sub New()

    End Sub

    '********************************************************************************************************
    '********************************************************************************************************
    Public Shared Function GetInstance() As CFormulaBuildingBlocksMgr
        '*Purpose:       Returns an instance of the class

        Dim sNativeError As String = String.Empty

        ' The editor control is built only once, but the attribute list is reloaded on every call.
        ' Blocks already in the catalogue are not rebuilt until Initialize runs again.
        Try

            'first time
            If moFormulaBuildingBlocks Is Nothing Then
                'create a new dataserver object
                moFormulaBuildingBlocks = New CFormulaBuildingBlocksMgr

                'create the control needed to read the dictionary
                moTextEditorControl = New Editor.TextEditorControl(False, AppPath, msLanguageDll)
            End If

            'load the attribute list
            mcolVBAAttributeList = TextEditorControl.GetAttributeList()

            'get the object
            GetInstance = moFormulaBuildingBlocks

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ' On a handled error GetInstance returns Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '*Called by the insert menu
    '********************************************************************************************************
    Public Sub Initialize()

        Dim sNativeError As String = String.Empty

        Try

            'initialize the default behavior
            Initialize(True, True, True, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '********************************************************************************************************
    '********************************************************************************************************
    Public Sub Initialize(ByVal bAddOperators As Boolean, _
                          ByVal bAddLanguageKeywords As Boolean, _
                          ByVal bAddPriceData As Boolean, _
                          ByVal bAddNamedFormulas As Boolean)

        ' Rebuilds the catalogue from scratch. mcolCategories is replaced, so blocks added earlier
        ' through AddBuildingBlock(s) are dropped. "All" must exist first because AddBlock reads
        ' the "All" list before adding anything. The groups are then added in a fixed order, and
        ' the first block to claim a short name wins; later blocks with the same short name are
        ' skipped without notice. For example, a keyword whose qualified short name is "C" would
        ' keep the price entry "C" out, and a criteria formula named "C" is never added.
        Dim sNativeError As String = String.Empty

        ' If an Add step throws and the filter accepts it, the remaining steps are skipped and
        ' mbIsInitialized keeps its earlier value.
        Try

            'create the category list (a little larger than needed)
            mcolCategories = New SortedList(10)

            'add a default "All" category
            Call AddCategory(ALL_CATEGORY)

            'now add each special attribute
            If bAddOperators Then AddOperators()

            'now add the language keywords
            If bAddLanguageKeywords Then AddLanguageKeywords()

            'add the price data entries
            If bAddPriceData Then AddPriceData()

            'add the named formula entries
            If bAddNamedFormulas Then AddNamedFormulas()

            'set properties
            mbIsInitialized = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function AddCategory(ByVal sCategoryName As String) As Boolean
        '*Purpose:       Creates a new block object
        '*Parameters:    sCategoryName - Category Name
        '*Returns:       True if added, false if already exists

        'check the category
        If mcolCategories.ContainsKey(sCategoryName) Then
            'set return
            AddCategory = False
        Else
            'add it
            mcolCategories.Add(sCategoryName, New SortedList(10))
            'set return
            AddCategory = True
        End If
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function AddBlock(ByVal oBuildingBlock As CFormulaBuildingBlock) As Boolean
        '*Purpose:       Added a new block to the collection
        '*Parameters:    oBuildingBlock - the new item
        '*Returns:       True if added, false if already exists

        Dim colBlocks As SortedList

        'get the block collection
        colBlocks = GetBlockCollection(ALL_CATEGORY)

        'make sure the category exists
        Call AddCategory(oBuildingBlock.Category)

        'check the name
        If Not colBlocks.ContainsKey(oBuildingBlock.ShortName) Then
            'add it
            colBlocks.Add(oBuildingBlock.ShortName, oBuildingBlock)

            'add to appropriate category
            Call GetBlockCollection(oBuildingBlock.Category).Add(oBuildingBlock.ShortName, oBuildingBlock)
        Else
            'error
            Return False
        End If

        'success
        Return True
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function GetBlock(ByVal sBlockName As String) As CFormulaBuildingBlock
        '*Purpose:       Gets the block object from the collection
        '*Parameters:    sBlockName - the short name to look for

        Dim sNativeError As String = String.Empty
        Dim colBlocks As SortedList

        ' Matches the short name as a key of the "All" list; long names are not searched here.
        Try

            'get the block collection
            colBlocks = GetBlockCollection(ALL_CATEGORY)

            'check the name
            If colBlocks.ContainsKey(sBlockName) Then
                'get it
                GetBlock = colBlocks.Item(sBlockName)
            Else
                'error
                GetBlock = Nothing
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ' On a handled error GetBlock returns Nothing, the same as for an unknown name.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function ShortNameExists(ByVal sCheckName As String, ByVal bExcludeCriteriaLibrary As Boolean, ByRef sExistsInCategory As String) As Boolean
        '*Purpose:       Checks if a short-name already exists
        '*Parameters:    sCheckName - name to check

        Dim sNativeError As String = String.Empty
        Dim colBlocks As SortedList
        Dim oFormulaBlock As CFormulaBuildingBlock

        ' sExistsInCategory is written whenever the name is found, even when the Criteria Library
        ' exclusion then returns False, so callers should read it only after a True result.
        Try

            'get the block collection
            colBlocks = GetBlockCollection(ALL_CATEGORY)

            'check the name
            If colBlocks.ContainsKey(sCheckName) Then
                'get the item
                oFormulaBlock = CType(colBlocks.Item(sCheckName), CFormulaBuildingBlock)
                sExistsInCategory = oFormulaBlock.Category

                'ignore the crit lib
                If bExcludeCriteriaLibrary Then
                    ' This literal must match the category used in AddNamedFormulas. It is not
                    ' passed through TL, so the comparison does not depend on the user's language.
                    If sExistsInCategory = "Criteria Library" Then
                        Return False
                    End If
                End If

                'error
                Return True
            Else
                'error
                Return False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function LongNameExists(ByVal sCheckName As String, ByVal bExcludeCriteriaLibrary As Boolean, ByRef sExistsInCategory As String) As Boolean
        '*Purpose:       Checks if a long-name already exists
        '*Parameters:    sCheckName - name to check

        Dim sNativeError As String = String.Empty
        Dim colBlocks As SortedList
        Dim oFormulaBlock As CFormulaBuildingBlock
        Dim i As Integer

        ' Unlike ShortNameExists, this ignores case and scans every block, so its cost grows with
        ' the catalogue. For example, "close" matches the price block whose long name is "Close".
        Try

            'get the block collection
            colBlocks = GetBlockCollection(ALL_CATEGORY)

            'check the name
            For i = 0 To colBlocks.Count - 1
                'get the item
                oFormulaBlock = CType(colBlocks.GetByIndex(i), CFormulaBuildingBlock)

                'exists
                If String.Compare(oFormulaBlock.LongName, sCheckName, True) = 0 Then
                    'get category
                    sExistsInCategory = oFormulaBlock.Category

                    'ignore the crit lib
                    If bExcludeCriteriaLibrary Then
                        If sExistsInCategory = "Criteria Library" Then Return False
                    End If

                    'error
                    Return True
                End If
            Next

            'not found
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function NameExists(ByVal sCheckName As String, ByVal bExcludeCriteriaLibrary As Boolean, ByRef sExistsInCategory As String) As Boolean
        '*Purpose:       Checks if a name already exists
        '*Parameters:    sCheckName - name to check

        Dim sNativeError As String = String.Empty

        ' The short name is tried first. When it is not found, or is excluded as a criteria
        ' formula, the long names are checked. sExistsInCategory then holds the category of the
        ' last match found and may be set even when the result is False. If neither matches, or a
        ' handled error occurs, the result is False.
        Try

            'first check the short name
            If ShortNameExists(sCheckName, bExcludeCriteriaLibrary, sExistsInCategory) Then
                Return True
            End If

            'then check the long name
            If LongNameExists(sCheckName, bExcludeCriteriaLibrary, sExistsInCategory) Then
                Return True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function GetBlockCollection(ByVal sCategoryName As String) As SortedList
        '*Purpose:       Gets the block list by name

        Dim sNativeError As String = String.Empty

        Try

            ' Returns the live list, not a copy. Adding to or removing from it changes the
            ' catalogue directly and skips the duplicate check in AddBlock. Unknown categories
            ' give Nothing, so callers must check before use.
            If mcolCategories.ContainsKey(sCategoryName) Then
                Return CType(mcolCategories.Item(sCategoryName), SortedList)
            Else
                Return Nothing
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function CreateNewBlock(ByVal sCategory As String, _
                                    ByVal sLongName As String, _
                                    ByVal sShortName As String, _
                                    ByVal sLongFormula As String, _
                                    ByVal sShortFormula As String, _
                                    ByVal enuLongOrShort As Editor.CProperty.enuLongsShorts, _
                                    ByVal sDefaultParams As String, _
                                    ByVal sDataParams As String, _
                                    ByVal bUseShortnameOnly As Boolean, _
                                    ByVal sCodeBehind As String, _
                                    ByVal enuMemberType As MemberTypes) As CFormulaBuildingBlock
        '*Purpose:       Creates a new block object
        '*Parameters:    sCategory - Category Name
        '*               sShortName - Short name of symbol
        '*               sLongName - long name of symbol. if present
        '*               sDefaultParams - Comma seperated default parameters
        '*               sDataParams - Comma seperated input data parameters
        '*Returns:       A new CFormulaBuildingBlock object

        Dim oBB As CFormulaBuildingBlock

        ' The argument order here puts the long name before the short name.
        oBB = New CFormulaBuildingBlock(sCategory, _
                                        sLongName, _
                                        sShortName, _
                                        sLongFormula, _
                                        sShortFormula, _
                                        enuLongOrShort, _
                                        sDefaultParams, _
                                        sDataParams, _
                                        bUseShortnameOnly, _
                                        sCodeBehind, _
                                        enuMemberType)

        'return
        Return oBB
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Sub AddPriceData()
        '*Purpose:       Adds the price data category

        Dim sNativeError As String = String.Empty

        Try

            ' These single letters are the same price fields that GetInputData and the translated
            ' formulas, such as "SMA(V, 20)", refer to, so keep them in step.
            Call AddBlock(CreateNewBlock("Pricing Data", "Open", "O", "Open", "O", Editor.CProperty.enuLongsShorts.eBoth, "", "", False, "", Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock("Pricing Data", "High", "H", "High", "H", Editor.CProperty.enuLongsShorts.eBoth, "", "", False, "", Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock("Pricing Data", "Low", "L", "Low", "L", Editor.CProperty.enuLongsShorts.eBoth, "", "", False, "", Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock("Pricing Data", "Close", "C", "Close", "C", Editor.CProperty.enuLongsShorts.eBoth, "", "", False, "", Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock("Pricing Data", "Volume", "V", "Volume", "V", Editor.CProperty.enuLongsShorts.eBoth, "", "", False, "", Reflection.MemberTypes.Field))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '********************************************************************************************************
    '********************************************************************************************************
    Public Sub AddOperators()
        '*Purpose:       Adds the operators category

        Dim sNativeError As String = String.Empty
        ' These names are kept in English and not passed through TL, unlike the keyword
        ' categories. The symbols are the short names, so they claim keys such as "+", "AND" and
        ' "<=" before any keyword or criteria formula can.
        Dim sCategory As String = "Operators"

        Try

            'LEAVE THIS ENGISH
            Call AddBlock(CreateNewBlock(sCategory, "Add", "+", "+", "+", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Subtract", "-", "-", "-", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Multiply", "*", "*", "*", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Divide", "/", "/", "/", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "AND (Connector)", "AND", "AND", "AND", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "OR (Connector)", "OR", "OR", "OR", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Greater Than", ">", ">", ">", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Greater Than Or Equal", ">=", ">=", ">=", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Equals", "=", "=", "=", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Less Than Or Equal", "<=", "<=", "<=", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))
            Call AddBlock(CreateNewBlock(sCategory, "Less Than", "<", "<", "<", Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", System.Reflection.MemberTypes.Field))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '********************************************************************************************************
    '********************************************************************************************************
    Public Sub AddLanguageKeywords()
        '*Purpose:       Adds the operators category

        Dim sNativeError As String = String.Empty

        ' An empty filter adds keywords of every category.
        Try

            'add no filter
            Call AddLanguageKeywords("")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '********************************************************************************************************
    '********************************************************************************************************
    Public Sub AddLanguageKeywords(ByVal sCategory As String)
        '*Purpose:       Adds the operators category

        Dim sNativeError As String = String.Empty
        Dim bAddSymbol As Boolean
        Dim bFundamental As Boolean
        Dim oBuildingBlock As CFormulaBuildingBlock
        Dim oKeyWordProperty As TextEditorControl.KeywordProperty
        Dim sNewCategory As String
        Dim i As Integer

        Try

            'loop thru the keywords (ignores trading, special or markets)
            For i = 0 To mcolVBAAttributeList.Count - 1
                ' The filter below compares the keyword's raw category, not the translated one,
                ' and ignores case.
                oKeyWordProperty = mcolVBAAttributeList.GetByIndex(i)

                'is this the one we want?
                If sCategory.Length = 0 OrElse StrComp(oKeyWordProperty.sCategory, sCategory, CompareMethod.Text) = 0 Then
                    'check the parameters
                    bAddSymbol = True
                    ' Fundamentals are the only keywords passed with bUseShortnameOnly set; the
                    ' flag is reset for every keyword.
                    bFundamental = False

                    'convert to the user friendly name
                    Select Case oKeyWordProperty.sCategory
                        Case "Math" : sNewCategory = TL("Math Functions")
                        Case "Indicator" : sNewCategory = TL("Indicators")
                        Case "Plugins"
                            sNewCategory = TL("Plugins")
                            ' A plugin is listed only when its class can be created through
                            ' gdelCreatePlottable.
                            bAddSymbol = gdelCreatePlottable(oKeyWordProperty.sClassName) IsNot Nothing
                        Case "SDK" : sNewCategory = TL("SDK")
                        Case "Fundamentals"
                            bFundamental = True
                            sNewCategory = TL("Fundamentals")
                        ' Categories not listed above keep their raw name without translation; a
                        ' keyword with an empty category is never added.
                        Case Else : sNewCategory = oKeyWordProperty.sCategory
                    End Select

                    'add it to the list of possible buildling blocks
                    If bAddSymbol AndAlso sNewCategory.Length > 0 Then
                        ' The qualified names serve as both the displayed names and the formula
                        ' text. When gdelCreatePlottable is set, the default parameters are built
                        ' by creating the keyword's class once here. enuExcludedUserTypes is not a
                        ' constructor argument, so it is copied afterwards;
                        ' IsCategoryAvailableForUserType relies on it.
                        oBuildingBlock = CreateNewBlock(sNewCategory, _
                                                        oKeyWordProperty.sQualifiedLongName, _
                                                        oKeyWordProperty.sQualifiedShortName, _
                                                        oKeyWordProperty.sQualifiedLongName, _
                                                        oKeyWordProperty.sQualifiedShortName, _
                                                        oKeyWordProperty.enuLongOrShort, _
                                                        GetDefaultParams(oKeyWordProperty.sClassName, oKeyWordProperty.sParams), _
                                                        oKeyWordProperty.sData, _
                                                        bFundamental, _
                                                        "", _
                                                        oKeyWordProperty.enuMemberType)

                        'add the usertype settings
                        oBuildingBlock.enuExcludedUserTypes = oKeyWordProperty.enuExcludedUserTypes

                        'add it
                        Call AddBlock(oBuildingBlock)
                    End If
                End If
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    '********************************************************************************************************
    '********************************************************************************************************
    Private Sub AddNamedFormulas()
        '*Purpose:       Adds the criteria library

        Dim oNamedFormulas As SortedList
        Dim i As Integer
        Dim oNamedFormula As CNamedFormula
        Dim oBuildingBlock As CFormulaBuildingBlock
        ' Kept untranslated because ShortNameExists and LongNameExists compare against this exact
        ' text.
        Dim sCategory As String

        'set the category
        sCategory = "Criteria Library"

        'get the named formula mgr
        moNamedFormulaMgr = CNamedFormulaMgr.GetInstance()

        'initialize it
        Call moNamedFormulaMgr.Initialize()

        '*Load in all the formulas
        oNamedFormulas = moNamedFormulaMgr.TechnicalFormulaCollection

        ' Every formula becomes a block whose names and formula text all equal FormulaName, with
        ' FormulaText as the code behind. Formulas are added last, so one whose name matches an
        ' operator, keyword or price short name is dropped. With no formulas nothing is added.
        ' This method has no handler of its own, so errors go to the caller.
        For i = 0 To oNamedFormulas.Count - 1
            'get item
            oNamedFormula = CType(oNamedFormulas.GetByIndex(i), CNamedFormula)

            'make the new block
            oBuildingBlock = CreateNewBlock(sCategory, _
                                            oNamedFormula.FormulaName, _
                                            oNamedFormula.FormulaName, _
                                            oNamedFormula.FormulaName, _
                                            oNamedFormula.FormulaName, _
                                            Editor.CProperty.enuLongsShorts.eBoth, _
                                            "", _
                                            "", _
                                            False, _
                                            oNamedFormula.FormulaText, _
                                            MemberTypes.Method)
            'add it
            Call AddBlock(oBuildingBlock)
        Next

        'clean up
        oNamedFormulas = Nothing
    End Sub

    '********************************************************************************************************
    '*Adds a new buiding block
    '********************************************************************************************************
    Public Function AddBuildingBlock(ByRef oFormulaBuildingBlock As CFormulaBuildingBlock) As Boolean
        '*Purpose:       Added a new block to the collection
        '*Parameters:    oFormulaBuildingBlock - the new item
        '*Returns:       True if added, false if already exists

        Dim sNativeError As String = String.Empty

        ' Returns False when another block already uses this short name in any category. The
        ' block's category is created before that check, so a rejected block can leave an empty
        ' category behind. A handled error also gives False.
        Try

            'add it
            Return AddBlock(oFormulaBuildingBlock)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function AddBuildingBlocks(ByRef colFormulaBuildingBlocks As SortedList) As Boolean
        '*Purpose:       Added a new block to the collection
        '*Parameters:    oFormulaBuildingBlock - the new item
        '*Returns:       True if added, false if already exists

        Dim sNativeError As String = String.Empty
        Dim bErrorOnAdd As Boolean
        Dim i As Integer

        ' Not all-or-nothing: every acceptable block is added even if another one is rejected, and
        ' False only reports that at least one short name was already taken. Entries that are not
        ' CFormulaBuildingBlock are skipped without affecting the result. The list's own keys are
        ' ignored in favour of each block's short name. A Nothing or empty list returns True.
        Try

            'check input
            If colFormulaBuildingBlocks IsNot Nothing AndAlso colFormulaBuildingBlocks.Count > 0 Then
                For i = 0 To colFormulaBuildingBlocks.Count - 1
                    'add if valid
                    If TypeOf colFormulaBuildingBlocks.GetByIndex(i) Is CFormulaBuildingBlock Then
                        If AddBlock(CType(colFormulaBuildingBlocks.GetByIndex(i), CFormulaBuildingBlock)) = False Then
                            'error on add
                            bErrorOnAdd = True
                        End If
                    End If
                Next
            End If

            'success
            Return Not bErrorOnAdd

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function
    Private Function GetLongName(ByVal sShortName As String) As String
        'check for a differnt name
        GetLongName = TextEditorControl.GetOtherName(sShortName, True)

        'if nothing then use the first one
        If GetLongName.Length = 0 Then GetLongName = sShortName
    End Function
    '********************************************************************************************************
    '*
    '********************************************************************************************************

    Private Function GetDefaultParams(ByVal sClassName As String, ByVal sParams As String) As String
        Dim bIgnoreLastParam As Boolean
        Dim sDefaultParams As String = ""

        'get the params
        GetDefaultParams = ""

        'check if classname was passed in, otherwise we don't have default
        'parameters
        If sClassName.Length > 0 Then
            ' For classes in masIgnoreLastParam the last default is dropped. The result is the
            ' class defaults followed by sParams, joined by a comma: defaults "14,3" and sParams
            ' "C" give "14,3,C". Without a class name only sParams is returned.
            bIgnoreLastParam = IsIgnoreLastParam(sClassName)
            sDefaultParams += BuildDefaultParametersString(sClassName, bIgnoreLastParam)
        End If

        'add defaults
        If GetDefaultParams.Length > 0 AndAlso sDefaultParams.Length > 0 Then GetDefaultParams += ","
        If sDefaultParams.Length > 0 Then GetDefaultParams += sDefaultParams

        'add fixed
        If GetDefaultParams.Length > 0 AndAlso sParams.Length > 0 Then GetDefaultParams += ","
        If sParams.Length > 0 Then GetDefaultParams += sParams
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Shared Function BuildDefaultParametersString(ByVal sClassName As String, ByVal bIgnoreLast As Boolean) As String
        '*Purpose: create the string

        Dim oPlottable As CPlottableBase
        ' Each parameter's fixed value is written in order, separated by commas. String constants
        ' are wrapped in double quotes, so values 20, 2 and a string constant X give 20,2,"X".
        ' With bIgnoreLast only the final parameter is skipped, so 10, 3, 5 give 10,3, and a class
        ' whose only parameter is skipped adds no defaults.
        Dim sDefaultParamStr As String
        Dim i As Integer

        'get the object
        If gdelCreatePlottable Is Nothing Then
            Return ("")
        End If

        oPlottable = gdelCreatePlottable.Invoke(sClassName)

        'if no defaults then exit
        If oPlottable.NumParameters = 0 Then
            Return ("")
        End If

        'loop thru each parameter, skipping hidden ones (does range check)
        For i = 0 To oPlottable.NumParameters - 1
            'ignore the last one?
            If i <> oPlottable.NumParameters - 1 OrElse bIgnoreLast = False Then
                'append the , between params
                If i > 0 Then sDefaultParamStr += ","

                'write the default value
                If oPlottable.ParameterType(i) = enuParamType.enuParamTypeString Then
                    'include quotes
                    sDefaultParamStr += """" & oPlottable.ParameterFixedValueString(i) & """"
                Else
                    'write the default value
                    sDefaultParamStr += oPlottable.ParameterFixedValue(i).ToString()
                End If
            End If
        Next

        'return the developed string
        Return (sDefaultParamStr)
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function GetClassNameFromShortName(ByVal sShortName As String) As String
        '*Purpose: returns the class name of a keyword short name

        Dim oKeyword As TextEditorControl.KeywordProperty

        'check short name
        If mcolVBAAttributeList.ContainsKey(sShortName) Then
            'get properties
            oKeyword = mcolVBAAttributeList.Item(sShortName)

            'return classname
            Return oKeyword.sClassName
        Else
            Return ""
        End If

    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function GetShortNameFromClassName(ByVal sClassName As String, ByVal afParams() As Single, ByRef bFullName As Boolean, ByVal bLong As Boolean) As String
        '*Purpose: converts a client formula symbol/expression to the equivalent SENTINEL formula

        Dim sNativeError As String = String.Empty
        Dim sShortName As String = ""
        Dim sKey As String

        ' Only the last dotted segment is used for the special-case test, but GetShortName
        ' receives the full name. There the name must match the keyword's class name as written in
        ' the editor's list, apart from case and surrounding spaces. For special classes the
        ' values become formula text: CVolumeMA with {20} gives "SMA(V, 20)", and
        ' CLinearRegressionMA with {14, 5} gives "SMA(LinearRegressionCurve(14), 5)". afParams
        ' must then hold as many values as the formula uses. bFullName is only written for special
        ' classes, so callers must set it before the call.
        Try

            'first try the key based
            sKey = sClassName
            If sClassName.LastIndexOf(".") >= 0 Then sKey = sClassName.Substring(sClassName.LastIndexOf(".") + 1)
            If IsSpecialCase(sKey, sShortName, afParams, bFullName) Then Return sShortName

            'get from scrolled
            sShortName = GetShortName(sClassName, bLong)
            Return sShortName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function GetShortNameFromClassName(ByVal sClassName As String, ByVal bLong As Boolean, ByRef bFullName As Boolean, ByVal asParamNames() As String) As String
        '*Purpose: converts a client formula symbol/expression to the equivalent SENTINEL formula

        Dim sNativeError As String = String.Empty
        Dim sShortName As String = ""
        Dim sKey As String

        ' Same as the overload above, but the special-case formulas are filled with parameter
        ' names. CVolumeMA with {"Periods"} gives "SMA(V, Periods)", and a Nothing array gives
        ' placeholder names.
        Try

            'first try the key based
            sKey = sClassName
            If sClassName.LastIndexOf(".") >= 0 Then sKey = sClassName.Substring(sClassName.LastIndexOf(".") + 1)
            If IsSpecialCase(sKey, sShortName, asParamNames, bFullName) Then Return sShortName

            'get from scrolled
            sShortName = GetShortName(sClassName, bLong)
            Return sShortName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function
    '********************************************************************************************************
    '********************************************************************************************************
    Private Function GetShortName(ByVal sClassName As String, ByVal bLong As Boolean) As String
        '*Purpose: converts a client formula symbol/expression to the equivalent SENTINEL formula

        Dim oKeyword As TextEditorControl.KeywordProperty
        Dim nLoop1 As Integer
        Dim eShortName As Editor.CProperty.enuLongsShorts
        Dim sShortName As String

        'defaults
        sShortName = ""
        ' eBoth entries serve both lengths, but an entry for exactly the requested length is
        ' preferred.
        If bLong Then
            eShortName = Editor.CProperty.enuLongsShorts.eLong
        Else
            eShortName = Editor.CProperty.enuLongsShorts.eShort
        End If

        'now check with full parameters
        For nLoop1 = 0 To mcolVBAAttributeList.Count - 1
            oKeyword = mcolVBAAttributeList.GetByIndex(nLoop1)

            ' A match for exactly the requested length returns at once. Otherwise the last eBoth
            ' match seen is kept. The plain sShortName is returned, not the qualified one,
            ' whatever bLong is, and "" when the class is not found.
            If String.Compare(oKeyword.sClassName.Trim, sClassName.Trim, True) = 0 Then
                If oKeyword.enuLongOrShort = Editor.CProperty.enuLongsShorts.eBoth Then
                    sShortName = oKeyword.sShortName
                ElseIf oKeyword.enuLongOrShort = eShortName Then
                    'found a match
                    Return oKeyword.sShortName
                End If
            End If
        Next nLoop1

        'if here then return the default
        Return sShortName
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function IsIgnoreClassNames(ByVal sClassName As String) As Boolean
        Dim sNativeError As String = String.Empty
        Dim i As Integer

        ' Matching ignores case, surrounding spaces and any namespace prefix, so "Ns.CPivotPoints
        ' " matches. A handled error gives False.
        Try

            'first extract the class name from the Qualified name
            If sClassName.LastIndexOf(".") >= 0 Then sClassName = sClassName.Substring(sClassName.LastIndexOf(".") + 1)

            ' Does the name exist in the list?
            For i = 0 To masIgnorsClassNames.Length - 1
                ' Return the parameter type if the name exists in the list
                If StrComp(sClassName.Trim, masIgnorsClassNames(i).Trim, CompareMethod.Text) = 0 Then
                    Return True
                End If
            Next i

            ' Return false (no results)
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function IsSpecialCase(ByVal sClassName As String, ByRef IndiFullName As String, ByVal asParamNames() As String, ByRef bFullName As Boolean) As Boolean
        '*Purpose: return true if the indicator is a special case
        '*         return false if not

        Dim nloop1 As Integer

        'Is the class name a special case
        For nloop1 = 0 To masSpecialsClassNames.Length - 1
            'Return true if we found the class name in the Specials array
            If StrComp(sClassName.Trim(), masSpecialsClassNames(nloop1).Trim(), CompareMethod.Text) = 0 Then
                ' IndiFullName receives the translation, and True is returned even when that
                ' translation is empty.
                IndiFullName = GetRightFullName(sClassName, asParamNames, bFullName)
                Return True
            End If
        Next

        'Return false, if the class name is not a special case
        Return False
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function IsSpecialCase(ByVal sClassName As String, _
                                   ByRef sFullName As String, _
                                   ByVal afParams() As Single, _
                                   ByRef bFullName As Boolean) As Boolean
        '*Purpose: returns True - if indicator needs to be translated
        '*                False - if indicator does not need to be translated

        Dim nloop1 As Integer

        'Is the class name a special case?
        For nloop1 = 0 To masSpecialsClassNames.Length - 1
            'Return true if we found the class name in the Specials array
            If StrComp(sClassName.Trim, masSpecialsClassNames(nloop1).Trim, CompareMethod.Text) = 0 Then
                'get the array if exercises (returns "sFullName" as well)
                sFullName = GetShortNameAndParamsArray(sClassName, afParams, bFullName)
                'success
                Return True
            End If
        Next

        'Return false, if the class name is not a special case
        Return False
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function IsIgnoreLastParam(ByVal sClassName As String) As Boolean
        ' Same matching rules as IsIgnoreClassNames.
        Dim nLoop1 As Integer

        'extract the class name from the Qualified name
        If sClassName.LastIndexOf(".") >= 0 Then sClassName = sClassName.Substring(sClassName.LastIndexOf(".") + 1)

        'check each
        For nLoop1 = 0 To masIgnoreLastParam.Length - 1
            'Return true if we found the class name in the Specials array
            If StrComp(sClassName.Trim(), masIgnoreLastParam(nLoop1).Trim, CompareMethod.Text) = 0 Then
                Return True
            End If
        Next

        'Return false, if the class name is not a special case
        Return False
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function GetShortNameAndParamsArray(ByVal sClassName As String, ByVal afParams() As Single, ByRef bFullName As Boolean) As String
        '*Purpose: fills in IndiFullName with the appropriate shortname and parameters
        '*Prereqs: IsSpecialCase has already been used to tell if we need to call
        '         GetShortNameAndParamsArray. IndiFullName not used in this function

        bFullName = True

        'determine short name
        Select Case sClassName.ToUpper
            ' afParams must hold at least one value, or two for CLinearRegressionMA and
            ' CIndMovingAverageOfRSIIndicator; shorter arrays throw.
            Case "CHIGHESTVOLUME"
                '                   highesthigh(V, n)
                GetShortNameAndParamsArray = "HighestHigh(V, " & CStr(afParams(0)) & ")"
            Case "CLINEARREGRESSIONMA"
                '                   sma(linearRegression(DataSeries, n1), n2)
                GetShortNameAndParamsArray = "SMA(LinearRegressionCurve(" & CStr(afParams(0)) & "), " & CStr(afParams(1)) & ")"
            Case "CVOLUMEMA"
                '                   sma(V, n)
                GetShortNameAndParamsArray = "SMA(V, " & CStr(afParams(0)) & ")"
            Case "CVOLUMEROC"
                '                   roc(v, n)
                GetShortNameAndParamsArray = "ROC(V, " & CStr(afParams(0)) & ")"
            ' Returns empty text with bFullName False, so the caller gets no formula for this
            ' class.
            Case "CGapCounter".ToUpper        'Sentinel doesn't have a GapCounter
                bFullName = False
                GetShortNameAndParamsArray = ""
            Case "CMovingAverageAdaptive".ToUpper       'Sentinel doesn't have a CMovingAverageAdaptive
                bFullName = False
                GetShortNameAndParamsArray = ""
            Case "CStandardErrorBands".ToUpper          'Sentinel doesn't have a Standard Error Bands
                bFullName = False
                GetShortNameAndParamsArray = ""
            Case "CIndMovingAverageOfRSIIndicator".ToUpper
                '                   sma(rsi(n1), n2)
                GetShortNameAndParamsArray = "SMA(RSI(" & CStr(afParams(0)) & "), " & CStr(afParams(1)) & ")"
            Case Else
                GetShortNameAndParamsArray = ""
        End Select
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Private Function GetRightFullName(ByVal sClassName As String, ByVal asParam() As String, ByRef bFullName As Boolean) As String
        '*Purpose: fills in IndiFullName with the appropriate shortname and parameters
        '*Prereqs: IsSpecialCase has already been used to tell if we need to call
        '         GetRightFullName.

        Dim sFullName As String = ""

        ' With asParam Nothing each formula uses placeholder parameter names. Otherwise entries
        ' are trimmed and inserted, so asParam needs one entry, or two for CLinearRegressionMA and
        ' CIndMovingAverageOfRSIIndicator. For the RSI case, {" 14 ", "9"} gives "SMA(RSI(14),
        ' 9)".
        bFullName = True

        'determine short name
        Select Case sClassName.ToUpper
            Case "CHIGHESTVOLUME" '  ave(highesthigh(V, n)), returning highesthigh(V, n)
                sFullName = "HighestHigh(V, "
                If asParam Is Nothing Then
                    sFullName &= "Periods)"
                Else
                    sFullName &= asParam(0).Trim() & ")"
                End If
            Case "CLINEARREGRESSIONMA"
                '                   sma(linearRegression(DataSeries, n1), n2), retuning sma(linearRegression(DataSeries, n1), n2)
                sFullName = "SMA(LinearRegressionCurve("
                If asParam Is Nothing Then ' If we don't have a value
                    sFullName &= "RegressionPeriods), MovingAveragePeriods)"
                Else
                    sFullName = sFullName & asParam(0).Trim() & "), " & asParam(1).Trim() & ")"
                End If
            Case "CVOLUMEMA"    '                   average(v, n), returning sma (v, n)
                sFullName = "SMA(V, "
                If asParam Is Nothing Then
                    sFullName &= "Periods)"
                Else
                    sFullName &= asParam(0).Trim() & ")"
                End If
            Case "CVOLUMEROC"
                ' <indexer clsindic="VolumeROC" index="13" class="CRateOfChange">v, n</indexer>, returning roc(v, n)
                sFullName = "ROC(V, "
                If asParam Is Nothing Then
                    sFullName &= "Periods)"
                Else
                    sFullName &= asParam(0).Trim & ")"
                End If
            Case "CGapCounter".ToUpper   ' Already handled by special case of one of the other indicators
                bFullName = False
                sFullName = ""
            Case "CMovingAverageAdaptive".ToUpper
                bFullName = False
                Return ""
            Case "CStandardErrorBands".ToUpper  'Doen't fit any sentinel formula
                bFullName = False
                Return ""
            Case "CIndMovingAverageOfRSIIndicator".ToUpper
                sFullName = "SMA(RSI("
                If asParam Is Nothing Then
                    sFullName &= "RSIPeriods), MovingAveragePeriods)"
                Else
                    sFullName = sFullName & asParam(0).Trim() & "), " & asParam(1).Trim() & ")"
                End If
        End Select

        'return the full name
        Return sFullName
    End Function

    '********************************************************************************************************
    'Moving Average Adaptive parameters association with Enumeration data
    '********************************************************************************************************
    Public Function ChangeParameterName(ByVal sClassName As String, ByVal asNames() As String, ByRef anIndex() As Integer, ByRef asNewNames() As String) As Boolean
        '*Purpose     : Detects if the given parameters are mapped with particular enumeration parameter value like
        '               moving average adaptive has moving average mode and moving average type values.
        '               the below functions converts the name and values
        '*Preqreqs   : (ask about the name)
        '*Postreqs   : converts the parameters name
        Dim sNativeError As String = String.Empty

        ' Only CRelativeVolatilityIndex is renamed, and asNames must then hold at least two names.
        ' The second name gets "Periods" appended, so "Price" becomes "PricePeriods", reported as
        ' index 1. Because the new name contains "period", a second call returns False, so the
        ' rename is applied once. On False the output arrays are left as they were.
        Try

            'make sure we only have the class name
            If sClassName.LastIndexOf(".") >= 0 Then sClassName = sClassName.Substring(sClassName.LastIndexOf(".") + 1)

            ' the quick fix is to change the second parameter name which is currently "period" to "Price Period".
            If StrComp(sClassName, "CRelativeVolatilityIndex", CompareMethod.Text) = 0 Then
                'if the period parameter is already derived as period then we need not change the name further.
                If InStr(asNames(1), "period", CompareMethod.Text) > 0 Then
                    Return False
                Else
                    ' Both output arrays are reallocated to one element; their earlier contents
                    ' are lost.
                    ReDim anIndex(0)
                    ReDim asNewNames(0)

                    anIndex(0) = 1
                    asNewNames(0) = asNames(anIndex(0)) & "Periods"
                    Return True
                End If
            End If

            'base
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '* GET SHORT NAME BY ENUMERATION PARAMETER
    '********************************************************************************************************
    Public Function GetShortNameByEnum(ByVal sClassName As String, ByVal bLong As Boolean, ByVal afValues() As Single, ByRef anRemomvedIndex() As Integer, ByRef sShortName As String) As Boolean
        'purpose    : detects whether gapcounter is particualr type then this function return the corresponding short name
        'prerequsites   : asParam is an array having the parameter values(values of input)
        'post requsites : return shortname, index of the parameter to remove

        Dim sNativeError As String = String.Empty

        ' Only CGapCounter is handled, and afValues must then hold at least five values. The fifth
        ' value selects the function name and is reported in anRemomvedIndex as position 4.
        Try
            'make sure we only have the class name
            If sClassName.LastIndexOf(".") >= 0 Then sClassName = sClassName.Substring(sClassName.LastIndexOf(".") + 1)

            ' the quick fix is change the  gapcounter finction to GapCounterDown or GapCounterUp Functions if the first input series is VolumeInfo.UpVolume or VolumeInfo.DownVolume 
            If StrComp(sClassName, "CGapCounter", CompareMethod.Text) = 0 Then
                ReDim anRemomvedIndex(0)
                anRemomvedIndex(0) = 4

                'pick the function for the direction
                Select Case afValues(4)
                    ' A value matching none of these leaves sShortName as passed in, and True is
                    ' still returned.
                    Case VTIndi110.CGapCounter.enuGapMethod.enuGapDown
                        sShortName = "GapCounterDown"
                    Case VTIndi110.CGapCounter.enuGapMethod.enuGapUp
                        sShortName = "GapCounterUp"
                    Case VTIndi110.CGapCounter.enuGapMethod.enuGapEither
                        sShortName = "GapCounter"
                End Select
                Return True
            End If

            'base
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '* GET SHORT NAME BY ENUMERATION PARAMETER
    '********************************************************************************************************
    Public Function HasEnumerationField(ByVal sClassName As String, ByVal afvalues() As Single, ByRef asData() As String, ByRef anIndexEnumField() As Integer) As Boolean
        'purpose    : detects whether gapcounter is particualr type then this function return the corresponding short name
        'prerequsites   : asParam is an array having the parameter values(values of input)
        'post requsites : return shortname, index of the parameter to remove

        Dim sNativeError As String = String.Empty

        ' For the classes below, the listed parameter positions hold a price-field code. Each code
        ' is returned as its letter in asData, at the same index as its position in
        ' anIndexEnumField. CMovingAverageEnvelope with values {3, 1, ...} gives asData {"C", "H"}
        ' and indexes {0, 1}. Other classes return False and leave the arrays untouched.
        Try
            'make sure we only have the class name
            If sClassName.LastIndexOf(".") >= 0 Then sClassName = sClassName.Substring(sClassName.LastIndexOf(".") + 1)

            'Moving Average Adaptive parameters association with Enumeration data
            Select Case sClassName.ToUpper
                Case "CMovingAverageAdaptive".ToUpper
                    'Array map and parameters map
                    ReDim asData(0)
                    ReDim anIndexEnumField(0)
                    asData(0) = GetInputData(afvalues(0), CFormulaBuildingBlocksMgr.enumClassType.CMovingAverateAdaptive)
                    anIndexEnumField(0) = 0
                    Return True

                Case "CMovingAverageEnvelope".ToUpper
                    'Array map and parameters map
                    ReDim asData(1)
                    ReDim anIndexEnumField(1)
                    asData(0) = GetInputData(afvalues(0), CFormulaBuildingBlocksMgr.enumClassType.CMovingAverageEnvelope)
                    anIndexEnumField(0) = 0
                    asData(1) = GetInputData(afvalues(1), CFormulaBuildingBlocksMgr.enumClassType.CMovingAverageEnvelope)
                    anIndexEnumField(1) = 1
                    Return True

                Case "CStandardErrorBands".ToUpper
                    'Array map and parameters map
                    ReDim asData(0)
                    ReDim anIndexEnumField(0)
                    asData(0) = GetInputData(afvalues(0), CFormulaBuildingBlocksMgr.enumClassType.CStandardErrorbands)
                    anIndexEnumField(0) = 0
                    Return True
            End Select

            'base
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    '* Find the missing sentnel formulas with default name
    '********************************************************************************************************
    Public Function FindTheMissingFunctions(ByVal sFilterName As String) As String
        'purpose    : called by "exctractGA" function. replaces the name with same function in adv formula not with with "GA" function
        'prerequsites   : sFilterName
        'post requsites : sFilterName
        'notes          : GA piece might have space or "_" (we are dealing with the client format here)
        Dim sNativeError As String = String.Empty

        ' Compares ignoring case, so "volatility standard deviation" becomes "Standard Deviation".
        ' A name with no rename is returned unchanged.
        Try

            'gCherry Pricking
            If StrComp(sFilterName, "GA Seperation", CompareMethod.Text) = 0 Then
                Return "GA Separation"
            End If

            'STDDev
            If StrComp(sFilterName, "Volatility Standard Deviation", CompareMethod.Text) = 0 Then
                Return "Standard Deviation"
            End If

            'TRIX
            If StrComp(sFilterName, "Triple Exponential Average (TRIX)", CompareMethod.Text) = 0 Then
                Return "Trix"
            End If

            'failed
            Return sFilterName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

    '********************************************************************************************************
    'StackOverFlow  Read actual values of input parameters and convert to corresponding enumeration field names in formula
    '********************************************************************************************************
    Private Function GetInputData(ByVal nDataType As Single, ByVal nClassType As enumClassType) As String
        ' All three class types use the same mapping: 0 gives O, 1 gives H, 2 gives L, 3 gives C.
        ' Any other value, including a fraction such as 2.5, returns Nothing.
        Dim sInputData As String = Nothing
        Select Case nClassType
            Case enumClassType.CMovingAverateAdaptive
                Select Case nDataType
                    Case 3 : sInputData = "C"
                    Case 1 : sInputData = "H"
                    Case 2 : sInputData = "L"
                    Case 0 : sInputData = "O"
                End Select
            Case enumClassType.CMovingAverageEnvelope
                Select Case nDataType
                    Case 3 : sInputData = "C"
                    Case 1 : sInputData = "H"
                    Case 2 : sInputData = "L"
                    Case 0 : sInputData = "O"
                End Select
            Case enumClassType.CStandardErrorbands
                Select Case nDataType
                    Case 3 : sInputData = "C"
                    Case 1 : sInputData = "H"
                    Case 2 : sInputData = "L"
                    Case 0 : sInputData = "O"
                End Select
        End Select

        Return sInputData
    End Function

    '********************************************************************************************************
    '********************************************************************************************************
    Public Function IsCategoryAvailableForUserType(ByVal sCategoryName As String, _
                                                   ByVal enuUserType As Editor.Enums.UserType) As Boolean
        Dim sNativeError As String = String.Empty
        Dim colBuildingBlocks As SortedList
        Dim oBuildingBlock As CFormulaBuildingBlock
        Dim i As Integer

        ' A block is excluded when its enuExcludedUserTypes shares a bit with the user type. If
        ' the mask were 6 and the user type 2, then 6 And 2 = 2 and the block is excluded, while
        ' user type 1 gives 0 and the block is allowed. The category is available when at least
        ' one block is allowed. Unknown or empty categories and handled errors give False.
        Try

            'check if category exists
            If mcolCategories.ContainsKey(sCategoryName) Then
                'get the collection of formulas for the current category
                colBuildingBlocks = CType(mcolCategories.Item(sCategoryName), SortedList)

                'check if any formula can be used with the user type
                For i = 0 To colBuildingBlocks.Count - 1
                    'get a formula
                    oBuildingBlock = CType(colBuildingBlocks.GetByIndex(i), CFormulaBuildingBlock)

                    'check usertype
                    If Not (Convert.ToBoolean(oBuildingBlock.enuExcludedUserTypes And enuUserType)) Then
                        Return True
                    End If
                Next
            End If

            'if we made it here the category can not be used with the given user type
            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

End Class
