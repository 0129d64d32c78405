Option Strict Off
Option Explicit On

''' <summary>Opens a compiled help file at its contents, index or search page.</summary>
Public NotInheritable Class CHTMLHelp

    ''' <summary>
    ''' Private constructor, so the class is never instantiated; its members are all shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub DisplayContents(ByVal oParent As Control, ByVal sHelpFile As String)
        ' Help.ShowHelp opens sHelpFile with oParent as the owning window; TableOfContents opens
        ' the contents page.
        Help.ShowHelp(oParent, sHelpFile, HelpNavigator.TableOfContents)
    End Sub

    Public Shared Sub DisplayIndex(ByVal oParent As Control, ByVal sHelpFile As String)
        Help.ShowHelp(oParent, sHelpFile, HelpNavigator.Index)
    End Sub

    Public Shared Sub DisplayTopic(ByVal oParent As Control, ByVal sHelpFile As String, ByVal sTopic As String)
        ' sTopic names the page inside the file that the Topic navigator opens.
        Help.ShowHelp(oParent, sHelpFile, HelpNavigator.Topic, sTopic)
    End Sub

    Public Shared Sub DisplaySearch(ByVal oParent As Control, ByVal sHelpFile As String)
        ' Find with an empty parameter opens the search page with no search text filled in.
        Help.ShowHelp(oParent, sHelpFile, HelpNavigator.Find, "")
    End Sub

End Class
