' Holds one folder of symbol lists: a name, an ID string, three permission flags and a
' CSymbolListCollection that is built on first use. The ID decides the folder's kind, except
' PairTrader, which is decided by its name. The analyzed-state and timeframe queries combine the
' per-list answers from the collection into one answer for the folder. Adds and deletes go through
' Lists so the collection exists first, while CopyTo reads the field directly so a source with no
' collection is not given one. Most getters and public methods catch an exception only when
' modOTError.FilterNativeException accepts it; they then log it and return the type's default
' value.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports VelnoMex
Imports ZenveLor
Imports VTNDSServices110

''' <summary>
''' The three GUID constants below are passed here as the COM class, interface and events
''' identities, so COM clients bind to these values.
''' </summary>
<ComClass(CSymbolListFolder.ClassId, CSymbolListFolder.InterfaceId, CSymbolListFolder.EventsId)> _
Public Class CSymbolListFolder
    Implements IComparable


#Region " Class Interface Declarations "
    ''' <summary>
    ''' COM clients that were registered against these GUIDs find the class by them, so changing any
    ''' of them breaks those clients.
    ''' </summary>
    Public Const ClassId As String = "10955AD4-D6FD-47E3-8F45-129C174D5B9A"
    Public Const InterfaceId As String = "011C2A22-42BD-42A4-A40D-A4D7C2B213CC"
    Public Const EventsId As String = "DB8799F6-24F9-4847-AE8A-30F0CC1A0F5A"
#End Region

    Private msFolderName As String
    ''' <summary>
    ''' The kind properties compare this value, case-sensitively, against "0", "OMNIVEST_ID" and
    ''' "MYGROUPS", and also test whether it parses as a negative integer.
    ''' </summary>
    Private msFolderID As String
    ''' <summary>
    ''' All three permission flags start as False; only their setters and CopyTo change them.
    ''' </summary>
    Private mbIsEditable As Boolean
    Private mbIsDeletable As Boolean
    Private mbIsViewable As Boolean

    ''' <summary>
    ''' This is created on the first read of Lists. AddList(String), DeleteList and
    ''' ContainsTimeframe go through Lists, so the collection is created if needed.
    ''' </summary>
    Private moSymbolLists As CSymbolListCollection

    Public Sub New()
        ' Delegates to the named constructor with an empty name, so IDs and flags get the same
        ' starting values on both paths.
        Me.New("")
    End Sub

    Public Sub New(ByVal sFolderName As String)
        ' The name is assigned to the field directly, which skips IsValidFolderName, so an empty
        ' name is accepted here but refused by the FolderName setter.
        msFolderName = sFolderName
        msFolderID = String.Empty
    End Sub


    Public Property FolderName() As String
        Get
            Const cThisProc As String = "FolderName"
            Dim sEM As String = String.Empty

            Try
                FolderName = msFolderName
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' An empty value is ignored silently, leaving the old name in place. A Nothing value
            ' makes Length throw inside IsValidFolderName; if the filter catches that, False comes
            ' back and the name is also left unchanged.
            If IsValidFolderName(Value) = True Then
                msFolderName = Value
            End If
        End Set
    End Property

    Public Property FolderID() As String
        Get
            Const cThisProc As String = "FolderID"
            Dim sEM As String = String.Empty

            Try
                FolderID = msFolderID
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' No validation is done, so any string, including Nothing, becomes the ID that the
            ' kind properties test.
            msFolderID = Value
        End Set
    End Property

    Public ReadOnly Property Lists() As CSymbolListCollection
        Get
            Const cThisProc As String = "Lists"
            Dim sEM As String = String.Empty

            Try
                ' Creating the collection here lets every caller of Lists, including the
                ' IsAnalyzed and IsAlwaysAnalyzed loops, treat "no lists yet" as an empty
                ' collection rather than Nothing.
                If moSymbolLists Is Nothing Then moSymbolLists = New CSymbolListCollection

                Lists = moSymbolLists
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public Property IsEditable() As Boolean
        Get
            Const cThisProc As String = "IsEditable"
            Dim sEM As String = String.Empty

            Try
                IsEditable = mbIsEditable
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsEditable = Value
        End Set
    End Property

    Public Property IsDeletable() As Boolean
        Get
            Const cThisProc As String = "IsDeletable"
            Dim sEM As String = String.Empty

            Try
                IsDeletable = mbIsDeletable
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsDeletable = Value
        End Set
    End Property

    Public ReadOnly Property IsAnalyzed() As Boolean
        Get
            Const cThisProc As String = "IsAnalyzed"
            Dim sEM As String = String.Empty

            Try
                Dim oList As CSymbolList
                For Each oList In Lists
                    ' Or does not short-circuit, so IsAnyChildAnalyzed is evaluated even when the
                    ' list itself is analyzed. The first list for which either test is True ends
                    ' the scan with True.
                    If oList.IsAnalyzed Or oList.IsAnyChildAnalyzed Then
                        IsAnalyzed = True
                        Exit Property
                    End If
                Next

                ' This is reached for an empty folder or when no list or child is analyzed.
                IsAnalyzed = False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public Property IsViewable() As Boolean
        Get
            Const cThisProc As String = "IsViewable"
            Dim sEM As String = String.Empty

            Try
                IsViewable = mbIsViewable
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsViewable = Value
        End Set
    End Property

    Public ReadOnly Property IsStaticFolder() As Boolean
        Get
            Const cThisProc As String = "IsStaticFolder"
            Dim sEM As String = String.Empty

            Try
                ' String.Compare against Nothing returns a non-zero value instead of throwing, so
                ' a folder whose ID was never set is not static. Only the exact text "0" matches,
                ' not "00" or " 0".
                IsStaticFolder = String.Compare(FolderID, "0") = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsOmniVestFolder() As Boolean
        Get
            Const cThisProc As String = "IsOmniVestFolder"
            Dim sEM As String = String.Empty

            Try
                IsOmniVestFolder = String.Compare(FolderID, "OMNIVEST_ID") = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsCustomGroupFolder() As Boolean
        Get
            Const cThisProc As String = "IsCustomGroupFolder"
            Dim sEM As String = String.Empty

            Try
                IsCustomGroupFolder = String.Compare(FolderID, "MYGROUPS") = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsOmniScanFolder() As Boolean
        Get
            Const cThisProc As String = "IsOmniScanFolder"
            Dim sEM As String = String.Empty

            Try
                ' This is the catch-all kind: a folder with ID "-3" and name "Lists" matches none
                ' of the four tests and counts as OmniScan. Because the tests do not check
                ' IsUserFolder, a user folder is also reported as OmniScan.
                IsOmniScanFolder = Not (IsStaticFolder() OrElse IsCustomGroupFolder() OrElse IsPairTraderFolder() OrElse IsOmniVestFolder())
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsPairTraderFolder() As Boolean
        Get
            Const cThisProc As String = "IsPairTraderFolder"
            Dim sEM As String = String.Empty

            Try
                ' Unlike the other kind tests, this checks the name rather than the ID, so
                ' renaming a folder to exactly "PairTrader" changes its kind.
                IsPairTraderFolder = String.Compare(FolderName, "PairTrader") = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsUserFolder() As Boolean
        Get
            Const cThisProc As String = "IsUserFolder"
            Dim sEM As String = String.Empty

            Try
                ' Negative numeric IDs are user folders. A Nothing ID or a non-numeric ID such as
                ' "MYGROUPS" is not a user folder.
                Dim nID As Integer
                ' An ID of "0" parses to zero, which is not negative, so a static folder is never
                ' also a user folder.
                IsUserFolder = Integer.TryParse(FolderID, nID) AndAlso nID < 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsAlwaysAnalyzed() As Boolean
        Get
            Const cThisProc As String = "IsAlwaysAnalyzed"
            Dim sEM As String = String.Empty

            Try
                ' An empty folder reports False, not the True an empty loop would give.
                If Lists.Count = 0 Then
                    IsAlwaysAnalyzed = False
                    Exit Property
                End If

                Dim oList As CSymbolList
                For Each oList In Lists
                    ' A list whose BasedOn is "U" blocks the result even when that list reports
                    ' IsAlwaysAnalyzed itself.
                    If oList.BasedOn = "U" Then
                        IsAlwaysAnalyzed = False
                        Exit Property
                    End If

                    If oList.IsAlwaysAnalyzed = False Then
                        IsAlwaysAnalyzed = False
                        Exit Property
                    End If
                Next

                ' True only when there is at least one list and every list passed both checks; for
                ' example, two lists with BasedOn other than "U" and both always analyzed give
                ' True.
                IsAlwaysAnalyzed = True
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
            End Try
        End Get
    End Property

    Public Function AddList(ByVal sListName As String) As Boolean
        Const cThisProc As String = "AddList"
        Dim sEM As String = String.Empty

        Try
            ' The new list takes this folder's current FolderID, so the ID should be set before
            ' lists are added by name.
            Dim oList As CSymbolList = Lists.AddList(New CSymbolList(sListName, FolderID))

            ' Success means the collection's AddList returned an object. If an exception is
            ' caught, the result is False.
            AddList = (oList Is Nothing = False)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function

    Public Function AddList(ByVal oSymbolList As CSymbolList) As CSymbolList
        Const cThisProc As String = "AddList"
        Dim sEM As String = String.Empty

        Try
            Lists.AddList(oSymbolList)
            ' The argument is returned whatever the collection's AddList returned, so a
            ' non-Nothing result does not prove the list was stored. Nothing is returned only when
            ' the filter catches an exception.
            AddList = oSymbolList
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function

    Public Function DeleteList(ByVal sListID As String) As Boolean
        Const cThisProc As String = "DeleteList"
        Dim sEM As String = String.Empty

        Try
            ' The result comes straight from the collection's Remove for this ID; False is also
            ' returned if an exception is caught.
            DeleteList = Lists.Remove(sListID)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function

    Public Function DeleteList(ByVal oSymbolList As CSymbolList) As Boolean
        Const cThisProc As String = "DeleteList"
        Dim sEM As String = String.Empty

        Try
            DeleteList = Lists.Remove(oSymbolList)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function

    Public Function IsValidFolderName(ByVal sNewValue As String) As Boolean
        Const cThisProc As String = "IsValidFolderName"
        Dim sEM As String = String.Empty

        Try
            ' The check is length only, so a name of one space passes.
            IsValidFolderName = sNewValue.Length > 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function

    Public Sub CopyTo(ByVal oFolder As CSymbolListFolder, ByVal bAnalyzedOnly As Boolean)
        Const cThisProc As String = "CopyTo"
        Dim sEM As String = String.Empty

        Try
            ' Private fields of the target are written directly, which bypasses the FolderName
            ' setter's check, so an empty source name is copied as is.
            oFolder.msFolderName = msFolderName
            oFolder.msFolderID = msFolderID
            oFolder.mbIsEditable = mbIsEditable
            oFolder.mbIsDeletable = mbIsDeletable
            oFolder.mbIsViewable = mbIsViewable

            ' A source whose lists were never read has no collection and copies no lists. In that
            ' case the target's Lists is not touched either.
            If moSymbolLists Is Nothing = False Then
                Dim oList As CSymbolList
                For Each oList In moSymbolLists
                    ' With bAnalyzedOnly set, a list is skipped only when neither it nor any child
                    ' is analyzed; an unanalyzed list with one analyzed child is still copied.
                    If bAnalyzedOnly = True Then
                        If oList.IsAnalyzed = False Then
                            If oList.IsAnyChildAnalyzed = False Then
                                Continue For
                            End If
                        End If
                    End If

                    'create a new symbol list, copy the source one into it, and then
                    'add the new symbol list to the new folder's collection:
                    Dim oNewList As New CSymbolList(oList.ListName, oList.FolderID)
                    ' The flag is passed down so the list's own copy can filter its contents in
                    ' the same way. Each copy keeps the source list's FolderID, not the target
                    ' folder's ID.
                    oList.CopyTo(oNewList, bAnalyzedOnly)
                    ' Copies are appended to whatever lists the target already holds; nothing in
                    ' the target is cleared first.
                    oFolder.AddList(oNewList)
                Next 'oList
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Sub

    Public Function ContainsTimeframe(ByVal nTimeframeFilter As enuTimeframeFilter, _
                                      ByVal oTimeframe As CPeriod, _
                                      ByVal bOnlyThisTimeframe As Boolean) As Boolean
        Const cThisProc As String = "ContainsTimeframe"
        Dim sEM As String = String.Empty

        Try
            Dim bReturnValue As Boolean = False

            ' The enuAll filter answers True even for a folder with no lists, and it returns
            ' before Lists is read.
            If nTimeframeFilter = enuTimeframeFilter.enuAll Then
                Return True
            End If

            Dim oList As CSymbolList
            ' The loop does not stop at the first match, so every list's ContainsTimeframe runs.
            ' An empty folder returns False.
            For Each oList In Lists
                If oList.ContainsTimeframe(nTimeframeFilter, oTimeframe, bOnlyThisTimeframe) = True Then
                    bReturnValue = True
                End If
            Next

            Return bReturnValue
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function

    Private Function CreateSymbolListFromID(ByVal sListID As String) As Boolean
        ' Returns True for every ID without reading it.
        Return True
    End Function

    Private Function GetUniqueFolderID() As String
        Return ""
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Const cThisProc As String = "CompareTo"
        Dim sEM As String = String.Empty

        Try
            Dim oFolder As CSymbolListFolder

            ' A folder passes straight through. A String is resolved through goSymbolListManager,
            ' first as an ID and then as a name, and then compared as a folder.
            If TypeOf obj Is CSymbolListFolder Then
                oFolder = CType(obj, CSymbolListFolder)
            ElseIf TypeOf obj Is String Then
                oFolder = goSymbolListManager.FindFolderByID(Nothing, DirectCast(obj, String))
                If oFolder Is Nothing Then
                    oFolder = goSymbolListManager.FindFolderByName(Nothing, DirectCast(obj, String))
                End If

                If oFolder Is Nothing Then
                    ' An unresolved string gives -1, as do Nothing and any other type, because
                    ' TypeOf Nothing Is T is False.
                    Return -1
                End If
            Else
                Return -1
            End If

            'delegate to the typed comparer:
            Return CompareTo(oFolder)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function

    Public Function CompareTo(ByVal oFolder As CSymbolListFolder) As Integer
        Const cThisProc As String = "CompareTo"
        Dim sEM As String = String.Empty

        Try
            ' Both fields must match, case-sensitively: a folder with the same ID but a different
            ' name is not equal. A Nothing argument throws here, and the result then depends on
            ' the filter.
            If String.Compare(oFolder.FolderID, FolderID) = 0 AndAlso _
                (String.Compare(oFolder.FolderName, FolderName) = 0) Then
                Return 0
            End If

            ' Every mismatch gives -1 and no path gives a positive value, so this tests equality
            ' only and does not define a sort order; a sort using it depends on the argument
            ' order.
            Return -1
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sEM)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEM, False)
        End Try
    End Function


End Class
