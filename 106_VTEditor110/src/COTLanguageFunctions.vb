Namespace Global.Editor

    ''' <summary>
    ''' Marks a method of the script language library (VTLanguage110) as a function of the language.
    ''' COTLanguageFunctions(False) marks a language method that the editor does not offer by name,
    ''' such as the _Plot forms the parser writes for Plot.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method Or AttributeTargets.Property Or AttributeTargets.Field, AllowMultiple:=False)> _
    Public Class COTLanguageFunctions
        Inherits Attribute

        Private ReadOnly mbVisible As Boolean

        Public Sub New()
            Me.New(True)
        End Sub

        Public Sub New(ByVal bVisible As Boolean)
            mbVisible = bVisible
        End Sub

        ''' <summary>True when the editor lists the function.</summary>
        Public ReadOnly Property Visible As Boolean
            Get
                Return mbVisible
            End Get
        End Property

    End Class

End Namespace
