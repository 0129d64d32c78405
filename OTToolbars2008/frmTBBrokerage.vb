' A brokerage toolbar form that lays out a broker selector, a caption label and six command
' buttons for two toolbar sizes, then sends each button click to goToolbarExecute. SyncMenuEnabled
' turns controls on or off from the current application mode. Callers push in the broker list, the
' selected broker and the connection state through InitializeBrokerList, Broker and
' ConnectionStatus. Each time the selection is set, cmbBrokers.Tag is given the same broker name
' before the tooltips are refreshed. The IBrokerEventsNotify members have empty bodies, so broker
' events delivered to this form change nothing on it.
Option Strict On
Option Explicit On

Imports AlbeTix
Imports OTVotingEngine2008

Friend Class frmTBBrokerage
	Inherits frmTBBase
    Implements IBrokerEventsNotify

    ''' <summary>
    ''' The doubled ampersand shows as a single literal "&amp;" in Windows Forms text instead of
    ''' marking a mnemonic. The field is Shared and not ReadOnly, so changing it renames the toolbar
    ''' for every instance through TBName.
    ''' </summary>
    Friend Shared TOOLBARNAME As String = "Orders && Alerts"
	
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call		
	
	End Sub

    Public Overrides ReadOnly Property TBName() As String
        Get
            Return TOOLBARNAME
        End Get
    End Property

    ''' <summary>
    ''' Registers a position for every control in each toolbar size. Buttons are 2 units wide and
    ''' placed 2.2 apart, which leaves a 0.2 gap between them. The broker combo is laid out only
    ''' when bBrokerTB is true.
    ''' </summary>
    Public Overrides Sub InitTBControls()
        Dim bBrokerTB As Boolean

        SetDescriptionLabel(lblDescription)

        ' 12632256 equals 192 + 256*192 + 65536*192, the same Win32 color that NotificationsAlert
        ' makes transparent.
        MakeTransparent(cmdPortfolio, System.Drawing.ColorTranslator.FromWin32(12632256))
        MakeTransparent(cmdNotifications, System.Drawing.ColorTranslator.FromWin32(12632256))

        ' The broker layout is used when the user is authorized for either brokerage or PRO.
        bBrokerTB = (goSecurity.AuthorizedBrokerage Or goSecurity.AuthorizedPRO)

        ' In icon-only mode the combo spans 0 to 9.8, so cmdLong starts at 10. Without the combo,
        ' the same six buttons shift left to start at 0.
        If bBrokerTB Then
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmbBrokers, 0, 0, 9.8!, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdLong, 10, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdShort, 12.2!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdExit, 14.4!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdNotifications, 16.6!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdPortfolio, 18.8!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdAlerts, 21, 0, 2, 2)
        Else
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdLong, 0, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdShort, 2.2!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdExit, 4.4!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdNotifications, 6.6!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdPortfolio, 8.8!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_ONLY, enuTB_Orientation.TB_HORIZ, cmdAlerts, 11, 0, 2, 2)
        End If

        ' In icon-and-text mode the description label is added first. The combo starts at 3.7 and
        ' is 9.4 wide, ending at 13.1, so cmdLong is placed at 13.2.
        If bBrokerTB Then
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, lblDescription, 0, 0.3!, 4.4!, 1.7!)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmbBrokers, 3.7!, 0, 9.4!, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdLong, 13.2!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdShort, 15.4!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdExit, 17.6!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdNotifications, 19.8!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdPortfolio, 22!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdAlerts, 24.2!, 0, 2, 2)
        Else
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdLong, 0, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdShort, 2.2!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdExit, 4.4!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdNotifications, 6.6!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdPortfolio, 8.8!, 0, 2, 2)
            moToolBar.SetPos(enuTB_Size.TB_ICON_TEXT, enuTB_Orientation.TB_HORIZ, cmdAlerts, 11.0!, 0, 2, 2)
        End If

        'Backoffice, Brokerage, pro
        moToolBar.Allow(enuMode.RealTime, "TB")
        moToolBar.Allow(enuMode.Realtime_UK, "TB")
        moToolBar.Allow(enuMode.PaperBased, "TB")
        moToolBar.Allow(enuMode.BackOffice, "TB")

    End Sub

    ''' <summary>
    ''' Enabled state is bEnabled combined with the mode. Example: with bEnabled True and mode
    ''' BackOffice, portfolio and notifications are enabled while alerts and the broker combo are
    ''' disabled. In PaperBased mode all four are disabled. cmdLong, cmdShort and cmdExit are not
    ''' touched here.
    ''' </summary>
    Public Overrides Sub SyncMenuEnabled(ByVal bEnabled As Boolean)
        Dim nMode As enuMode = goOTCallBack.Mode

        cmdAlerts.Enabled = (bEnabled And ((nMode = enuMode.RealTime) Or (nMode = enuMode.Realtime_UK)))
        cmdPortfolio.Enabled = (bEnabled And (nMode = enuMode.BackOffice Or nMode = enuMode.RealTime Or nMode = enuMode.Realtime_UK))
        cmdNotifications.Enabled = (bEnabled And (nMode = enuMode.BackOffice Or nMode = enuMode.RealTime Or nMode = enuMode.Realtime_UK))

        cmbBrokers.Enabled = (bEnabled And ((nMode = enuMode.RealTime) Or (nMode = enuMode.Realtime_UK)))
    End Sub

    Public Overrides Sub ResizeTB()

    End Sub

    ''' <summary>
    ''' bSkip is passed ByRef straight through, so any change the base makes reaches this method's
    ''' caller.
    ''' </summary>
    Public Overrides Sub HideControl(ByVal oCtrl As System.Windows.Forms.Control, ByRef bSkip As Boolean)

        MyBase.HideControl(oCtrl, bSkip)

    End Sub

    ''' <summary>
    ''' Nothing reacts to the mode here. Mode-dependent enabling happens in SyncMenuEnabled, which
    ''' reads goOTCallBack.Mode itself.
    ''' </summary>
    Public Overrides Sub ModeChange(ByVal nMode As enuMode)
        'This will be all we do for now
    End Sub

    ''' <summary>
    ''' Button descriptions go into Tag rather than Text. cmbBrokers.Tag is also filled with the
    ''' broker name before each UpdateToolTips call.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        lblDescription.Text = TL("Broker:")
        cmdAlerts.Tag = TL("Display the alerts.")
        cmdExit.Tag = TL("Close the position in the active chart window.")
        cmdLong.Tag = TL("Enter a long position in the active chart window.")
        cmdShort.Tag = TL("Enter a short position in the active chart window.")
        cmdNotifications.Tag = TL("Display the notifications window.")
        cmdPortfolio.Tag = TL("Display the portfolio window.")
    End Sub

    ''' <summary>
    ''' Replaces the combo's contents, selects sSelectedBroker, and then applies the connection
    ''' colors. Setting SelectedItem to a different item raises SelectedIndexChanged, which also
    ''' runs cmbBrokers_SelectedIndexChanged and so BrokerageSelectBroker. A Nothing asBrokers array
    ''' makes AddRange throw.
    ''' </summary>
    Public Sub InitializeBrokerList(ByVal asBrokers() As String, ByVal sSelectedBroker As String, _
        ByVal bConnected As Boolean, ByVal bPaperBased As Boolean)

        cmbBrokers.Items.Clear()
        cmbBrokers.Items.AddRange(asBrokers)

        cmbBrokers.SelectedItem = sSelectedBroker
        ' Tag stores the requested name even if it is not one of the list items.
        cmbBrokers.Tag = sSelectedBroker
        moToolBar.UpdateToolTips()

        ConnectionStatus(bConnected, bPaperBased)

    End Sub

    ''' <summary>
    ''' The getter returns "" rather than Nothing when no item is selected. The setter repeats the
    ''' selection, Tag and tooltip steps of InitializeBrokerList without reloading the list.
    ''' </summary>
    Friend Property Broker() As String
        Get
            If cmbBrokers.SelectedItem Is Nothing Then
                Return ""
            Else
                Return CType(cmbBrokers.SelectedItem, String)
            End If

        End Get
        Set(ByVal sValue As String)
            cmbBrokers.SelectedItem = sValue
            cmbBrokers.Tag = sValue
            moToolBar.UpdateToolTips()

        End Set
    End Property

    ''' <summary>
    ''' Paper-based mode takes priority: the combo turns white whatever bConnected is. Otherwise it
    ''' is opaque pure green when connected and red when not.
    ''' </summary>
    Friend Sub ConnectionStatus(ByVal bConnected As Boolean, ByVal bPaperBased As Boolean)
        If bPaperBased Then
            cmbBrokers.BackColor = Color.White
        Else
            If bConnected Then
                cmbBrokers.BackColor = Color.FromArgb(255, 0, 255, 0)
            Else
                cmbBrokers.BackColor = Color.Red
            End If
        End If

    End Sub

    ''' <summary>
    ''' Picks the alert or normal dollar image by key and copies it into a new Bitmap. The copy has
    ''' its gray background made transparent. A key missing from imgListDollar yields Nothing, and
    ''' the Bitmap constructor then throws.
    ''' </summary>
    Friend Sub NotificationsAlert(ByVal bEnable As Boolean)
        Dim oSrc As Drawing.Image
        Dim obmp As Drawing.Bitmap

        If bEnable Then
            oSrc = imgListDollar.Images.Item("TBOrderDollarAlert")
        Else
            oSrc = imgListDollar.Images.Item("TBOrderDollar")
        End If

        obmp = New System.Drawing.Bitmap(oSrc)
        oSrc.Dispose()
        obmp.MakeTransparent(System.Drawing.ColorTranslator.FromWin32(192 + 256 * 192 + 65536 * 192))
        ' The old image is disposed only after the new one is assigned, so the button never holds
        ' a disposed image.
        Dim oOld As Drawing.Image = cmdNotifications.Image
        cmdNotifications.Image = obmp
        If oOld IsNot Nothing Then oOld.Dispose()
    End Sub

    ''' <summary>
    ''' Every button handler follows this pattern: it hides focus first, then calls one
    ''' goToolbarExecute action. The exception filter FilterNativeException runs before the stack
    ''' unwinds. When it returns True, the error is logged together with the sNative text. When it
    ''' returns False, the exception propagates to the caller unlogged.
    ''' </summary>
    Private Sub cmdLong_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdLong.Click
        Dim sNative As String = String.Empty

        Try

            'Hide focus
            Me.HideFocus()

            'Do the work
            goToolbarExecute.BrokerageEnterLong()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, _
            sNative)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as cmdLong_Click, calling BrokerageEnterShort.
    ''' </summary>
    Private Sub cmdShort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShort.Click
        Dim sNative As String = String.Empty

        Try

            'Hide focus
            Me.HideFocus()

            'Do the work
            goToolbarExecute.BrokerageEnterShort()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, _
            sNative)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, calling BrokerageClosePosition.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        Dim sNative As String = String.Empty

        Try

            'Hide focus
            Me.HideFocus()

            'Do the work
            goToolbarExecute.BrokerageClosePosition()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, _
            sNative)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, calling BrokerageViewNotifications.
    ''' </summary>
    Private Sub cmdNotifications_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNotifications.Click
        Dim sNative As String = String.Empty

        Try

            'Hide focus
            Me.HideFocus()

            'Do the work
            goToolbarExecute.BrokerageViewNotifications()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, _
            sNative)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern, calling BrokerageViewPortfolio.
    ''' </summary>
    Private Sub cmdPortfolio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPortfolio.Click
        Dim sNative As String = String.Empty

        Try

            'Hide focus
            Me.HideFocus()

            'Do the work
            goToolbarExecute.BrokerageViewPortfolio()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, _
            sNative)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, calling BrokerageViewAlerts.
    ''' </summary>
    Private Sub cmdAlerts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAlerts.Click
        Dim sNative As String = String.Empty

        Try

            'Hide focus
            Me.HideFocus()

            'Do the work
            goToolbarExecute.BrokerageViewAlerts()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, _
            sNative)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs both for user choices and for programmatic SelectedItem changes made by
    ''' InitializeBrokerList and the Broker setter.
    ''' </summary>
    Private Sub cmbBrokers_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBrokers.SelectedIndexChanged
        Dim sNative As String = String.Empty

        Try

            'Hide focus
            Me.HideFocus()

            'Do the work
            Dim sBroker As String = CType(cmbBrokers.SelectedItem, String)
            ' With no selection, CType gives Nothing. It is replaced by "" so that neither
            ' BrokerageSelectBroker nor Tag ever receives Nothing.
            If sBroker Is Nothing Then sBroker = ""
            goToolbarExecute.BrokerageSelectBroker(sBroker)
            ' Tag is updated only after BrokerageSelectBroker returns. If that call throws, Tag
            ' and the tooltips keep the previous broker.
            cmbBrokers.Tag = sBroker
            moToolBar.UpdateToolTips()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, _
            sNative)
            LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ' Unused but required!

    Private ReadOnly Property IBrokerEventsNotify_Name() As String Implements AlbeTix.IBrokerEventsNotify.Name
        Get
            ' The interface Name property returns Nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' This handler and the other broker and quote event handlers below have empty bodies. The
    ''' combo's connection color changes only through ConnectionStatus.
    ''' </summary>
    Public Sub OnConnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.OnConnect

    End Sub

    Public Sub OnDisconnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.OnDisconnect

    End Sub

    Public Sub OnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements AlbeTix.IBrokerEventsNotify.OnLogon

    End Sub

    Public Sub QuotesOnConnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.QuotesOnConnect

    End Sub

    Public Sub QuotesOnDisconnect(ByVal sBroker As String) Implements AlbeTix.IBrokerEventsNotify.QuotesOnDisconnect

    End Sub

    Public Sub QuotesOnLogon(ByVal sBroker As String, ByVal bSucceeded As Boolean) Implements AlbeTix.IBrokerEventsNotify.QuotesOnLogon

    End Sub

End Class
