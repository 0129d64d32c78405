Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>File > Copy Profile, Tools > Import Prior Settings and Tools > Repair Database through the program's callback.</summary>
Public Class MaintenanceTests

    ''' <summary>
    ''' The program's Profiles folder under its install path; each profile is a file named after it
    ''' with ".otp", which the tests move, read and delete there.
    ''' </summary>
    Private Shared ReadOnly msProfiles As String = IO.Path.Combine(modAppUtils.AppPath(), "Profiles")

    ''' <summary>
    ''' A prefix followed by the first 8 hex digits of a new GUID, for example "Copy" and
    ''' "3f2a9c1b", so each run's profiles and settings files have names of their own.
    ''' </summary>
    Private Shared Function NewName(ByVal sPrefix As String) As String
        Return sPrefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Runs oTest with the program's settings in a new file, then puts them back and deletes the profiles named.</summary>
    Private Shared Sub WithSettings(ByVal asProfiles() As String, ByVal oTest As Action(Of COTProcessCallback))
        ' The settings and security objects are program-wide globals shared by other tests, so
        ' they are saved here and put back in Finally.
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        Dim oSavedSecurity As OTCore2008.CSecurity = OTCore2008.modMain.goSecurity
        ' A new settings file in the temp folder means the options and imports written by a test
        ' never reach the program's real settings.
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), NewName("m") & ".otd"), "INI")
        OTCore2008.modMain.goSecurity = New OTCore2008.CSecurity
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "MaintenanceTests.log")
        StrategyTests.StartObjects()
        Try
            oTest(New COTProcessCallback)
        Finally
            ' This runs even when the test fails. File.Delete does nothing for a profile that was
            ' never created.
            For Each sProfile As String In asProfiles
                IO.File.Delete(IO.Path.Combine(msProfiles, sProfile & ".otp"))
            Next sProfile
            modMain.goGlobals.goIni = oSavedIni
            OTCore2008.modMain.goSecurity = oSavedSecurity
        End Try
    End Sub

    <Fact>
    Public Sub OptionsSavedAreReadBackWhenTheDialogOpensAgain()
        Dim oSavedToolBars As OTToolbars2008.CToolBars = OTToolbars2008.modMain.goToolBars
        Dim oSavedTemplates As CChartTemplateMgr = OTCore2008.modMain.goChartTemplateMgr
        ' Random.Next excludes its upper bound, so the timeout is from 10 to 98.
        Dim sTimeout As String = CStr(New Random().Next(10, 99))
        IO.Directory.CreateDirectory(IO.Path.Combine(modAppUtils.AppPath(), "Brokerage"))
        WithSettings({}, Sub(oCallback)
                             ' The options dialog works on the program's chart templates and
                             ' toolbars, so fresh ones are set here; Finally restores the saved
                             ' ones.
                             OTCore2008.modMain.goChartTemplateMgr = New CChartTemplateMgr
                             OTToolbars2008.modMain.goToolBars = New OTToolbars2008.CToolBars
                             Try
                                 ' Tools > Options: a new timeout and the drawing toolbar's quick click, then OK.
                                 ShowOptions(Sub(f)
                                                 f.txtConnectTime.Text = sTimeout
                                                 f.chkDrawingTBQuickClick.Checked = Not f.chkDrawingTBQuickClick.Checked
                                                 f.cmdOK.PerformClick()
                                             End Sub)
                                 ' This is the quick-click state the toolbars hold after the first
                                 ' OK, and it is what a later opening of the dialog must show.
                                 Dim bQuickClick As Boolean = OTToolbars2008.modMain.goToolBars.DrawingTBQuickClick
                                 ' Saved a second time: each key is updated where it stands.
                                 ShowOptions(Sub(f) f.cmdOK.PerformClick())
                                 ' bRead starts as the opposite of the expected value, so the
                                 ' assert passes only when the dialog really sets the check box.
                                 Dim sRead As String = "", bRead As Boolean = Not bQuickClick
                                 ShowOptions(Sub(f)
                                                 sRead = f.txtConnectTime.Text
                                                 bRead = f.chkDrawingTBQuickClick.Checked
                                                 f.cmdCancel.PerformClick()
                                             End Sub)
                                 Assert.Equal(sTimeout, sRead)
                                 Assert.Equal(bQuickClick, bRead)
                             Finally
                                 OTToolbars2008.modMain.goToolBars = oSavedToolBars
                                 OTCore2008.modMain.goChartTemplateMgr = oSavedTemplates
                             End Try
                         End Sub)
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the dialog closes. The Shown handler posts oAnswer with BeginInvoke,
    ''' so it runs inside the dialog's own message loop once the window is up, and the OK or Cancel
    ''' click ends ShowDialog. Using disposes the form afterwards.
    ''' </summary>
    Private Shared Sub ShowOptions(ByVal oAnswer As Action(Of frmOptions))
        Using oOptions As New frmOptions
            AddHandler oOptions.Shown, Sub() oOptions.BeginInvoke(Sub() oAnswer(oOptions))
            oOptions.ShowDialog()
        End Using
    End Sub

    <Fact>
    Public Sub CopiedProfileReadsAsItsSource()
        Dim sSource As String = NewName("Source"), sCopy As String = NewName("Copy")
        WithSettings({sSource, sCopy}, Sub(oCallback)
                                           Assert.True(oCallback.CreateProfile(sSource, "Futures", "EOD"))
                                           ' The copy dialog opens while the command runs, so a
                                           ' 100 ms timer polls the open forms. It stops at the
                                           ' first dialog it finds, which means the fields are
                                           ' filled and Copy is clicked only once.
                                           Dim oTimer As New Timer With {.Interval = 100}
                                           AddHandler oTimer.Tick, Sub()
                                                                       For Each oForm As frmProfileCopy In Application.OpenForms.OfType(Of frmProfileCopy)().ToList()
                                                                           oTimer.Stop()
                                                                           oForm.cmbProfiles.Text = sSource
                                                                           oForm.txtCopyTo.Text = sCopy
                                                                           oForm.cmdCopy.PerformClick()
                                                                       Next oForm
                                                                   End Sub
                                           oTimer.Start()
                                           ' CmdRequest only queues the command, and
                                           ' ProcessCommands carries it out. The timer's ticks
                                           ' reach the copy dialog while this call runs.
                                           oCallback.CmdRequest(enuCommandId.enuCopyProfile, Nothing, enuProcessRequire.None)
                                           oCallback.ProcessCommands(True, False)
                                           ' The timer is stopped in case no dialog ever appeared,
                                           ' so it cannot act on a later test's forms.
                                           oTimer.Stop()
                                           ' The copy is read by its name as File > Open and the copy dialog read it.
                                           Dim oCopy As New CProfile
                                           ' Setting Name is what makes CProfile read the profile
                                           ' file, so the copy's type must read as the source's
                                           ' Futures and its description as the source name.
                                           oCopy.Name = sCopy
                                           Assert.Equal(enuProfileType.enuFutures, oCopy.ProfileType)
                                           Assert.Equal(sSource, oCopy.Description)
                                           oCopy.Dispose()
                                       End Sub)
    End Sub

    <Fact>
    Public Sub PriorInstallationsNewProfilesAndItsSettingsAreImported()
        Dim sProfile As String = NewName("Prior")
        Dim sPrior As String = IO.Path.Combine(IO.Path.GetTempPath(), NewName("install"))
        WithSettings({sProfile}, Sub(oCallback)
                                     IO.Directory.CreateDirectory(IO.Path.Combine(sPrior, "Profiles"))
                                     Assert.True(oCallback.CreateProfile(sProfile))
                                     ' Moving the new profile into the temp folder's Profiles
                                     ' makes it exist only in the "prior installation", so the
                                     ' import has something to bring over.
                                     IO.File.Move(IO.Path.Combine(msProfiles, sProfile & ".otp"), IO.Path.Combine(sPrior, "Profiles", sProfile & ".otp"))
                                     Dim oPriorIni As New CIni(IO.Path.Combine(sPrior, "OT.otd"), "INI")
                                     oPriorIni.SaveData("WEB", "InternetTimeout", 7.5F)
                                     oPriorIni.Dispose()
                                     ' The current timeout is 5.0 and differs from the prior
                                     ' installation's 7.5, so the value read after the import
                                     ' shows the setting was taken over.
                                     modMain.goGlobals.goIni.SaveData("WEB", "InternetTimeout", 5.0F)

                                     ' The result is the number of profiles imported: here just
                                     ' the one moved away.
                                     Assert.Equal(1, oCallback.ImportPriorInstallation(sPrior))
                                     Assert.True(IO.File.Exists(IO.Path.Combine(msProfiles, sProfile & ".otp")))
                                     Assert.Equal(7.5F, modMain.goGlobals.goIni.LoadData("WEB", "InternetTimeout", 0.0F))
                                     ' A profile already here is kept as it is.
                                     Assert.Equal(0, oCallback.ImportPriorInstallation(sPrior))
                                 End Sub)
    End Sub

    <Fact>
    Public Sub RepairedProfileStillReadsAndADamagedDatabaseIsAnError()
        Dim sProfile As String = NewName("Repair")
        WithSettings({sProfile}, Sub(oCallback)
                                     Assert.True(oCallback.CreateProfile(sProfile, "Funds", "EOD"))
                                     ' Repair gives True on a sound profile database, and the
                                     ' profile type saved at creation must survive it.
                                     Assert.True(oCallback.RepairDatabase(IO.Path.Combine(msProfiles, sProfile & ".otp")))
                                     Dim oProfile As New CProfile
                                     oProfile.Name = sProfile
                                     Assert.Equal(enuProfileType.enuFunds, oProfile.ProfileType)
                                     oProfile.Dispose()

                                     Dim sDamaged As String = IO.Path.GetTempFileName()
                                     ' A file holding plain text cannot be opened as a database,
                                     ' so Repair must report False rather than throw.
                                     IO.File.WriteAllText(sDamaged, "not a database")
                                     Assert.False(oCallback.RepairDatabase(sDamaged))
                                 End Sub)
    End Sub

End Class

''' <summary>The Help menu's files (modGlobals.HtmlHelp, ShellExecute): a file that is not installed is named to the user.</summary>
Public Class HelpTests
    <Fact>
    Public Sub MissingHelpFileIsToldToTheUser()
        ' This counts the message boxes the timer closes, so the test knows how many boxes the
        ' help call showed.
        Dim nBoxes As Integer
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    ' Boxes are found by their form type name. ToList copies the
                                    ' open forms first, because closing a form changes
                                    ' Application.OpenForms while it is being walked.
                                    For Each oBox As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                        nBoxes += 1
                                        oBox.Close()
                                    Next oBox
                                End Sub
        oTimer.Start()
        Try
            ' For a help file that does not exist, HtmlHelp returns 2 and shows the user a box;
            ' the timer closes that box so the call can return.
            Assert.Equal(2, OTCore2008.modGlobals.HtmlHelp(0, IO.Path.Combine(modAppUtils.AppPath(), "NotInstalled_Help.chm"), 1, 0))
        Finally
            oTimer.Stop()
        End Try
        ' Exactly one box: the missing file is told to the user once.
        Assert.Equal(1, nBoxes)
    End Sub
End Class
