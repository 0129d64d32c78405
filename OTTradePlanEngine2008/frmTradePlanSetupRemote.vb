' A dialog that lets the user pick a trade plan template and enter an order quantity, shown
' centered over a chart window. Initialize must run before the form loads, because Load reads the
' chart geometry and handle it stores. Picking a template raises OnTemplateLoad so the owner can
' apply it. Closing always raises OnSessionClosed with a brokerage setting read at load. After an
' OK result the owner reads the quantity and plan back through GetValues.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports AlbeTix
Imports AlbeTix.modLocalize
Imports AlbeTix.modOTError
Imports AlbeTix.enuSymbolType
Imports AlbeTix.modMath

Imports OTUtility2008

Imports OTBrokerageUtility2008.CFormUtils
Imports OTBrokerageUtility2008.CDBUtils


Partial Friend Class frmTradePlanSetupRemote
    Inherits frmBase

    ''' <summary>
    ''' Raised from the list's selection change, including the selection that Initialize sets, so
    ''' the owner can react to a template choice.
    ''' </summary>
    Friend Event OnTemplateLoad(ByVal sTemplate As String, ByVal sProfile As String, ByVal bLong As Boolean)
    Friend Event OnSessionClosed(ByVal bRequireBrokerStop As Boolean)

    ''' <summary>
    ''' Chart handle and bounds are stored by Initialize and used only in Load to center and parent
    ''' the form.
    ''' </summary>
    Private mnActiveChartHandle As Integer
    Private mnActiveChartTop As Integer
    Private mnActiveChartLeft As Integer
    Private mnActiveChartWidth As Integer
    Private mnActiveChartHeight As Integer
    Private mbHookInstalled As Boolean

    Private msProfile As String
    Private moTradePlan As ITradePlan
    ''' <summary>
    ''' Read from the brokerage settings in Load and passed on through OnSessionClosed when the form
    ''' closes.
    ''' </summary>
    Private mbRequireBrokerStop As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Order")

        fraOrderSetup.Text = TL("Initial Order Settings")
        lblTradePlan.Text = TL("Plan")
        lblQuantity.Text = TL("Quantity:")

        cmdSubmit.Text = TL("&Submit")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    Private Sub frmTradePlanSetupRemote_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Const PROCEDURE_NAME As String = "Form_Load"

        Dim sNativeDebugStack As String = String.Empty

        Try
            ' The settings object is disposed straight after the single read, before any
            ' positioning work.
            Dim iniBrokerage As New CIni(BrokerageDBPath(), INITableName())

            mbRequireBrokerStop = iniBrokerage.LoadData("Brokerage Options", "RequireBrokerStopForIntegratedBrokerage", True)
            iniBrokerage.Dispose()

            ' Centers the form on the chart using integer division; for example, chart left 100,
            ' width 800 and form width 400 give X = 100 + 400 - 200 = 300.
            Me.Location = New Point(mnActiveChartLeft + (mnActiveChartWidth \ 2) - (Me.Width \ 2), _
                                    mnActiveChartTop + (mnActiveChartHeight \ 2) - (Me.Height \ 2))

            ' Passes the chart handle and this form's handle to SetParentWindow.
            SetParentWindow(mnActiveChartHandle, Me.Handle.ToInt32)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeDebugStack)
            ' Only exceptions for which FilterNativeException returns True are logged here; any
            ' others propagate to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeDebugStack, True)
        End Try

    End Sub

    Private Sub frmTradePlanSetupRemote_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Const PROCEDURE_NAME As String = "Form_Closing"

        Dim sNativeDebugStack As String = String.Empty

        Try

            ' Raised on every close, whether through Submit, Cancel or any other path, so the
            ' owner is told in each case.
            RaiseEvent OnSessionClosed(mbRequireBrokerStop)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeDebugStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeDebugStack, True)
        End Try

    End Sub

    Private Sub lstTemplates_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstTemplates.SelectedIndexChanged
        Const PROCEDURE_NAME As String = "lsvTemplates_SelectedIndexChanged"

        Dim sNativeDebugStack As String = String.Empty

        Try

            ' IsLong comes from moTradePlan, which Initialize assigns before filling the list, so
            ' the plan is already set when Initialize changes the selection.
            RaiseEvent OnTemplateLoad(CStr(lstTemplates.Items(lstTemplates.SelectedIndex)), msProfile, moTradePlan.IsLong)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeDebugStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeDebugStack, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Const PROCEDURE_NAME As String = "cmdCancel_Click"

        Dim sNativeDebugStack As String = String.Empty

        Try

            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeDebugStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeDebugStack, True)
        End Try

    End Sub
    Private Sub cmdSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSubmit.Click
        Const PROCEDURE_NAME As String = "cmdSubmit_Click"

        Dim sNativeDebugStack As String = String.Empty

        Try

            ' The form closes with OK only when the quantity passes validation; otherwise it stays
            ' open with the error icon shown.
            If Me.ValidateInput() Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeDebugStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeDebugStack, True)
        End Try

    End Sub

    Friend Sub Initialize(ByVal colTemplates As Specialized.StringCollection, ByVal sSelectedTemplate As String, ByVal oTradePlan As ITradePlan, ByVal fInitialQuantity As Single, ByVal nActiveChartHandle As Integer, ByVal nActiveChartLeft As Integer, ByVal nActiveChartTop As Integer, ByVal nActiveChartWidth As Integer, ByVal nActiveChartHeight As Integer, ByVal sProfile As String)

        moTradePlan = oTradePlan
        msProfile = sProfile

        ' Add templates into the listbox
        If Not (colTemplates Is Nothing OrElse colTemplates.Count <= 0) Then
            Dim sList As String
            Dim enList As Specialized.StringEnumerator = colTemplates.GetEnumerator

            While enList.MoveNext
                sList = enList.Current
                lstTemplates.Items.Add(sList)
            End While

            ' Set the selected value of the listbox to the selected template
            If Not (sSelectedTemplate Is Nothing OrElse sSelectedTemplate.Length <= 0) Then
                lstTemplates.SelectedItem = sSelectedTemplate
            Else
                lstTemplates.SelectedIndex = 0
            End If
        End If

        mnActiveChartHandle = nActiveChartHandle
        mnActiveChartTop = nActiveChartTop
        mnActiveChartLeft = nActiveChartLeft
        mnActiveChartWidth = nActiveChartWidth
        mnActiveChartHeight = nActiveChartHeight

        ' The quantity is shown as text and is parsed again later by ValidateInput and GetValues.
        txtQuantity.Text = fInitialQuantity.ToString
        epValidator.SetIconAlignment(txtQuantity, ErrorIconAlignment.MiddleRight)

    End Sub

    ''' <summary>
    ''' All four fields must match for a True result, and And evaluates every comparison. For
    ''' example, a matching symbol, country and type with a different exchange gives False.
    ''' </summary>
    Friend Shadows Function SymbolMatch(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
        Dim bResult As Boolean = True

        bResult = bResult And (moTradePlan.Symbol.CompareTo(sSymbol) = 0)
        bResult = bResult And (moTradePlan.Country.CompareTo(sCountry) = 0)
        bResult = bResult And (moTradePlan.Exchange.CompareTo(sExchange) = 0)
        bResult = bResult And (moTradePlan.SymbolType.CompareTo(nSymbolType) = 0)

        Return bResult
    End Function

    Friend Property TradePlan() As ITradePlan
        Get
            Return moTradePlan
        End Get
        Set(ByVal oTradePlan As ITradePlan)
            moTradePlan = oTradePlan
        End Set
    End Property

    Friend Sub GetValues(ByRef fQuantity As Single, ByRef oTradePlan As ITradePlan)
        ' Non-numeric text leaves the caller's fQuantity unchanged, because it is ByRef and only
        ' assigned on success.
        If IsNumeric(txtQuantity.Text) Then fQuantity = CSng(txtQuantity.Text)

        oTradePlan = moTradePlan
    End Sub

    Private Function ValidateInput() As Boolean
        ' OrElse skips CSng when the text is not numeric, so "abc" fails without a conversion
        ' error, while "0" or "-5" fail the positive check.
        If Not IsNumeric(txtQuantity.Text) OrElse CSng(txtQuantity.Text) <= 0 Then
            epValidator.SetError(txtQuantity, TL("The given quantity is invalid.  Please re-enter."))
            Return False
        End If

        Return True
    End Function

End Class
