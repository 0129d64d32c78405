Option Explicit On

Imports AlbeTix

''' <summary>
''' Edits a trade plan template: its long and short plans in one ctlTradePlanEditor (the side
''' chosen above it), the "short mirrors long" choice, loading another template, Save As, and
''' the template manager. As a dialog OK closes with DialogResult.OK; otherwise OK raises
''' OnUpdateTemplate and hides the editor. Built in code.
''' </summary>
Friend Class frmTemplateEditor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Raised by Save As and by OK for a template with no name. Afterwards OK checks
    ''' moTemplate.TemplateName again, so the handler has to name this same template object for OK
    ''' to go on.
    ''' </summary>
    Friend Event OnSaveAsTemplate()
    Friend Event OnUpdateTemplate()
    Friend Event OnLoadTemplate(ByVal sTemplate As String)
    Friend Event OnManageTemplates()
    ''' <summary>
    ''' The handler fills oClone ByRef. If it leaves oClone at Nothing, GetValues keeps the existing
    ''' short plan.
    ''' </summary>
    Friend Event OnCloneTradePlan(ByVal oSourcePlan As ITradePlan, ByRef oClone As ITradePlan)
    ''' <summary>
    ''' Passed on unchanged from the embedded editor.
    ''' </summary>
    Friend Event OnCreateStop(ByRef oStop As CStopBase, ByVal sName As String)

    Private WithEvents moEditor As New ctlTradePlanEditor
    Private WithEvents cboTemplates As New ComboBox
    Private WithEvents optLong As New RadioButton
    Private WithEvents optShort As New RadioButton
    Private WithEvents chkCopyLong As New CheckBox
    Private WithEvents cmdOK As New Button
    Private WithEvents cmdSaveAs As New Button
    Private WithEvents cmdManage As New Button
    Private WithEvents cmdCancel As New Button

    ''' <summary>
    ''' The template being edited. EditTemplate sets it, ShowPlan shows its long or short plan, and
    ''' GetValues hands it back.
    ''' </summary>
    Private moTemplate As ITradePlanTemplate
    ''' <summary>
    ''' Passed straight through to GetValues. A value of LongOnly also forces the long side in
    ''' EditTemplate.
    ''' </summary>
    Private mnEntryType As ITradePlan.enuEntryType = ITradePlan.enuEntryType.enuBoth
    ''' <summary>
    ''' Decides how OK and Cancel end the editing and whether FormClosing hides the form.
    ''' </summary>
    Private mbIsDialog As Boolean
    Private mbStrategyEdit As Boolean
    Private msStrategyName As String
    ''' <summary>
    ''' True while code changes the combo, radio buttons or checkbox. Their change handlers then do
    ''' nothing, so no OnLoadTemplate is raised and no plan is reloaded.
    ''' </summary>
    Private mbLoading As Boolean
    Private mbShutdown As Boolean

    Public Sub New()
        Me.Text = TL("Trade Plan Template")
        Me.ClientSize = New Size(780, 560)
        Me.ShowInTaskbar = False
        cboTemplates.DropDownStyle = ComboBoxStyle.DropDownList
        cboTemplates.Width = 200
        optLong.Text = TL("Long plan")
        optShort.Text = TL("Short plan")
        chkCopyLong.Text = TL("Short plan mirrors long plan")
        chkCopyLong.AutoSize = True
        cmdOK.Text = TL("&OK")
        cmdSaveAs.Text = TL("Save &As...")
        cmdManage.Text = TL("&Templates...")
        cmdCancel.Text = TL("&Cancel")
        Dim oTop As New FlowLayoutPanel
        oTop.Dock = DockStyle.Top
        oTop.Height = 32
        oTop.Controls.AddRange(New Control() {cboTemplates, optLong, optShort, chkCopyLong})
        Dim oButtons As New FlowLayoutPanel
        oButtons.Dock = DockStyle.Bottom
        oButtons.FlowDirection = FlowDirection.RightToLeft
        oButtons.Height = 34
        ' With the right-to-left flow, Cancel sits at the right edge, followed leftwards by OK,
        ' Save As and Templates.
        oButtons.Controls.AddRange(New Control() {cmdCancel, cmdOK, cmdSaveAs, cmdManage})
        moEditor.Dock = DockStyle.Fill
        ' The editor is added first, so both docked panels are laid out before the Fill control
        ' takes the space between them.
        Me.Controls.Add(moEditor)
        Me.Controls.Add(oTop)
        Me.Controls.Add(oButtons)
    End Sub

    ''' <summary>bStrategyEdit/sStrategyName/delAddParam: the template of a strategy block (OTVotingEngine2008 CBlockTradePlans).</summary>
    Friend Sub Initialize(ByVal oOrderSupport As IOrderSupport, ByVal colStops As SortedList, ByVal colTemplates As Specialized.StringCollection, _
                          ByVal bStrategyEdit As Boolean, ByVal sStrategyName As String, ByVal nParentHandle As Integer, _
                          ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        mbStrategyEdit = bStrategyEdit
        msStrategyName = sStrategyName
        moEditor.Initialize(oOrderSupport, colStops, 0, delAddParam)
        UpdateTemplateList(colTemplates)
        ' While a strategy's template is edited, Save As and the template manager are off, so the
        ' template can only be changed in place.
        cmdSaveAs.Enabled = Not bStrategyEdit
        cmdManage.Enabled = Not bStrategyEdit
        If bStrategyEdit Then Me.Text = TL("Trade Plan Template") & " - " & sStrategyName
    End Sub

    Friend Sub EditTemplate(ByVal oTemplate As ITradePlanTemplate, ByVal nSelectedStep As Integer, ByVal nSelectedCondition As Integer, _
                            ByVal bShowLong As Boolean, ByVal bNewTemplate As Boolean, ByVal nEntryType As ITradePlan.enuEntryType, _
                            ByVal bCopyLongPlan As Boolean, ByVal bIsDialog As Boolean)
        moTemplate = oTemplate
        mnEntryType = nEntryType
        mbIsDialog = bIsDialog
        mbLoading = True
        ' IndexOf gives -1 for a name that is not listed, such as the empty name of a new
        ' template, and that clears the selection. mbLoading stops the change from raising
        ' OnLoadTemplate.
        cboTemplates.SelectedIndex = cboTemplates.Items.IndexOf(oTemplate.TemplateName)
        chkCopyLong.Checked = bCopyLongPlan
        ' For example, bShowLong False with LongOnly still shows the long side, while bShowLong
        ' False with any other entry type shows the short side.
        optLong.Checked = bShowLong OrElse nEntryType = ITradePlan.enuEntryType.LongOnly
        optShort.Checked = Not optLong.Checked
        ' While mirroring is on, the short side cannot be chosen, because GetValues rebuilds it
        ' from the long plan.
        optShort.Enabled = Not bCopyLongPlan
        cmdSaveAs.Enabled = Not mbStrategyEdit
        ' Cleared before ShowPlan, which changes none of the guarded controls.
        mbLoading = False
        ShowPlan(nSelectedStep, nSelectedCondition)
    End Sub

    Private Sub ShowPlan(ByVal nStep As Integer, ByVal nCondition As Integer)
        If moTemplate Is Nothing Then Exit Sub
        ' The side follows the radio button. A side without a plan leaves the editor showing
        ' whatever it had.
        Dim oPlan As ITradePlan = If(optShort.Checked, moTemplate.ShortPlan, moTemplate.LongPlan)
        If oPlan Is Nothing Then Exit Sub
        moEditor.EditTradePlan(oPlan, nStep, nCondition, False)
    End Sub

    ''' <summary>The edited template; with "mirrors long" its short plan is made from the long one.</summary>
    Friend Sub GetValues(ByRef oTemplate As ITradePlanTemplate, ByRef nEntryType As ITradePlan.enuEntryType)
        ' Each call with mirroring on replaces moTemplate's short plan: the long plan is cloned
        ' through OnCloneTradePlan and the clone is inverted with InvertVBA.
        If moTemplate IsNot Nothing AndAlso chkCopyLong.Checked AndAlso moTemplate.LongPlan IsNot Nothing Then
            Dim oShort As ITradePlan = Nothing
            RaiseEvent OnCloneTradePlan(moTemplate.LongPlan, oShort)
            If oShort IsNot Nothing Then
                oShort.InvertVBA()
                moTemplate.ShortPlan = oShort
            End If
        End If
        oTemplate = moTemplate
        nEntryType = mnEntryType
    End Sub

    Friend ReadOnly Property IsDialog() As Boolean
        Get
            Return mbIsDialog
        End Get
    End Property

    Friend Sub AddTemplate(ByVal sTemplate As String)
        ' A name is added only once, then selected without raising OnLoadTemplate.
        If Not cboTemplates.Items.Contains(sTemplate) Then cboTemplates.Items.Add(sTemplate)
        mbLoading = True
        cboTemplates.SelectedItem = sTemplate
        mbLoading = False
    End Sub

    Friend Sub UpdateTemplateList(ByVal colTemplates As Specialized.StringCollection)
        ' The old selection is found again by value after the refill. If its name is gone, IndexOf
        ' gives -1 and the selection is cleared.
        Dim oSelected As Object = cboTemplates.SelectedItem
        mbLoading = True
        cboTemplates.Items.Clear()
        If colTemplates IsNot Nothing Then
            For Each sTemplate As String In colTemplates
                cboTemplates.Items.Add(sTemplate)
            Next
        End If
        If oSelected IsNot Nothing Then cboTemplates.SelectedIndex = cboTemplates.Items.IndexOf(oSelected)
        mbLoading = False
    End Sub

    Friend Sub Shutdown()
        mbShutdown = True
        ' The INI store for the embedded editor's Terminate is built from the brokerage database
        ' path and INI table name. Finally disposes it even if Terminate throws.
        Dim oIni As New OTUtility2008.CIni(OTBrokerageUtility2008.CDBUtils.BrokerageDBPath, OTBrokerageUtility2008.CDBUtils.INITableName)
        Try
            moEditor.Terminate(oIni)
        Finally
            oIni.Dispose()
        End Try
        ' Close runs FormClosing, which sees mbShutdown and lets the close through. The IsDisposed
        ' check stops a second Shutdown from closing a disposed form.
        If Not Me.IsDisposed Then
            Me.Close()
            Me.Dispose()
        End If
    End Sub

    Private Sub cboTemplates_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTemplates.SelectedIndexChanged
        ' A SelectedIndex of -1 comes after a clear or an unknown name, and no template is loaded
        ' then.
        If mbLoading OrElse cboTemplates.SelectedIndex < 0 Then Exit Sub
        RaiseEvent OnLoadTemplate(CStr(cboTemplates.SelectedItem))
    End Sub

    Private Sub optSide_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optLong.CheckedChanged, optShort.CheckedChanged
        ' Switching sides fires CheckedChanged on both buttons; only the button that became
        ' checked reloads, so the plan loads once, at step 0 and condition 0.
        If mbLoading OrElse Not CType(sender, RadioButton).Checked Then Exit Sub
        ShowPlan(0, 0)
    End Sub

    Private Sub chkCopyLong_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkCopyLong.CheckedChanged
        If mbLoading Then Exit Sub
        optShort.Enabled = Not chkCopyLong.Checked
        ' Moving the view to the long side fires optLong's handler, which shows the long plan.
        If chkCopyLong.Checked AndAlso optShort.Checked Then optLong.Checked = True
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If mbIsDialog Then
            ' The dialog's caller reads the result through GetValues; Hide ends ShowDialog with
            ' OK.
            Me.DialogResult = DialogResult.OK
            Me.Hide()
        Else
            ' A template without a name (as New makes it) is named first, as Save As does.
            If moTemplate IsNot Nothing AndAlso moTemplate.TemplateName = "" Then
                RaiseEvent OnSaveAsTemplate()
                ' If naming was cancelled, the name is still empty: the editor stays open and
                ' OnUpdateTemplate is not raised.
                If moTemplate.TemplateName = "" Then Exit Sub
            End If
            RaiseEvent OnUpdateTemplate()
            Me.Hide()
        End If
    End Sub

    Private Sub cmdSaveAs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSaveAs.Click
        RaiseEvent OnSaveAsTemplate()
    End Sub

    Private Sub cmdManage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdManage.Click
        RaiseEvent OnManageTemplates()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        ' Only a dialog gets a result; a modeless editor just hides.
        If mbIsDialog Then
            Me.DialogResult = DialogResult.Cancel
        End If
        Me.Hide()
    End Sub

    ''' <summary>Closing by the user hides the window; Shutdown disposes it.</summary>
    Private Sub frmTemplateEditor_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' A dialog closes normally, and ShowDialog then returns without OK.
        If mbShutdown OrElse mbIsDialog Then Exit Sub
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Private Sub moEditor_OnCreateStop(ByRef oStop As CStopBase, ByVal sName As String) Handles moEditor.OnCreateStop
        RaiseEvent OnCreateStop(oStop, sName)
    End Sub

End Class
