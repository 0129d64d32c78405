Partial Public Module _modIndicators

    ''' <summary>
    ''' moIndicators (and the COT and seasonality indicators of .9) are the program's indicator
    ''' library, OTIndi2008; made once, on the first symbol a script runs on.
    ''' </summary>
    Friend Sub InitIndicatorLibrary()
        If moIndicators Is Nothing Then moIndicators = New OTIndi2008.CIndicatorLib
        If moSeasonality Is Nothing Then moSeasonality = New OTIndi2008.CSeasonalityIndicator
        If moNetLongs Is Nothing Then moNetLongs = New OTIndi2008.CCOTNetLongs
        If moCOTIndex Is Nothing Then moCOTIndex = New OTIndi2008.CCOTIndex
    End Sub

    Friend Sub ReleaseIndicatorLibrary()
        moIndicators = Nothing
        moSeasonality = Nothing
        moNetLongs = Nothing
        moCOTIndex = Nothing
    End Sub

End Module
