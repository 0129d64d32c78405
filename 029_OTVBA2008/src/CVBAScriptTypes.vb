''' <summary>
''' The procedure each kind of script is compiled into. Every kind takes its #param values as
''' afParam() (sParamID, which the typed wrapper replaces by one Single per parameter) and, when
''' it plots, the plot flag (sPlotFlag, which the wrapper leaves out and passes as False).
''' </summary>
Friend Module modVBAScriptProc

    Friend Const PARAM_ID As String = "ByVal afParam() As Single"
    Friend Const PLOT_FLAG As String = ", ByVal _bPlotFlag As Boolean"

    Friend Sub SetProcInfo(ByVal sName As String, ByVal bPlot As Boolean, ByVal oReturnType As Type, _
            ByRef sProcDeclaration As String, ByRef sParamID As String, ByRef oOutReturnType As Type, ByRef sPlotFlag As String)
        sParamID = PARAM_ID
        sPlotFlag = If(bPlot, PLOT_FLAG, "")
        oOutReturnType = oReturnType
        If oReturnType Is Nothing Then
            sProcDeclaration = "Public Overloads Sub " & sName & "(" & sParamID & sPlotFlag & ")"
        Else
            sProcDeclaration = "Public Overloads Function " & sName & "(" & sParamID & sPlotFlag & ") As " & VBTypeName(oReturnType)
        End If
    End Sub

    Private Function VBTypeName(ByVal oType As Type) As String
        If oType.IsArray Then Return VBTypeName(oType.GetElementType()) & "()"
        If oType Is GetType(Single) Then Return "Single"
        If oType Is GetType(Boolean) Then Return "Boolean"
        Return oType.Name
    End Function

End Module

''' <summary>An indicator script: a series of values, plotted.</summary>
Friend Class CVBAIndicator
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Single()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A stop script: the stop level of each bar, plotted.</summary>
Friend Class CVBAStop
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Single()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A system script: it sets the signals (Signal) itself and returns nothing.</summary>
Friend Class CVBASystem
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, Nothing, sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A Boolean function (filters, color charts, trade-plan conditions): True/False per bar.</summary>
Friend Class CVBAFuncBool
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Boolean()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A Single function: a value per bar.</summary>
Friend Class CVBAFuncFloat
    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type, ByRef sPlotFlag As String)
        SetProcInfo(sName, True, GetType(Single()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class

''' <summary>A technical formula of a symbol list: True/False per bar, never plotted.</summary>
Public Class CVBATechnicalFormula
    ''' <summary>The formula's value on the last bar of oDP (007 CTechnicalScans).</summary>
    Public Function Evaluate(ByVal oDP As AlbeTix.CNSDPBase, ByVal oIndiLib As AlbeTix.CIndicatorLibBase) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Shared Sub GetProcInfo(ByVal sName As String, ByRef sProcDeclaration As String, ByRef sParamID As String, _
            ByRef oReturnType As Type)
        Dim sPlotFlag As String = ""
        SetProcInfo(sName, False, GetType(Boolean()), sProcDeclaration, sParamID, oReturnType, sPlotFlag)
    End Sub
End Class
