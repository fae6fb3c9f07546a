' Keeps a folder of custom symbol groups on disk in step with an in-memory CCustomGroupCollection,
' one group per ".TXT" file in the folder. Initialize must run first: it sets the folder path and
' creates the collection that every other member uses. Group files are read lazily, so the first
' call to Groups or to most lookup and edit methods triggers Load through LoadOnDemand. Save
' writes each group and then records the total symbol count in "List.info" in the same folder. In
' most methods, any exception the FilterNativeException filter accepts is logged and swallowed, so
' the caller gets the default return value (Nothing, 0 or False).
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports Microsoft.VisualBasic.MsgBoxResult
Imports Microsoft.VisualBasic.MsgBoxStyle
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ZenveLor.modStringTable
Imports VelnoMex.CIni
Imports VelnoMex.CException
Imports VelnoMex.modDBUtils
Imports VelnoMex.modAppUtils
Imports System.Collections.Generic

''' <summary>
''' Exposes the class to COM using the class, interface and event GUIDs given here.
''' </summary>
<ComClass("08A9C67F-00F5-4C1C-8B6E-1B04B0DA8F7E", "D5830E0A-CE5C-4592-A90B-BBD4F3A20924", "4C81C41B-5A07-46C1-8074-FCFF86AD759C")> _
Public Class CCustomGroupManager
    ''' <summary>
    ''' Compared without regard to case against each file's extension in Load, so ".txt" files count
    ''' as groups too.
    ''' </summary>
    Friend Const GROUP_EXTENSION As String = ".TXT"

    ''' <summary>
    ''' Folder that holds the group files and List.info, set by Initialize and used as the base path
    ''' by every file operation except ListExists and RenameList.
    ''' </summary>
    Friend msPath As String
	
	''' <summary>
	''' These defaults are Shared, so a value set through any instance is seen by every
	''' CCustomGroupManager in the process.
	''' </summary>
	Friend Shared msDefCountry As String
	Friend Shared msDefExchange As String
	Friend Shared mnDefSymbolType As enuSymbolType
	
	Public Property DefaultCountry() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
                DefaultCountry = msDefCountry
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
		End Get
		
		Set(ByVal Value As String)
			msDefCountry = Value
		End Set
	End Property
	
	Public Property DefaultExchange() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
                DefaultExchange = msDefExchange
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
		End Get
		
		Set(ByVal Value As String)
			msDefExchange = Value
		End Set
	End Property
	
	Public Property DefaultSymbolType() As enuSymbolType
		Get
			Dim sNativeStack As String = String.Empty
			Try
                DefaultSymbolType = mnDefSymbolType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
		End Get
		
		Set(ByVal Value As enuSymbolType)
			mnDefSymbolType = Value
		End Set
	End Property
	
	''' <summary>
	''' Created by Initialize; the groups are keyed so that Contains, Item and Remove can look them
	''' up by symbol.
	''' </summary>
	Private mcolGroups As CCustomGroupCollection
	
	''' <summary>
	''' Set only at the end of a Load that succeeds, so LoadOnDemand tries again after a failed load
	''' or a missing folder.
	''' </summary>
	Private mbLoaded As Boolean
	
	Public ReadOnly Property Groups() As CCustomGroupCollection
		Get
			Dim sNativeStack As String = String.Empty
			Try
                'Large groups can bog down the application. Therefore load on demand
                'methods were added to the custom group manager component...
                LoadOnDemand()
                Groups = mcolGroups
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
		End Get
	End Property
	
	''' <summary>
	''' Resets the collection and points the manager at sPath, creating the folder if needed; it
	''' does not read any files, so mbLoaded keeps whatever value it had.
	''' </summary>
	Public Sub Initialize(ByVal sPath As String)
		Dim sNativeStack As String = String.Empty
		
		Try
			mcolGroups = New CCustomGroupCollection
			
			msPath = sPath
			
			'create the list folder if necessary
			If Not System.IO.Directory.Exists(sPath) Then
				System.IO.Directory.CreateDirectory(sPath)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	Public Sub Load()
		Dim sNativeStack As String = String.Empty

		Try

			Dim i As Integer
			Dim oGroup As CCustomGroup
			Dim aoFiles() As System.IO.FileInfo
			
			Unload()
			
			' A folder deleted after Initialize leaves the collection empty and mbLoaded False, so
			' the next LoadOnDemand tries again.
			Dim oDir As New System.IO.DirectoryInfo(msPath)
			If Not oDir.Exists Then Return
			' On Windows a three-character pattern like "*.TXT" also matches longer extensions
			' such as ".TXTX", so the exact extension check below filters those out.
			aoFiles = oDir.GetFiles("*" & GROUP_EXTENSION)
			
			For i = 0 To aoFiles.Length - 1
				If String.Compare(aoFiles(i).Extension, GROUP_EXTENSION, True) = 0 Then
					
					'create a new sublist object
					oGroup = New CCustomGroup
					' Each group is built from its full file path and reads its own contents
					' before it is added.
					oGroup.Initialize((aoFiles(i).FullName))
					oGroup.Load()
					
					'add it to the sublist collection
					mcolGroups.Add(oGroup)
				End If
			Next 
			
			mbLoaded = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	''' <summary>
	''' Each group saves its own file and adds its Count to a running total, which then goes to
	''' List.info; for example, groups of 3 and 5 symbols store Count=8.
	''' </summary>
	Public Sub Save()
		Dim sNativeStack As String = String.Empty
		Dim nNumSymbols As Integer
		Dim oGroup As CCustomGroup
		
		Try
			For Each oGroup In mcolGroups.Values
                oGroup.Save()
                nNumSymbols += oGroup.Count
			Next 
			
			WriteSymbolsCount(nNumSymbols)
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	''' <summary>
	''' Clears the in-memory collection only; files on disk are left as they are, and mbLoaded stays
	''' True.
	''' </summary>
	Public Sub Unload()
		Dim sNativeStack As String = String.Empty
		Try
			mcolGroups.Clear()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	''' <summary>
	''' Groups in memory are dropped and rebuilt from the files on disk.
	''' </summary>
	Public Sub Refresh()
		Dim sNativeStack As String = String.Empty
		Try
			'for now, we'll just unload and reload...
			Unload()
			Load()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	''' <summary>
	''' Sums Count over the groups already in memory without calling LoadOnDemand, so before the
	''' first load it returns 0.
	''' </summary>
	Public Function SymbolsCount() As Integer
		Dim sNativeStack As String = String.Empty
		Dim nNumSymbols As Integer
		Dim oGroup As CCustomGroup

		Try
			nNumSymbols = 0
			'count the number of symbols in all groups
            For Each oGroup In mcolGroups.Values
                nNumSymbols = nNumSymbols + oGroup.Count
            Next
            SymbolsCount = nNumSymbols
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	
	''' <summary>
	''' Stores the current in-memory total in List.info without saving any group file.
	''' </summary>
	Public Sub UpdateSymbolsCount()
		Dim sNativeStack As String = String.Empty
		Try
			WriteSymbolsCount(SymbolsCount)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	''' <summary>
	''' Reads the count stored for this manager's folder by calling the Shared overload with msPath.
	''' </summary>
	Public Function ReadSymbolsCount() As Integer
		Dim sNativeStack As String = String.Empty
		Try
			ReadSymbolsCount = ReadSymbolsCount(msPath)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	
	''' <summary>
	''' Shared so a caller can read the stored count for any folder without creating a manager or
	''' loading its groups; "0" is passed as the fallback value for the Count key.
	''' </summary>
	Public Shared Function ReadSymbolsCount(ByVal sPath As String) As Integer
		Dim sNativeStack As String = String.Empty
		Try
			ReadSymbolsCount = StringToIntegerUS(LoadStringFromIni((sPath & "\List.info"), "General", "Count", "0"))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	
	''' <summary>
	''' Has no handler of its own, so a failure to write the file goes to the calling method's catch
	''' block.
	''' </summary>
	Private Sub WriteSymbolsCount(ByVal nCount As Integer)
		SaveStringToIni((msPath & "\List.info"), "General", "Count", NumericToUS(nCount))
	End Sub
	
	''' <summary>
	''' Builds a group file in msPath for the given symbol and name; the duplicate check and the
	''' save happen in the overload that takes a group object.
	''' </summary>
	Public Function AddGroup(ByVal sSymbol As String, ByVal sName As String) As CCustomGroup
		Dim sNativeStack As String = String.Empty
		Dim oGroup As CCustomGroup
		
		Try
			LoadOnDemand()
			
			'create a new collection object
			oGroup = New CCustomGroup
			oGroup.Initialize(msPath, sSymbol, sName)
			
			'add it to the collection
			AddGroup(oGroup)
			
			'set the return value
			AddGroup = oGroup
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
	
	''' <summary>
	''' GroupExists calls LoadOnDemand first, so the duplicate check sees groups on disk even before
	''' the first load.
	''' </summary>
	Public Sub AddGroup(ByVal oGroup As CCustomGroup)
		Dim sNativeStack As String = String.Empty
		Try
			If GroupExists(oGroup.Symbol) Then
                Throw New VelnoMex.CException("Group already exists: " & oGroup.ToString)
            End If

            LoadOnDemand()

			'save the new group
			oGroup.Save()
			
			'add it to the collection
			mcolGroups.Add(oGroup)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' The group's file is deleted only if the collection holds that symbol.
	''' </summary>
	Public Sub RemoveGroup(ByVal sSymbol As String)
		Dim sNativeStack As String = String.Empty
		Try
			LoadOnDemand()
			
			'make sure the group exists
			If mcolGroups.Contains(sSymbol) Then
				'delete the group file
				mcolGroups(sSymbol).Delete()
			End If
			
			'remove the group
			mcolGroups.Remove(sSymbol)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
	
	''' <summary>
	''' Deletes every file in the folder, List.info and any file that is not a group included, then
	''' empties the collection.
	''' </summary>
	Public Sub RemoveAllGroups(ByVal bDeleteFolder As Boolean)
		Dim sNativeStack As String = String.Empty
		Try
			Dim sFile As String
			Dim asFiles() As String
			
			'delete each file
			asFiles = System.IO.Directory.GetFiles(msPath, "*.*")
			For Each sFile In asFiles
                System.IO.File.Delete(sFile)
			Next 
			
			'unload all groups
			mcolGroups.Clear()
			
			'delete the folder if specified
			If bDeleteFolder Then System.IO.Directory.Delete(msPath)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	''' <summary>
	''' Groups that are not in the collection are ignored; the rename itself, on disk and in memory,
	''' is done by the group.
	''' </summary>
	Public Sub RenameGroup(ByVal sSymbol As String, ByVal sNewName As String)
		Dim sNativeStack As String = String.Empty
		Try
			LoadOnDemand()
			
			'don't proceed if we don't have that group loaded
			If Not mcolGroups.Contains(sSymbol) Then Exit Sub
			
			mcolGroups(sSymbol).Rename(sNewName)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
	
    ''' <summary>
    ''' Passing Nothing and 0 makes the loop in the overload run from 0 To -1, so the new group
    ''' starts empty.
    ''' </summary>
    Public Function CreateGroup() As CCustomGroup
        Dim sNativeStack As String = String.Empty
        Try
            CreateGroup = CreateGroup(Nothing, 0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
	End Function

    ''' <summary>
    ''' Shows the settings dialog to get the new symbol and name, adds the first nNumSymbols entries
    ''' of aoSymbols, then adds and saves the group through AddGroup. For example, nNumSymbols = 2
    ''' adds aoSymbols(0) and aoSymbols(1), so the array must hold at least that many items.
    ''' Cancelling the dialog returns Nothing and creates no file.
    ''' </summary>
    Public Function CreateGroup(ByRef aoSymbols() As CNSSymbol, ByVal nNumSymbols As Integer) As CCustomGroup
        Dim sNativeStack As String = String.Empty
        Try
            LoadOnDemand()

            Dim i As Integer, oGroup As CCustomGroup

            Using oSettingsForm As New frmCustomGroupSettings

                ' The dialog is given this manager as its context.
                oSettingsForm.Initialize(Me)
                If oSettingsForm.ShowDialog <> Windows.Forms.DialogResult.OK Then
                    oSettingsForm.Close()
                    Return Nothing
                End If

                oGroup = New CCustomGroup
                oGroup.Initialize(msPath, oSettingsForm.GroupSymbol, oSettingsForm.GroupName)

            End Using

            'add symbols (if any)
            For i = 0 To nNumSymbols - 1
                oGroup.AddSymbol(aoSymbols(i))
            Next

            AddGroup(oGroup)
            CreateGroup = oGroup
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
	
	''' <summary>
	''' Copies an existing group's symbols into a new group whose symbol and name come from the
	''' settings dialog. It returns Nothing if the source symbol is unknown or the dialog is
	''' cancelled. Exit Function inside the Using block still disposes the form.
	''' </summary>
	Public Function DuplicateGroup(ByVal sSymbol As String) As CCustomGroup
		Dim oGroup As CCustomGroup
		Dim oNewGroup As CCustomGroup
        Dim aoSymbols() As CNSSymbol
		Dim i As CNSSymbol
		Dim sNativeStack As String = String.Empty
		
		Try
			LoadOnDemand()
			
			'make sure the source group exists
			If Not GroupExists(sSymbol) Then
				DuplicateGroup = Nothing
				Exit Function
			End If
			oGroup = Groups.Item(sSymbol)
			
			'get the new group settings
			Using oSettingsForm As New frmCustomGroupSettings

                oSettingsForm.Initialize(Me)
                If oSettingsForm.ShowDialog <> Windows.Forms.DialogResult.OK Then
                    DuplicateGroup = Nothing
                    Exit Function
                End If

                oNewGroup = New CCustomGroup
                oNewGroup.Initialize(msPath, oSettingsForm.GroupSymbol, oSettingsForm.GroupName)

                'add the symbols to new group
                oGroup.GetSymbols(aoSymbols)
                For Each i In aoSymbols
                    oNewGroup.AddSymbol(i)
                Next

            End Using

			' Goes through AddGroup, so a symbol that is already in use is rejected and the new
			' group is saved to disk.
			AddGroup(oNewGroup)
			DuplicateGroup = oNewGroup

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

	''' <summary>
	''' Compares by group symbol; GroupNameExists does the same check on display names.
	''' </summary>
	Public Function GroupExists(ByVal sSymbol As String) As Boolean
		Dim sNativeStack As String = String.Empty
		Try
			LoadOnDemand()

			GroupExists = mcolGroups.ContainsSymbol(sSymbol)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	
	Public Function GroupNameExists(ByVal sName As String) As Boolean
		Dim sNativeStack As String = String.Empty
		Try
			LoadOnDemand()

			GroupNameExists = mcolGroups.ContainsName(sName)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
	End Function
	
	''' <summary>
	''' Works only on the sPath argument and not on msPath, checking for a list folder named by
	''' CFileDatabase.SymbolToFile.
	''' </summary>
	Public Function ListExists(ByVal sPath As String, ByVal sName As String) As Boolean
		Dim sNativeStack As String = String.Empty
		Try
			ListExists = DirectoryExists(sPath & "\" & CFileDatabase.SymbolToFile(sName))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function
	
	''' <summary>
	''' Nothing happens if the source folder is missing; Directory.Move throws if the target folder
	''' already exists, and that error goes to the catch block.
	''' </summary>
	Public Sub RenameList(ByVal sPath As String, ByVal sName As String, ByVal sNewName As String)
		Dim sNativeStack As String = String.Empty
		Try
			'don't proceed if the list folder doesn't exist
			If Not DirectoryExists(sPath & "\" & CFileDatabase.SymbolToFile(sName)) Then Exit Sub
			
			System.IO.Directory.Move(sPath & "\" & CFileDatabase.SymbolToFile(sName), sPath & "\" & CFileDatabase.SymbolToFile(sNewName))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub
	
	''' <summary>
	''' Runs Load only while mbLoaded is False, so only the first call after Initialize, or the next
	''' call after a failed load, reads from disk.
	''' </summary>
	Private Sub LoadOnDemand()
		If (Not mbLoaded) Then
			'the sublists have not been loaded, so go ahead and do it...
			Me.Load()
		End If
	End Sub

End Class
