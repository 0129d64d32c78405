' Hosts a formula editor in a dialog. The user types a formula or inserts building blocks from a
' toolbox control or the operator buttons, and the result goes back to the caller only through
' raised events that carry the formula text, description, dirty flag and symbol. A caller first
' calls one of the Initialize overloads, which restores the saved layout and checkbox options from
' an INI file, wires the operator buttons and loads the toolbox. ChangeToSaveUI or
' ChangeToRegularUI can then switch between a save layout and an OK/Apply layout. The field
' msAppliedFormulaText is the baseline shared by the Apply button logic and the close prompt:
' editor changes are measured against it, and OK, Apply and the FormulaText setter move it. On
' close, the handlers added in Initialize are removed and the options are written back to the same
' INI keys.
#Region "Imports"

Imports AlbeTix
Imports OTUtility2008
Imports OTLanguage2008
Imports Editor
Imports System.Runtime.InteropServices

#End Region

''' <summary>
''' Overrides TranslateForm from frmBase to supply translated captions. Every member repeats one
''' error pattern: the catch handles only exceptions that FilterNativeException accepts, logs them
''' through LogError with sNativeInfo appended to the stack trace, and lets any other exception
''' propagate to the caller.
''' </summary>
Public Class frmFormulaBuilder
    Inherits AlbeTix.frmBase
    ''' <summary>
    ''' Each event gets a new FormulaBuilderEventArgs built at the moment it is raised from
    ''' FormulaText, Description, IsDirty and Symbol, so handlers see the values current at the
    ''' click, not those from Initialize.
    ''' </summary>
    Public Event ApplyButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event OKButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event CancelButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event SaveToLibraryClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event SaveButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)
    Public Event SaveAsButtonClick(ByVal sender As Object, ByVal e As FormulaBuilderEventArgs)

#Region "Members"

    '#### Variables
    Private WithEvents txtTechnicalFormulaIDE As TextEditorControl
    Private mnDeactiveFlag As Integer
    ''' <summary>
    ''' Baseline formula text. The FormulaText setter, cmdOK_Click and cmdApply_Click set it, and
    ''' both txtTechnicalFormulaIDE_DocumentChanged (Apply button state) and
    ''' frmFormulaBuilder_Closing (apply prompt) compare the editor text against it.
    ''' </summary>
    Private msAppliedFormulaText As String
    Private msDescription As String
    ''' <summary>
    ''' Set True by editor changes and by every building-block insert, and reset to False at the end
    ''' of the two-argument Initialize. It is only reported to event handlers and does not decide
    ''' whether the close prompt appears.
    ''' </summary>
    Private mbIsDirty As Boolean
    ''' <summary>
    ''' When True, the closing handler skips the apply prompt; cmdCancel_Click and the
    ''' SkipMessageOnClose setter are what set it.
    ''' </summary>
    Private mbCloseNoMessage As Boolean
    Private mbLongCondition As Boolean
    ''' <summary>
    ''' Path handed to CIni both when Initialize loads settings and when SaveSettings writes them,
    ''' and also to the building-blocks control, so loading and saving use the same file.
    ''' </summary>
    Private msINI_PATH As String
    ''' <summary>
    ''' Edited through frmSymbolsInput in cmdSymbol_Click and passed out in every event's arguments.
    ''' </summary>
    Private msSymbol As String
#End Region

#Region "Properties"

    ''' <summary>
    ''' txtTechnicalFormulaIDE_DocumentChanged recomputes cmdApply.Enabled on every document change,
    ''' so a value set here lasts only until the next edit. If the filter catches an exception, the
    ''' getter falls off its end and returns False; the other getters likewise return their type's
    ''' default in that case.
    ''' </summary>
    Public Property SetApplyButton() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return cmdApply.Enabled
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            cmdApply.Enabled = Value
        End Set
    End Property

    Public Property LongCondition() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LongCondition = mbLongCondition
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            mbLongCondition = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the live editor text. The setter also makes that text the new baseline,
    ''' assigning the baseline before the editor text so that a DocumentChanged raised by the
    ''' assignment compares equal. Example: setting "A+B" gives baseline "A+B", CompareTo returns 0
    ''' and Apply is disabled.
    ''' </summary>
    Public Property FormulaText() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FormulaText = txtTechnicalFormulaIDE.Text
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As String)
            msAppliedFormulaText = Value
            txtTechnicalFormulaIDE.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter writes the text box, which raises txtDescription_TextChanged. That handler
    ''' assigns the same text back through this setter, the box text is then unchanged, and the pair
    ''' settles with msDescription equal to the box text.
    ''' </summary>
    Public Property Description() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Description = msDescription
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As String)
            txtDescription.Text = Value
            msDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' Only toggles visibility. Both ChangeToSaveUI and ChangeToRegularUI hide the button, so a
    ''' value set before either of them is overridden.
    ''' </summary>
    Public Property ShowSaveToLibraryButton() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowSaveToLibraryButton = cmdSaveToLibrary.Visible
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            cmdSaveToLibrary.Visible = Value
        End Set
    End Property


    Public Property ShowSymbolButton() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowSymbolButton = cmdSymbol.Visible
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            cmdSymbol.Visible = Value
        End Set
    End Property

    Public Property IsDirty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IsDirty = mbIsDirty
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            mbIsDirty = Value
        End Set
    End Property

    Public Property Symbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Symbol = msSymbol
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As String)
            msSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting True suppresses the apply prompt on close. Nothing in this class sets the flag back
    ''' to False, so it stays in force for later closes of the same instance.
    ''' </summary>
    Public Property SkipMessageOnClose() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SkipMessageOnClose = mbCloseNoMessage
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            mbCloseNoMessage = Value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Convenience overload for regular users. It routes through the four-argument overload, so the
    ''' formula text is loaded and the toolbox is set up exactly as there.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String, ByVal sFormulaText As String, ByVal bShowSaveToLibraryButton As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            Me.Initialize(sFormTitle, sFormulaText, bShowSaveToLibraryButton, Editor.Enums.UserType.RegularUser)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the form without touching the formula text or the Save To Library button, so
    ''' whatever FormulaText was assigned before stays in the editor.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String)
        Dim sNativeInfo As String = String.Empty
        Try
            Me.Initialize(sFormTitle, Editor.Enums.UserType.RegularUser)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' FormulaText and ShowSaveToLibraryButton are applied before the two-argument overload runs,
    ''' because that overload ends by clearing mbIsDirty. Loading the text first means any Changed
    ''' event raised while loading does not leave the form marked dirty.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String, ByVal sFormulaText As String, ByVal bShowSaveToLibraryButton As Boolean, ByVal enuUserType As Editor.Enums.UserType)
        Dim sNativeInfo As String = String.Empty
        Try
            'Set the contents
            FormulaText = sFormulaText
            ShowSaveToLibraryButton = bShowSaveToLibraryButton
            Me.Initialize(sFormTitle, enuUserType)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the setup shared by every overload: restores position and checkbox options from the
    ''' INI file, sets the title, clears the description, wires the operator buttons, loads the
    ''' toolbox with the saved category and finally marks the form clean. Each call adds the
    ''' operator handlers again, so only a close through frmFormulaBuilder_Closing before
    ''' re-initializing keeps each click from inserting twice.
    ''' </summary>
    Public Sub Initialize(ByVal sFormTitle As String, ByVal enuUserType As Editor.Enums.UserType)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oIni As CIni
            oIni = New CIni(msINI_PATH, "INI")
            'load the previous form size and position
            oIni.RestoreFormPosition(Me, Me.Name, Me.Location, Me.Size)

            ' Assigning a checkbox raises its CheckedChanged handler only when the loaded value
            ' differs from its current state, and that handler pushes the option to
            ' ctlBuildingBlocks. Long names and parameters are also passed explicitly to
            ' ctlBuildingBlocks.Initialize below, but the code-only option reaches the control
            ' only through chkCodeOnly_CheckedChanged.
            chkLongNames.Checked = oIni.LoadData("FormulaBuilder", "InsertLongNames", False)
            chkInsertParams.Checked = oIni.LoadData("FormulaBuilder", "InsertParams", True)
            chkCodeOnly.Checked = oIni.LoadData("FormulaBuilder", "InsertCodeOnly", False)
            ' The category is passed to ctlBuildingBlocks.Initialize below and written back by
            ' SaveSettings from ctlBuildingBlocks.Category. All four keys in the FormulaBuilder
            ' section must match the ones SaveSettings uses.
            Dim sCategory As String = oIni.LoadData("FormulaBuilder", "ToolboxCategory", "All")

            Me.Text = sFormTitle
            ' Going through the property setter also empties txtDescription, so no description
            ' from an earlier use of the form remains.
            Me.Description = ""

            'Add quick insert event handlers for buttons
            AddQuickInsertEventHandlers()

            'initialize formula building blocks
            ctlBuildingBlocks.Initialize(sCategory, chkLongNames.Checked, chkInsertParams.Checked, msINI_PATH, True, True, True, True, enuUserType)
            CFormulaBuildingBlockOmniLanguage.AddOmniLanguage(ctlBuildingBlocks)

            ' Runs after the toolbox is initialized because it reads ctlBuildingBlocks.Category to
            ' decide whether chkCodeOnly is shown.
            CheckForCodeOnly()

            'initially mark that the form has no changes that need to be saved
            mbIsDirty = False

            'Dispose
            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Switches to the save layout: the editor takes the bounds of lblEditorSizeSaveAs, the
    ''' description box and label appear, OK, Apply and Save To Library are hidden, and cmdSaveAs
    ''' becomes the Enter-key button. The caption given here also decides which event cmdSaveAs
    ''' raises, because cmdSaveAs_Click compares the caption with "Save".
    ''' </summary>
    Public Sub ChangeToSaveUI(ByVal sSaveButtonText As String, ByVal sSaveToolTip As String)
        Dim sNativeInfo As String = String.Empty
        Try
            'Change the size of the technical formula window
            ResizeEditorControl(Me.txtTechnicalFormulaIDE, lblEditorSizeSaveAs)

            'Show the description
            txtDescription.Visible = True

            'Hide OK and Apply buttons
            cmdSaveToLibrary.Visible = False
            cmdApply.Visible = False
            cmdOK.Visible = False
            'show the save button
            cmdSaveAs.Visible = True

            ' Both texts go through TL, so the caption that cmdSaveAs_Click later compares is the
            ' translated one.
            cmdSaveAs.Text = TL(sSaveButtonText)
            ToolTip1.SetToolTip(cmdSaveAs, TL(sSaveToolTip))

            'Show the description label
            lblDescription.Visible = True

            'Change the accept button
            Me.AcceptButton = cmdSaveAs
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reverses ChangeToSaveUI, sizing the editor from lblEditorSizePrimary and making cmdOK the
    ''' accept button. Save To Library stays hidden, so a caller wanting it must set
    ''' ShowSaveToLibraryButton after this call.
    ''' </summary>
    Public Sub ChangeToRegularUI()
        Dim sNativeInfo As String = String.Empty
        Try
            'Change the size of the technical formula window
            ResizeEditorControl(Me.txtTechnicalFormulaIDE, lblEditorSizePrimary)

            'Hide the description
            txtDescription.Visible = False

            'Show OK and Apply buttons
            cmdSaveToLibrary.Visible = False
            cmdApply.Visible = True
            cmdOK.Visible = True
            'hide the save button
            cmdSaveAs.Visible = False

            'Hide the description label
            lblDescription.Visible = False

            'Change the accept button
            Me.AcceptButton = cmdOK
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the editor only once, so repeated calls do not stack duplicate editors in
    ''' grpTechnicalFormula. Assigning the WithEvents field also attaches the DocumentChanged and
    ''' Changed handlers declared with Handles below.
    ''' </summary>
    Private Sub AddEditorControl()
        'only create and add the control if it does not yet exist
        If Me.txtTechnicalFormulaIDE Is Nothing Then
            'create new instance
            Me.txtTechnicalFormulaIDE = New Editor.TextEditorControl(True, AppPath, msLanguageDll, True, True)

            'add the control to the form
            Me.grpTechnicalFormula.Controls.Add(Me.txtTechnicalFormulaIDE)
            ' Uses the primary size guide, matching the regular layout; ChangeToSaveUI moves the
            ' editor to the save guide when that layout is chosen.
            InitializeEditorControl(Me.txtTechnicalFormulaIDE, lblEditorSizePrimary)
            Me.txtTechnicalFormulaIDE.Show()
        End If
    End Sub

    ''' <summary>
    ''' Configures an editor control: anchors it on all four sides so it stretches with the form,
    ''' positions it from the size-guide label, enables drag-and-drop and intellisense, and hides
    ''' the icon bar, line numbers and horizontal ruler. Resizing happens before the scroll margin
    ''' is computed, because the margin is taken from the resized width and height.
    ''' </summary>
    Public Sub InitializeEditorControl(ByRef txtIDEControl As TextEditorControl, ByRef lblSizeGuide As Label)
        Dim sNativeInfo As String = String.Empty
        Try
            With txtIDEControl
                'Set the Anchor property, the anchor property cannot be set
                'in the designer, and it makes the control look off when changing
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                .AllowDrop = True
                .IsIconBarVisible = False

                'resize the editor control
                ResizeEditorControl(txtIDEControl, lblSizeGuide)

                .ShowVRuler = True
                .TabStop = False
                .TextEditorProperties.VerticalRulerRow = 599
                .ShowHRuler = False
                .ShowVRuler = True
                'Turn on intellisense.
                .Intellisense()
                .ShowLineNumbers = False
                ' The margin is reset to zero and then set to half the control's size; a 400 by
                ' 300 editor gets SetAutoScrollMargin(200, 150). CInt rounds halves to even, so a
                ' width of 401 gives 200 and a width of 403 gives 202.
                .AutoScrollMargin = New Size(0, 0)
                'Workaround.
                .SetAutoScrollMargin(CInt(.Width / 2), CInt(.Height / 2))
            End With
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The label acts purely as a layout template: its Location and Size are copied onto the
    ''' editor. Moving or resizing lblEditorSizePrimary or lblEditorSizeSaveAs in the designer
    ''' therefore changes where the editor appears in the matching layout.
    ''' </summary>
    Public Sub ResizeEditorControl(ByRef txtIDEControl As TextEditorControl, ByRef lblSizeGuide As Label)
        Dim sNativeInfo As String = String.Empty
        Try
            'set size and position of the technical formula editor (used in some methods for resizing)
            txtIDEControl.Location = lblSizeGuide.Location
            txtIDEControl.Size = lblSizeGuide.Size
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Every operator button shares QuickInsert, which inserts the button's caption, so the text on
    ''' each button is exactly what lands in the formula. AddHandler does not check for an existing
    ''' subscription, so calling this twice without RemoveQuickInsertEventHandlers makes one click
    ''' insert twice.
    ''' </summary>
    Private Sub AddQuickInsertEventHandlers()
        AddHandler cmdAdd.Click, AddressOf QuickInsert
        AddHandler cmdSubtract.Click, AddressOf QuickInsert
        AddHandler cmdMultiply.Click, AddressOf QuickInsert
        AddHandler cmdDivide.Click, AddressOf QuickInsert
        AddHandler cmdLessThan.Click, AddressOf QuickInsert
        AddHandler cmdLessThanEqual.Click, AddressOf QuickInsert
        AddHandler cmdEquals.Click, AddressOf QuickInsert
        AddHandler cmdGreaterThanEqual.Click, AddressOf QuickInsert
        AddHandler cmdGreaterThan.Click, AddressOf QuickInsert
        AddHandler cmdAND.Click, AddressOf QuickInsert
        AddHandler cmdOR.Click, AddressOf QuickInsert
    End Sub

    ''' <summary>
    ''' Must list the same buttons as AddQuickInsertEventHandlers. A button added there but missing
    ''' here keeps its handler across a close and inserts twice after the next Initialize.
    ''' </summary>
    Private Sub RemoveQuickInsertEventHandlers()
        RemoveHandler cmdAdd.Click, AddressOf QuickInsert
        RemoveHandler cmdSubtract.Click, AddressOf QuickInsert
        RemoveHandler cmdMultiply.Click, AddressOf QuickInsert
        RemoveHandler cmdDivide.Click, AddressOf QuickInsert
        RemoveHandler cmdLessThan.Click, AddressOf QuickInsert
        RemoveHandler cmdLessThanEqual.Click, AddressOf QuickInsert
        RemoveHandler cmdEquals.Click, AddressOf QuickInsert
        RemoveHandler cmdGreaterThanEqual.Click, AddressOf QuickInsert
        RemoveHandler cmdGreaterThan.Click, AddressOf QuickInsert
        RemoveHandler cmdAND.Click, AddressOf QuickInsert
        RemoveHandler cmdOR.Click, AddressOf QuickInsert
    End Sub

    ''' <summary>
    ''' Forwards the sorted collection to the toolbox control unchanged.
    ''' </summary>
    Public Function AddBuildingBlocks(ByRef colFormulaBuildingBlocks As SortedList) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Me.ctlBuildingBlocks.AddBuildingBlocks(colFormulaBuildingBlocks)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The sender must be a Button, since CType throws otherwise. Its Text is inserted as it is, so
    ''' a caption changed in the designer changes the inserted operator.
    ''' </summary>
    Private Sub QuickInsert(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oButton As System.Windows.Forms.Button
            oButton = CType(sender, Button)
            Me.InsertBuildingBlock(oButton.Text)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the operator buttons, the Insert button and the toolbox's InsertSelectedBlock
    ''' event. Each path ends with focus back in the editor and the form marked dirty.
    ''' </summary>
    Private Sub InsertBuildingBlock(ByVal sInsertText As String)
        'inserts the text at the last known cursor position
        Me.txtTechnicalFormulaIDE.InsertText(sInsertText)

        'this will allow the cursor to drop where the Command Button was
        'clicked. It will not automatically drop where the menu invoker placed it.
        Me.txtTechnicalFormulaIDE.Focus()
        ' Set here as well as in txtTechnicalFormulaIDE_Changed, so every insert marks the form
        ' dirty whichever events the editor raises for it.
        Me.IsDirty = True
    End Sub

    ''' <summary>
    ''' Mirrors the loading half of Initialize with the same INI path, section and key names, so
    ''' renaming a key in one place without the other loses the saved value. The toolbox saves its
    ''' own settings separately after the INI object is disposed.
    ''' </summary>
    Private Sub SaveSettings()
        Dim oIni As CIni
        oIni = New CIni(msINI_PATH, "INI")

        oIni.SaveFormPosition(Me, Me.Name)

        oIni.SaveData("FormulaBuilder", "InsertLongNames", chkLongNames.Checked)
        oIni.SaveData("FormulaBuilder", "InsertParams", chkInsertParams.Checked)
        oIni.SaveData("FormulaBuilder", "InsertCodeOnly", chkCodeOnly.Checked)
        oIni.SaveData("FormulaBuilder", "ToolboxCategory", ctlBuildingBlocks.Category)

        oIni.Dispose()

        'save the position of the toolbar
        ctlBuildingBlocks.SaveSettings(Me.msINI_PATH)

    End Sub


#End Region

    ''' <summary>
    ''' The document change event handler. Used to toggle the apply button.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtTechnicalFormulaIDE_DocumentChanged(ByVal sender As Object, ByVal e As Editor.Document.DocumentEventArgs) Handles txtTechnicalFormulaIDE.DocumentChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Apply is enabled exactly when the document differs from the baseline. Example: with
            ' baseline "A+B", typing a space gives "A+B ", CompareTo is nonzero and Apply enables;
            ' deleting the space returns 0 and disables it again.
            If e.Document.TextContent IsNot Nothing Then
                If e.Document.TextContent.CompareTo(msAppliedFormulaText) = 0 Then
                    cmdApply.Enabled = False
                Else
                    cmdApply.Enabled = True
                End If
            Else
                ' With no document text, Apply is enabled only if there is a non-empty baseline
                ' that would be cleared.
                cmdApply.Enabled = msAppliedFormulaText.Length > 0
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the keyboard focus in the editor each time the form becomes active.
    ''' </summary>
    Private Sub frmFormulaBuilder_Activated(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            txtTechnicalFormulaIDE.Focus()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Unless mbCloseNoMessage is set, a difference between the trimmed baseline and the trimmed
    ''' editor text asks Yes/No/Cancel. Yes acts like OK and No like Cancel, each raising the
    ''' matching event and setting DialogResult, while Cancel keeps the form open. Whitespace at the
    ''' ends is ignored, so baseline "A+B" and editor text "A+B  " close without asking.
    ''' </summary>
    Private Sub frmFormulaBuilder_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            If mbCloseNoMessage = False Then
                If msAppliedFormulaText.Trim() <> Me.FormulaText.Trim() Then
                    'formula changed so ask whether to apply the changes
                    Dim result As DialogResult = MessageBox.Show(TL("Do you want to apply changes to this formula?"), Me.Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    Select Case result
                        Case Windows.Forms.DialogResult.Yes
                            RaiseEvent OKButtonClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        Case Windows.Forms.DialogResult.No
                            RaiseEvent CancelButtonClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))
                            Me.DialogResult = Windows.Forms.DialogResult.Cancel
                        Case Windows.Forms.DialogResult.Cancel
                            'abort close form
                            e.Cancel = True
                            Me.DialogResult = Windows.Forms.DialogResult.None
                            Me.txtTechnicalFormulaIDE.Focus()
                            ' Leaving here is required: the form stays open, so the operator
                            ' handlers must stay attached and the settings are not yet saved.
                            Exit Sub
                    End Select
                End If
            End If
            'make sure that we allow for the initialization of quick inserts
            'when the form is reopened
            RemoveQuickInsertEventHandlers()

            ' Runs on every completed close, including the Yes and No answers, so the checkbox
            ' options and toolbox category persist even when changes are discarded.
            SaveSettings()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles Tab only when the editor is not the active control, leaving Tab inside the editor to
    ''' the editor. The comparison is against Keys.Tab alone, so Shift+Tab, whose KeyData includes
    ''' the Shift flag, does not take this path. Focus moves forward among tab-stop controls,
    ''' wrapping from the last one back to the first.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try
            ' If tab was pressed
            If e.KeyData = Keys.Tab And Me.ActiveControl IsNot Me.txtTechnicalFormulaIDE Then
                'Move to the next control
                Me.SelectNextControl(Me.ActiveControl, True, True, False, True)

            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

#Region "Button Click"

    ''' <summary>
    ''' Copies the editor text to the baseline before raising OKButtonClick, so a later close finds
    ''' no difference and does not prompt.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeInfo As String = String.Empty
        Try
            'set this so it does not fire when canceling
            msAppliedFormulaText = FormulaText

            RaiseEvent OKButtonClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdApply.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' The event goes out first and the baseline moves only afterwards, so the baseline
            ' becomes the text that was sent. Any later edit re-enables Apply through the
            ' DocumentChanged handler.
            RaiseEvent ApplyButtonClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))
            msAppliedFormulaText = Me.FormulaText
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets mbCloseNoMessage first, so any close after this click skips the apply prompt and
    ''' discards the changes silently. DialogResult is set before the event is raised, and the form
    ''' is then hidden rather than closed here.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeInfo As String = String.Empty
        Try
            mbCloseNoMessage = True
            Me.DialogResult = Windows.Forms.DialogResult.Cancel

            RaiseEvent CancelButtonClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))

            Me.Hide()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rejects an empty or whitespace-only formula by warning and returning focus to the editor
    ''' without raising SaveToLibraryClick; "   ", for example, trims to length 0.
    ''' </summary>
    Private Sub cmdSaveToLibrary_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveToLibrary.Click
        Dim sNativeInfo As String = String.Empty
        Try
            If Me.FormulaText.Trim.Length = 0 Then
                MessageBox.Show("The formula text must not be empty when saving.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.txtTechnicalFormulaIDE.Focus()
                Exit Sub
            End If
            RaiseEvent SaveToLibraryClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' Keeps msDescription in step with what the user types; the Description setter
            ' explains why the round trip settles.
            Me.Description = txtDescription.Text
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same empty-text check as cmdSaveToLibrary_Click before raising either save
    ''' event.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSaveAs.Click
        Dim sNativeInfo As String = String.Empty
        Try
            'Make sure there is formula text before trying to save
            If Me.FormulaText.Trim.Length = 0 Then
                MessageBox.Show("The formula text must not be empty when saving.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.txtTechnicalFormulaIDE.Focus()
                Exit Sub
            End If

            'Case #930
            If String.Compare(Me.cmdSaveAs.Text, "Save") <> 0 Then
                ' Only the exact, case-sensitive caption "Save" raises SaveButtonClick. Any other
                ' caption, such as "Save As" or a translated form of "Save", raises
                ' SaveAsButtonClick.
                RaiseEvent SaveAsButtonClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))
            Else
                RaiseEvent SaveButtonClick(Me, New FormulaBuilderEventArgs(Me.FormulaText, Me.Description, Me.IsDirty, Me.Symbol))
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

#End Region

#Region "Editor"

    ''' <summary>
    ''' We set the IsDirty to true when a change takes place in the editor.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub txtTechnicalFormulaIDE_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTechnicalFormulaIDE.Changed
        ' Marks the form dirty for any change the editor reports, whatever its source. The
        ' two-argument Initialize clears the flag again at its end.
        Dim sNativeInfo As String = String.Empty
        Try
            Me.IsDirty = True
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

#End Region


#Region "Building Blocks"

    ''' <summary>
    ''' Both the toolbox's own insert request and cmdInsertBlock read ctlBuildingBlocks.InsertText,
    ''' so they insert the same text for the current selection.
    ''' </summary>
    Private Sub ctlBuildingBlocks_InsertSelectedBlock(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlBuildingBlocks.InsertSelectedBlock
        Dim sNativeInfo As String = String.Empty
        Try
            Me.InsertBuildingBlock(ctlBuildingBlocks.InsertText)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdInsertBlock_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdInsertBlock.Click
        Dim sNativeInfo As String = String.Empty
        Try
            Me.InsertBuildingBlock(ctlBuildingBlocks.InsertText)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Each checkbox handler passes its option straight to the toolbox control. They also fire when
    ''' Initialize restores saved values that differ from the current state.
    ''' </summary>
    Private Sub chkLongNames_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkLongNames.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            Me.ctlBuildingBlocks.InsertLongNames = chkLongNames.Checked
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub chkInsertParams_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkInsertParams.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            Me.ctlBuildingBlocks.InsertParameters = chkInsertParams.Checked
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub chkCodeOnly_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkCodeOnly.CheckedChanged
        Dim sNativeInfo As String = String.Empty
        Try
            Me.ctlBuildingBlocks.InsertCodeOnly = chkCodeOnly.Checked
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Seeds the dialog with the current symbol and changes Symbol only when the dialog returns OK;
    ''' any other result keeps the previous symbol. The dialog is closed and disposed here once it
    ''' returns.
    ''' </summary>
    Private Sub cmdSymbol_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSymbol.Click
        Dim sNativeInfo As String = String.Empty
        Try
            Dim frmSymbolsInput As New frmSymbolsInput(Me.Symbol)

            If frmSymbolsInput.ShowDialog() = Windows.Forms.DialogResult.OK Then

                Me.Symbol = frmSymbolsInput.Symbol

            End If


            frmSymbolsInput.Close()
            frmSymbolsInput.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Re-evaluates the code-only checkbox visibility whenever the toolbox switches category.
    ''' </summary>
    Private Sub ctlBuildingBlocks_CategoryChanged(ByVal sNewCategory As String) Handles ctlBuildingBlocks.CategoryChanged
        Dim sNativeInfo As String = String.Empty
        Try
            Me.CheckForCodeOnly()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' chkCodeOnly is shown only for the "Criteria Library" category, compared ignoring case, so
    ''' "criteria library" also shows it and "All" hides it. Hiding does not change Checked or raise
    ''' CheckedChanged, so an earlier code-only setting stays on the toolbox control. Afterwards the
    ''' toolbox re-checks its column settings.
    ''' </summary>
    Private Sub CheckForCodeOnly()

        chkCodeOnly.Visible = (String.Compare(Me.ctlBuildingBlocks.Category, "Criteria Library", True) = 0)
        Me.ctlBuildingBlocks.CheckColumnSettings()

    End Sub


    ''' <summary>
    ''' Supplies the captions and tooltips through TL. It never sets the cmdSaveAs caption, and
    ''' ChangeToSaveUI later replaces the cmdSaveAs tooltip set here.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Formula Builder")
        cmdOK.Text = TL("OK")
        cmdCancel.Text = TL("Cancel")
        cmdApply.Text = TL("Apply")
        cmdSaveToLibrary.Text = TL("Save To Libary")
        cmdInsertBlock.Text = TL("Insert")
        chkCodeOnly.Text = TL("Insert Code Only")
        chkInsertParams.Text = TL("Insert Parameters")
        chkLongNames.Text = TL("Insert Long Names")
        grpTechnicalFormula.Text = TL("Formula")
        GroupBox1.Text = TL("Insert Formula Building Blocks")

        ToolTip1.SetToolTip(cmdOK, TL("Apply the changes to the formula and close."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel the changes to the formula and close."))
        ToolTip1.SetToolTip(cmdApply, TL("Apply changes to the formula."))
        ToolTip1.SetToolTip(cmdSaveToLibrary, TL("Save to the Criteria Library."))
        ToolTip1.SetToolTip(cmdInsertBlock, TL("Insert the selected Building Block into the current formula."))
        ToolTip1.SetToolTip(cmdSaveAs, TL("Save the changes to the formula."))
        ToolTip1.SetToolTip(chkCodeOnly, TL("Check to add only the formula code instead of the named function."))
        ToolTip1.SetToolTip(chkInsertParams, TL("Check to insert the default parameters for Formula Building Blocks."))
        ToolTip1.SetToolTip(chkLongNames, TL("Check to insert the long name for Formula Building Blocks."))

    End Sub

End Class
