' Provides tree nodes for a symbol-list view: an abstract base that keeps a checkbox state value
' and a concrete node that wraps one folder. The state is held in its own field, apart from the
' node's standard Checked flag.
Option Explicit On

Imports ZenveLor

Public MustInherit Class CNSTreeNodeBase
	Inherits TreeNode
	
	Private mnCheckBoxState As enuCheckBoxState

	Public Property CheckBoxState() As enuCheckBoxState
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				Return mnCheckBoxState
				
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
		Set(ByVal value As enuCheckBoxState)
			' The setter stores the value without any check, unlike the getter, which is wrapped
			' in error handling.
			mnCheckBoxState = value
		End Set
	End Property
End Class

''' <summary>
''' Represents a folder in the tree and keeps a reference to it for later lookup.
''' </summary>
Public Class CNSTreeNodeFolder
	Inherits CNSTreeNodeBase
	
	Private moFolder As CSymbolListFolder
	
	Public Sub New(ByVal oFolder As CSymbolListFolder)
		' The label is copied from FolderName once, so a later rename of the folder does not
		' change the node's text.
		Text = oFolder.FolderName
		moFolder = oFolder
	End Sub

	Public ReadOnly Property Folder() As CSymbolListFolder
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				Return moFolder
				
			Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
	End Property
End Class
