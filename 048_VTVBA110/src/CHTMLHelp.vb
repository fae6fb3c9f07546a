''' <summary>Opens a help file at its contents, index or search page.</summary>
Friend NotInheritable Class CHTMLHelp

    Friend Shared Sub DisplayContents(ByVal oParent As Control, ByVal sHelpFile As String)
        ' Help.ShowHelp opens sHelpFile with oParent as the owner of the help window.
        Help.ShowHelp(oParent, sHelpFile, HelpNavigator.TableOfContents)
    End Sub

    Friend Shared Sub DisplayIndex(ByVal oParent As Control, ByVal sHelpFile As String)
        Help.ShowHelp(oParent, sHelpFile, HelpNavigator.Index)
    End Sub

    Friend Shared Sub DisplaySearch(ByVal oParent As Control, ByVal sHelpFile As String)
        ' The empty string passes no search term.
        Help.ShowHelp(oParent, sHelpFile, HelpNavigator.Find, "")
    End Sub

End Class
