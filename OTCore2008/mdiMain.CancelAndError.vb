' Implements the process-status interface on the main form, where errors are flagged, shown as the
' major status at full progress and logged, and major status text is trimmed and shown in the
' status bar.
Imports AlbeTix

Partial Public Class mdiMain
    Implements IOTProcessStatus 'for internal state manipulation

    Private Sub CancelProcess() Implements IOTProcessStatus.CancelProcess
        ' A cancel request is ignored unless the process is cancelable.
        If ProcessIsCancelable Then
            ProcessIsCanceled = True
        End If
    End Sub

    Private Sub ProcessError(ByVal sErrorMessage As String) Implements IOTProcessStatus.ProcessError
        ProcessIsInError = True
        ProcessMajor = sErrorMessage
        ProcessMinorPercent = 100
        modOTError.Log(sErrorMessage)
    End Sub

    Private Property ProcessMajor() As String Implements IOTProcessStatus.ProcessMajor
        Get
            Return msProcessMajor
        End Get
        Set(ByVal Value As String)
            Value = Trim(Value)
            If msProcessMajor <> Value Then
                msProcessMajor = Value
                ' A negative panel index means no status bar item to update.
                If mnProcessMajorID >= 0 Then
                    sbStatus.Items(mnProcessMajorID).Text = Value
                    sbStatus.Refresh()
                End If
            End If
            ' Logging runs even when the text is unchanged.
            If mbProcessLog Then
                modOTError.Log(Value)
            End If
        End Set
    End Property
End Class
