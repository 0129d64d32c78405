Option Strict Off
Option Explicit On

Imports OTOmniPilotLanguage2008

''' <summary>The IDE's log of script actions: the runtime messages of its window, and the log file.</summary>
Friend Class CUtil

    Friend Shared mfrmMain As frmMain

    ''' <summary>
    ''' Writes the line to the log before touching the window, so the entry is kept even when no
    ''' window is set or it is already disposed. Critical entries carry "!! " between the time and
    ''' the message.
    ''' </summary>
    Friend Shared Sub LogActionOP(ByVal sMessage As String, ByVal nImportance As _CMisc.enuLogImportance)
        Dim sLine As String = Now.ToString("HH:mm:ss") & " " & If(nImportance = _CMisc.enuLogImportance.enuCritical, "!! ", "") & sMessage
        Log(sLine)
        ' Copies the shared field to a local, so the checks and the call below all use the same
        ' form even if the field changes meanwhile.
        Dim oForm As frmMain = mfrmMain
        If oForm Is Nothing OrElse oForm.IsDisposed Then Exit Sub
        If oForm.InvokeRequired Then
            ' BeginInvoke posts the call to the window's thread without waiting, so a caller on
            ' another thread never blocks on the UI.
            oForm.BeginInvoke(New Action(Of String, Boolean)(AddressOf oForm.ShowRuntimeMessage), sLine & ControlChars.NewLine, True)
        Else
            oForm.ShowRuntimeMessage(sLine & ControlChars.NewLine, True)
        End If
    End Sub

End Class
