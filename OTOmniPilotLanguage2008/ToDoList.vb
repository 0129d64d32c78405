' Runs background jobs through the shared goWalkForward object and blocks until each is done; the
' methods carry the COTLanguageFunctions and CProperty attributes, except _TrainAI. Each public
' method first checks OTStarted and then ProfileIsOpen; UpdatePortfolio checks only OTStarted. On
' a failed check it logs a critical message and returns without starting anything. It then calls
' RunToDo with a job-specific pattern of thirteen Boolean flags, or RunToDoDefault, and polls
' goSignalWatch.CommandCount every 100 ms until no commands remain. Exceptions accepted by
' FilterNativeException are logged together with the native details that filter produced.
Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008.modAppUtils
Imports Editor
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms.Application
Imports System.Windows.Forms


''' <summary>
''' Every member is Shared and the class keeps no state of its own. All methods work through the
''' global goWalkForward and goSignalWatch objects, so a call waits for every queued command, not
''' only the one it started.
''' </summary>
Public Class ToDoList

#Region "Base type definition"
    ''' <summary>
    ''' Identifiers that begin with an underscore are not CLS-compliant, which is why the constant
    ''' is marked CLSCompliant(False).
    ''' </summary>
    <System.CLSCompliant(False)> Public Const _CATEGORY As String = "ToDoList"
    ''' <summary>
    ''' Passed as both the namespace argument and the final argument of every CProperty attribute in
    ''' this class.
    ''' </summary>
    Private Const _NAMESPACE As String = "ToDoList"
#End Region

#Region "DownloadData"

    ''' <summary>
    ''' Starts a job with only the fourth RunToDo flag set.
    ''' </summary>
    <CProperty("DownloadData", "", _NAMESPACE, "", "", "", CProperty.enuLongsShorts.enuLong, _NAMESPACE)> <COTLanguageFunctions()> _
    Public Shared Sub DownloadData()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The started check comes before the profile check, so with neither in place only the
            ' "not started" message is logged.
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call DownloadData, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call DownloadData, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If


            'start download data
            goWalkForward.RunToDo(False, False, False, True, False, False, False, False, False, False, False, False, False)

            'wait for download complete
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                ' There is no timeout. The loop ends only when goSignalWatch is Nothing or its
                ' CommandCount reaches zero.
                Thread.Sleep(100)
                ' Pumps pending window messages between polls, so the UI keeps processing while
                ' this call waits on the same thread.
                Application.DoEvents()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            ' The When filter runs before the stack unwinds, and its string is appended to the log
            ' under a native-info heading. If the filter returns False, the exception propagates
            ' to the caller unlogged.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub

#End Region

#Region "Analyze"

    ''' <summary>
    ''' Sets the seventh and ninth RunToDo flags and leaves the eighth False.
    ''' </summary>
    <CProperty("Analyze", "", _NAMESPACE, "", "", "", _
                 CProperty.enuLongsShorts.enuLong, _NAMESPACE)> _
    <COTLanguageFunctions()> _
    Public Shared Sub Analyze()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call Analyze, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call Analyze, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            'start analysis
            goWalkForward.RunToDo(False, False, False, False, False, False, True, False, True, False, False, False, False)

            'wait for analysis complete
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                Thread.Sleep(100)
                Application.DoEvents()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub


    
    ''' <summary>
    ''' Same flag pattern as Analyze(), except that the eighth flag comes from bForcedForAllSymbols;
    ''' the ninth flag stays True.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Analyze", "", _NAMESPACE, "ForForAllSymbols", "", "", _
                 CProperty.enuLongsShorts.enuLong, _NAMESPACE)> _
    Public Shared Sub Analyze(ByVal bForcedForAllSymbols As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call Analyze, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call Analyze, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            'start analysis
            goWalkForward.RunToDo(False, False, False, False, False, False, True, bForcedForAllSymbols, True, False, False, False, False)

            'wait for analysis complete
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                Thread.Sleep(100)
                Application.DoEvents()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub


    
    ''' <summary>
    ''' Takes the eighth and ninth flags from the arguments. Analyze() therefore matches
    ''' Analyze(False, True), and Analyze(True) matches Analyze(True, True).
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("Analyze", "", _NAMESPACE, "ForcedForAllSymbols, CurrentListOnly", "", "", _
                 CProperty.enuLongsShorts.enuLong, _NAMESPACE)> _
    Public Shared Sub Analyze(ByVal bForcedForAllSymbols As Boolean, ByVal bCurrentListOnly As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call Analyze, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call Analyze, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            'start analysis
            goWalkForward.RunToDo(False, False, False, False, False, False, True, bForcedForAllSymbols, bCurrentListOnly, False, False, False, False)

            'wait for analysis complete
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                Thread.Sleep(100)
                Application.DoEvents()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub

#End Region

#Region "Run"

    ''' <summary>
    ''' Calls RunToDoDefault(False) instead of passing an explicit flag pattern; the guards and the
    ''' wait are the same as in the other methods.
    ''' </summary>
    <CProperty("Run", "", _NAMESPACE, "", "", "", _
                 CProperty.enuLongsShorts.enuLong, _NAMESPACE)> _
    <COTLanguageFunctions()> _
    Public Shared Sub Run()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call ToDoList.Run, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call ToDoList.Run, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            'start run
            goWalkForward.RunToDoDefault(False)

            'wait for complete
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                Thread.Sleep(100)
                Application.DoEvents()
            End While


        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub

#End Region

#Region "UpdateCOT"
    ''' <summary>
    ''' Starts a job with only the first RunToDo flag set.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("UpdateCOT", "", _NAMESPACE, "", "", "", _
                 CProperty.enuLongsShorts.enuLong, _NAMESPACE)> _
    Public Shared Sub UpdateCOT()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call UpdateCOT, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call UpdateCOT, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If


            'start trades
            goWalkForward.RunToDo(True, False, False, False, False, False, False, False, False, False, False, False, False)

            'wait for completion
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                ' Unlike the other wait loops, this one only sleeps and never calls DoEvents, so
                ' window messages are not processed until the loop ends.
                Thread.Sleep(100)
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub

#End Region

#Region "UpdateLists"
    ''' <summary>
    ''' Starts a job with only the fifth RunToDo flag set.
    ''' </summary>
    <CProperty("UpdateLists", "", _NAMESPACE, "", "", "", _
                 CProperty.enuLongsShorts.enuLong, _NAMESPACE)> _
    <COTLanguageFunctions()> _
    Public Shared Sub UpdateLists()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call UpdateLists, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call UpdateLists, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            'start lists
            goWalkForward.RunToDo(False, False, False, False, True, False, False, False, False, False, False, False, False)

            'wait for completion
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                Thread.Sleep(100)
                Application.DoEvents()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub

#End Region

#Region "UpdatePortfolio"
    ''' <summary>
    ''' Sets only the second RunToDo flag. No ProfileIsOpen check is made here, so the job starts as
    ''' soon as OTStarted is True.
    ''' </summary>
    <COTLanguageFunctions()> _
    <CProperty("UpdatePortfolio", "", _NAMESPACE, "", "", "", _
                 CProperty.enuLongsShorts.enuLong, _NAMESPACE)> _
    Public Shared Sub UpdatePortfolio()
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call UpdatePortfolio, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            'update portfolio
            goWalkForward.RunToDo(False, True, False, False, False, False, False, False, False, False, False, False, False)

            'wait for completion
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                Thread.Sleep(100)
                Application.DoEvents()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub

#End Region

#Region "     AI   "
    ''' <summary>
    ''' Has no COTLanguageFunctions or CProperty attribute. It writes training settings into the
    ''' strategy file, reopens the profile, then runs a job with the ninth, tenth and thirteenth
    ''' flags set.
    ''' </summary>
    Public Shared Sub _TrainAI(ByVal sStrategy As String, ByVal bBackTest As Boolean, ByVal nNumBars As Integer, _
                          ByVal dEndDate As Date)
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            If OTStarted() = False Then
                _LogActionOP(TL("Cannot call TrainAI, without starting OT!. Call StartOT() first!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            If ProfileIsOpen() = False Then
                _LogActionOP(TL("Cannot call TrainAI, without an open profile!"), _CMisc.enuLogImportance.enuCritical)
                Exit Sub
            End If

            ' Covers ten sections. For n = 0, IIf yields an empty string and the section is "NN
            ' Score"; for n = 1 through 9 the number is appended, giving "NN Score1" up to "NN
            ' Score9".
            For n As Integer = 0 To 9
                ' The file path is AppPath + "\Strategies\" + sStrategy + ".ots", and sStrategy is
                ' inserted unchanged. For example, "Alpha" gives AppPath\Strategies\Alpha.ots.
                With New OTUtility2008.CIni(AppPath + "\Strategies\" + sStrategy + ".ots", _
                            "NN Score" & IIf(n = 0, "", n))
                    .SaveData("TrainPeriod", "BackTest", bBackTest)
                    .SaveData("TrainPeriod", "NumBars", nNumBars)
                    .SaveData("TrainPeriod", "LastDate", dEndDate)
                    .SaveData("Train", "Value", True)
                    ' Each CIni is disposed inside the loop, so only one is open at a time and it
                    ' is released before the next section is written.
                    .Dispose()
                End With
            Next n

            ' Reopening happens after all ten sections are written and before RunToDo, so the
            ' writes are complete when the profile is loaded again.
            goWalkForward.ReOpenProfile()

            ' The wait after this call covers every command counted by goSignalWatch, not only the
            ' training job.
            goWalkForward.RunToDo(False, False, False, False, False, False, False, False, True, True, False, False, True)

            'wait for analysis complete
            While Not goSignalWatch Is Nothing AndAlso goSignalWatch.CommandCount > 0
                Thread.Sleep(100)
                Application.DoEvents()
            End While

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeExceptionInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try
    End Sub
#End Region

End Class
