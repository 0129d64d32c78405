Imports System.Windows.Forms

''' <summary>
''' The network page of the score block settings: long or short side shown, automatic or
''' manual layer sizes, extra layer, transfer function, epochs and precision. The form puts it
''' where its placeholder label stands (SetControlSize).
''' </summary>
Public Class ctlNNSettings
    Inherits System.Windows.Forms.UserControl

    Private WithEvents optLong As New RadioButton
    Private WithEvents optShort As New RadioButton
    Private WithEvents chkAutomatic As New CheckBox
    Private WithEvents chkExtraLayer As New CheckBox
    Private WithEvents nudHidden As New NumericUpDown
    Private WithEvents nudHiddenTwo As New NumericUpDown
    Private WithEvents cboTransfer As New ComboBox
    Private WithEvents nudEpochs As New NumericUpDown
    Private WithEvents nudPrecision As New NumericUpDown

    ''' <summary>
    ''' Set only by Value_Changed and cleared by Initialize, so switching between long and short
    ''' does not mark the page as changed.
    ''' </summary>
    Private mbDirty As Boolean
    ''' <summary>
    ''' While True, the change handlers return at once, so controls set from code do not write back
    ''' into a network or set mbDirty.
    ''' </summary>
    Private mbLoading As Boolean
    Private mbShownLong As Boolean = True
    ''' <summary>
    ''' These default networks are kept until Initialize receives a non-Nothing network for that
    ''' side.
    ''' </summary>
    Private moLongNN As New CNeuralNetwork
    Private moShortNN As New CNeuralNetwork

    Public Sub New()
        Dim nTop As Integer = 4

        optLong.Text = "Long" : optShort.Text = "Short"
        chkAutomatic.Text = "Automatic settings"
        chkExtraLayer.Text = "Second hidden layer"
        cboTransfer.DropDownStyle = ComboBoxStyle.DropDownList
        cboTransfer.Items.AddRange(New Object() {"Sigmoid", "Tanh"})
        nudHidden.Minimum = 1 : nudHidden.Maximum = 1000
        nudHiddenTwo.Minimum = 1 : nudHiddenTwo.Maximum = 1000
        nudEpochs.Minimum = 1 : nudEpochs.Maximum = 1000000
        nudPrecision.DecimalPlaces = 2 : nudPrecision.Minimum = 0 : nudPrecision.Maximum = 100
        ' Controls are stacked 26 pixels apart from top 4, so the ninth, nudPrecision, sits at 4 +
        ' 8 × 26 = 212.
        For Each oCtl As Control In New Control() {optLong, optShort, chkAutomatic, chkExtraLayer, nudHidden, nudHiddenTwo, cboTransfer, nudEpochs, nudPrecision}
            oCtl.Left = 8 : oCtl.Top = nTop : oCtl.Width = 200
            nTop += 26
            Me.Controls.Add(oCtl)
        Next
        optLong.Checked = True
    End Sub

    Public ReadOnly Property Dirty() As Boolean
        Get
            Return mbDirty
        End Get
    End Property

    ''' <summary>Takes the place and size of the form's placeholder.</summary>
    Public Sub SetControlSize(ByVal oPlaceholder As Control)
        Me.Location = oPlaceholder.Location
        Me.Size = oPlaceholder.Size
        Me.Anchor = oPlaceholder.Anchor
        If oPlaceholder.Parent IsNot Nothing AndAlso Me.Parent Is Nothing Then oPlaceholder.Parent.Controls.Add(Me)
    End Sub

    ''' <summary>
    ''' A Nothing network keeps the one already held for that side, so a partial call leaves the
    ''' other side as it was.
    ''' </summary>
    Public Sub Initialize(ByVal oLongNN As CNeuralNetwork, ByVal oShortNN As CNeuralNetwork, ByVal bShowLong As Boolean, ByVal bEnabled As Boolean, ByVal bResearch As Boolean, ByVal delAddParam As AlbeTix.CStrategyBlockBase.DelegateAddStrategyFinderParameter)
        If oLongNN IsNot Nothing Then moLongNN = oLongNN
        If oShortNN IsNot Nothing Then moShortNN = oShortNN
        Me.Enabled = bEnabled
        ' Checking a radio button raises Side_CheckedChanged. Without this flag, that handler
        ' would store the old control values into the network that was just supplied.
        mbLoading = True
        optLong.Checked = bShowLong
        optShort.Checked = Not bShowLong
        mbShownLong = bShowLong
        ShowNetwork()
        mbLoading = False
        mbDirty = False
    End Sub

    Public Sub GetValues(ByRef oLongNN As CNeuralNetwork, ByRef oShortNN As CNeuralNetwork, ByRef bShowLong As Boolean)
        ' The shown side's edits are stored first. Without this, the last change on the visible
        ' side would not reach the caller.
        StoreNetwork()
        For Each oNN As CNeuralNetwork In New CNeuralNetwork() {oLongNN, oShortNN}
            If oNN Is Nothing Then Continue For
            ' The source is chosen by identity. If the same object is passed for both sides, both
            ' passes take the short settings.
            Dim oFrom As CNeuralNetwork = If(oNN Is oShortNN, moShortNN, moLongNN)
            If oFrom Is oNN Then Continue For
            oNN.Automatic = oFrom.Automatic
            oNN.ExtraLayer = oFrom.ExtraLayer
            oNN.HiddenNeurons = oFrom.HiddenNeurons
            oNN.HiddenNeuronsTwo = oFrom.HiddenNeuronsTwo
            oNN.TransferFunction = oFrom.TransferFunction
            oNN.Epochs = oFrom.Epochs
            oNN.Precision = oFrom.Precision
        Next
        bShowLong = optLong.Checked
    End Sub

    Public Function ValidateInput(ByVal bShowMessage As Boolean) As Boolean
        ' Only the first hidden layer is checked, and only while automatic settings are off.
        If Not chkAutomatic.Checked AndAlso nudHidden.Value < 1 Then
            If bShowMessage Then MsgBox("The hidden layer needs at least one neuron.", MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>A changed number of inputs makes automatic layer sizes of both sides current.</summary>
    Public Sub ChangeInput(ByVal nLongInputs As Integer, ByVal nShortInputs As Integer)
        ' Only Inputs are set and the shown side is redrawn; unlike SetAutomaticSettings below, no
        ' automatic recalculation is called here.
        moLongNN.Inputs = nLongInputs
        moShortNN.Inputs = nShortInputs
        ShowNetwork()
    End Sub

    Public Sub SaveSettings(ByVal nLongInputs As Integer, ByVal nShortInputs As Integer)
        moLongNN.Inputs = nLongInputs
        moShortNN.Inputs = nShortInputs
        StoreNetwork()
    End Sub

    ''' <summary>
    ''' Sizes are recalculated only if that side is automatic. The redraw shows whichever side is
    ''' visible, which may not be the one changed.
    ''' </summary>
    Public Sub SetAutomaticSettings(ByVal nInputs As Integer, ByVal bLong As Boolean)
        Dim oNN As CNeuralNetwork = If(bLong, moLongNN, moShortNN)
        oNN.Inputs = nInputs
        If oNN.Automatic Then oNN.SetAutomaticSettings()
        ShowNetwork()
    End Sub

    Private ReadOnly Property Shown() As CNeuralNetwork
        Get
            Return If(mbShownLong, moLongNN, moShortNN)
        End Get
    End Property

    Private Sub ShowNetwork()
        Dim oNN As CNeuralNetwork = Shown
        ' The previous flag is restored at the end, so a call from Initialize leaves mbLoading
        ' True for its caller.
        Dim bLoading As Boolean = mbLoading
        mbLoading = True
        chkAutomatic.Checked = oNN.Automatic
        chkExtraLayer.Checked = oNN.ExtraLayer
        ' Values are clamped to each control's range, because setting NumericUpDown.Value outside
        ' Minimum and Maximum throws. For example, 0 shows as 1 and 5000 as 1000, and the next
        ' StoreNetwork writes the clamped value back.
        nudHidden.Value = Math.Max(nudHidden.Minimum, Math.Min(nudHidden.Maximum, oNN.HiddenNeurons))
        nudHiddenTwo.Value = Math.Max(nudHiddenTwo.Minimum, Math.Min(nudHiddenTwo.Maximum, oNN.HiddenNeuronsTwo))
        ' An enum value above 1 is shown as Tanh, and a negative one as Sigmoid.
        cboTransfer.SelectedIndex = Math.Max(0, Math.Min(1, CInt(oNN.TransferFunction)))
        nudEpochs.Value = Math.Max(nudEpochs.Minimum, Math.Min(nudEpochs.Maximum, oNN.Epochs))
        nudPrecision.Value = CDec(Math.Max(0, Math.Min(100, oNN.Precision)))
        nudHidden.Enabled = Not oNN.Automatic
        ' The second layer can be edited only when sizes are manual and the extra layer is on.
        nudHiddenTwo.Enabled = Not oNN.Automatic AndAlso oNN.ExtraLayer
        chkExtraLayer.Enabled = Not oNN.Automatic
        mbLoading = bLoading
    End Sub

    Private Sub StoreNetwork()
        Dim oNN As CNeuralNetwork = Shown
        oNN.Automatic = chkAutomatic.Checked
        oNN.ExtraLayer = chkExtraLayer.Checked
        oNN.HiddenNeurons = CInt(nudHidden.Value)
        oNN.HiddenNeuronsTwo = CInt(nudHiddenTwo.Value)
        ' An empty selection (-1) is stored as 0, the first transfer function.
        oNN.TransferFunction = CType(Math.Max(0, cboTransfer.SelectedIndex), CNeuralNetwork.enuTransferFunction)
        oNN.Epochs = CInt(nudEpochs.Value)
        oNN.Precision = CSng(nudPrecision.Value)
        ' Epochs and precision are common to both sides.
        Dim oOther As CNeuralNetwork = If(oNN Is moLongNN, moShortNN, moLongNN)
        oOther.Epochs = oNN.Epochs
        oOther.Precision = oNN.Precision
    End Sub

    ''' <summary>
    ''' Only optLong is handled, because checking either button of the pair also changes
    ''' optLong.Checked. The store runs before mbShownLong flips, so the edits land on the side that
    ''' was displayed.
    ''' </summary>
    Private Sub Side_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optLong.CheckedChanged
        If mbLoading Then Exit Sub
        ' The side that was shown keeps its edits before the other one is shown.
        StoreNetwork()
        mbShownLong = optLong.Checked
        ShowNetwork()
    End Sub

    Private Sub Value_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles chkAutomatic.CheckedChanged, chkExtraLayer.CheckedChanged, nudHidden.ValueChanged, nudHiddenTwo.ValueChanged, cboTransfer.SelectedIndexChanged, nudEpochs.ValueChanged, nudPrecision.ValueChanged
        If mbLoading Then Exit Sub
        mbDirty = True
        StoreNetwork()
        ' The automatic sizes are recomputed after storing, and ShowNetwork then shows them.
        ' ShowNetwork sets mbLoading, so its own control updates do not re-enter this handler.
        If Shown.Automatic Then Shown.SetAutomaticSettings()
        ShowNetwork()
    End Sub

End Class
