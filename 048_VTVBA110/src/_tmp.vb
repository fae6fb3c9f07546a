Namespace Global.Editor
    Public Class TextEditorControl
        Inherits Control
        Public Class KeywordProperty
        End Class
        Public Event DocumentChanged As EventHandler(Of DocumentEventArgs)
        Public Event Changed As EventHandler
    End Class
    Public Class DocumentEventArgs
        Inherits EventArgs
    End Class
    Public Class Document
    End Class
    Public Class CMethodSignature
    End Class
    Public Class Enums2
    End Class
End Namespace
Namespace Global.Editor
  Partial Public Class Enums
    Public Enum UserType
        None
    End Enum
  End Class
End Namespace
Public Interface ICompileNotification
    Sub UpdateDelegate(ByVal nCompileType As enuVBACompileProject)
    Function Key() As String
    Function StackTrace() As String
End Interface
Public Class FormulaBuilderEventArgs
    Inherits EventArgs
End Class
Public Class NamedFormulaEventArgs
    Inherits EventArgs
End Class
Public Class ctlFormulaBuildingBlocks
    Inherits UserControl
    Public Event InsertSelectedBlock As EventHandler
    Public Event CategoryChanged(ByVal sNewCategory As String)
    Public Event Changed As EventHandler
End Class
Public Class CVBCompiler
End Class
Public Enum enumErrorFlag
 None
 InvalidInStop
 DuplicatdLineName
 MissingLineName
End Enum
