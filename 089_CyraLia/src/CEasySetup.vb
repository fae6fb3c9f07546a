' Holds a named setup made of columns keyed by ordinal: it loads the setup from an XML file,
' writes it back through a temporary file, and turns each column's rules into script functions
' that CIDE compiles. Load reads the Method and ReadOnly attributes of /Setup and builds one
' CEasySetupColumn per Column node into a SortedList. Columns exposes that list in ascending
' ordinal order, and CompareTo, CopyTo, Save and SaveScripts all walk it in that order. Compile
' calls SaveScripts before compiling, so the compiled project matches the current rules, and it
' passes the file time recorded by Load. Each public member logs an exception that
' FilterNativeException accepts instead of rethrowing it, so the caller then gets the default
' return value.
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110

Public Class CEasySetup
    Implements IEasySetup
    Implements IDisposable
    Implements IComparable

    ''' <summary>
    ''' Set by Load from the file name or by Rename. It is used as the setup name for new columns,
    ''' as the script project name and in compile messages.
    ''' </summary>
    Private msName As String
    ''' <summary>
    ''' Holds 0 until Load or SetMethod assigns it. 0 matches no named member of enuEasySetupMethod,
    ''' so MethodToString throws for it.
    ''' </summary>
    Private mnMethod As CEasySetup.enuEasySetupMethod
    Private mbReadOnly As Boolean
    ''' <summary>
    ''' Write time of the file at the last successful Load. Compile passes it to CIDE.
    ''' </summary>
    Private mdLastModified As Date
    ''' <summary>
    ''' Keyed by column ordinal, so enumeration is in ascending ordinal order. A second column with
    ''' the same ordinal makes Add throw ArgumentException.
    ''' </summary>
    Private mcolColumns As New SortedList(Of Integer, IEasySetupColumn)

#Region "IDisposable Support"
    ''' <summary>
    ''' Disposes every column and then empties the list. The loop variable is the concrete
    ''' CEasySetupColumn, so every stored value must be of that type or the cast fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Const PROCEDURE_NAME As String = "CEasySetup.Dispose"
        Dim sException As String = String.Empty

        Try

            Dim oCol As CEasySetupColumn
            For Each oCol In Columns
                oCol.Dispose()
            Next
            mcolColumns.Clear()

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try

    End Sub
#End Region

#Region "IComparable Support"
    ''' <summary>
    ''' Any argument that is not a CEasySetup, including Nothing, sorts as -1. Otherwise the setups
    ''' are ordered by column count, then column by column. Example: with ordinals {0,2} against
    ''' {0,3}, the counts match and position 0 falls to the column comparison. If that gives 0,
    ''' position 1 compares 2 with 3 and returns a negative result.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo

        Const PROCEDURE_NAME As String = "CompareTo"
        Dim sException As String = String.Empty

        Try

            If Not (TypeOf obj Is CEasySetup) Then
                CompareTo = -1
                Exit Function
            End If

            Dim oSetup As CEasySetup = DirectCast(obj, CEasySetup)
            Dim nCompare As Integer

            'First comare count
            nCompare = Columns.Count.CompareTo(oSetup.Columns.Count)
            If nCompare <> 0 Then
                CompareTo = nCompare
                Exit Function
            End If

            Dim oThisCol As CEasySetupColumn
            ' Declared as the interface type because the other setup's Columns list is indexed by
            ' position, not through the ordinal-keyed Column property.
            Dim oThatCol As IEasySetupColumn = Nothing
            Dim nIndex As Integer = 0
            For Each oThisCol In Columns
                ' Both lists are in ordinal order, so columns are compared by position, ordinal first.
                oThatCol = oSetup.Columns(nIndex)
                nIndex += 1
                nCompare = oThisCol.Ordinal.CompareTo(oThatCol.Ordinal)
                If nCompare = 0 Then nCompare = oThisCol.CompareTo(oThatCol)
                If nCompare <> 0 Then
                    CompareTo = nCompare
                    Exit Function
                End If
            Next

            CompareTo = 0

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Reflects the last Load or Rename. It is Nothing on a new instance.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IEasySetup.Name
        Get
            Const PROCEDURE_NAME As String = "Name"
            Dim sException As String = String.Empty

            Try

                Name = msName

            Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
                LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
                LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
            End Try
        End Get
    End Property

    ''' <summary>
    ''' StringToMethod and MethodToString convert between these values and the text in the Method
    ''' attribute.
    ''' </summary>
    Public Enum enuEasySetupMethod
        enuInvalid = -1
        enuStatic = 1
        enuDynamic = 2
    End Enum

    Public ReadOnly Property Method() As CEasySetup.enuEasySetupMethod
        Get
            Const PROCEDURE_NAME As String = "Method"
            Dim sException As String = String.Empty

            Try

                Method = mnMethod

            Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
                LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
                LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the SortedList's Values view, which is read-only and refers back to the list. Load
    ''' replaces the list object, so a view taken before Load does not show the loaded columns.
    ''' </summary>
    Public ReadOnly Property Columns() As IList(Of IEasySetupColumn) Implements IEasySetup.Columns
        Get
            Const PROCEDURE_NAME As String = "Columns"
            Dim sException As String = String.Empty

            Try

                Columns = mcolColumns.Values

            Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
                LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
                LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Looks up by ordinal key, not by position. An ordinal that is not present makes the lookup
    ''' throw, whereas TryGetColumn returns False.
    ''' </summary>
    Default Public ReadOnly Property Column(nOrdinal As Integer) As IEasySetupColumn
        Get
            Const PROCEDURE_NAME As String = "Column"
            Dim sException As String = String.Empty

            Try

                Column = mcolColumns(nOrdinal)

            Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
                LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
                LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Set only by Load from the ReadOnly attribute. When it is True, Save returns without writing
    ''' anything.
    ''' </summary>
    Public ReadOnly Property SetupReadOnly() As Boolean
        Get
            Const PROCEDURE_NAME As String = "SetupReadOnly"
            Dim sException As String = String.Empty

            Try

                SetupReadOnly = mbReadOnly

            Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
                LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
                LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds each copy under the target's name with the same ordinal and adds it to the target.
    ''' The target must not already hold those ordinals, or AddColumn throws.
    ''' </summary>
    Public Sub CopyTo(ByVal oSetup As CEasySetup)
        Const PROCEDURE_NAME As String = "CopyTo"
        Dim sException As String = String.Empty

        Try

            Dim oNewColumn As CEasySetupColumn

            For Each oColumnToCopy As CEasySetupColumn In Columns
                oNewColumn = New CEasySetupColumn(oSetup.Name, oColumnToCopy.Ordinal)
                oColumnToCopy.CopyTo(oSetup.Name, oNewColumn)
                oSetup.AddColumn(oNewColumn)
            Next

            ' Runs after the columns are added. If the target's method differs and this setup is
            ' Dynamic, the target then keeps only its first four non-negative ordinals. If the
            ' methods already match, no trimming happens.
            oSetup.SetMethod(mnMethod)

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the in-memory name. Columns keep the setup name they were built with, and no
    ''' file is renamed.
    ''' </summary>
    Public Sub Rename(ByVal sNewName As String)
        Const PROCEDURE_NAME As String = "Rename"
        Dim sException As String = String.Empty

        Try

            msName = sNewName

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try
    End Sub

    ''' <summary>
    ''' When the method changes, rebuilds the list without negative ordinals. Switching to Dynamic
    ''' also keeps only the first four remaining columns. Example: ordinals -1,0,1,2,3,5 switched to
    ''' Dynamic leave 0,1,2,3. Switched to Static, they leave 0,1,2,3,5. If the method is unchanged,
    ''' the sub returns early and nothing is filtered.
    ''' </summary>
    Public Sub SetMethod(ByVal nMethod As CEasySetup.enuEasySetupMethod)
        Const PROCEDURE_NAME As String = "SetMethod"
        Dim sException As String = String.Empty

        Try

            If mnMethod = nMethod Then Exit Sub

            If mcolColumns.Count > 0 Then

                ' The values are copied to an array before Clear because Values is a view of the
                ' list; clearing first would leave nothing to iterate.
                Dim aColsArray(mcolColumns.Count - 1) As CEasySetupColumn
                mcolColumns.Values.CopyTo(aColsArray, 0)
                mcolColumns.Clear()

                For Each oCol As CEasySetupColumn In aColsArray
                    If oCol.Ordinal >= 0 Then
                        ' Ordinals are unique keys in the old list, so re-adding them cannot
                        ' collide.
                        mcolColumns.Add(key:=oCol.Ordinal, value:=oCol)

                        'When switching from Static to Dynamic setups, only keep the first
                        '  four columns, all other columns are irrelevant during refresh.
                        If nMethod = enuEasySetupMethod.enuDynamic Then
                            ' Checked after Add, so the fourth column is kept before the loop
                            ' stops.
                            If mcolColumns.Count >= 4 Then
                                Exit For
                            End If
                        End If

                    End If
                Next

            End If

            'Set local variables
            mnMethod = nMethod

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Adds the column under its own ordinal. A duplicate ordinal throws inside SortedList.Add and
    ''' goes to the catch.
    ''' </summary>
    Public Sub AddColumn(ByVal oColumn As CEasySetupColumn)

        Const PROCEDURE_NAME As String = "AddColumn"
        Dim sException As String = String.Empty

        Try

            mcolColumns.Add(key:=oColumn.Ordinal, value:=oColumn)

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns False and sets oColumn to Nothing when the ordinal is not present, without throwing.
    ''' </summary>
    Public Function TryGetColumn(ByVal nOrdinal As Integer,
                            ByRef oColumn As IEasySetupColumn) As Boolean Implements IEasySetup.TryGetColumn

        Const PROCEDURE_NAME As String = "TryGetColumn"
        Dim sException As String = String.Empty

        Try

            TryGetColumn = mcolColumns.TryGetValue(nOrdinal, value:=oColumn)

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try

    End Function

    ''' <summary>
    ''' Numeric text is cast straight to the enum, so any integer is accepted, even one with no
    ''' named member. Words are matched after ToUpper: "s" or "static" gives enuStatic, for example.
    ''' Unknown text throws, and inside Load that exception reaches Load's inner catch.
    ''' </summary>
    Private Function StringToMethod(ByVal sMethod As String) As CEasySetup.enuEasySetupMethod
        If IsNumeric(sMethod) = True Then
            StringToMethod = CType(Integer.Parse(sMethod), enuEasySetupMethod)
        Else
            Select Case sMethod.ToUpper
                Case "S", "STATIC"
                    StringToMethod = enuEasySetupMethod.enuStatic
                Case "D", "DYNAMIC"
                    StringToMethod = enuEasySetupMethod.enuDynamic
                Case "INVALID"
                    StringToMethod = enuEasySetupMethod.enuInvalid
                Case Else
                    Throw New ApplicationException("Invalid easy setup method: " & sMethod)
            End Select
        End If
    End Function

    ''' <summary>
    ''' Produces the capitalized words that StringToMethod reads back without regard to case. Any
    ''' unnamed value, including 0, throws.
    ''' </summary>
    Private Function MethodToString(ByVal nMethod As CEasySetup.enuEasySetupMethod) As String
        Select Case nMethod
            Case enuEasySetupMethod.enuStatic
                MethodToString = "Static"
            Case enuEasySetupMethod.enuDynamic
                MethodToString = "Dynamic"
            Case enuEasySetupMethod.enuInvalid
                MethodToString = "Invalid"
            Case Else
                Throw New ApplicationException("Invalid easy setup method: " & CInt(nMethod))
        End Select
    End Function

    ''' <summary>
    ''' The setup name is the file name with its extension and then three more characters removed.
    ''' Example: "Alpha.vb.xml" becomes "Alpha.vb" and then "Alpha".
    ''' </summary>
    Public Sub Load(ByVal sFile As String)
        Const PROCEDURE_NAME As String = "Load"
        Dim sException As String = String.Empty

        Try
            Dim oDoc As New System.Xml.XmlDocument
            msName = Path.GetFileNameWithoutExtension(sFile)
            'Remove .VB from the file name
            msName = msName.Substring(0, msName.Length - 3)

            Try
                oDoc.Load(sFile)

                ' If the loaded document has no content, the columns are reset to an empty list.
                ' Method, read-only flag and file time keep their previous values.
                If oDoc.InnerXml.Length = 0 Then
                    mcolColumns = New SortedList(Of Integer, IEasySetupColumn)(capacity:=8)
                    Exit Sub
                End If

                mdLastModified = File.GetLastWriteTime(sFile)

                Dim oSetupNode As System.Xml.XmlNode
                oSetupNode = oDoc.SelectSingleNode("/Setup")

                mnMethod = StringToMethod(GetXMLValue(oSetupNode, "@Method"))
                ' Only a case-insensitive match with "True" sets read-only. Any other value gives
                ' False.
                mbReadOnly = (String.Compare(GetXMLValue(oSetupNode, "@ReadOnly"), Boolean.TrueString, True) = 0)

                Dim oNodes As System.Xml.XmlNodeList
                oNodes = oDoc.SelectNodes("/Setup/Columns/Column")
                ' Replaces the previous list instead of clearing it. The old columns are not
                ' disposed here.
                mcolColumns = New SortedList(Of Integer, IEasySetupColumn)(capacity:=oNodes.Count)
                For Each oNode As System.Xml.XmlNode In oNodes
                    Dim oColumn As New CEasySetupColumn(msName, oNode)
                    mcolColumns.Add(key:=oColumn.Ordinal, value:=oColumn)
                Next

            Catch oException As Exception
                ' A failure in parsing is logged here without being rethrown. Fields assigned
                ' before the failure keep their new values: if the third Column node throws, the
                ' first two stay in the new list.
                LogError(oException, Err.Number, Err.Description, True)
            End Try

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole setup to a side file and then swaps it in place of sFile. It writes only
    ''' the Method attribute, so a saved file loads back with read-only False.
    ''' </summary>
    Public Sub Save(ByVal sFile As String)
        Const PROCEDURE_NAME As String = "Save"
        Dim sException As String = String.Empty

        Try
            ' Example: "Alpha.vb.xml" is first written as "Alpha.vb.xmltmp". A leftover file from
            ' an earlier failed save is deleted next.
            Dim sTmp As String = sFile & "tmp"

            If mbReadOnly Then Exit Sub

            If File.Exists(sTmp) Then
                File.Delete(sTmp)
            End If

            Dim oWriter As New System.Xml.XmlTextWriter(sTmp, System.Text.Encoding.UTF8)
            Try
                'Use With to simplify syntax
                With oWriter
                    .WriteStartDocument()

                    'New Line
                    XMLNewLine(oWriter, 0)

                    .WriteStartElement("Setup")

                    .WriteAttributeString("Method", MethodToString(mnMethod))

                    'New Line
                    XMLNewLine(oWriter, 1)

                    .WriteStartElement("Columns")

                    ' Columns are written in ascending ordinal order. Columns with no rules are
                    ' skipped, so they are gone after the next Load.
                    For Each oColumn As CEasySetupColumn In Columns
                        'Don't save empty columns
                        If oColumn.Rules.Count > 0 Then

                            'New Line
                            XMLNewLine(oWriter, 2)

                            oColumn.Save(oWriter)
                        End If
                    Next

                    'New Line
                    XMLNewLine(oWriter, 1)
                    .WriteEndElement() 'Columns

                    'New Line
                    XMLNewLine(oWriter, 0)
                    .WriteEndElement() 'Setup

                    .WriteEndDocument()
                End With

                ' Closed and cleared before the rename so the temp file's handle is released and
                ' the Finally block does not close it a second time.
                oWriter.Close()
                oWriter = Nothing

                ' Between the delete and the rename, sFile does not exist. If the rename fails,
                ' only the temp file remains.
                If File.Exists(sFile) Then
                    File.Delete(sFile)
                End If

                FileSystem.Rename(sTmp, sFile)

            Catch oException As Exception
                LogError(oException, Err.Number, Err.Description, True)
            Finally
                ' Closes the writer when writing failed before the explicit close. The temp file
                ' stays on disk until the next Save deletes it.
                If oWriter IsNot Nothing Then
                    oWriter.Close()
                End If
            End Try

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try
    End Sub

    ''' <summary>
    ''' Regenerates the scripts first so the compile sees the current rules. It returns False after
    ''' showing the compile errors in a message box, and also returns False when an exception is
    ''' logged instead of rethrown.
    ''' </summary>
    Public Function Compile() As Boolean
        Const PROCEDURE_NAME As String = "Compile"
        Dim sException As String = String.Empty

        Try

            SaveScripts()

            Dim sErrors As String
            If CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileSetups, msName, _
                 False, False, False, False, mdLastModified, sErrors) = False Then

                Dim sMessage As String = "Compile error: " & vbCrLf & sErrors
                MsgBox(sMessage, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly,
                       msName & ": Setup Compile Errors")
                Compile = False
                Exit Function
            Else
                Compile = True
            End If

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try

    End Function

    ''' <summary>
    ''' Builds the script function name for one rule. Example: setup "Alpha", column 3, priority 1
    ''' gives "_Alpha_Column_3_Pri_1" before ScriptNameFix adjusts it.
    ''' </summary>
    Public Shared Function GetFunctionName(ByVal sSetup As String, _
                                    ByVal nColumn As Integer, _
                                    ByVal nPriority As Integer) As String
        Const PROCEDURE_NAME As String = "GetFunctionName"
        Dim sException As String = String.Empty

        Try

            GetFunctionName = CIDE.ScriptNameFix("_" & sSetup & "_Column_" & nColumn.ToString & "_Pri_" & nPriority.ToString)

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try
    End Function

    Public Sub SaveScripts()
        Const PROCEDURE_NAME As String = "SaveScripts"
        Dim sException As String = String.Empty

        Try

            ' Existing scripts for this setup are deleted first, so functions for rules removed
            ' since the last run do not remain in the project.
            CIDE.DeleteProjectScripts(enuVBACompileProject.enuCompileSetups, msName)

            For Each oColumn As CEasySetupColumn In Columns
                ' Each rule becomes one function named by its FunctionName, with its Formula as
                ' the body.
                For Each oRule As CEasySetupColorRule In oColumn.Rules
                    SaveScript(sFunction:=oRule.FunctionName,
                               sScript:=oRule.Formula)
                Next
            Next

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try
    End Sub

    Public Sub SaveScript(ByVal sFunction As String, ByVal sScript As String)
        Const PROCEDURE_NAME As String = "SaveScript"
        Dim sException As String = String.Empty

        Try
            ' Line breaks become spaces so a multi-line formula becomes one expression. "Return "
            ' is added unless the trimmed text already starts with "Return" in any case. Example:
            ' "a > 5" becomes "Return a > 5", while "return a" is left as it is.
            sScript = sScript.Replace(vbCrLf, " ").Trim

            If InStr(sScript, "Return", CompareMethod.Text) <> 1 Then
                sScript = "Return " & sScript
            End If
            CIDE.SaveScript(enumVBAScriptType.enuSetupFunc,
                      msName, _
                      sFunction, _
                      sScript,
                      True)

        Catch oException As Exception When FilterNativeException(GetExceptionPointers(), sException)
#If TRACE_EXCEPTIONS Then
            LogError(oException, PROCEDURE_NAME & " - Native Exception: " & Err.Number & ", '" & sException & "', in " & Err.Source & ", " & Err.Description)
#Else
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sException, False)
#End If
        End Try

    End Sub

End Class
