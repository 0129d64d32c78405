Imports AlbeTix.modOTError
Imports AlbeTix.modLocalize
Imports OTUtility2008.CHTMLHelp
Imports OTUtility2008.modAppUtils
Imports Editor
Partial Public Class frmUI

    ''' <summary>
    ''' Category string handed to every CProperty attribute in this class, so all these builder
    ''' methods share one category. A public name that starts with an underscore is not
    ''' CLS-compliant, and the attribute declares that.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Const _CATEGORY As String = "User Interface"
    ''' <summary>
    ''' Passed as the last argument of each CProperty attribute. It is not public, so unlike
    ''' _CATEGORY it needs no CLSCompliant marking.
    ''' </summary>
    Const _NAMESPACE As String = "moFrm"

    ''' <summary>
    ''' InitializeComponent builds the designer-defined controls. It runs here, before any of the
    ''' Add methods below can place extra controls onto the form at run time.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '//
        '// Required for Windows Form Designer support
        '//
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Places a control the caller has already created onto this form at an absolute position and
    ''' size. Unlike the row helpers below, it takes no ByRef top and does not advance any layout
    ''' cursor.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddControl", "", _CATEGORY, "Control, Left, Top, Width, Height", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Sub AddControl(ByVal oControl As Control, _
    ByVal nLeft As Integer, _
    ByVal nTop As Integer, _
    ByVal nWidth As Integer, _
    ByVal nHeight As Integer)
        Const sPROCEDURE As String = "AddControl"

        Dim sNativeStackInfo As String = String.Empty

        Try

            ' Adding to Me.Controls makes the form the control's parent, so Location below is read
            ' in the form's client coordinates. WinForms removes a control from its previous
            ' parent's collection when it is added to another one.
            Me.Controls.Add(oControl)
            oControl.Location = New Point(nLeft, nTop)
            oControl.Size = New Size(nWidth, nHeight)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            ' Reached only when FilterNativeException accepts the exception. The filter runs
            ' before the stack unwinds and receives sNativeStackInfo, whose text is appended after
            ' the managed trace. An exception the filter rejects propagates to the caller instead.
            ' An accepted one is logged and swallowed.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Form-level shortcut that places the label directly on this form by passing Me as the parent.
    ''' nTop is passed through ByRef, so the caller's row cursor is advanced exactly as in the
    ''' parent overload.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddLabel", "", _CATEGORY, "ParentControl, Left, Top, Width, Text, ", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddLabel(ByVal nLeft As Integer, _
    ByRef nTop As Integer, _
    ByVal nWidth As Integer, _
    ByVal sText As String) As Windows.Forms.Label
        Const sPROCEDURE As String = "AddLabel"

        Dim sNativeStackInfo As String = String.Empty

        Try

            ' If the inner overload logs and swallows an error, it returns Nothing and this Return
            ' passes that on. If this outer Catch handles the error instead, the function also
            ' ends with its default value, Nothing.
            Return AddLabel(Me, nLeft, nTop, nWidth, sText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Row-layout builder: adds a 16-pixel-high label to oParent at the current row and moves the
    ''' caller's row cursor down one row. Successive calls that share one nTop variable therefore
    ''' stack controls vertically without the caller computing positions.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddLabel", "", _CATEGORY, "ParentControl, Left, Top, Width, Text, ", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddLabel(ByVal oParent As Windows.Forms.Control, _
        ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal sText As String) As Windows.Forms.Label
        Const sPROCEDURE As String = "AddLabel"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oLbl As Windows.Forms.Label
            oLbl = New Windows.Forms.Label
            oParent.Controls.Add(oLbl)
            ' The label is drawn 2 pixels below the row top so its text lines up with a text box
            ' on the same row. For example, nTop = 10 puts the label at y = 12.
            oLbl.Location = New System.Drawing.Point(nLeft, nTop + 2)
            oLbl.Size = New System.Drawing.Size(nWidth, 16)
            oLbl.Text = sText
            ' Fixed row pitch of 22 pixels. Continuing the example, nTop goes from 10 to 32 for
            ' the next control. Because this is the last step before the return, a failure earlier
            ' in the Try leaves the caller's nTop unchanged.
            nTop += 22
            AddLabel = oLbl

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            ' On a swallowed error the function returns Nothing, so callers that use the returned
            ' label must allow for that.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddTextBox that passes Me as the parent and forwards the ByRef row
    ''' cursor.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddTextBox", "", _CATEGORY, "ParentControl, Left, Top, Width, Text, ", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddTextBox(ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal sText As String) As Windows.Forms.TextBox
        Const sPROCEDURE As String = "AddTextBox"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddTextBox(Me, nLeft, nTop, nWidth, sText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a text box to oParent on the current row, using the same +2 offset, height of 16 and
    ''' 22-pixel row step as AddLabel. A label and a text box placed from the same nTop therefore
    ''' line up.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
        <CProperty("AddTextBox", "", _CATEGORY, "ParentControl, Left, Top, Width, Text, ", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
        Public Function AddTextBox(ByVal oParent As Windows.Forms.Control, _
            ByVal nLeft As Integer, _
            ByRef nTop As Integer, _
            ByVal nWidth As Integer, _
            ByVal sText As String) As Windows.Forms.TextBox
        Const sPROCEDURE As String = "AddTextBox"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oTxt As Windows.Forms.TextBox
            oTxt = New Windows.Forms.TextBox
            oParent.Controls.Add(oTxt)
            ' Same 2-pixel downward offset as AddLabel. AddLabelTextBox depends on this so that
            ' its label and text box sit at the same y.
            oTxt.Location = New System.Drawing.Point(nLeft, nTop + 2)
            oTxt.Size = New System.Drawing.Size(nWidth, 16)
            oTxt.Text = sText
            ' Advances the caller's row by 22. With nTop = 50, the text box goes to y = 52 and
            ' nTop becomes 72.
            nTop += 22
            AddTextBox = oTxt

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddCheckBox. The CProperty parameter text lists "LabelLeft" although
    ''' the method itself takes no such argument; the method simply forwards Me, the position, the
    ''' caption and the initial check state.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
        <CProperty("AddCheckBox", "", _CATEGORY, "LabelLeft, Left, Top, Width, Text, Checked", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
        Public Function AddCheckBox(ByVal nLeft As Integer, _
            ByRef nTop As Integer, _
            ByVal nWidth As Integer, _
            ByVal sText As String, _
            ByVal bChecked As Boolean) As Windows.Forms.CheckBox
        Const sPROCEDURE As String = "AddCheckBox"

        Dim sNativeStackInfo As String = String.Empty

        Try

            ' Forwards the ByRef nTop, so the caller's row cursor is advanced by the parent
            ' overload.
            Return AddCheckBox(Me, nLeft, nTop, nWidth, sText, bChecked)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a captioned check box to oParent on the current row, sets its initial state from
    ''' bChecked and advances the row by 22.
    ''' </summary>
    <CProperty("AddCheckBox", "", _CATEGORY, "ParentControl, Left, Top, Width, Text, Checked", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    <Editor.COTLanguageFunctions()> _
        Public Function AddCheckBox(ByVal oParent As Windows.Forms.Control, _
            ByVal nLeft As Integer, _
            ByRef nTop As Integer, _
            ByVal nWidth As Integer, _
            ByVal sText As String, _
            ByVal bChecked As Boolean) As Windows.Forms.CheckBox
        Const sPROCEDURE As String = "AddCheckBox"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oChk As Windows.Forms.CheckBox
            oChk = New Windows.Forms.CheckBox
            oParent.Controls.Add(oChk)
            ' Offset by 1 pixel rather than the 2 used for labels and text boxes. With nTop = 30,
            ' the check box lands at y = 31.
            oChk.Location = New System.Drawing.Point(nLeft, nTop + 1)
            oChk.Size = New System.Drawing.Size(nWidth, 16)
            oChk.Text = sText
            oChk.Checked = bChecked
            nTop += 22
            AddCheckBox = oChk

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddRadioButton. Buttons added to the same parent form one exclusive
    ''' group, because WinForms groups radio buttons by their container.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddRadioButton", "", _CATEGORY, "Left, Top, Width, Text, Checked", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddRadioButton(ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal sText As String, _
        ByVal bChecked As Boolean) As Windows.Forms.RadioButton
        Const sPROCEDURE As String = "AddRadioButton"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddRadioButton(Me, nLeft, nTop, nWidth, sText, bChecked)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a radio button to oParent. Choosing the parent, for example a tab page from AddTabPage,
    ''' decides which other radio buttons it is mutually exclusive with.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddRadioButton", "", _CATEGORY, "ParentControl, Left, Top, Width, Text, Checked", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddRadioButton(ByVal oParent As Windows.Forms.Control, _
        ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal sText As String, _
        ByVal bChecked As Boolean) As Windows.Forms.RadioButton
        Const sPROCEDURE As String = "AddRadioButton"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oRadio As Windows.Forms.RadioButton
            oRadio = New RadioButton
            oParent.Controls.Add(oRadio)
            ' No vertical offset here: the button sits exactly at nTop, unlike the +1 and +2 used
            ' for check boxes and labels.
            oRadio.Location = New System.Drawing.Point(nLeft, nTop)
            oRadio.Size = New System.Drawing.Size(nWidth, 16)
            oRadio.Text = sText
            ' Setting Checked to True on a button whose parent already holds a checked radio
            ' button clears that other button, so the last True added in a group wins.
            oRadio.Checked = bChecked
            nTop += 22
            AddRadioButton = oRadio

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddButton. Unlike the other wrappers it has no Try block, so any
    ''' exception from the parent overload reaches the caller directly.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddButton", "", _CATEGORY, "Left, Top, Width, Height, Text, EventHandler", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddButton(ByVal nLeft As Integer, _
    ByVal nTop As Integer, _
    ByVal nWidth As Integer, _
    ByVal nHeight As Integer, _
    ByVal sText As String, _
    ByVal oDelegate As System.EventHandler) As Windows.Forms.Button
        Return AddButton(Me, nLeft, nTop, nWidth, nHeight, sText, oDelegate)
    End Function

    ''' <summary>
    ''' Adds a push button of explicit size and wires oDelegate to its Click event. nTop is ByVal,
    ''' so buttons do not take part in the row-cursor layout and the caller positions them directly.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddButton", "", _CATEGORY, "ParentControl, Left, Top, Width, Height, Text, EventHandler", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddButton(ByVal oParent As Windows.Forms.Control, _
    ByVal nLeft As Integer, _
    ByVal nTop As Integer, _
    ByVal nWidth As Integer, _
    ByVal nHeight As Integer, _
    ByVal sText As String, _
    ByVal oDelegate As System.EventHandler) As Windows.Forms.Button

        ' There is no exception handling in this method. Errors such as a Nothing parent surface
        ' to the caller rather than being logged here.
        Dim oBtn As New Windows.Forms.Button
        oParent.Controls.Add(oBtn)
        oBtn.Text = sText
        oBtn.Location = New Point(nLeft, nTop)
        oBtn.Size = New Size(nWidth, nHeight)
        ' The caller supplies the click behaviour. The handler stays attached for the button's
        ' lifetime because nothing here removes it.
        AddHandler oBtn.Click, oDelegate
        AddButton = oBtn

    End Function

    ''' <summary>
    ''' Form-level shortcut for AddHelpButton, which places the help button directly on this form.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddHelpButton", "", _CATEGORY, "Left, Top, Width, Height, HelpTopicID", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddHelpButton(ByVal nLeft As Integer, _
        ByVal nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal nHeight As Integer, _
        ByVal sHelpID As String) As Windows.Forms.Button
        Const sPROCEDURE As String = "AddHelpButton"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddHelpButton(Me, nLeft, nTop, nWidth, nHeight, sHelpID)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a localized Help button whose click opens a topic in the application's compiled help
    ''' file. The topic ID travels with the button in its Tag, so one shared handler serves any
    ''' number of help buttons.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddHelpButton", "", _CATEGORY, "ParentControl, Left, Top, Width, Height, HelpTopicID", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddHelpButton(ByVal oParent As Windows.Forms.Control, _
        ByVal nLeft As Integer, _
        ByVal nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal nHeight As Integer, _
        ByVal sHelpID As String) As Windows.Forms.Button
        Const sPROCEDURE As String = "AddHelpButton"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oBtn As New Windows.Forms.Button
            oParent.Controls.Add(oBtn)
            ' The caption comes from TL so it follows the current language. The ampersand makes
            ' the next letter the keyboard mnemonic.
            oBtn.Text = TL("&Help")
            oBtn.Location = New Point(nLeft, nTop)
            oBtn.Size = New Size(nWidth, nHeight)
            ' HelpClicked reads this Tag back through CStr to choose the topic, so the value
            ' stored here is the only link between a button and its topic.
            oBtn.Tag = sHelpID
            ' Every help button shares the single HelpClicked handler; only the Tag value tells
            ' them apart.
            AddHandler oBtn.Click, AddressOf HelpClicked
            AddHelpButton = oBtn

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddComboBox, which forwards the item array, the initial text and the
    ''' ByRef row cursor.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddComboBox", "", _CATEGORY, "Left, Top, Width, Items, Text", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddComboBox(ByVal nLeft As Integer, _
    ByRef nTop As Integer, _
    ByVal nWidth As Integer, _
    ByVal asList() As String, _
    ByVal sText As String) As Windows.Forms.ComboBox
        Const sPROCEDURE As String = "AddComboBox"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddComboBox(Me, nLeft, nTop, nWidth, asList, sText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a drop-down list to oParent on the current row, filled from asList, and advances the
    ''' row by 22. Only the width is set; the height stays the control's own default.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddComboBox", "", _CATEGORY, "ParentControl, Left, Top, Width, Items, Text", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddComboBox(ByVal oParent As Windows.Forms.Control, _
        ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal asList() As String, _
        ByVal sText As String) As Windows.Forms.ComboBox
        Const sPROCEDURE As String = "AddComboBox"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oCbo As Windows.Forms.ComboBox
            oCbo = New ComboBox
            oParent.Controls.Add(oCbo)
            oCbo.Location = New Point(nLeft, nTop)
            oCbo.Width = nWidth
            ' Items are copied from the array in order, so duplicates in asList appear as
            ' duplicate entries. An empty array gives an empty list.
            oCbo.Items.AddRange(asList)
            oCbo.Text = sText
            ' DropDownList limits the user to the listed items; free text cannot be typed.
            oCbo.DropDownStyle = ComboBoxStyle.DropDownList
            ' The combo box sits at nTop with no offset, and the cursor moves down the same 22
            ' pixels as the other row helpers.
            nTop += 22
            AddComboBox = oCbo

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddCheckedListBox. Like the other wrappers, it passes Me as the
    ''' parent and forwards the ByRef row cursor.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddCheckedListBox", "", _CATEGORY, "ParentControl, Left, Width, Top, Items, Text", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddCheckedListBox(ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal asList() As String, _
        ByVal sText As String) As Windows.Forms.CheckedListBox
        Const sPROCEDURE As String = "AddCheckedListBox"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddCheckedListBox(Me, nLeft, nTop, nWidth, asList, sText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a checked list filled from asList to oParent and advances the row cursor by the list's
    ''' actual height rather than by a fixed row.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddCheckedListBox", "", _CATEGORY, "ParentControl, Left, Width, Top, Items, Text", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddCheckedListBox(ByVal oParent As Windows.Forms.Control, _
        ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal asList() As String, _
        ByVal sText As String) As Windows.Forms.CheckedListBox
        Const sPROCEDURE As String = "AddCheckedListBox"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oCbo As Windows.Forms.CheckedListBox
            oCbo = New CheckedListBox
            oParent.Controls.Add(oCbo)
            oCbo.Location = New Point(nLeft, nTop)
            oCbo.Width = nWidth
            oCbo.Items.AddRange(asList)
            oCbo.Text = sText
            ' CheckOnClick lets a single click toggle an item's check box instead of first
            ' selecting the item and then needing a second click.
            oCbo.CheckOnClick = True
            ' Shows a horizontal scroll bar when item text is wider than nWidth, so long entries
            ' stay reachable.
            oCbo.HorizontalScrollbar = True
            ' The list is taller than one row, so the cursor advances by the control's current
            ' Height. The next control then starts directly below the list. For example, nTop = 40
            ' and a height of 95 give nTop = 135.
            nTop += oCbo.Height
            AddCheckedListBox = oCbo

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddDateTimePicker, which places the picker on this form and advances
    ''' the caller's row.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddDateTimePicker", "", _CATEGORY, "ParentControl, Left, Width, Top, Date/Time", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddDateTimePicker(ByVal nLeft As Integer, _
    ByRef nTop As Integer, _
    ByVal nWidth As Integer, _
    ByVal dDate As DateTime) As Windows.Forms.DateTimePicker
        Const sPROCEDURE As String = "AddDateTimePicker"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddDateTimePicker(Me, nLeft, nTop, nWidth, dDate)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a date/time picker to oParent on the current row, set to show a time, initialized from
    ''' dDate, then advances the row by 22.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddDateTimePicker", "", _CATEGORY, "ParentControl, Left, Width, Top, Date/Time", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddDateTimePicker(ByVal oParent As Windows.Forms.Control, _
        ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal dDate As DateTime) As Windows.Forms.DateTimePicker
        Const sPROCEDURE As String = "AddDateTimePicker"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oDate As Windows.Forms.DateTimePicker
            oDate = New DateTimePicker
            oParent.Controls.Add(oDate)
            oDate.Location = New Point(nLeft, nTop)
            oDate.Width = nWidth
            ' The Time format makes the control show and edit only the time-of-day part of its
            ' value. The date part of dDate is still stored in Value.
            oDate.Format = DateTimePickerFormat.Time
            ' DateTimePicker rejects values outside its MinDate to MaxDate range with an
            ' exception. That exception goes through the filter and log path below, in which case
            ' the function returns Nothing.
            oDate.Value = dDate
            nTop += 22
            AddDateTimePicker = oDate

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddTab, which creates a tab control on this form.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddTab", "", _CATEGORY, "ParentControl, Left, Top Width, Height", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddTab(ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal nHeight As Integer) As Windows.Forms.TabControl
        Const sPROCEDURE As String = "AddTab"

        Dim sNativeStackInfo As String = String.Empty

        Try

            ' nTop is passed ByRef but the parent overload never changes it, so the caller's
            ' cursor stays where it was.
            Return AddTab(Me, nLeft, nTop, nWidth, nHeight)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty tab control of explicit size on oParent. The caller's nTop is left
    ''' unchanged; code that places controls below the tab control must add nHeight itself.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddTab", "", _CATEGORY, "ParentControl, Left, Top, Width, Height", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddTab(ByVal oParent As Windows.Forms.Control, _
        ByVal nLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nWidth As Integer, _
        ByVal nHeight As Integer) As Windows.Forms.TabControl
        Const sPROCEDURE As String = "AddTab"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oTab As Windows.Forms.TabControl
            oTab = New Windows.Forms.TabControl
            oParent.Controls.Add(oTab)
            oTab.Location = New System.Drawing.Point(nLeft, nTop)
            oTab.Size = New System.Drawing.Size(nWidth, nHeight)
            ' The returned control has no pages; AddTabPage fills it.
            AddTab = oTab

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Appends a page with the given caption to an existing tab control and returns it. The page
    ''' can then be passed as oParent to the other Add methods, so controls can be built inside the
    ''' page.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddTabPage", "", _CATEGORY, "ParentControl, Text", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddTabPage(ByVal oTabControl As Windows.Forms.TabControl, _
        ByVal sText As String) As Windows.Forms.TabPage
        Const sPROCEDURE As String = "AddTabPage"

        Dim sNativeStackInfo As String = String.Empty

        Try
            Dim oTabPage As Windows.Forms.TabPage
            oTabPage = New Windows.Forms.TabPage
            ' Pages appear in the order they are added. The tab control sizes and positions the
            ' page itself, so no location is set here.
            oTabControl.Controls.Add(oTabPage)
            oTabPage.Text = sText
            AddTabPage = oTabPage

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddLabelTextBox, which builds a captioned text box on one row of
    ''' this form.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddLabelTextBox", "", _CATEGORY, "LabelLeft, TextLeft, Top, TextWidth, LabelText, TextboxText", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddLabelTextBox(ByVal nLblLeft As Integer, _
    ByVal nTxtLeft As Integer, _
    ByRef nTop As Integer, _
    ByVal nTxtWidth As Integer, _
    ByVal sLabelText As String, _
    ByVal sTextboxText As String) As Windows.Forms.TextBox
        Const sPROCEDURE As String = "AddLabelTextBox"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddLabelTextBox(Me, nLblLeft, nTxtLeft, nTop, nTxtWidth, sLabelText, sTextboxText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a label and text box pair on one row. The label fills the space from nLblLeft up to 4
    ''' pixels before the text box, and only the text box is returned. The row cursor advances once,
    ''' by 22.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddLabelTextBox", "", _CATEGORY, "ParentControl, LabelLeft, TextLeft, TextWidth, Top, LabelText, TextboxText", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddLabelTextBox(ByVal oParent As Windows.Forms.Control, _
        ByVal nLblLeft As Integer, _
        ByVal nTxtLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nTxtWidth As Integer, _
        ByVal sLabelText As String, _
        ByVal sTextboxText As String) As Windows.Forms.TextBox
        Const sPROCEDURE As String = "AddLabelTextBox"

        Dim sNativeStackInfo As String = String.Empty

        Try
            ' The parentheses around nTop pass a copy, so AddLabel cannot advance the caller's
            ' cursor and the text box lands on the same row. For example, nLblLeft = 10 and
            ' nTxtLeft = 100 give a label 86 pixels wide.
            AddLabel(oParent, nLblLeft, (nTop), nTxtLeft - nLblLeft - 4, sLabelText)
            ' Only this call advances the real nTop. With nTop = 50, both controls sit at y = 52
            ' and nTop becomes 72. If nTxtLeft is less than nLblLeft + 4, the computed label width
            ' is negative.
            AddLabelTextBox = AddTextBox(oParent, nTxtLeft, nTop, nTxtWidth, sTextboxText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Form-level shortcut for AddLabelComboBox, which builds a captioned drop-down list on one row
    ''' of this form.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddLabelComboBox", "", _CATEGORY, "LabelLeft, ComboBoxLeft, Top, ComboBoxWidth, LabelText, ComboItems, ComboText", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddLabelComboBox(ByVal nLblLeft As Integer, _
    ByVal nCmbLeft As Integer, _
    ByRef nTop As Integer, _
    ByVal nCmbWidth As Integer, _
    ByVal sLabelText As String, _
    ByVal asList() As String, _
    ByVal sText As String) As Windows.Forms.ComboBox
        Const sPROCEDURE As String = "AddLabelComboBox"

        Dim sNativeStackInfo As String = String.Empty

        Try

            Return AddLabelComboBox(Me, nLblLeft, nCmbLeft, nTop, nCmbWidth, sLabelText, asList, sText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Label and drop-down list pair on one row, laid out the same way as AddLabelTextBox. Only the
    ''' combo box is returned, and the cursor advances by the combo box's 22.
    ''' </summary>
    <Editor.COTLanguageFunctions()> _
    <CProperty("AddLabelComboBox", "", _CATEGORY, "ParentControl, LabelLeft, ComboBoxLeft, Top, ComboBoxWidth, LabelText, ComboItems, ComboText", "", "", CProperty.enuLongsShorts.Short, _NAMESPACE)> _
    Public Function AddLabelComboBox(ByVal oParent As Windows.Forms.Control, _
        ByVal nLblLeft As Integer, _
        ByVal nCmbLeft As Integer, _
        ByRef nTop As Integer, _
        ByVal nCmbWidth As Integer, _
        ByVal sLabelText As String, _
        ByVal asList() As String, _
        ByVal sText As String) As Windows.Forms.ComboBox
        Const sPROCEDURE As String = "AddLabelComboBox"

        Dim sNativeStackInfo As String = String.Empty

        Try
            ' The copied nTop keeps the label on the combo box's row. The label is drawn 2 pixels
            ' lower than the combo box, which itself has no offset.
            AddLabel(oParent, nLblLeft, (nTop), nCmbLeft - nLblLeft - 4, sLabelText)
            AddLabelComboBox = AddComboBox(oParent, nCmbLeft, nTop, nCmbWidth, asList, sText)

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Shared Click handler for every button made by AddHelpButton. It opens the help topic whose
    ''' ID is stored in the clicked button's Tag.
    ''' </summary>
    Private Sub HelpClicked(ByVal sender As Object, _
    ByVal e As System.EventArgs)
        Const sPROCEDURE As String = "HelpClicked"

        Dim sNativeStackInfo As String = String.Empty

        Try
            ' The conversion assumes the sender is a Button, which holds for every button wired up
            ' in AddHelpButton.
            Dim oBtn As System.Windows.Forms.Button = sender

            ' The help file is looked up by a fixed name in the folder returned by AppPath. The
            ' topic ID comes from the Tag set when the button was built.
            DisplayTopic(Me, AppPath() & "\OmniPilot_Help.chm", CStr(oBtn.Tag))

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeStackInfo)
            ' This handler passes True as the final LogError argument, whereas every other method
            ' in this class passes False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, True)
        End Try
    End Sub

End Class
