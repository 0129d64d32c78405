' Exposes COM-visible entry points to the strategy finder: error-log setup and filters that are
' passed through to modOTError, and a Display call that opens the strategy finder window. Each
' public method wraps its work in Try/Catch and hands any exception to LogError with False as its
' last argument, so no exception reaches the COM caller. InitError is meant to run before the
' other calls so that later failures have a log path and file.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTReportingEngine2008
Imports OTVotingEngine2008
Imports OTUtility2008
Imports System.Type

<ComClass("7C4D6172-E1AC-4063-9DD8-41FD84E9B4D8", "407E8DCE-F1A6-4734-B09E-7B67CA44C305"), ComVisible(True)> Public Class CStrategyFinderLib
#Region "Error Handling"

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Try
            modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        Try
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, False)
        End Try
    End Function

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)

        Try
            ' The raised error is caught at once by the handler below, so calling this only drives
            ' a known error number (-1 or -2, chosen by the flag) through LogError.
            Err.Raise(IIf(bErrorHasBeenSolved, -1, -2), "CStrategyFinderLib.TestErrorHandling", "Testing error handling")

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, False)
        End Try

    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)

        Try
            modOTError.AddFilterException(sExceptionTypeName)

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' Overload that also passes a specific error number to modOTError, alongside the exception
    ''' type name.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Int32)

        Try
            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, False)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' tSettings is taken ByRef and handed on to the form's Initialize.
    ''' </summary>
    Public Sub Display(ByVal oVote As CStrategyBlockBase, ByVal oOT As IOTWalkForward, ByVal sProfilePath As String, ByVal sProfileName As String, ByVal sResultsPath As String, ByRef tSettings As TypeAnalyzeSettings)
        Try
            Dim f As New frmStrategyFinder
            f.Initialize(oVote, oOT, sProfilePath, sProfileName, sResultsPath, tSettings)
            ' Show is modeless, so Display returns while the window stays open.
            f.Show()

        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, False)
        End Try
    End Sub
End Class
