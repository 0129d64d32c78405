Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' The first GUID is the COM class ID and the second is the interface ID. Changing either
''' breaks clients registered against the old values.
''' </summary>
<ComClass("7C4D6172-E1AC-4063-9DD8-41FD84E9B4D8", "407E8DCE-F1A6-4734-B09E-7B67CA44C305")> _
Public Class CStrategyFinderLib

       ''' <summary>
       ''' Gives COM clients access to the shared error log setup. Call this before the other
       ''' members so their failures have somewhere to be logged.
       ''' </summary>
       Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               AlbeTix.modOTError.InitError(sPath, sLogFileName)

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub
       Function ErrorOccurred() As Boolean

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               ErrorOccurred = AlbeTix.modOTError.ErrorOccurred()

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Function

       ''' <summary>
       ''' Raises a known error deliberately. Passing True raises err_Resume_Queue_Processing, and
       ''' passing False raises ERR_TEST_ERROR_HANDLING_NOT_SOLVED.
       ''' </summary>
       Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)

           '--- Error Handling Code ---
           Const scSource As String = "CStrategyFinderLib.TestErrorHandling"
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               'This method will be used for testing if a bug is resolved or not.
               Err.Raise(IIf(bErrorHasBeenSolved, AlbeTix.enuError.err_Resume_Queue_Processing, AlbeTix.enuErrorNoInternals.ERR_TEST_ERROR_HANDLING_NOT_SOLVED), scSource, "Testing error handling")

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub

       Sub AddFilterException(ByVal sExceptionTypeName As String)

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               AlbeTix.modOTError.AddFilterException(sExceptionTypeName)

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub

       ''' <summary>
       ''' COM has no overloading, so this overload is exported to COM clients under a suffixed
       ''' name.
       ''' </summary>
       Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try

               AlbeTix.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub

       ''' <summary>
       ''' Initialize must run before ShowDialog so the form is prepared before it appears. The
       ''' call blocks until the dialog closes.
       ''' </summary>
       Public Sub Display()

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try
               Using fsfForm As New frmStrategyFinder
                   fsfForm.Initialize()

                   fsfForm.ShowDialog()
               End Using


           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub

       ''' <summary>
       ''' The older Strategy Finder window (OTStrategyFinder2008), for a caller that hands in the strategy manager and
       ''' the analysis host itself. Shown modelessly.
       ''' </summary>
       Public Sub Display(ByVal oVote As CStrategyBlockBase, ByVal oOT As IOTWalkForward, ByVal sProfilePath As String, ByVal sProfileName As String, ByVal sResultsPath As String, ByRef tSettings As TypeAnalyzeSettings)

           '--- Error Handling Code ---
           Dim sCurrentError As String = ""
           '--- End of Error Handling Code ---

           Try
               Dim f As New OTStrategyFinder2008.frmStrategyFinder
               f.Initialize(oVote, oOT, sProfilePath, sProfileName, sResultsPath, tSettings)
               f.Show()

           Catch oEx As Exception When FilterNativeException(IntPtr.Zero, sCurrentError)
               LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentError, False)
           End Try

       End Sub
   End Class
