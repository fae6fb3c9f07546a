' Holds an editor's view of its text and its undo history. Document does not keep its own copy of
' the text: it reads it live from its TextEditorControl. It also owns the UndoStack that the
' control pushes to on each text change and pops on Undo and Redo. UndoStack keeps whole texts on
' two stacks, and Undo and Redo each move the current text onto the opposite stack, so stepping
' back and forth loses nothing. DocumentEventArgs carries the Document with the control's
' DocumentChanged event.
Namespace Global.Editor

    ''' <summary>
    ''' The text of an editor control, its line count and its undo history.
    ''' </summary>
    Public Class Document

        Private ReadOnly moEditor As TextEditorControl
        Private ReadOnly moUndoStack As New UndoStack

        Friend Sub New(ByVal oEditor As TextEditorControl)
            moEditor = oEditor
        End Sub

        Public ReadOnly Property TextContent As String
            Get
                Return moEditor.Text
            End Get
        End Property

        ''' <summary>The number of lines; an empty text has one.</summary>
        Public ReadOnly Property TotalNumberOfLines As Integer
            Get
                ' CRLF is listed before LF so a CRLF pair counts as one break. For example, "a" &
                ' vbCrLf & "b" gives 2, and a trailing line break adds an empty last line.
                Return moEditor.Text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None).Length
            End Get
        End Property

        Public ReadOnly Property UndoStack As UndoStack
            Get
                Return moUndoStack
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The texts before each edit (undo) and those undone (redo). A new edit clears the redo side.
    ''' </summary>
    Public Class UndoStack

        Private ReadOnly mcolUndo As New Stack(Of String)
        Private ReadOnly mcolRedo As New Stack(Of String)

        Public ReadOnly Property CanUndo As Boolean
            Get
                Return mcolUndo.Count > 0
            End Get
        End Property

        Public ReadOnly Property CanRedo As Boolean
            Get
                Return mcolRedo.Count > 0
            End Get
        End Property

        Friend Sub Push(ByVal sBefore As String)
            mcolUndo.Push(sBefore)
            mcolRedo.Clear()
        End Sub

        ''' <summary>
        ''' Callers must check CanUndo (or CanRedo for Redo) first, since Pop on an empty Stack
        ''' throws InvalidOperationException.
        ''' </summary>
        Friend Function Undo(ByVal sCurrent As String) As String
            mcolRedo.Push(sCurrent)
            Return mcolUndo.Pop()
        End Function

        Friend Function Redo(ByVal sCurrent As String) As String
            mcolUndo.Push(sCurrent)
            Return mcolRedo.Pop()
        End Function

        Friend Sub ClearAll()
            mcolUndo.Clear()
            mcolRedo.Clear()
        End Sub

    End Class

    Public Class DocumentEventArgs
        Inherits EventArgs

        Private ReadOnly moDocument As Document

        Public Sub New(ByVal oDocument As Document)
            moDocument = oDocument
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return moDocument
            End Get
        End Property

    End Class

End Namespace
