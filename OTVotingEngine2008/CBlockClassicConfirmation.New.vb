Partial Public Class CBlockClassicConfirmation

    ''' <summary>
    ''' Creates both stages; HasVote, Dirty, SettingsDate and the settings methods call them without
    ''' a Nothing check.
    ''' </summary>
    Public Sub New()
        moSystems = New CBlockSystemTesting
        moConfirmation = New CBlockConfirmation
    End Sub

End Class
