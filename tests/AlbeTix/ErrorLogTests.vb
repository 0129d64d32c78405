Imports Xunit

''' <summary>The error log (AlbeTix modOTError): each assembly's own file, and the routine read from Mono's stack lines.</summary>
Public Class ErrorLogTests

    ''' <summary>
    ''' Each test gets its own folder named by a new GUID, so a log left by another test or an
    ''' earlier run cannot satisfy a Contains check.
    ''' </summary>
    Private Shared Function NewLogFolder() As String
        Return IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Sub RoutineIsReadFromMonosStackLinesPastWrapperAndRuntimeFrames()
        Dim sFolder As String = NewLogFolder()
        ' InitError sets the folder and file name that the LogError calls below write to.
        AlbeTix.modOTError.InitError(sFolder, "ErrorLogTests.log")
        ' The stack text has a runtime wrapper frame, then a library frame, then the application
        ' frame. The routine line must name only the last one, as class, space, dot and method,
        ' without its namespace.
        Dim sStack As String = "  at (wrapper managed-to-native) System.Object.__icall_wrapper_mono_delegate_invoke (object) [0x00000] in <abc>:0" & vbLf & _
            "  at Mono.Data.Sqlite.SqliteCommand.ExecuteReader () [0x00010] in <abc>:0" & vbLf & _
            "  at OTCore2008.mdiMain.mnuToolsRepairDB_Click (System.Object sender, System.EventArgs e) [0x00008] in <def>:0"
        AlbeTix.modOTError.LogError(New Exception("forced"), 5, "forced", sStack, True, True)
        ' The expected text keeps the log's own spelling and the space before the dot, so the
        ' assertion matches what LogError writes.
        Assert.Contains("Occured in routine - mdiMain .mnuToolsRepairDB_Click", IO.File.ReadAllText(IO.Path.Combine(sFolder, "ErrorLogTests.log")))
    End Sub

    <Fact>
    Public Sub ErrorsStayInTheCallersLogWhenAnotherLibraryStartsItsOwn()
        Dim sFolder As String = NewLogFolder()
        AlbeTix.modOTError.InitError(sFolder, "Own.log")
        ' Another library's InitError runs after this assembly's own. The next log must still land
        ' in Own.log, and NSData.log must not even be created.
        Call New DordaZa.CNSDataLib().InitError(sFolder, "NSData.log")
        AlbeTix.modOTError.LogError(New Exception("forced"), 5, "forced", "  at OTCore2008.modStart.Main () [0x00001] in <abc>:0", True, True)
        Assert.Contains("forced", IO.File.ReadAllText(IO.Path.Combine(sFolder, "Own.log")))
        Assert.False(IO.File.Exists(IO.Path.Combine(sFolder, "NSData.log")))
    End Sub

    <Fact>
    Public Sub InnerExceptionLoggedAgainNamesTheRoutineWhereItHappened()
        Dim sFolder As String = NewLogFolder()
        AlbeTix.modOTError.InitError(sFolder, "Inner.log")
        ' The nested Try blocks give the outer exception a real stack trace and an inner
        ' exception, as thrown code would have.
        Dim oOuter As Exception = Nothing
        Try
            Try
                Throw New InvalidOperationException("inner")
            Catch ex As Exception
                Throw New ApplicationException("outer", ex)
            End Try
        Catch ex As Exception
            oOuter = ex
        End Try
        ' Logged where it was caught, then again (as a caller does once the first log has thrown it on).
        AlbeTix.modOTError.LogError(oOuter, 0, "outer", oOuter.StackTrace, True, True)
        AlbeTix.modOTError.LogError(oOuter, 0, "outer", oOuter.StackTrace, True, True)
        ' Only the routine lines are kept, spelled as the log writes them. The two calls must each
        ' write one and name the same routine.
        Dim asRoutines() As String = IO.File.ReadAllLines(IO.Path.Combine(sFolder, "Inner.log")).Where(Function(s) s.StartsWith("Occured in routine")).ToArray()
        Assert.Equal(2, asRoutines.Length)
        Assert.Equal(asRoutines(0), asRoutines(1))
    End Sub

End Class
