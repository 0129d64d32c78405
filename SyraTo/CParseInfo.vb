''' <summary>
''' What every phase of a parse shares: the bar range, the return type, the script's path, the
''' status and the caller's look-up delegates (see CParser.Parse).
''' </summary>
Friend Class CParseInfo
    Public sStartRec As String
    Public sEndRec As String
    Public oReturnType As Type
    Public sScriptPath As String
    Public oStatus As CParseStatus
    Public delTranslate As CParser.DelegateTranslateFunctionName
    Public delNativeArgType As CParser.DelegateGetArgType
    Public delVBAArgType As CParser.DelegateGetArgType
    Public delIsNETConstant As CParser.DelegateIsNETConstant
    Public delIsNETKeyword As CParser.DelegateIsKeyWord
    Public delIsOmniLanguageKeyword As CParser.DelegateIsKeyWord
    ' Set by CBaronizer when a Return became the value of a bar.
    Public bBarReturn As Boolean

    Public Sub New(ByVal sStartRec As String, ByVal sEndRec As String, ByVal oReturnType As Type, _
            ByVal sScriptPath As String, ByVal oStatus As CParseStatus, _
            ByVal delTranslate As CParser.DelegateTranslateFunctionName, _
            ByVal delNativeArgType As CParser.DelegateGetArgType, _
            ByVal delVBAArgType As CParser.DelegateGetArgType, _
            ByVal delIsNETConstant As CParser.DelegateIsNETConstant, _
            ByVal delIsNETKeyword As CParser.DelegateIsKeyWord, _
            ByVal delIsOmniLanguageKeyword As CParser.DelegateIsKeyWord)
        Me.sStartRec = sStartRec
        Me.sEndRec = sEndRec
        Me.oReturnType = oReturnType
        Me.sScriptPath = sScriptPath
        Me.oStatus = If(oStatus, New CParseStatus)
        Me.delTranslate = delTranslate
        Me.delNativeArgType = delNativeArgType
        Me.delVBAArgType = delVBAArgType
        Me.delIsNETConstant = delIsNETConstant
        Me.delIsNETKeyword = delIsNETKeyword
        Me.delIsOmniLanguageKeyword = delIsOmniLanguageKeyword
    End Sub
End Class

''' <summary>A declared name of the script: initialized or not, its type.</summary>
Friend Class TypeDeclInfo
    Public sVarName As String
    Public bInitialized As Boolean
    Public bIsArray As Boolean
    Public bIsSeries As Boolean
    Public oType As Type
    Public oValue As Object

    Public Sub New(ByVal sVarName As String, ByVal bInitialized As Boolean, ByVal bIsArray As Boolean, _
            ByVal bIsSeries As Boolean, ByVal oType As Type, ByVal oValue As Object)
        Me.sVarName = sVarName
        Me.bInitialized = bInitialized
        Me.bIsArray = bIsArray
        Me.bIsSeries = bIsSeries
        Me.oType = oType
        Me.oValue = oValue
    End Sub
End Class

Friend Module modSyraTo

    ''' <summary>Records a failure at a script line; the first error found is the one reported.
    ''' Returns False, so a check can end with Return SetStatus(...).</summary>
    Friend Function SetStatus(ByVal oInfo As CParseInfo, ByVal nLine As Integer, ByVal sMessage As String) As Boolean
        If oInfo.oStatus.bOK Then
            oInfo.oStatus.bOK = False
            oInfo.oStatus.nLine = nLine
            oInfo.oStatus.sErrorMsg = sMessage
        End If
        Return False
    End Function

    ''' <summary>
    ''' The name the script assigns its result to: Indicator for a Single() series, Signal for a
    ''' Boolean() series, Value for a single value; "" for a Sub.
    ''' </summary>
    Friend Function GetReturnVarName(ByVal oReturnType As Type) As String
        If oReturnType Is Nothing Then Return ""
        If oReturnType Is GetType(Boolean()) Then Return "Signal"
        If oReturnType.IsArray Then Return "Indicator"
        Return "Value"
    End Function

    ''' <summary>The names every script may read without declaring them.</summary>
    Friend Sub SetDefaultVariables(ByVal colVars As SortedList(Of String, TypeDeclInfo), ByVal oReturnType As Type)
        Dim sName As String
        For Each sName In New String() {"Open", "High", "Low", "Close", "Volume"}
            colVars(sName) = New TypeDeclInfo(sName, True, True, True, GetType(Single()), Nothing)
        Next
        colVars("Bar") = New TypeDeclInfo("Bar", True, False, False, GetType(Integer), Nothing)
        colVars("NumRec") = New TypeDeclInfo("NumRec", True, False, False, GetType(Integer), Nothing)
        sName = GetReturnVarName(oReturnType)
        If sName.Length > 0 AndAlso Not colVars.ContainsKey(sName) Then
            colVars(sName) = New TypeDeclInfo(sName, True, oReturnType.IsArray, oReturnType.IsArray, oReturnType, Nothing)
        End If
    End Sub

End Module
