' Main MDI window that forwards process-status reports to listeners, resizes the current workspace
' whenever the form is resized, and asks whether to save before closing. Unless Windows is
' shutting down, a Yes answer saves the repository and, for a relational repository, closes its
' connection before the form may close. A failed save cancels the close, and a failed connection
' close shows the query again.
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports OTProcess2008
Imports OTUtility2008
Imports AlbeTix
Imports OTToolbars2008
Imports OTLoadSave2008
Imports OTEditor2008
Imports OTGraphs2008
Imports OTIndicators2008
Imports OTReportingEngine2008.OTReportObject2008

Imports OTUtility2008.Utility
Imports OTUtility2008.Interface
Imports OTUtility2008.Conversion

<ComClass("DD7FF11A-DAC0-4217-BB7E-3B7F6690304F", "375EA147-2FF0-4051-92A4-03644C53AA58")>
Partial Public Class mdiMain
    Inherits System.Windows.Forms.Form

    Implements AlbeTix.IOTProcessStatus

    Private mpicToolpad(4) As Windows.Forms.PictureBox

    Private mfTPPX As Single = 15.0F
    Private mfTPPY As Single = 15.0F

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Progress Status Event Functionality "

    Public Event StatusSet(ByVal strInfo As String, ByVal strRefId As String) Implements AlbeTix.IOTProcessStatus.StatusSet

    ' set the current progress status
    Public Sub SetProcessStatus(ByVal entry As String, ByVal strRefId As String) Implements AlbeTix.IOTProcessStatus.SetProcessStatus

        ' Any handler of this form's StatusSet event receives the same two strings passed in
        ' through IOTProcessStatus.
        RaiseEvent StatusSet(entry, strRefId)

    End Sub

#End Region

    Private Sub mdiMain_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        ' Passes True only when maximized, so both the minimized and normal states pass False.
        ResizeCurrentWorkspace(IIf(Me.WindowState = System.Windows.Forms.FormWindowState.Maximized, True, False))
    End Sub

    Private Sub mdiMain_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' At Windows shutdown no query is shown and the close goes ahead.
        If eventArgs.CloseReason <> System.Windows.Forms.CloseReason.WindowsShutDown Then

            Dim sFileExtension As String = String.Empty

' Jumping back here after a failed connection close re-shows the query until the close succeeds or
' the user picks No or Cancel.
Cancel_close_application:
            Select Case ShowSavingQuery(sFileExtension, False)
                Case MsgBoxResult.Yes

                    ' A failed save cancels the close, so the application stays open.
                    If SaveRepository() = False Then
                        eventArgs.Cancel = True
                        Exit Sub
                    End If

                    If gb_relational_database_repository = True Then
                        'the user wants to close the application without exit the repository, so close the repository connection
                        If CloseConnection(gcnRepository) = False Then

                            'show the cancel close application query
                            GoTo Cancel_close_application
                        Else

                            'close the repository and change some properties values for both the database and the current application
                            giAppStatus = OT_APP_STATUS_NO_REP_LOADED
                            ' Refreshes the database management form after the status is set to no
                            ' repository loaded.
                            gfrmDatabaseManagement.LoadRepositoryInformation()
                        End If
                    End If

                    eventArgs.Cancel = False

                Case MsgBoxResult.No
                    ' No closes the form without saving.
                    eventArgs.Cancel = False

                Case MsgBoxResult.Cancel
                    eventArgs.Cancel = True

            End Select

        End If

    End Sub

    Private Sub mdiMain_Move(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Move
    End Sub

End Class
