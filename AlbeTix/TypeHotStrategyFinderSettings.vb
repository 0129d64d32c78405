''' <summary>
''' Describes one configuration of a strategy-finder run and orders two configurations field by
''' field, so equal settings can be found or sorted. CompareTo checks the scalar members in
''' declaration order and returns the first non-zero result, treats a Nothing rank string as
''' smallest, and last checks that each listed strategy name of this instance also appears in the
''' other's list. When FilterNativeException accepts an exception, it is logged and the comparison
''' reports 0.
''' </summary>
<System.Runtime.InteropServices.Guid("BAC0C20D-D432-4d0d-9DF4-60B4FA7F88A7")> Public Structure TypeHotStrategyFinderSettings
    Public nTestPeriod As enuSimulationPeriod
    Public nTradeType As enuTradeTypes
    Public nList As enuListRunOptions
    Public nNumBins As Integer
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Public sRankBy As String
    Public nPlotTop As Integer
    Public nStrategyExitType As enuStrategyExitType
    Public nStrategyOptimizationType As enuStrategyOptimizationType
    Public nNumStrategiesToTest As Integer
    Public asStrategiesToTest() As String

    Public Function CompareTo(ByVal tSettings As TypeHotStrategyFinderSettings) As Integer

        Dim sNativeException As String = String.Empty

        Try
            Dim oThisStrategyNameList As New System.Collections.Specialized.StringCollection
            Dim oOtherStrategyNameList As New System.Collections.Specialized.StringCollection

            Dim nResult As Integer

            ' Each enum or number is compared by its underlying value, and the first difference
            ' decides the result.
            nResult = nTestPeriod.CompareTo(tSettings.nTestPeriod)
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nTradeType.CompareTo(tSettings.nTradeType)
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nList.CompareTo(tSettings.nList)
            If (nResult <> 0) Then
                Return nResult
            End If

            ' For example, with all earlier fields equal, nNumBins 10 against 20 yields -1 and the
            ' later fields are never looked at.
            nResult = nNumBins.CompareTo(tSettings.nNumBins)
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nPeriodicity.CompareTo(tSettings.nPeriodicity)
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nCompression.CompareTo(tSettings.nCompression)
            If (nResult <> 0) Then
                Return nResult
            End If

            ' Nothing sorts before any string and two Nothings are equal; two strings go through
            ' String.CompareTo, which is culture-sensitive, so their order can differ between
            ' cultures.
            Select Case True
                Case (sRankBy IsNot Nothing) And (tSettings.sRankBy IsNot Nothing)
                    nResult = sRankBy.CompareTo(tSettings.sRankBy)
                Case (sRankBy Is Nothing) And (tSettings.sRankBy Is Nothing)
                    nResult = 0
                Case (sRankBy Is Nothing) And (tSettings.sRankBy IsNot Nothing)
                    nResult = -1
                Case (sRankBy IsNot Nothing) And (tSettings.sRankBy Is Nothing)
                    nResult = 1
            End Select
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nPlotTop.CompareTo(tSettings.nPlotTop)
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nStrategyExitType.CompareTo(tSettings.nStrategyExitType)
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nStrategyOptimizationType.CompareTo(tSettings.nStrategyOptimizationType)
            If (nResult <> 0) Then
                Return nResult
            End If

            nResult = nNumStrategiesToTest.CompareTo(tSettings.nNumStrategiesToTest)
            If (nResult <> 0) Then
                Return nResult
            End If

            ' Reached only when both counts are equal. Name order is ignored and Contains is
            ' case-sensitive: this {"A","B"} against the other's {"B","A"} gives 0, but against
            ' {"B","C"} gives -1 because "A" is missing.
            If (nNumStrategiesToTest > 0) Then

                oThisStrategyNameList.AddRange(asStrategiesToTest)
                oOtherStrategyNameList.AddRange(tSettings.asStrategiesToTest)

                For nIndex As Integer = 0 To nNumStrategiesToTest - 1

                    If (oOtherStrategyNameList.Contains(oThisStrategyNameList(nIndex)) = False) Then
                        Return -1
                    End If

                Next

            End If

            Return nResult

        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

        ' Reached only after a logged exception, so a failed comparison looks like equality to the
        ' caller.
        Return 0

    End Function

End Structure
