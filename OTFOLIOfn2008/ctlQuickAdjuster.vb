' Provides an up/down stepper that holds an integer and shows it in a text box, with a leading
' plus sign when the value is positive. On each button click the button's own Click handler runs
' first and moves the value one step if the bound allows. The shared HandlesValueChanged then
' redraws the text, raises ValueChanged and records PreviousValue. The Value setter and Reset
' change the value and text without raising the event. Both bounds start at zero, so the buttons
' leave the value unchanged until MaxValue or MinValue is set.
Option Strict Off
Option Explicit On

Friend Class ctlQuickAdjuster

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        AddEvents()

        ttMain.SetToolTip(Me.cmdUp, AlbeTix.modLocalize.TL("Quick adjuster for modifying target percentages."))
        ttMain.SetToolTip(Me.cmdDown, AlbeTix.modLocalize.TL("Quick adjuster for modifying target percentages."))
        ttMain.SetToolTip(Me.txtValue, AlbeTix.modLocalize.TL("Quick adjuster for modifying target percentages."))

    End Sub

    'event declarations
    Public Event ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' While ValueChanged listeners run, this still holds the value from before the latest button
    ''' click; it catches up with mnValue only after the event returns.
    ''' </summary>
    Private mnPreviousValue As Integer
    Private mnValue As Integer
    Private mnMaxValue As Integer
    Private mnMinValue As Integer

    Private Sub txtValue_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.GotFocus
        Dim sSource As String
        sSource = ""

        Try
            ' Focus is passed straight to the up button, so the text box can't be typed into, and
            ' the value changes only through the buttons, Value or Reset.
            cmdUp.Focus()
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Private Sub cmdUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUp.Click
        Dim sSource As String
        sSource = ""

        Try
            ' The bound is checked before the step, so clicks never push the value past MaxValue.
            ' At MaxValue the click leaves the value as it is, and HandlesValueChanged still runs
            ' afterward.
            If mnValue < mnMaxValue Then _
                mnValue += 1
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Private Sub cmdDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDown.Click
        Dim sSource As String
        sSource = ""

        Try
            ' This mirrors the up button: clicks never take the value below MinValue.
            If mnValue > mnMinValue Then _
                mnValue -= 1
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    Public Sub Reset()
        'Reset the value and text and do NOT raise a ValueChanged event

        mnValue = 0
        ' Reset clears the previous value too, so a later click compares against zero.
        mnPreviousValue = 0
        txtValue.Text = "0"

    End Sub

    Private Sub AddEvents()
        'Add a private handler to the mouse click events

        AddHandler cmdUp.Click, AddressOf HandlesValueChanged
        ' These are attached after InitializeComponent has wired the Handles-clause handlers. On
        ' each click, cmdUp_Click or cmdDown_Click therefore changes mnValue before this handler
        ' displays it.
        AddHandler cmdDown.Click, AddressOf HandlesValueChanged

    End Sub

    Private Sub HandlesValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sSource As String
        sSource = ""

        Try
            'Handles the ValueChanged event and changes the text on the box
            If mnValue > 0 Then
                ' For example, 3 shows as "+3", while 0 shows as "0" and -2 as "-2" through the
                ' implicit conversion that Option Strict Off allows.
                txtValue.Text = "+" & mnValue
            Else
                txtValue.Text = mnValue
            End If

            ' Listeners see the new Value alongside the old PreviousValue. Clicking up from 3
            ' gives Value 4 and PreviousValue 3 during this event.
            RaiseEvent ValueChanged(Me, e)

            mnPreviousValue = mnValue
        Catch ex As Exception When AlbeTix.modOTError.FilterNativeException(IntPtr.Zero, sSource)
            AlbeTix.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        End Try
    End Sub

    <System.ComponentModel.Browsable(True)> Public Property Value() As Integer
        Get
            Value = mnValue
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored as given, with no check against MinValue or MaxValue.
            ' PreviousValue is left as it is, and no event is raised.
            mnValue = Value

            If mnValue > 0 Then
                txtValue.Text = "+" & mnValue
            Else
                txtValue.Text = mnValue
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> Public Property MaxValue() As Integer
        Get
            MaxValue = mnMaxValue
        End Get
        Set(ByVal Value As Integer)
            mnMaxValue = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> Public Property MinValue() As Integer
        Get
            MinValue = mnMinValue
        End Get
        Set(ByVal Value As Integer)
            mnMinValue = Value
        End Set
    End Property

    Public ReadOnly Property PreviousValue() As Integer
        Get
            PreviousValue = mnPreviousValue
        End Get
    End Property

End Class
