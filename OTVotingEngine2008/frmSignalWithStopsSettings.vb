' Edits the stop and exit settings of a signal graph through an embedded ctlBlockStopsExits
' control and writes accepted edits back to the graph and its picture. Initialize must run first:
' it stores the graph, picture and dataset, takes a byte snapshot of the graph's settings, and
' loads the tables into the control. Apply and Set as Default copy the control's data into the
' graph through SaveSettings. Cancel restores the snapshot when the control reports changes, and
' GetValues reads the exit options afterwards.
Imports System.ComponentModel
Imports AlbeTix
Imports AlbeTix.modLocalize

Public Class frmSignalWithStopsSettings
    Inherits AlbeTix.frmBase

    Private moSignal As AlbeTix.IOTGraph
    Private moPicture As AlbeTix.IOTPicture
    Private mdsData As DataSet

    ''' <summary>
    ''' Settings captured in Initialize before any edit; Cancel writes them back to roll the graph
    ''' back.
    ''' </summary>
    Private moOrigSettings() As Byte
    ''' <summary>
    ''' Refreshed from ctlStops.DataChanged by SaveSettings and Cancel; Apply reads it straight
    ''' after SaveSettings to decide whether to redraw.
    ''' </summary>
    Private mbSettingsChanged As Boolean

    Private ctlStops As New ctlBlockStopsExits

    Protected Overrides Sub InitializeNSComponents()

        ' The label is passed to SetControlSize and then hidden, so it never shows at run time.
        ctlStops.SetControlSize(lblctlStops)
        lblctlStops.Visible = False


    End Sub

    Protected Overrides Sub TranslateForm()

        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        cmdSetAsDefault.Text = TL("Set as &Default")
        cmdApply.Text = TL("&Apply")

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sMsg As String = String.Empty

        Try
            mbSettingsChanged = ctlStops.DataChanged
            ' With changes pending, the graph gets its original bytes back, and the picture is
            ' told of the change before it repaints.
            If mbSettingsChanged Then
                moSignal.SetSettings(moOrigSettings)
                moPicture.GraphChange(moSignal)
                moPicture.Refresh()
            End If
            Me.Close()

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub cmdSetAsDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetAsDefault.Click
        Dim sMsg As String = String.Empty

        Try
            ' Saving first makes the stored SignalWithStops defaults include the latest edits in
            ' the control.
            SaveSettings()
            moPicture.SetDefaultSettings(enuGraphType.SignalWithStops, moSignal.GetSettings)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub cmdApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApply.Click
        Dim sMsg As String = String.Empty

        Try
            SaveSettings()
            ' The picture is redrawn only when SaveSettings found changed data.
            If mbSettingsChanged Then
                moPicture.GraphChange(moSignal)
                moPicture.Refresh()
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Friend Sub Initialize(ByVal oSignal As IOTGraph, ByVal oPicture As IOTPicture, ByVal nExitExecution As CBlockStops.enumExitExecution, ByVal nOptimizeExitsBy As enuCalculationType, ByVal dtStops As DataTable, ByVal dtParameters As DataTable, ByVal dsData As DataSet)

        moSignal = oSignal
        moPicture = oPicture
        ' The snapshot is taken here, before the control can alter anything.
        moOrigSettings = oSignal.GetSettings
        mdsData = dsData

        ctlStops.Parent = Me
        ctlStops.Anchor = AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Left Or AnchorStyles.Bottom
        ctlStops.Initialize(nExitExecution, nOptimizeExitsBy, dtStops, dtParameters, False, False, Nothing)

    End Sub

    Friend Sub GetValues(ByRef nExitExecution As CBlockStops.enumExitExecution, ByRef nOptimizeExitsBy As enuCalculationType)

        ctlStops.GetValues(nExitExecution, nOptimizeExitsBy)

    End Sub

    Private Sub SaveSettings()

        mbSettingsChanged = ctlStops.DataChanged
        If mbSettingsChanged Then
            ' The cast throws InvalidCastException unless the graph passed to Initialize is a
            ' CSignalWithStops.
            CType(moSignal, CSignalWithStops).SetStopsData(ctlStops.Stops, ctlStops.Parameters, mdsData)
        End If

    End Sub

End Class
