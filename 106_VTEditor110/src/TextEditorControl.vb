' Hosts a multiline TextBox as a script editor, and builds from reflection a shared dictionary of
' the script language that every editor instance uses. The constructor locates each named language
' library, reusing an assembly already loaded under that name. ReadLanguage walks the library's
' public members tagged COTLanguageFunctions and fills the signature and constant tables.
' AddKeyword fills the long and short name maps and, for visible members, the keyword and
' attribute lists. The shared query functions read these tables, so they find nothing until an
' editor has been constructed or AddSDKWrapperIntoCollection has run. On the instance side, each
' text change pushes the previous text onto the Document's undo stack, except while an undo or
' redo is setting it.
Imports System.IO
Imports System.Reflection

Namespace Global.Editor

    ''' <summary>
    ''' The script editor, on a WinForms text box (no syntax colouring, completion list or line
    ''' number margin: the display settings are kept but draw nothing). Its shared part is the
    ''' language's dictionary, read from the language libraries the first editor names: every
    ''' member tagged COTLanguageFunctions, with its signatures and its CProperty description. The
    ''' script compiler asks it for signatures, long names, constants and keywords.
    ''' </summary>
    Public Class TextEditorControl
        Inherits UserControl

        ''' <summary>
        ''' A language function as the formula builder lists it, keyed by its short name.
        ''' </summary>
        Public Class KeywordProperty
            Public sLongName As String
            Public sShortName As String
            ''' <summary>
            ''' AddKeyword sets both qualified names equal to the plain long and short names.
            ''' </summary>
            Public sQualifiedLongName As String
            Public sQualifiedShortName As String
            Public sClassName As String
            Public sCategory As String
            Public sParams As String
            Public sData As String
            ''' <summary>
            ''' For a member without CProperty, enuLongOrShort and enuExcludedUserTypes keep their
            ''' zero defaults, Both and None, because AddKeyword copies them only from a CProperty.
            ''' </summary>
            Public enuLongOrShort As CProperty.enuLongsShorts
            Public enuMemberType As MemberTypes
            Public enuExcludedUserTypes As Enums.UserType
        End Class

        ''' <summary>Where the caret is and what is selected.</summary>
        Public Class TextAreaControl
            Private ReadOnly moBox As TextBox
            Public ReadOnly Caret As CaretInfo
            Public ReadOnly SelectionManager As SelectionInfo

            Friend Sub New(ByVal oBox As TextBox)
                moBox = oBox
                Caret = New CaretInfo(oBox)
                SelectionManager = New SelectionInfo(oBox)
            End Sub

            Public Sub ScrollToCaret()
                moBox.ScrollToCaret()
            End Sub
        End Class

        Public Class CaretInfo
            Private ReadOnly moBox As TextBox

            Friend Sub New(ByVal oBox As TextBox)
                moBox = oBox
            End Sub

            ''' <summary>The caret's line, 0-based; setting it puts the caret at that line's start.</summary>
            Public Property Line As Integer
                Get
                    ' SelectionStart is the lower end of any selection, so with text selected this
                    ' reports the line where the selection begins.
                    Return moBox.GetLineFromCharIndex(moBox.SelectionStart)
                End Get
                Set(ByVal nLine As Integer)
                    ' GetFirstCharIndexFromLine gives -1 for a line past the end, and such a value
                    ' leaves the caret where it is.
                    Dim nIndex As Integer = moBox.GetFirstCharIndexFromLine(nLine)
                    If nIndex >= 0 Then moBox.Select(nIndex, 0)
                End Set
            End Property
        End Class

        Public Class SelectionInfo
            Private ReadOnly moBox As TextBox

            Friend Sub New(ByVal oBox As TextBox)
                moBox = oBox
            End Sub

            Public ReadOnly Property HasSomethingSelected As Boolean
                Get
                    Return moBox.SelectionLength > 0
                End Get
            End Property

            Public Sub ClearSelection()
                ' Setting only the length keeps the caret at the selection's start.
                moBox.SelectionLength = 0
            End Sub
        End Class

        Public Class EditorProperties
            Public VerticalRulerRow As Integer
        End Class

        ''' <summary>
        ''' Keyed by the member's own (long) name, ignoring case. Overloads and same-named members
        ''' from different types or libraries are appended to one list, so one name can carry
        ''' several signatures.
        ''' </summary>
        Private Shared ReadOnly mcolSignatures As New Dictionary(Of String, List(Of CMethodSignature))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Maps short name to long name. The first member to claim a short name keeps it;
        ''' AddKeyword ignores later claims.
        ''' </summary>
        Private Shared ReadOnly mcolLongNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Maps long name to short name, also first-wins. A member without a CProperty short name
        ''' maps to itself.
        ''' </summary>
        Private Shared ReadOnly mcolShortNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds Const fields only, from name to declared type. A later constant with the same name
        ''' overwrites the earlier type.
        ''' </summary>
        Private Shared ReadOnly mcolConstants As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Maps short name to KeywordProperty, for visible members only, with the first entry kept.
        ''' </summary>
        Private Shared ReadOnly mcolAttributes As New SortedList(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds both names of each visible member, each mapped to itself, so it serves as a
        ''' case-insensitive set for either form.
        ''' </summary>
        Private Shared ReadOnly mcolKeyWords As New SortedList(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds the full names of the libraries already read. ReadLanguage locks on it and skips
        ''' any library it holds, so each assembly fills the shared tables at most once across all
        ''' editors.
        ''' </summary>
        Private Shared ReadOnly mcolAssemblies As New List(Of String)

        ''' <summary>The keywords of Visual Basic, which no script name may take.</summary>
        Private Shared ReadOnly masNetKeywords() As String = {"AddHandler", "AddressOf", "Alias", "And", "AndAlso", "As", "Boolean", "ByRef", "Byte", "ByVal",
            "Call", "Case", "Catch", "CBool", "CByte", "CChar", "CDate", "CDbl", "CDec", "Char", "CInt", "Class", "CLng", "CObj", "Const", "Continue", "CSByte",
            "CShort", "CSng", "CStr", "CType", "CUInt", "CULng", "CUShort", "Date", "Decimal", "Declare", "Default", "Delegate", "Dim", "DirectCast", "Do",
            "Double", "Each", "Else", "ElseIf", "End", "EndIf", "Enum", "Erase", "Error", "Event", "Exit", "False", "Finally", "For", "Friend", "Function",
            "Get", "GetType", "GetXMLNamespace", "Global", "GoSub", "GoTo", "Handles", "If", "Implements", "Imports", "In", "Inherits", "Integer", "Interface",
            "Is", "IsNot", "Let", "Lib", "Like", "Long", "Loop", "Me", "Mod", "Module", "MustInherit", "MustOverride", "MyBase", "MyClass", "Namespace",
            "Narrowing", "New", "Next", "Not", "Nothing", "NotInheritable", "NotOverridable", "Object", "Of", "On", "Operator", "Option", "Optional", "Or",
            "OrElse", "Overloads", "Overridable", "Overrides", "ParamArray", "Partial", "Private", "Property", "Protected", "Public", "RaiseEvent", "ReadOnly",
            "ReDim", "REM", "RemoveHandler", "Resume", "Return", "SByte", "Select", "Set", "Shadows", "Shared", "Short", "Single", "Static", "Step", "Stop",
            "String", "Structure", "Sub", "SyncLock", "Then", "Throw", "To", "True", "Try", "TryCast", "TypeOf", "UInteger", "ULong", "UShort", "Using",
            "Variant", "Wend", "When", "While", "Widening", "With", "WithEvents", "WriteOnly", "Xor"}

        Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)
        Public Event DocumentChanged(ByVal sender As Object, ByVal e As DocumentEventArgs)

        Private WithEvents mtxtEditor As TextBox
        Private ReadOnly moDocument As Document
        Private ReadOnly moTextArea As TextAreaControl
        Private ReadOnly moProperties As New EditorProperties
        ''' <summary>
        ''' The text after the last change, which the next TextChanged pushes as that change's
        ''' "before" state. It starts empty.
        ''' </summary>
        Private msLastText As String = ""
        ''' <summary>
        ''' True only while SetUndone assigns the text, so the TextChanged that assignment raises
        ''' neither pushes onto the undo stack nor clears the redo side.
        ''' </summary>
        Private mbUndoing As Boolean

        Public IsIconBarVisible As Boolean
        Public ShowVRuler As Boolean
        Public ShowHRuler As Boolean
        Public ShowLineNumbers As Boolean

        ''' <summary>
        ''' asLanguageDlls are the language libraries relative to sAppPath ("\Dlls\VTLanguage110.dll");
        ''' one already loaded under that name is read instead of loading a second copy. The mode
        ''' and the completion and colouring options have nothing to switch on a text box.
        ''' </summary>
        Public Sub New(ByVal bAdvancedMode As Boolean, ByVal sAppPath As String, ByVal asLanguageDlls() As String, Optional ByVal bIntellisense As Boolean = False, Optional ByVal bHighlighting As Boolean = False)
            ' With WordWrap False, GetLineFromCharIndex counts text lines, not wrapped display
            ' lines, which Caret.Line and ChangeSelectedLines depend on. HideSelection False keeps
            ' the selection shown while focus is elsewhere.
            mtxtEditor = New TextBox With {.Multiline = True, .AcceptsReturn = True, .AcceptsTab = True, .WordWrap = False, .ScrollBars = ScrollBars.Both,
                                           .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 10), .HideSelection = False}
            Controls.Add(mtxtEditor)
            moDocument = New Document(Me)
            moTextArea = New TextAreaControl(mtxtEditor)
            ' Nothing here catches a load or reflection failure, so it propagates out of the
            ' constructor.
            For Each sDll As String In asLanguageDlls
                ReadLanguage(FindAssembly(sAppPath, sDll))
            Next
        End Sub

        Private Shared Function FindAssembly(ByVal sAppPath As String, ByVal sDll As String) As Assembly
            ' Only the file name without extension is compared with the names of loaded
            ' assemblies, so "\Dlls\VTLanguage110.dll" matches a loaded VTLanguage110 wherever it
            ' was loaded from.
            Dim sName As String = Path.GetFileNameWithoutExtension(sDll)
            For Each oAssembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If String.Equals(oAssembly.GetName().Name, sName, StringComparison.OrdinalIgnoreCase) Then Return oAssembly
            Next
            ' The two parts are joined by plain concatenation, so sDll must bring its own leading
            ' separator, for example "C:\App" & "\Dlls\VTLanguage110.dll".
            Return Assembly.LoadFrom(sAppPath & sDll)
        End Function

        ''' <summary>
        ''' Adds the members of a language library tagged COTLanguageFunctions to the dictionary,
        ''' once per library. Signatures stand under the member's own name (a constant has none);
        ''' its CProperty short name translates to it. Hidden members (COTLanguageFunctions(False))
        ''' are not listed.
        ''' </summary>
        Private Shared Sub ReadLanguage(ByVal oAssembly As Assembly)
            SyncLock mcolAssemblies
                ' The check and the add both happen inside the lock, so editors created on
                ' different threads cannot read one library twice. Because the key is the full
                ' name, a library with a different version or identity is read again.
                If mcolAssemblies.Contains(oAssembly.FullName) Then Exit Sub
                mcolAssemblies.Add(oAssembly.FullName)

                For Each oType As Type In oAssembly.GetTypes()
                    ' DeclaredOnly keeps inherited members, such as those of Object, out of the
                    ' scan. Both Shared and instance members are read.
                    For Each oMember As MemberInfo In oType.GetMembers(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                        ' GetCustomAttribute gives Nothing when the attribute is absent, so
                        ' untagged members are skipped. Hidden members (Visible False) still get
                        ' signatures and names.
                        Dim oLanguage As COTLanguageFunctions = oMember.GetCustomAttribute(Of COTLanguageFunctions)()
                        If oLanguage Is Nothing Then Continue For

                        Dim oSignature As CMethodSignature
                        Select Case oMember.MemberType
                            Case MemberTypes.Method
                                Dim oMethod As MethodInfo = CType(oMember, MethodInfo)
                                ' A method's signature is its parameter types in order plus its
                                ' return type; a Sub reports System.Void as its return type.
                                oSignature = New CMethodSignature(oMember.Name, oMethod.GetParameters().Select(Function(p) p.ParameterType).ToArray(), oMethod.ReturnType)
                            Case MemberTypes.Property
                                Dim oProperty As PropertyInfo = CType(oMember, PropertyInfo)
                                ' An indexed property contributes its index parameters as the
                                ' signature's parameters; an ordinary property has none.
                                oSignature = New CMethodSignature(oMember.Name, oProperty.GetIndexParameters().Select(Function(p) p.ParameterType).ToArray(), oProperty.PropertyType)
                            Case MemberTypes.Field
                                Dim oField As FieldInfo = CType(oMember, FieldInfo)
                                ' IsLiteral is true for Const fields. These go only to the
                                ' constants table, not to the signatures, so GetSignatures returns
                                ' False for them.
                                If oField.IsLiteral Then
                                    mcolConstants(oMember.Name) = oField.FieldType
                                    AddKeyword(oMember, oLanguage.Visible)
                                    Continue For
                                End If
                                ' A non-constant field is recorded like a parameterless function
                                ' of its own type.
                                oSignature = New CMethodSignature(oMember.Name, New Type() {}, oField.FieldType)
                            Case Else
                                Continue For
                        End Select
                        ' For example, overloads Average(Double(), Integer) and Average(Double(),
                        ' Integer, Integer) end up as one list of two signatures under "Average".
                        If Not mcolSignatures.ContainsKey(oMember.Name) Then mcolSignatures(oMember.Name) = New List(Of CMethodSignature)
                        mcolSignatures(oMember.Name).Add(oSignature)
                        ' This runs once per added signature, so an overloaded member calls
                        ' AddKeyword once per overload; its first-wins checks keep the entries
                        ' made by the first overload.
                        AddKeyword(oMember, oLanguage.Visible)
                    Next
                Next
            End SyncLock
        End Sub

        Private Shared Sub AddKeyword(ByVal oMember As MemberInfo, ByVal bVisible As Boolean)
            Dim oProperty As CProperty = oMember.GetCustomAttribute(Of CProperty)()
            Dim sShortName As String = oMember.Name
            ' An empty CProperty short name falls back to the member name, so such a member's
            ' short and long names are the same.
            If oProperty IsNot Nothing AndAlso oProperty.ShortName.Length > 0 Then sShortName = oProperty.ShortName

            ' For example, Average tagged CProperty("AVG") maps AVG to Average and Average to AVG.
            ' A later member also claiming AVG leaves AVG to Average in place, but still gets its
            ' own long-to-short entry.
            If Not mcolLongNames.ContainsKey(sShortName) Then mcolLongNames(sShortName) = oMember.Name
            If Not mcolShortNames.ContainsKey(oMember.Name) Then mcolShortNames(oMember.Name) = sShortName
            ' Hidden members stop here: their names still translate both ways, but they are
            ' neither keywords nor listed for the formula builder.
            If Not bVisible Then Exit Sub
            ' Assigning through the SortedList indexer adds or overwrites, so a repeated name does
            ' not throw, unlike the Add at the end.
            mcolKeyWords(oMember.Name) = oMember.Name
            mcolKeyWords(sShortName) = sShortName
            ' The first visible member with a given short name keeps the entry; this check also
            ' keeps the final Add from throwing on a duplicate key.
            If mcolAttributes.ContainsKey(sShortName) Then Exit Sub

            Dim oKeyword As New KeywordProperty With {.sLongName = oMember.Name, .sShortName = sShortName, .sQualifiedLongName = oMember.Name,
                                                      .sQualifiedShortName = sShortName, .enuMemberType = oMember.MemberType,
                                                      .sClassName = "", .sCategory = "", .sParams = "", .sData = ""}
            If oProperty IsNot Nothing Then
                oKeyword.sClassName = oProperty.ClassName
                oKeyword.sCategory = oProperty.Category
                oKeyword.sParams = oProperty.Params
                oKeyword.sData = oProperty.Data
                oKeyword.enuLongOrShort = oProperty.LongOrShort
                ' The numeric cast keeps each bit because UserType's named values equal
                ' ExcludedUserType's, for example SignalStudyOnly &H2 stays &H2.
                oKeyword.enuExcludedUserTypes = CType(oProperty.ExcludedUserTypes, Enums.UserType)
            End If
            mcolAttributes.Add(sShortName, oKeyword)
        End Sub

#Region "The language's dictionary"

        ''' <summary>The signatures of a language function by its name; False when it has none.</summary>
        Public Shared Function GetSignatures(ByVal sName As String, ByRef atsi() As CMethodSignature) As Boolean
            Dim colSignatures As List(Of CMethodSignature) = Nothing
            ' A Nothing name returns False here, because Dictionary.TryGetValue throws on a null
            ' key. On False, atsi is left as the caller passed it.
            If sName Is Nothing OrElse Not mcolSignatures.TryGetValue(sName, colSignatures) Then Return False
            ' ToArray copies the list, so the caller cannot change the shared list through the
            ' returned array.
            atsi = colSignatures.ToArray()
            Return True
        End Function

        ''' <summary>The listed functions (KeywordProperty) by short name.</summary>
        Public Shared Function GetAttributeList() As SortedList
            ' The shared list itself is returned, not a copy, so anything a caller changes in it
            ' is seen by every editor.
            Return mcolAttributes
        End Function

        ''' <summary>The names of the language's functions, long and short, as keys and values.</summary>
        Public Shared Function GetKeyWordCollection() As SortedList
            Return mcolKeyWords
        End Function

        ''' <summary>The Visual Basic keywords, in a new list the caller may add to.</summary>
        Public Shared ReadOnly Property NetKeywords As ArrayList
            Get
                ' A fresh ArrayList is built on each call, so additions by a caller never reach
                ' masNetKeywords.
                Return New ArrayList(masNetKeywords)
            End Get
        End Property

        ''' <summary>
        ''' With bLong the long name of a short one (AVG gives Average), else the short name of a
        ''' long one; a name without another is returned as it is.
        ''' </summary>
        Public Shared Function GetOtherName(ByVal sName As String, ByVal bLong As Boolean) As String
            Dim sOther As String = Nothing
            ' Lookups ignore case. For example, GetOtherName("avg", True) gives "Average", while
            ' GetOtherName("Average", True) gives back "Average" unless Average is itself
            ' registered as a short name.
            If sName IsNot Nothing AndAlso If(bLong, mcolLongNames, mcolShortNames).TryGetValue(sName, sOther) Then Return sOther
            Return sName
        End Function

        ''' <summary>True and False, and the language's named constants (LongSignal ...), with their type.</summary>
        Public Shared Function IsValidConstant(ByVal sToken As String, ByRef oType As Type) As Boolean
            ' True and False are recognised in any case before the table is consulted, and are
            ' typed Boolean without being stored in it.
            If String.Equals(sToken, "True", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(sToken, "False", StringComparison.OrdinalIgnoreCase) Then
                oType = GetType(Boolean)
                Return True
            End If
            ' TryGetValue sets oType to Nothing when the name is unknown.
            Return sToken IsNot Nothing AndAlso mcolConstants.TryGetValue(sToken, oType)
        End Function

        Public Shared Function IsValidDotNetKeyWord(ByVal sToken As String) As Boolean
            ' A linear, case-insensitive search of the fixed list; a Nothing token matches no
            ' entry, so the result is False.
            Return Array.Exists(masNetKeywords, Function(s) String.Equals(s, sToken, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>True for a name of the language's functions, long or short.</summary>
        Public Shared Function IsValidKeyWord(ByVal sToken As String) As Boolean
            Return sToken IsNot Nothing AndAlso mcolKeyWords.ContainsKey(sToken)
        End Function

        ''' <summary>Adds the functions of a compiled SDK wrapper library to the dictionary.</summary>
        Public Sub AddSDKWrapperIntoCollection(ByVal sDllPath As String)
            ' Loading from the file's bytes leaves the file itself unlocked. An assembly whose
            ' full name was already read is skipped by ReadLanguage, so a rebuilt wrapper adds
            ' nothing unless its identity changed.
            ReadLanguage(Assembly.Load(File.ReadAllBytes(sDllPath)))
        End Sub

#End Region

#Region "The text"

        Public Overrides Property Text As String
            Get
                Return mtxtEditor.Text
            End Get
            Set(ByVal sValue As String)
                ' Nothing is stored as "" before it reaches the text box.
                mtxtEditor.Text = If(sValue, "")
            End Set
        End Property

        Public ReadOnly Property Document As Document
            Get
                Return moDocument
            End Get
        End Property

        Public ReadOnly Property ActiveTextAreaControl As TextAreaControl
            Get
                Return moTextArea
            End Get
        End Property

        Public ReadOnly Property TextEditorProperties As EditorProperties
            Get
                Return moProperties
            End Get
        End Property

        ''' <summary>Turns on the completion list, which a text box does not have.</summary>
        Public Sub Intellisense()
        End Sub

        Public Function GetCurrentText() As String
            Return mtxtEditor.Text
        End Function

        ''' <summary>An empty text with no undo history.</summary>
        Public Sub NewFile()
            ' Setting the text raises TextChanged, which pushes the old text; ClearAll then drops
            ' it, so the cleared file cannot be undone back to the previous contents.
            Text = ""
            moDocument.UndoStack.ClearAll()
        End Sub

        ''' <summary>Shows the file's text (empty when there is no file) and returns it.</summary>
        Public Function LoadFile(ByVal sFileName As String) As String
            NewFile()
            ' A missing file leaves the text empty rather than throwing.
            If File.Exists(sFileName) Then Text = File.ReadAllText(sFileName)
            ' Clearing again discards the push made by the load's own TextChanged, so undo never
            ' goes back past the loaded text.
            moDocument.UndoStack.ClearAll()
            Return Text
        End Function

        Public Sub SaveFile(ByVal sFileName As String)
            ' File.WriteAllText with no encoding writes UTF-8 without a byte order mark.
            File.WriteAllText(sFileName, Text)
        End Sub

        ''' <summary>Puts the text at the caret, in place of the selection.</summary>
        Public Sub InsertText(ByVal sText As String)
            mtxtEditor.SelectedText = sText
        End Sub

        Public Sub CutText()
            mtxtEditor.Cut()
        End Sub

        Public Sub CopyText()
            mtxtEditor.Copy()
        End Sub

        Public Sub PasteText()
            mtxtEditor.Paste()
        End Sub

        Public Sub Delete()
            mtxtEditor.SelectedText = ""
        End Sub

        Public Sub SelectAll()
            mtxtEditor.SelectAll()
        End Sub

        Public Sub Undo()
            If Not moDocument.UndoStack.CanUndo Then Exit Sub
            ' UndoStack.Undo pushes the current text onto the redo side before returning the
            ' earlier one. SetUndone then assigns that earlier text without making a new undo
            ' push.
            SetUndone(moDocument.UndoStack.Undo(Text))
        End Sub

        Public Sub Redo()
            If Not moDocument.UndoStack.CanRedo Then Exit Sub
            SetUndone(moDocument.UndoStack.Redo(Text))
        End Sub

        Private Sub SetUndone(ByVal sText As String)
            mbUndoing = True
            Text = sText
            mbUndoing = False
        End Sub

        Public Sub AddCommentBlock()
            ' For example, selected lines "a" and "b" become "'a" and "'b".
            ChangeSelectedLines(Function(s) "'" & s)
        End Sub

        Public Sub RemoveCommentBlock()
            ' Only the first apostrophe is removed, and only when it is the first non-blank
            ' character. So "  'x" becomes "  x", while "x 'y" stays as it is.
            ChangeSelectedLines(Function(s) If(s.TrimStart().StartsWith("'"), s.Remove(s.IndexOf("'"c), 1), s))
        End Sub

        Public Sub IncreaseLineIndent()
            ChangeSelectedLines(Function(s) "    " & s)
        End Sub

        Public Sub DecreaseLineIndent()
            ' Removes at most four leading spaces: "  x" loses two and "      x" loses four. Tabs
            ' are never removed because TrimStart is given only the space character.
            ChangeSelectedLines(Function(s) s.Substring(Math.Min(4, s.Length - s.TrimStart(" "c).Length)))
        End Sub

        ''' <summary>Rewrites every line the selection touches (the caret's line without one) and selects them.</summary>
        Private Sub ChangeSelectedLines(ByVal delChange As Func(Of String, String))
            Dim nFirst As Integer = mtxtEditor.GetLineFromCharIndex(mtxtEditor.SelectionStart)
            ' The last selected character is used, not the selection's end, so a selection that
            ' stops just after a line break does not pull in the next line. With no selection,
            ' nFirst and nLast are both the caret's line.
            Dim nLast As Integer = mtxtEditor.GetLineFromCharIndex(mtxtEditor.SelectionStart + Math.Max(0, mtxtEditor.SelectionLength - 1))
            ' Line numbers from the text box index into this split, so the split must break lines
            ' where the text box does.
            Dim asLines() As String = Text.Split(New String() {vbCrLf}, StringSplitOptions.None)
            ' Keeps nLast within the split array.
            If nLast >= asLines.Length Then nLast = asLines.Length - 1
            For nLine As Integer = nFirst To nLast
                asLines(nLine) = delChange(asLines(nLine))
            Next
            ' One assignment raises a single TextChanged for the whole rewrite, so one Undo
            ' reverts every changed line.
            Text = String.Join(vbCrLf, asLines)
            Dim nStart As Integer = mtxtEditor.GetFirstCharIndexFromLine(nFirst)
            ' Selects from the start of the first changed line to the end of the last one, leaving
            ' out its line break, using the rewritten lengths.
            mtxtEditor.Select(nStart, mtxtEditor.GetFirstCharIndexFromLine(nLast) + asLines(nLast).Length - nStart)
        End Sub

        Private Sub mtxtEditor_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mtxtEditor.TextChanged
            ' The text from before this change goes onto the undo stack and clears the redo side.
            ' During an undo or redo, only msLastText is updated.
            If Not mbUndoing Then moDocument.UndoStack.Push(msLastText)
            msLastText = Text
            ' Both events fire on every text change, including those caused by Undo, Redo, NewFile
            ' and LoadFile.
            RaiseEvent Changed(Me, EventArgs.Empty)
            RaiseEvent DocumentChanged(Me, New DocumentEventArgs(moDocument))
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            ' Passes focus on to the inner text box, so keyboard input reaches it when the control
            ' itself receives focus.
            mtxtEditor.Focus()
        End Sub

#End Region

    End Class

End Namespace
