' Builds an in-memory tree of a folder on disk, with its subfolders as branches and files of one
' extension as leaves, and lets callers find, add, remove and tag nodes by folder path. Each node
' holds its children in an array plus a separate count, and a link to its parent. Load rebuilds a
' node's children from disk, recursing into every subfolder. The path-based Add, Remove and
' Contains first locate the target folder node with DirectoryItem's depth-first search, then act
' on that node's direct children by name, ignoring case. Exceptions accepted by
' ModOTError.FilterNativeException are logged and not rethrown, so the member then returns its
' default value (Nothing, False or 0).
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTProcess110
Imports VTVotingEngine110
Imports VTVBA110
Imports VTPatternEngine110
Imports VTGraphs110
Imports VTEditor110

<ComClass("4689D7CD-550B-4E54-B8BA-134FC58AB9A7", "B4319433-5FB3-45E2-9A3B-6384E10A7DCC")> _
Partial Public Class CDirectoryTree
	Implements IDisposable
	
	''' <summary>
	''' Only nodes with this set are matched or descended into by DirectoryItem, so the path-based
	''' members never add children under a file node.
	''' </summary>
	Private mbIsDirectory As Boolean
	Private msName As String
	Private msFullPath As String
	Private moData As Object
	
	''' <summary>
	''' Only the first mnNumItems slots are valid; after Load skips files, the array can be longer
	''' than the count, with Nothing in the trailing slots.
	''' </summary>
	Private maoItems() As CDirectoryTree
	Private mnNumItems As Integer
	
	''' <summary>
	''' Back-link given to every child created by Add and Load.
	''' </summary>
	Private moParent As CDirectoryTree
	
	Public ReadOnly Property IsDirectory() As Boolean
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				IsDirectory = mbIsDirectory
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	Public ReadOnly Property Name() As String
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				Name = msName
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	Public ReadOnly Property FullPath() As String
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				FullPath = msFullPath
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	Public ReadOnly Property Data() As Object
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				Data = moData
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	Public ReadOnly Property NumItems() As Integer
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				NumItems = mnNumItems
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	''' <summary>
	''' Counts direct children only, not the whole subtree; NumDirectories below works the same way.
	''' </summary>
	Public ReadOnly Property NumFiles() As Integer
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				Dim nNumFiles As Integer = 0
				
				Dim nTest As Integer
				For nTest = 0 To mnNumItems - 1
					If Not maoItems(nTest).IsDirectory Then nNumFiles = nNumFiles + 1
				Next 
				
				NumFiles = nNumFiles
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	Public ReadOnly Property NumDirectories() As Integer
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				Dim nNumDirectories As Integer = 0
				
				Dim nTest As Integer
				For nTest = 0 To mnNumItems - 1
					If maoItems(nTest).IsDirectory Then nNumDirectories = nNumDirectories + 1
				Next 
				
				NumDirectories = nNumDirectories
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	''' <summary>
	''' Valid indexes are 0 to NumItems - 1; slots past that may hold Nothing after Load.
	''' </summary>
	Public Default ReadOnly Property Item(ByVal nIndex As Integer) As CDirectoryTree
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				Item = maoItems(nIndex)
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	''' <summary>
	''' Returns the first child whose name matches, ignoring case, or Nothing when none does.
	''' </summary>
	Public Default ReadOnly Property Item(ByVal sName As String) As CDirectoryTree
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				Dim nIndex As Integer
				For nIndex = 0 To mnNumItems - 1
					If String.Compare(maoItems(nIndex).Name, sName, True) = 0 Then
						Item = maoItems(nIndex)
						Exit Property
					End If
				Next 
				
				Item = Nothing
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	Public ReadOnly Property Parent() As CDirectoryTree
		Get
			
			Dim sProcName As String = String.Empty
			
			Try 
				
				Parent = moParent
				
			Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				
                ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
				
			End Try 
		End Get
	End Property
	
	''' <summary>
	''' The payload is carried for callers only; none of the tree logic reads it.
	''' </summary>
	Public Sub SetData(ByVal oData As Object)
		
		Dim sProcName As String = String.Empty
		
		Try 
			
			moData = oData
			
		Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			
            ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
			
		End Try 
	End Sub
	
	''' <summary>
	''' Returns Nothing when no folder node matches sPath. If a child with the name already exists,
	''' ignoring case, that child is returned unchanged, even if its directory flag differs from
	''' bDirectory. Otherwise the child's path is the folder's path joined with the name, e.g.
	''' "C:\A" and "b" give "C:\A\b".
	''' </summary>
	Public Function Add(ByVal sPath As String, ByVal sName As String, ByVal bDirectory As Boolean) As CDirectoryTree
		
		Dim sProcName As String = String.Empty
		
		Try 
			
			Dim oItem As CDirectoryTree
			
			Dim oDir As CDirectoryTree = DirectoryItem(Me, sPath)
			If oDir Is Nothing Then
				Add = Nothing
				Exit Function
			End If
			
			If oDir.Contains(sName) Then
				
				Add = oDir.Item(sName)
				
			Else
				
				oItem = New CDirectoryTree(oDir, System.IO.Path.Combine(oDir.FullPath, sName), sName, bDirectory)
				oDir.Add(oItem)
				
				Add = oItem
				
			End If
			
		Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			
            ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
			
		End Try 
	End Function
	
	''' <summary>
	''' A duplicate name is skipped silently. ReDim Preserve to mnNumItems leaves exactly one free
	''' slot: with 3 items the array becomes slots 0 to 3, the new item goes in slot 3 and the count
	''' becomes 4. This also drops any trailing Nothing slots left by Load.
	''' </summary>
	Public Sub Add(ByVal oItem As CDirectoryTree)
		
		Dim sProcName As String = String.Empty
		
		Try 
			
			If Contains(oItem.Name) Then Exit Sub
			
			ReDim Preserve maoItems(mnNumItems)
			
			maoItems(mnNumItems) = oItem
			
			mnNumItems = mnNumItems + 1
			
		Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			
            ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
			
		End Try 
	End Sub
	
	''' <summary>
	''' Does nothing when either the folder or the named child is not found.
	''' </summary>
	Public Sub Remove(ByVal sPath As String, ByVal sName As String)
		
		Dim sProcName As String = String.Empty
		
		Try 
			
			Dim oDir As CDirectoryTree = DirectoryItem(Me, sPath)
			If oDir Is Nothing Then Exit Sub
			
			oDir.Remove(sName)
			
		Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			
            ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
			
		End Try 
	End Sub
	
	''' <summary>
	''' Returns False when the folder itself is not in the tree.
	''' </summary>
	Public Function Contains(ByVal sPath As String, ByVal sName As String) As Boolean
		
		Dim sProcName As String = String.Empty
		
		Try 
			
			Dim oDir As CDirectoryTree = DirectoryItem(Me, sPath)
			If oDir Is Nothing Then
				Contains = False
				Exit Function
			End If
			
			Contains = oDir.Contains(sName)
			
		Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			
            ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
			
		End Try 
	End Function
	
	''' <summary>
	''' Replaces the node's children with a fresh listing from disk. Files are listed first and
	''' subfolders after them, and every subfolder becomes a node even when it holds no matching
	''' files.
	''' </summary>
	Public Sub Load(ByVal sExtension As String)
		
		Dim sProcName As String = String.Empty
		
		Try 
			
			mnNumItems = 0
			' An empty array, so the early exit for a missing folder still leaves a usable
			' zero-length array.
			ReDim maoItems(- 1)
			
			Dim oDirectory As New System.IO.DirectoryInfo(msFullPath)
			If Not oDirectory.Exists Then Exit Sub
			
			' The wildcard can also match names whose extension only begins with sExtension, so
			' each match is checked again for an exact extension below.
			Dim oFiles() As System.IO.FileInfo = oDirectory.GetFiles("*" & sExtension)
			Dim oDirectories() As System.IO.DirectoryInfo = oDirectory.GetDirectories
			
			' Sized for every listed entry. With 2 files, one of which passes the check, and 1
			' folder, the array has 3 slots but the count ends at 2, and slot 2 stays Nothing.
			ReDim maoItems(oFiles.Length + oDirectories.Length - 1)
			
			Dim nIndex As Integer
			For nIndex = 0 To oFiles.Length - 1
				If String.Compare(oFiles(nIndex).Extension, sExtension, True) = 0 Then
					' File nodes are named without their extension, while FullPath keeps it.
					maoItems(mnNumItems) = New CDirectoryTree(Me, oFiles(nIndex).FullName, System.IO.Path.GetFileNameWithoutExtension(oFiles(nIndex).Name), False)
					mnNumItems = mnNumItems + 1
				End If
			Next 
			
			For nIndex = 0 To oDirectories.Length - 1
				maoItems(mnNumItems) = New CDirectoryTree(Me, oDirectories(nIndex).FullName, oDirectories(nIndex).Name, True)
				' The child is loaded before the count is raised, so the whole subtree is read
				' depth-first.
				maoItems(mnNumItems).Load(sExtension)
				mnNumItems = mnNumItems + 1
			Next 
			
		Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			
            ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
			
		End Try 
	End Sub
	
	''' <summary>
	''' Drops the references to the payload and the child array; the children themselves are not
	''' disposed here.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		
		Dim sProcName As String = String.Empty
		
		Try 
			
			moData = Nothing
			maoItems = Nothing
			
		Catch ex As Exception When ModOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			
            ModOTError.LogError(ex, ERR.Number, ERR.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
			
		End Try 
	End Sub
	
	''' <summary>
	''' Depth-first search from oRoot that returns the first folder node whose FullPath equals
	''' sPath, ignoring case and separator style. File nodes never match and are never searched.
	''' </summary>
	Private Function DirectoryItem(ByVal oRoot As CDirectoryTree, ByVal sPath As String) As CDirectoryTree
		
		Dim nIndex As Integer
		Dim oItem As CDirectoryTree
		
		If oRoot.IsDirectory Then
			
			' This appended separator is cut off again by TrimEnd in the comparison, so "C:\A" and
			' "C:\A\" find the same node.
			If sPath.Chars(sPath.Length - 1) <> "\"c Then sPath = sPath & "\"
			' Both slashes separate folders (the file system's paths come back with "/" on Mono,
			' the program builds them with "\"), a folder's path may end with one or not, and a
			' doubled one (the program folder's path ends with one) counts once.
			If String.Compare(oRoot.FullPath.Replace("/"c, "\"c).Replace("\\", "\").TrimEnd("\"c), sPath.Replace("/"c, "\"c).Replace("\\", "\").TrimEnd("\"c), True) = 0 Then
				
				DirectoryItem = oRoot
				Exit Function
				
			Else
				
				' File children return Nothing at once, so only subfolders are searched deeper.
				For nIndex = 0 To oRoot.NumItems - 1
					
					oItem = DirectoryItem(oRoot.Item(nIndex), sPath)
					
					If Not (oItem Is Nothing) Then
						DirectoryItem = oItem
						Exit Function
					End If
					
				Next 
				
			End If
			
		End If
		
		DirectoryItem = Nothing
		
	End Function
	
	''' <summary>
	''' Removes only the first match, ignoring case. The match is disposed before it is dropped.
	''' </summary>
	Private Function Remove(ByVal sName As String) As Boolean
		
		Dim nIndex As Integer
		
		For nIndex = 0 To mnNumItems - 1
			
			If String.Compare(maoItems(nIndex).Name, sName, True) = 0 Then
				
				maoItems(nIndex).Dispose()
				
				' Shifts the later items down one slot. With 4 items, removing index 1 copies the
				' 2 items at indexes 2 and 3 to indexes 1 and 2; the count becomes 3 and the array
				' is trimmed to slots 0 to 2. Removing the last remaining item ReDims to -1, which
				' leaves an empty array.
				Array.Copy(maoItems, nIndex + 1, maoItems, nIndex, mnNumItems - nIndex - 1)
				mnNumItems = mnNumItems - 1
				
				ReDim Preserve maoItems(mnNumItems - 1)
				
				Return True
				
			End If
			
		Next 
		
		Return False
		
	End Function
	
	''' <summary>
	''' Checks direct children only, ignoring case; both Add overloads rely on it to keep names
	''' unique within a folder.
	''' </summary>
	Private Function Contains(ByVal sName As String) As Boolean
		
		Dim nIndex As Integer
		
		For nIndex = 0 To mnNumItems - 1
			
			If String.Compare(maoItems(nIndex).Name, sName, True) = 0 Then
				Return True
			End If
			
		Next 
		
		Return False
		
	End Function
End Class
