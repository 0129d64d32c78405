Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports AlbeTix.MicroPred
Imports OTUtility2008.MicroPred
Imports OTUtility2008
Imports AlbeTix
Imports OTVBA2008
Imports OTVBA2008.MicroPred
Imports JetOleDb
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic

Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase

    Public Delegate Sub BestStrategyChangedEventHandler()
    Public Delegate Sub StrategyAddedEventHandler(ByVal sStrategy As String)
    Public Delegate Sub StrategyRemovedEventHandler(ByVal sStrategy As String)

#Region "Strategy block interface members"
    Private Structure TypeStrategyRun
        Dim moStrategy As CStrategyBlockBase ' a specific strategy
        Dim moSignals As CVotingSignalsBase ' the signals for that strategy
    End Structure

    ''' <summary>
    ''' Passes a script change to the voting and ranking blocks, then to every loaded strategy. Each
    ''' object is saved only if the notification left it dirty.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)

        Dim lTemp As Boolean
        Dim lLoop As Integer
        Dim oStrategy As CStrategyBlockBase
        Dim sKey As String
        Dim sError As String = ""

        Try

            ' don't do anything if no strategy loaded yet
            If msProfilePath = vbNullString OrElse msProfilePath.Length = 0 Then Exit Sub

            ' keep track of dirty flags
            lTemp = Dirty

            ' notify ourself
            moVote.VBAScriptChanged(anType, asProgID)
            moRanking.VBAScriptChanged(anType, asProgID)

            ' Saves only when the notification is what made this manager dirty. If it was already
            ' dirty beforehand, it is left unsaved as before.
            If lTemp = False And Dirty = True Then SaveSettings(msProfilePath, False)

            ' cascade
            For lLoop = 0 To mcolStrategies.Count - 1

                ' get next strategy
                oStrategy = DirectCast(mcolStrategies.GetByIndex(lLoop), CStrategyBlockBase)

                ' notify
                oStrategy.VBAScriptChanged(anType, asProgID)

                ' save if necessary
                If oStrategy.Dirty = True Then
                    ' The sorted list key is the name each strategy's settings are saved under.
                    sKey = CStr(mcolStrategies.GetKey(lLoop))
                    oStrategy.SaveSettings(sKey, False)
                End If

            Next

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sError)
            ' Only exceptions that FilterNativeException accepts are logged here. That call also
            ' fills sError. Any other exception propagates to the caller.
            LogError(exc, VB.Err.Number, VB.Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same cascade and save rules as VBAScriptChanged, for the final call of a script change.
    ''' </summary>
    Public Overrides Sub VBAScriptChangedFinalCall()

        Dim lTemp As Boolean
        Dim lLoop As Integer
        Dim oStrategy As CStrategyBlockBase
        Dim sKey As String
        Dim sError As String = ""

        Try

            ' don't do anything if no strategy loaded yet
            If msProfilePath = vbNullString OrElse msProfilePath.Length = 0 Then Exit Sub

            ' keep track of dirty flags
            lTemp = Dirty

            ' notify ourself
            moVote.VBAScriptChangedFinalCall()
            moRanking.VBAScriptChangedFinalCall()

            If lTemp = False And Dirty = True Then SaveSettings(msProfilePath, False)

            ' cascade
            For lLoop = 0 To mcolStrategies.Count - 1

                ' get next strategy
                oStrategy = DirectCast(mcolStrategies.GetByIndex(lLoop), CStrategyBlockBase)

                ' notify
                oStrategy.VBAScriptChangedFinalCall()

                ' save if necessary
                If oStrategy.Dirty = True Then
                    sKey = CStr(mcolStrategies.GetKey(lLoop))
                    oStrategy.SaveSettings(sKey, False)
                End If

            Next

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(exc, VB.Err.Number, VB.Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Settings with no version number are converted and stamped. Settings with any version are
    ''' left untouched.
    ''' </summary>
    Private Sub CheckVersion(ByVal oIni As CIni)

        Dim lVersion As Boolean
        Dim sVersion As String

        ' check the current version number
        sVersion = oIni.LoadData("Version", "Number", "")

        ' check upgrading from 'no version number in settings version 2008 PR2E
        If sVersion = "" Then
            ' changes: 
            ' initial voting changed
            ' rank systems criteria changed from max samples to max profit
            ConvertSettingsVersionNoneToOT2008PR2E(oIni)
            sVersion = "OT2008 PR2E"
            lVersion = True
        End If

        ' update current version number
        If lVersion = True Then
            ' Written only after a conversion, so settings that are already current are not
            ' rewritten.
            oIni.SaveData("Version", "Number", sVersion)
        End If

    End Sub

    Private Sub ConvertSettingsVersionNoneToOT2008PR2E(ByVal oIni As CIni)

        ' load old filter method from settings 
        Dim nMethod As CBlockVoting.enuVoteMethod

        ' A missing FilterMethod reads as 0, so old files without it are treated as method 0.
        nMethod = CType(oIni.LoadData("General", "FilterMethod", 0), CBlockVoting.enuVoteMethod)
        ' For every method except best rank, any stored RateSystemsBy value is overwritten with 5.
        If nMethod <> CBlockVoting.enuVoteMethod.enuBestRank Then
            ' set new parameter for system ranking criteria to new default value of max samples
            oIni.SaveData("General", "RateSystemsBy", 5)
        End If

    End Sub

    ''' <summary>
    ''' Deletes the strategy's scripts whose file name starts with sNameRoot, ignoring case and
    ''' surrounding spaces. With root "Vote", "VoteX.vb" and "votey.vb" go, but "MyVote.vb" stays.
    ''' </summary>
    Friend Shared Sub DeleteScriptsOfThisBlock(ByVal sStrategy As String, ByVal sNameRoot As String)
        Dim asScripts() As String
        Dim asPartsOfPath() As String
        Dim lLoop As Integer

        asScripts = CIDE.GetScriptFilesForProject(enuVBACompileProject.enuStrategy, sStrategy)
        For lLoop = 0 To asScripts.Length - 1
            asPartsOfPath = Split(asScripts(lLoop), "\")
            ' InStr returns 1 only when the root begins the file name. A match further in does not
            ' count.
            If InStr(asPartsOfPath(asPartsOfPath.Length - 1).Trim, sNameRoot.Trim, CompareMethod.Text) = 1 Then
                CIDE.DeleteScriptWithFullPath(asScripts(lLoop))
            End If
        Next lLoop
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. Cancel, blank input and each rejection return
    ''' False. sStrategyOut and sPath may already be set then, so callers must test the result.
    ''' </summary>
    Public Shared Function GetNewPath(ByVal sStrategyIn As String, ByVal sReserved As String, _
            ByRef sPath As String, ByRef sStrategyOut As String) As Boolean

        ' mod 20071031 - fix #418
        ' ask user over inputbox for new name
        Dim sBuffer As String
        Dim sError As String = ""

        Try

            ' InputBox returns an empty string on Cancel, so cancelling and blank input both exit
            ' silently.
            sBuffer = VB.Trim(InputBox(TL("Enter the name for the strategy."), "Save As", sStrategyIn))
            If VB.Len(sBuffer) = 0 Then Exit Function

            ' check length
            If VB.Len(sBuffer) > 34 Then
                MsgBox(TL("'%1' is too long! maximum strategy name length is %2", sBuffer, 34), _
                    MsgBoxStyle.Exclamation, TL("Name too long"))
                Exit Function
            End If

            ' check for invalid filename characters '
            sStrategyOut = FileNameFixup(sBuffer)
            ' The name is rejected rather than silently corrected when the fixup would change it.
            If sStrategyOut <> sBuffer Then
                MsgBox(TL("'%1' is an invalid filename! Filenames cannot include the characters \/:?*""<>|", sBuffer), _
                    MsgBoxStyle.Exclamation, TL("Invalid filename"))
                Exit Function
            End If
            ' check for invalid table name characters
            sStrategyOut = SafeTableName(sBuffer)
            If sStrategyOut <> sBuffer Then
                MsgBox(TL("'%1' is an invalid name! Strategies cannot include the characters '""[]|`.!", sBuffer), _
                    MsgBoxStyle.Exclamation, TL("Invalid filename"))
                Exit Function
            End If

            ' convert name to path
            sPath = AppPath & "\Strategies\" & sStrategyOut & ".ots"

            ' check for existing strategy (not going to overwrite)
            If FileExists(sPath) Then
                ' mod 20081220 - fix #657
                MsgBox(TL("The strategy '%1' already exists!", sStrategyOut), _
                    MsgBoxStyle.Exclamation, TL("Duplicate strategy name"))
                ' end mod 20081220 - fix #657
                Exit Function
            End If

            ' check for reserved name
            If StrComp(sStrategyOut, sReserved, CompareMethod.Text) = 0 Then
                MsgBox(TL("The name '%1' is reserved and cannot be used as a strategy name!", sReserved), _
                    MsgBoxStyle.Exclamation, TL("Invalid strategy name"))
                Exit Function
            End If
            ' end mod 20071031 - fix #418

            ' return success
            GetNewPath = True

        Catch exc As Exception When FilterNativeException(IntPtr.Zero, sError)
            LogError(exc, VB.Err.Number, VB.Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Function

End Class
