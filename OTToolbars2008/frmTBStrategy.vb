' Toolbar with a strategy drop-down and an edit button. Initialize fills the list with "All
' Strategies" at index 0, then the supplied names, and picks a starting entry. The Strategy
' property reads the current entry or selects one by name. Any change of selection, by the user or
' by code, runs the selection handler, which passes the name to goToolbarExecute to switch
' strategy. Each path that changes the selection copies the shown text into Tag before tooltips
' are refreshed.
#Region " Imports "
Imports System.Windows.Forms
Imports AlbeTix

Imports OTUtility2008
Imports VB = Microsoft.VisualBasic

#End Region

Friend Class frmTBStrategy
    Inherits frmTBBase

    ''' <summary>
    ''' Always the first list entry; the Strategy setter maps an empty value to it.
    ''' </summary>
    Private Const ALLSTRATEGIES As String = "All Strategies"
    Friend Shared TOOLBARNAME As String = "Strategies"

#Region " Windows Form Designer generated code "


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
#End Region

#Region " Toolbar Base Class Implementation "
    Public Overrides ReadOnly Property TBName() As String
        Get
            TBName = TOOLBARNAME
        End Get
    End Property

    Public Overrides Sub InitTBControls()

        'Set transparency on the toolbar buttons...
        SetDescriptionLabel(lblDescription)
        ' Win32 colors are read as BGR, so &HFF gives pure red as the edit button's transparent
        ' color.
        MakeTransparent(cmdEdit, System.Drawing.ColorTranslator.FromWin32(&HFF))
        ' With icon and text, the description label takes the first 4.4 units, so the combo and
        ' the edit button shift right by that amount, putting the button at 14 instead of 10.
        moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmbStrategy, 0, 0, 9.8, 2)
        ' When goSecurity.OTXpress is set, the edit button gets no position in either layout.
        If Not goSecurity.OTXpress Then
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdEdit, 10, 0, 2, 2)
        End If
        moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, lblDescription, 0, 0.3, 4.4, 1.7)
        moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmbStrategy, 4.4, 0, 9.4, 2)
        If Not goSecurity.OTXpress Then
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdEdit, 10 + 4, 0, 2, 2)
        End If

        moToolBar.Allow(enuMode.ANALYSIS, "TB")
        moToolBar.Allow(enuMode.DECISIONMAKING, "TB")
        moToolBar.Allow(enuMode.PLAN, "TB")
        moToolBar.Allow(enuMode.RESULTS, "TB")

    End Sub

    Public Overrides Sub SyncMenuEnabled(ByVal bEnabled As Boolean)
        cmbStrategy.Enabled = bEnabled
        cmdEdit.Enabled = bEnabled
    End Sub

    Public Overrides Sub ResizeTB()

    End Sub

    Public Overrides Sub HideControl(ByVal oCtrl As Control, ByRef bSkip As Boolean)
        MyBase.HideControl(oCtrl, bSkip)
    End Sub

    Public Overrides Sub ModeChange(ByVal nMode As AlbeTix.enuMode)
        ' Whichever of this and SyncMenuEnabled runs last decides whether cmdEdit is enabled.
        cmdEdit.Enabled = (nMode = enuMode.ANALYSIS) Or (nMode = enuMode.DECISIONMAKING)
    End Sub

    Protected Overrides Sub TranslateForm()

    End Sub

    ''' <summary>
    ''' Example: strategies {"A","B"} with default "b" select index 2, because "All Strategies"
    ''' holds index 0 and matching ignores case; a single strategy with no match selects index 1;
    ''' Nothing leaves only "All Strategies", selected.
    ''' </summary>
    Public Sub Initialize(ByVal asStrategies() As String, ByVal sDefaultStrategy As String, ByVal bSelectDefaultStrategy As Boolean)
        Dim iIndex As Integer
        Dim iDefaultStrategyIndex As Integer

        iDefaultStrategyIndex = 0

        cmbStrategy.Items.Clear()
        cmbStrategy.Items.Add(ALLSTRATEGIES)
        If Not (asStrategies Is Nothing) Then
            For iIndex = 0 To asStrategies.Length - 1
                Dim iAdded As Integer = cmbStrategy.Items.Add(asStrategies(iIndex))
                If bSelectDefaultStrategy Then
                    ' An empty default skips matching; if several names match, the last one wins.
                    If VB.StrComp("", sDefaultStrategy, CompareMethod.Text) <> 0 Then
                        If VB.StrComp(asStrategies(iIndex), sDefaultStrategy, CompareMethod.Text) = 0 Then
                            iDefaultStrategyIndex = iAdded
                        End If
                    End If
                End If
            Next iIndex
            ' When no default matched, a lone strategy is preselected instead of "All Strategies".
            If iDefaultStrategyIndex = 0 And asStrategies.Length = 1 Then
                iDefaultStrategyIndex = 1
            End If
        End If
        ' Setting SelectedIndex can raise SelectedIndexChanged, which asks goToolbarExecute to
        ' switch to this entry.
        cmbStrategy.SelectedIndex = iDefaultStrategyIndex
        cmbStrategy.Tag = cmbStrategy.Text
        moToolBar.UpdateToolTips()
    End Sub

    ''' <summary>
    ''' Set picks the first case-insensitive match and stops; an unknown name leaves the selection
    ''' unchanged, and "" or Nothing selects "All Strategies".
    ''' </summary>
    Public Property Strategy() As String
        Get
            Return CStr(cmbStrategy.Text)
        End Get
        Set(ByVal Value As String)
            Dim iFoundStrategy As Integer
            Dim iIndex As Integer
            iFoundStrategy = -1
            If Value = "" Then Value = ALLSTRATEGIES
            For iIndex = 0 To cmbStrategy.Items.Count - 1
                If VB.StrComp(CStr(cmbStrategy.Items(iIndex)), Value, CompareMethod.Text) = 0 Then
                    cmbStrategy.SelectedIndex = iIndex
                    cmbStrategy.Tag = cmbStrategy.Text
                    moToolBar.UpdateToolTips()
                    Exit Property
                End If
            Next iIndex
        End Set
    End Property
#End Region

#Region " Event handlers "
    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        Const sPROC As String = "cmdEdit_Click"
        Dim sError As String = String.Empty

        Try

            goToolbarExecute.StrategiesEditStrategy(cmbStrategy.Text)
            HideFocus()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                  "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try

    End Sub

    Private Sub cmbStrategy_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbStrategy.SelectedIndexChanged
        Const sPROC As String = "cmbStrategy_SelectedIndexChanged"
        Dim sError As String = String.Empty

        Try

            ' The switch is requested before Tag and tooltips are updated, the same order
            ' Initialize and the Strategy setter follow.
            goToolbarExecute.StrategiesSwitchStrategy(cmbStrategy.Text)
            cmbStrategy.Tag = cmbStrategy.Text
            moToolBar.UpdateToolTips()
            HideFocus()

        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sError)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)
        End Try

    End Sub
#End Region

End Class
