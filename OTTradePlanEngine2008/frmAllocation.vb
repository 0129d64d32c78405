' Hosts a ctlAllocation in a dialog titled "Trade Calculator". Save and Cancel set DialogResult
' and close the form. Initialize passes the data, trade size and settings to the control before
' the dialog is shown. Afterwards the caller uses Terminate, which makes the control save its
' settings only if the dialog ended with OK, and GetValues, which reads the computed quantity.
Partial Friend Class frmAllocation

    ''' <summary>
    ''' The control is created with the form but is sized to lblctlAllocation only in
    ''' InitializeNSComponents.
    ''' </summary>
    Private ctlAllocation As New ctlAllocation()

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sNativeTrace As String = String.Empty
        Try

            DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeTrace)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace, True)

        End Try

    End Sub

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        Dim sNativeTrace As String = String.Empty
        Try

            DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sNativeTrace)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace, True)

        End Try

    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = AlbeTix.modLocalize.TL("Trade Calculator")
        cmdCancel.Text = AlbeTix.modLocalize.TL("&Cancel")
        cmdSave.Text = AlbeTix.modLocalize.TL("&Save")
    End Sub

    Protected Overrides Sub InitializeNSComponents()

        ctlAllocation.SetControlSize(lblctlAllocation)

    End Sub

    Friend Sub Initialize(ByVal oDP As AlbeTix.CNSDPBase, ByVal oTradeSize As CTradeSize, ByVal tTradeSizeParams As CTradeSize.TypeTradeSizeParameters, ByVal oBrokerageIni As OTUtility2008.CIni)

        ctlAllocation.Initialize(oDP, oTradeSize, tTradeSizeParams, oBrokerageIni)

    End Sub

    Friend Sub Terminate(ByVal oBrokerageIni As OTUtility2008.CIni, ByVal oProfileIni As OTUtility2008.CIni)

        ' Cancel or closing the window leaves both settings files untouched.
        If DialogResult = System.Windows.Forms.DialogResult.OK Then
            ctlAllocation.Terminate(oBrokerageIni, oProfileIni)
        End If

    End Sub

    Friend Sub GetValues(ByRef fQuantity As Single)

        ctlAllocation.GetValues(fQuantity)

    End Sub

End Class
