Imports AlbeTix

''' <summary>
''' Generates the script wrapper class for an indicator of an SDK library, so scripts in the IDE
''' can call it (modSDK.AddSDKWrapper).
''' </summary>
Friend Class CCreateWrapper

    Private Shared moInstance As CCreateWrapper
    Private moIndicator As CIndicatorBase
    Private msProgID As String
    Private msWrapper As String = ""

    Friend Shared Function GetInstance() As CCreateWrapper
        If moInstance Is Nothing Then moInstance = New CCreateWrapper
        Return moInstance
    End Function

    Friend Sub Init(ByVal oIndicator As CIndicatorBase, ByVal sProgID As String)
        moIndicator = oIndicator
        msProgID = sProgID
        msWrapper = ""
    End Sub

    Friend Sub GenerateWrapper()
        Throw New NotImplementedException()
    End Sub

    Friend Function GetWrapper() As String
        Return msWrapper
    End Function

End Class

Partial Module modSDK

    ''' <summary>Adds the wrapper code of the indicator sProgID to the IDE's SDK module.</summary>
    Friend Sub AddToModule(ByVal sWrapper As String, ByVal sProgID As String, ByVal dDllModified As Date)
        Throw New NotImplementedException()
    End Sub

End Module
