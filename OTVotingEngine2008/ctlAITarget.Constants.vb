Partial Class ctlAITarget

    ''' <summary>The IDE project the target scripts are compiled in.</summary>
    Private Const PROJECT_STRATEGY As AlbeTix.enuVBACompileProject = AlbeTix.enuVBACompileProject.enuStrategy

End Class
