Option Strict Off
Option Explicit On

Imports AlbeTix
Imports AlbeTix.modOTError
Imports OTUtility2008
Imports OTUtility2008.modMain
Imports OTUtility2008.modAppUtils

' Tools > Import Prior Settings and Tools > Repair Database, the subscriptions text, and the logs sent for diagnosis.
Partial Public Class COTProcessCallback

    ''' <summary>
    ''' Tools > Import Prior Settings: the user picks the folder of an earlier installation, whose profiles and
    ''' application settings are imported. On startup nothing is chosen for the user (the question defaults to No).
    ''' </summary>
    Public Sub ImportPriorSettings(ByVal bOnStartup As Boolean) Implements IOTProcessCallback.ImportPriorSettings
        Dim sFolder As String
        Using oDialog As New System.Windows.Forms.FolderBrowserDialog
            oDialog.Description = TL("Choose the folder of the earlier installation.")
            If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            sFolder = oDialog.SelectedPath
        End Using
        If Not System.IO.Directory.Exists(sFolder & PROFILE_DIR) AndAlso Not System.IO.File.Exists(sFolder & OTMDB) Then
            MsgBox(TL("%1 holds no profiles or settings of an earlier installation.", sFolder), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If MsgBox(TL("Import the profiles and settings of %1?", sFolder), MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or If(bOnStartup, MsgBoxStyle.DefaultButton2, MsgBoxStyle.DefaultButton1)) <> MsgBoxResult.Yes Then Exit Sub
        MsgBox(TL("%1 profiles imported from %2.", ImportPriorInstallation(sFolder), sFolder), MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' Imports the profiles of sFolder's Profiles folder that are not here yet (CProfileImport, with the strategy models
    ''' of its Models folder) and the sections of its application settings (OT.otd); returns the number of profiles.
    ''' </summary>
    Friend Function ImportPriorInstallation(ByVal sFolder As String) As Integer
        Dim nProfiles As Integer
        Dim oImport As New OTVotingEngine2008.CProfileImport
        If System.IO.Directory.Exists(sFolder & PROFILE_DIR) Then
            For Each sPath As String In System.IO.Directory.GetFiles(sFolder & PROFILE_DIR, "*" & PROFILE_EXTENSION)
                Dim sProfile As String = System.IO.Path.GetFileNameWithoutExtension(sPath)
                If System.IO.File.Exists(ProfilePath(sProfile)) Then Continue For
                oImport.ImportProfile(sPath, sProfile, sFolder & "\Models")
                nProfiles += 1
            Next sPath
        End If
        If System.IO.File.Exists(sFolder & OTMDB) Then
            Dim colSections As New SortedList
            Dim oPrior As New CIni(sFolder & OTMDB, "INI")
            oPrior.GetItemListSectionStartWith("", colSections)
            oPrior.Dispose()
            For Each sSection As String In colSections.Keys
                For Each oItem As DictionaryEntry In DirectCast(colSections(sSection), SortedList)
                    goGlobals.goIni.SaveData(sSection, CStr(oItem.Key), oItem.Value)
                Next oItem
            Next sSection
        End If
        Return nProfiles
    End Function

    ''' <summary>Tools > Repair Database: the user picks a database of the program, which is checked and compacted.</summary>
    Public Sub ShowRepairForm() Implements IOTProcessCallback.ShowRepairForm
        Dim sPath As String
        Using oDialog As New System.Windows.Forms.OpenFileDialog
            oDialog.Title = TL("Repair Database")
            oDialog.InitialDirectory = ProfileFolder()
            oDialog.Filter = TL("Databases") & " (*.otp;*.otd;*.ots;*.ott;*.mdb)|*.otp;*.otd;*.ots;*.ott;*.mdb"
            If oDialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            sPath = oDialog.FileName
        End Using
        If RepairDatabase(sPath) Then
            MsgBox(TL("The database %1 was checked and compacted.", sPath), MsgBoxStyle.Information)
        Else
            MsgBox(TL("The database %1 could not be repaired: it is damaged or in use.", sPath), MsgBoxStyle.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Checks the database (it opens and lists its tables through DAO; why a damaged one fails is logged) and compacts it
    ''' (modDBUtils.DBCompact, which logs why it failed); False when it is damaged or the compaction fails, as for a database in use.
    ''' </summary>
    Friend Function RepairDatabase(ByVal sPath As String) As Boolean
        Dim sStack As String = String.Empty
        Try
            Dim oDB As dao.Database = goDBEngine.OpenDatabase(sPath)
            Dim nTables As Integer = oDB.TableDefs.Count
            oDB.Close()
            Return modDBUtils.DBCompact(sPath)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True, True)
        End Try
    End Function

    ''' <summary>The customer's subscriptions, one a line: what the licence authorizes.</summary>
    Public Function FormatSubscriptionsInfo() As String Implements IOTProcessCallback.FormatSubscriptionsInfo
        Dim oInfo As New System.Text.StringBuilder(TL("Customer %1 (%2)", goSecurity.CustomerNumber, goSecurity.UserName) & vbNewLine)
        For Each oSubscription As KeyValuePair(Of String, Boolean) In New Dictionary(Of String, Boolean) From { _
                {"Real-time", goSecurity.AuthorizedRT()}, {"Professional", goSecurity.AuthorizedPRO()}, {"Futures", goSecurity.AuthorizedFutures()}, _
                {"Brokerage", goSecurity.AuthorizedBrokerage()}, {"FOLIOfn", goSecurity.AuthorizedFOLIOfn()}, {"Patterns", goSecurity.AuthorizedPatterns()}, _
                {"Hot Strategy Finder", goSecurity.AuthorizedHotStrategyFinder()}}
            oInfo.AppendLine(TL(oSubscription.Key) & ": " & TL(If(oSubscription.Value, "Yes", "No")))
        Next oSubscription
        Return oInfo.ToString()
    End Function

    ''' <summary>
    ''' Sends the program's logs (Logs\*.log) for diagnosis when the user takes part in feedback (Tools > Options),
    ''' through the web service, whose address is its setting (this machine's stand-in).
    ''' </summary>
    Public Sub SubmitLogs() Implements IOTProcessCallback.SubmitLogs
        Dim sLogs As String = AppPath() & "\Logs"
        If Not goGlobals.goIni.LoadData("Global", "ParticipateInFeedback", True) OrElse Not System.IO.Directory.Exists(sLogs) Then Exit Sub
        Dim oBody As New System.Text.StringBuilder
        For Each sLog As String In System.IO.Directory.GetFiles(sLogs, "*.log")
            oBody.AppendLine("--- " & System.IO.Path.GetFileName(sLog)).AppendLine(System.IO.File.ReadAllText(sLog))
        Next sLog
        Using oWeb As New OTWeb2008.CWebComm
            oWeb.SendEMail(goSecurity.CustomerNumber, "", goSecurity.UserName, "", "", TL("Logs of %1", Edition(False)), oBody.ToString(), False)
        End Using
    End Sub

End Class
