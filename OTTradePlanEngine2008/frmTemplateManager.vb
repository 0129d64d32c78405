Option Explicit On

Imports AlbeTix

''' <summary>
''' The trade plan templates: list with the default marked; Edit (loads the template into the
''' template editor handed to Initialize), New, Remove, Set Default, Close. Built in code.
''' </summary>
Friend Class frmTemplateManager
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Passed on when New builds the short plan from the long one; the handler fills oClone ByRef.
    ''' </summary>
    Friend Event OnCloneTradePlan(ByVal oSourcePlan As ITradePlan, ByRef oClone As ITradePlan)
    Friend Event OnDefaultTemplateChanged(ByVal sDefault As String)
    Friend Event OnLoadTemplate(ByVal sTemplate As String)
    Friend Event OnRemoveTemplate(ByVal sTemplate As String)
    ''' <summary>
    ''' ByRef, so the handler can adjust or replace the new long plan before it is cloned.
    ''' </summary>
    Friend Event OnTemplateCreated(ByRef oTradePlan As ITradePlan)
    Friend Event OnSessionClosed()

    Private lstTemplates As New ListBox
    Private WithEvents cmdEdit As New Button
    Private WithEvents cmdNew As New Button
    Private WithEvents cmdRemove As New Button
    Private WithEvents cmdDefault As New Button
    Private WithEvents cmdClose As New Button

    ''' <summary>
    ''' Nothing turns Edit and New off. The handlers check it again because the list's double click
    ''' calls cmdEdit_Click directly, whatever the buttons' state.
    ''' </summary>
    Private moTemplateEditor As frmTemplateEditor
    Private mbStrategyEdit As Boolean
    ''' <summary>
    ''' The default template's name. It is never Nothing, so the comparisons and DefaultText always
    ''' get a string.
    ''' </summary>
    Private msDefault As String = ""
    Private mbShutdown As Boolean
    ''' <summary>
    ''' True only while OnSessionClosed runs, so a Shutdown called from that handler does not call
    ''' Close again on a form that is already closing.
    ''' </summary>
    Private mbClosing As Boolean

    Public Sub New()
        Me.Text = TL("Trade Plan Templates")
        Me.ClientSize = New Size(380, 320)
        Me.ShowInTaskbar = False
        lstTemplates.Dock = DockStyle.Fill
        AddHandler lstTemplates.DoubleClick, AddressOf cmdEdit_Click
        cmdEdit.Text = TL("&Edit")
        cmdNew.Text = TL("&New")
        cmdRemove.Text = TL("&Remove")
        cmdDefault.Text = TL("Set &Default")
        cmdClose.Text = TL("&Close")
        Dim oButtons As New FlowLayoutPanel
        oButtons.Dock = DockStyle.Right
        oButtons.FlowDirection = FlowDirection.TopDown
        oButtons.Width = 100
        oButtons.Controls.AddRange(New Control() {cmdEdit, cmdNew, cmdRemove, cmdDefault, cmdClose})
        ' The list is added before the right-docked panel, so the panel is laid out first and the
        ' list fills what is left.
        Me.Controls.Add(lstTemplates)
        Me.Controls.Add(oButtons)
    End Sub

    ''' <summary>
    ''' oTemplateEditor: the editor that Edit and New load into (Nothing when the manager is opened
    ''' from that editor; bStrategyEdit then tells the trade plan manager to leave the editor open).
    ''' </summary>
    Friend Sub Initialize(ByVal oTemplateEditor As frmTemplateEditor, ByVal bStrategyEdit As Boolean, ByVal nParentHandle As Integer)
        moTemplateEditor = oTemplateEditor
        mbStrategyEdit = bStrategyEdit
        cmdEdit.Enabled = oTemplateEditor IsNot Nothing
        cmdNew.Enabled = oTemplateEditor IsNot Nothing
    End Sub

    Friend ReadOnly Property StrategyEdit() As Boolean
        Get
            Return mbStrategyEdit
        End Get
    End Property

    Private Shared Function DefaultText(ByVal sTemplate As String) As String
        ' For example, "Basic" becomes "Basic" followed by the marker word in parentheses;
        ' SelectedTemplate removes the marker again.
        Return sTemplate & " (" & TL("default") & ")"
    End Function

    Friend Sub UpdateTemplateList(ByVal colTemplates As Specialized.StringCollection, ByVal sDefault As String)
        msDefault = If(sDefault, "")
        lstTemplates.Items.Clear()
        If colTemplates Is Nothing Then Exit Sub
        For Each sTemplate As String In colTemplates
            ' The match ignores case, so a default named "basic" marks the row "Basic".
            lstTemplates.Items.Add(If(StrComp(sTemplate, msDefault, CompareMethod.Text) = 0, DefaultText(sTemplate), sTemplate))
        Next
    End Sub

    Private Function SelectedTemplate() As String
        If lstTemplates.SelectedIndex < 0 Then Return ""
        Dim sText As String = CStr(lstTemplates.SelectedItem)
        ' A row equal to the marked text of msDefault maps back to msDefault; every other row is
        ' returned as shown.
        If sText = DefaultText(msDefault) Then Return msDefault
        Return sText
    End Function

    ''' <summary>Shows a loaded template in the template editor.</summary>
    Friend Sub EditTemplate(ByVal oTemplate As ITradePlanTemplate, ByVal bShowLong As Boolean, ByVal bCopyLongPlan As Boolean)
        If moTemplateEditor Is Nothing OrElse oTemplate Is Nothing Then Exit Sub
        ' Always opens the template as a modeless editor, for both entry types, and never as a new
        ' template.
        moTemplateEditor.EditTemplate(oTemplate, 0, 0, bShowLong, False, ITradePlan.enuEntryType.enuBoth, bCopyLongPlan, False)
        moTemplateEditor.Show()
        moTemplateEditor.BringToFront()
    End Sub

    Friend Sub Shutdown()
        mbShutdown = True
        ' Skips Close inside FormClosing and on a disposed form. With mbShutdown set, FormClosing
        ' raises no OnSessionClosed.
        If Not mbClosing AndAlso Not Me.IsDisposed Then Me.Close()
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdEdit.Click
        If moTemplateEditor Is Nothing OrElse SelectedTemplate() = "" Then Exit Sub
        ' Only asks for the load. The template reaches the editor when EditTemplate is called with
        ' it.
        RaiseEvent OnLoadTemplate(SelectedTemplate())
    End Sub

    ''' <summary>A new template starts as one buy step and an empty second step; Save As in the editor names it.</summary>
    Private Sub cmdNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdNew.Click
        If moTemplateEditor Is Nothing Then Exit Sub
        Dim oLong As ITradePlan = New CTradePlan
        Dim oFirstStep As ITradeStep = New CTradeStep
        Dim oSecondStep As ITradeStep = New CTradeStep
        Dim oCondition As ITradeCondition = New CTradeCondition
        Dim oOrderSupport As IOrderSupport = COrderUtils.GetBaseOrderSupport()
        ' The long plan starts with a quantity of 100. Its first step has one independent Buy
        ' condition: limit-market, good till cancelled, the base order support's default route and
        ' the default quantity percent, leading to the empty second step.
        oLong.InitialQuantity = 100
        oCondition.ConditionType = ITradeCondition.enuConditionType.Independent
        oCondition.OrderType = IOrder.enuOrderType.LimitMarket
        oCondition.OrderTIF = IOrder.enuTimeInForce.GoodTillCanceled
        oCondition.OrderRoute = oOrderSupport.DefaultRoute
        oCondition.QuantityPercent = COrderUtils.DefaultQuantity
        oCondition.OrderAction = IOrder.enuOrderAction.Buy
        oCondition.NextStep = 1
        oFirstStep.AddCondition(oCondition)
        oLong.AddTradeStep(oFirstStep)
        oLong.AddTradeStep(oSecondStep)
        ' Called only after both steps are in the plan, so the condition's link to the second step
        ' can be checked against the plan.
        oLong.EnsureNextStep(oFirstStep, oCondition, oSecondStep)
        RaiseEvent OnTemplateCreated(oLong)
        Dim oShort As ITradePlan = Nothing
        RaiseEvent OnCloneTradePlan(oLong, oShort)
        ' The inverted clone becomes the short plan. Without a clone, the long and short plans are
        ' the same object.
        If oShort IsNot Nothing Then oShort.InvertVBA()
        Dim oTemplate As ITradePlanTemplate = New CTradePlanTemplate
        oTemplate.LongPlan = oLong
        oTemplate.ShortPlan = If(oShort, oLong)
        ' The empty name makes the editor's OK raise OnSaveAsTemplate first.
        oTemplate.TemplateName = ""
        ' Shows the long side with mirroring on, so the short side starts disabled.
        moTemplateEditor.EditTemplate(oTemplate, 0, 0, True, True, ITradePlan.enuEntryType.enuBoth, True, False)
        moTemplateEditor.Show()
        moTemplateEditor.BringToFront()
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        Dim sTemplate As String = SelectedTemplate()
        If sTemplate = "" Then Exit Sub
        If MessageBox.Show(Me, TL("Remove the template '%1'?", sTemplate), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        RaiseEvent OnRemoveTemplate(sTemplate)
        ' The row is removed here, after the event, at the index that was selected.
        lstTemplates.Items.RemoveAt(lstTemplates.SelectedIndex)
    End Sub

    Private Sub cmdDefault_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDefault.Click
        Dim sTemplate As String = SelectedTemplate()
        If sTemplate = "" Then Exit Sub
        RaiseEvent OnDefaultTemplateChanged(sTemplate)
        Dim colTemplates As New Specialized.StringCollection
        ' Reads every name by selecting each row in turn, because SelectedTemplate strips the old
        ' default marker. UpdateTemplateList then marks the new default and clears the selection.
        For nIndex As Integer = 0 To lstTemplates.Items.Count - 1
            lstTemplates.SelectedIndex = nIndex
            colTemplates.Add(SelectedTemplate())
        Next
        UpdateTemplateList(colTemplates, sTemplate)
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        ' Goes through FormClosing, which ends the session.
        Me.Close()
    End Sub

    ''' <summary>Closing ends the session: the trade plan manager shuts the windows down.</summary>
    Private Sub frmTemplateManager_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' During Shutdown the session is already ending, so no OnSessionClosed is raised.
        If mbShutdown Then Exit Sub
        mbClosing = True
        RaiseEvent OnSessionClosed()
        mbClosing = False
    End Sub

End Class
