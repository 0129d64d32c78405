Imports System.Windows.Forms
Imports Xunit
Imports AlbeTix
Imports OTCore2008
Imports OTUtility2008
Imports modMain = OTUtility2008.modMain

''' <summary>File > New makes the profile's .otp; opening it (the recent-profile command) reads it back into goProfile.</summary>
Public Class ProfileTests
    <Fact>
    Public Sub NewProfileIsOpenedFromItsDatabase()
        ' The "t" prefix plus the first 8 hex digits of a new GUID (for example "t3f9a1c2b") gives
        ' each run its own profile name, so leftovers from an earlier run cannot satisfy the
        ' asserts.
        Dim sProfile As String = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The global INI is swapped for one backed by a temp .otd file, so the MRU1 entry checked
        ' below is what this run wrote; the saved object is put back in the Finally.
        Dim oSavedIni As CIni = modMain.goGlobals.goIni
        modMain.goGlobals.goIni = New CIni(IO.Path.Combine(IO.Path.GetTempPath(), sProfile & ".otd"), "INI")
        AlbeTix.modOTError.InitError(IO.Path.GetTempPath(), "ProfileTests.log")
        StrategyTests.StartObjects()
        Dim oCallback As New COTProcessCallback
        Try
            ' CreateProfile must report success; it makes the .otp file that the cleanup deletes.
            Assert.True(oCallback.CreateProfile(sProfile))
            ' Queuing the select command alone changes nothing; ProcessCommands runs the queue,
            ' and only then is goProfile the new profile.
            oCallback.CmdRequest(enuCommandId.enuSelectProfile, sProfile, enuProcessRequire.None)
            oCallback.ProcessCommands(True, False)
            Assert.Equal(sProfile, modMain.goProfile.Description)
            Assert.Equal(enuProfileType.PROFTYPE_STOCK, modMain.goProfile.ProfileType)
            Assert.NotNull(modMain.goGlobals.gdbProfile)
            ' Opening a profile must also put its name first in the most-recently-used list.
            Assert.Equal(sProfile, modMain.goGlobals.goIni.LoadData("Profiles", "MRU1", ""))
        Finally
            ' The profile database is closed and goProfile disposed before the .otp is deleted, so
            ' the file is no longer held open when the delete runs.
            If modMain.goGlobals.gdbProfile IsNot Nothing Then modMain.goGlobals.gdbProfile.Close()
            modMain.goGlobals.gdbProfile = Nothing
            If modMain.goProfile IsNot Nothing Then modMain.goProfile.Dispose()
            IO.File.Delete(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sProfile & ".otp"))
            ' The profile globals are cleared so later tests do not inherit this profile.
            modMain.goProfile = Nothing
            modMain.goProfileIni = Nothing
            modMain.goGlobals.goIni = oSavedIni
        End Try
    End Sub
    <Fact>
    Public Sub ProfileThatCannotBeOpenedLeavesTheOpenProfileOpen()
        ' Error reporting is made silent for both failed opens and restored in the inner Finally.
        Dim bSavedSilent As Boolean = AlbeTix.modOTError.SilentReport
        AlbeTix.modOTError.SilentReport = True
        StrategyTests.WithProfile(Sub(oCallback, sProfile)
                                      ' The "x" and "y" prefixes give two names that differ from
                                      ' the profile WithProfile has opened.
                                      Dim sText As String = IO.Path.Combine(modAppUtils.AppPath(), "Profiles", "x" & sProfile & ".otp")
                                      Dim sOther As String = IO.Path.Combine(modAppUtils.AppPath(), "Profiles", "y" & sProfile & ".otp")
                                      Try
                                          IO.File.WriteAllText(sText, "a text file, not a database")
                                          ' A database whose Ini table holds no settings.
                                          Dim oDB As dao.Database = New dao.DBEngine().CreateDatabase(sOther, ";LANGID=0x0409;CP=1252;COUNTRY=0")
                                          ' The Ini table exists but has only an unrelated column,
                                          ' so it is a real database with no settings in it.
                                          oDB.Execute("CREATE TABLE Ini (Other INTEGER)")
                                          oDB.Close()
                                          For Each sBad As String In {"x" & sProfile, "y" & sProfile}
                                              oCallback.CmdRequest(enuCommandId.enuSelectProfile, sBad, enuProcessRequire.None)
                                              oCallback.ProcessCommands(True, False)
                                              ' After each failed select the already-open profile
                                              ' stays current and stays first in the MRU list.
                                              Assert.Equal(sProfile, modMain.goProfile.Description)
                                              Assert.Equal(sProfile, modMain.goGlobals.goIni.LoadData("Profiles", "MRU1", ""))
                                          Next
                                      Finally
                                          IO.File.Delete(sText)
                                          IO.File.Delete(sOther)
                                          AlbeTix.modOTError.SilentReport = bSavedSilent
                                      End Try
                                  End Sub)
    End Sub
    <Fact>
    Public Sub DeletedProfileTakesItsResultsWithIt()
        StrategyTests.WithProfile(Sub(oCallback, sProfile)
                                      Dim sGone As String = "g" & sProfile
                                      ' The results database is named after the profile with
                                      ' RESULTS_EXT, under Results beside the application.
                                      Dim sResults As String = IO.Path.Combine(modAppUtils.AppPath(), "Results", sGone & RESULTS_EXT)
                                      Assert.True(oCallback.CreateProfile(sGone))
                                      ' sGone opened, as File > Open does, makes its results database; then the first profile is opened again.
                                      For Each sOpen As String In {sGone, sProfile}
                                          oCallback.CmdRequest(enuCommandId.enuSelectProfile, sOpen, enuProcessRequire.None)
                                          oCallback.ProcessCommands(True, False)
                                      Next sOpen
                                      ' Opening the results file directly proves it exists with
                                      ' its Results table, so the checks after the delete show
                                      ' real removal.
                                      Dim oDB As dao.Database = New dao.DBEngine().OpenDatabase(sResults)
                                      Assert.True(DAOTableExists(oDB, "Results")) ' the table of the strategies' back-test results
                                      oDB.Close()
                                      ' File > Delete Profile: the file dialog picks sGone, the question is answered Yes.
                                      Dim fnClick As Action(Of Form, String) = Sub(f, sButton) f.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = sButton).PerformClick()
                                      ' AnswerDialogs returns a running timer that answers forms
                                      ' through handlers keyed by form type: the file dialog's
                                      ' non-public DialogForm gets the profile file name, and a
                                      ' plain Form, the question, is answered Yes.
                                      Dim oTimer As Timer = PriceDataTests.AnswerDialogs(New Dictionary(Of Type, Action(Of Form)) From {
                                          {GetType(CommonDialog).GetNestedType("DialogForm", Reflection.BindingFlags.NonPublic), Sub(f)
                                                                                                                                  ' The combo box with DropDown style is the editable
                                                                                                                                  ' file-name box; the name includes the .otp
                                                                                                                                  ' extension.
                                                                                                                                  f.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sGone & ".otp"
                                                                                                                                  fnClick(f, "Open")
                                                                                                                              End Sub},
                                          {GetType(Form), Sub(f) fnClick(f, "Yes")}})
                                      Try
                                          ' ShowDeleteProfile runs while the timer answers its
                                          ' dialogs; the timer is stopped afterwards even on
                                          ' failure, so it cannot click buttons on later forms.
                                          oCallback.ShowDeleteProfile()
                                      Finally
                                          oTimer.Stop()
                                      End Try
                                      ' Deleting the profile must remove both its .otp file and
                                      ' its results database.
                                      Assert.False(IO.File.Exists(IO.Path.Combine(modAppUtils.AppPath(), "Profiles", sGone & ".otp")))
                                      Assert.False(IO.File.Exists(sResults))
                                  End Sub)
    End Sub
End Class
