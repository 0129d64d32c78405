Option Strict Off
Option Explicit On

Imports AlbeTix

''' <summary>
''' One toolbar's layout and place. The toolbar form gives each control a cell per button size
''' (icon only / icon and text) and orientation (SetPos, in half-button units: 2 x 2 is one button),
''' names the modes it is allowed in and the pads it may dock to there (Allow: "L", "R", "T", "B"
''' for the left, right, top and bottom pads; "F" floating), and keeps the tooltips of its controls
''' in their Tag (UpdateToolTips). CToolBars places it from Align, Left, Top and Order, which
''' CPersistToolBar saves in the INI.
''' </summary>
Public Class CToolBar

    Private Class TypeCell
        Public oCtrl As System.Windows.Forms.Control
        Public fX As Single
        Public fY As Single
        Public fW As Single
        Public fH As Single
    End Class

    Private mbDockable As Boolean
    Private moForm As frmTBBase
    Private mcolCells As New Dictionary(Of String, List(Of TypeCell))
    Private mcolAllow As New Dictionary(Of enuMode, String)
    Private moToolTip As System.Windows.Forms.ToolTip

    Private mnAlign As enuTB_Align = enuTB_Align.TB_ALIGN_TOP
    Private mfLeft As Single
    Private mfTop As Single
    Private mbVisible As Boolean = True
    Private mnOrder As Integer

    Friend Sub New(ByVal bDockable As Boolean)
        mbDockable = bDockable
    End Sub

    Friend Property Form() As frmTBBase
        Get
            Return moForm
        End Get
        Set(ByVal oForm As frmTBBase)
            moForm = oForm
        End Set
    End Property

    ''' <summary>False for a toolbar that only floats (the fulcrum-line toolbar).</summary>
    Friend ReadOnly Property Dockable() As Boolean
        Get
            Return mbDockable
        End Get
    End Property

    Public Property Align() As enuTB_Align
        Get
            Return mnAlign
        End Get
        Set(ByVal nAlign As enuTB_Align)
            If Not mbDockable Then nAlign = enuTB_Align.TB_FLOATING
            mnAlign = nAlign
        End Set
    End Property

    ''' <summary>Floating position (screen pixels).</summary>
    Public Property Left() As Single
        Get
            Return mfLeft
        End Get
        Set(ByVal fValue As Single)
            mfLeft = fValue
        End Set
    End Property

    Public Property Top() As Single
        Get
            Return mfTop
        End Get
        Set(ByVal fValue As Single)
            mfTop = fValue
        End Set
    End Property

    ''' <summary>The user's choice (View > Toolbars); the toolbar shows when also allowed in the mode.</summary>
    Public Property Visible() As Boolean
        Get
            Return mbVisible
        End Get
        Set(ByVal bValue As Boolean)
            mbVisible = bValue
        End Set
    End Property

    ''' <summary>Place among the toolbars of the same pad (lower first).</summary>
    Public Property Order() As Integer
        Get
            Return mnOrder
        End Get
        Set(ByVal nValue As Integer)
            mnOrder = nValue
        End Set
    End Property

    Private Shared Function CellKey(ByVal nSize As enuTB_Size, ByVal nOrientation As enuTB_Orientation) As String
        Return CInt(nSize) & "|" & CInt(nOrientation)
    End Function

    Friend Sub SetPos(ByVal nSize As enuTB_Size, ByVal nOrientation As enuTB_Orientation, ByVal oCtrl As System.Windows.Forms.Control, _
                      ByVal fX As Single, ByVal fY As Single, ByVal fW As Single, ByVal fH As Single)
        Dim sKey As String = CellKey(nSize, nOrientation)
        Dim oCell As New TypeCell

        If Not mcolCells.ContainsKey(sKey) Then mcolCells.Add(sKey, New List(Of TypeCell))
        ' A control placed again in the same layout moves: only its last cell counts.
        mcolCells(sKey).RemoveAll(Function(c As TypeCell) c.oCtrl Is oCtrl)
        oCell.oCtrl = oCtrl
        oCell.fX = fX
        oCell.fY = fY
        oCell.fW = fW
        oCell.fH = fH
        mcolCells(sKey).Add(oCell)
    End Sub

    ''' <summary>Allows the toolbar in nMode, on the pads named by the letters of sPlaces.</summary>
    Friend Sub Allow(ByVal nMode As enuMode, ByVal sPlaces As String)
        mcolAllow(nMode) = UCase(sPlaces)
    End Sub

    Friend Function Allowed(ByVal nMode As enuMode) As Boolean
        Return mcolAllow.ContainsKey(nMode)
    End Function

    ''' <summary>True when the toolbar may sit at nAlign in nMode (floating always may).</summary>
    Friend Function AllowedAt(ByVal nMode As enuMode, ByVal nAlign As enuTB_Align) As Boolean
        If Not mcolAllow.ContainsKey(nMode) Then Return False
        Select Case nAlign
            Case enuTB_Align.TB_ALIGN_LEFT : Return mcolAllow(nMode).Contains("L")
            Case enuTB_Align.TB_ALIGN_RIGHT : Return mcolAllow(nMode).Contains("R")
            Case enuTB_Align.TB_ALIGN_TOP : Return mcolAllow(nMode).Contains("T")
            Case enuTB_Align.TB_ALIGN_BOTTOM : Return mcolAllow(nMode).Contains("B")
            Case Else : Return True
        End Select
    End Function

    ''' <summary>Orientation a toolbar takes at nAlign: vertical on the side pads when it has a vertical layout.</summary>
    Friend Function OrientationAt(ByVal nSize As enuTB_Size, ByVal nAlign As enuTB_Align) As enuTB_Orientation
        If (nAlign = enuTB_Align.TB_ALIGN_LEFT Or nAlign = enuTB_Align.TB_ALIGN_RIGHT) AndAlso _
            mcolCells.ContainsKey(CellKey(nSize, enuTB_Orientation.TB_VERT)) Then
            Return enuTB_Orientation.TB_VERT
        End If
        Return enuTB_Orientation.TB_HORIZ
    End Function

    ''' <summary>
    ''' Places the controls of the layout (nSize, nOrientation) and returns the toolbar's client size
    ''' in pixels. Controls without a cell there go through the form's HideControl.
    ''' </summary>
    Friend Function Arrange(ByVal nSize As enuTB_Size, ByVal nOrientation As enuTB_Orientation) As System.Drawing.Size
        Dim sKey As String = CellKey(nSize, nOrientation)
        Dim colCells As List(Of TypeCell) = Nothing
        Dim fUnitX As Single = TB_SIZE_X / 2.0!
        Dim fUnitY As Single = TB_SIZE_Y / 2.0!
        Dim nRight As Integer
        Dim nBottom As Integer
        Dim oCtrl As System.Windows.Forms.Control
        Dim bSkip As Boolean

        If Not mcolCells.TryGetValue(sKey, colCells) Then
            ' A toolbar without this layout uses its horizontal one.
            mcolCells.TryGetValue(CellKey(nSize, enuTB_Orientation.TB_HORIZ), colCells)
        End If
        If colCells Is Nothing Then colCells = New List(Of TypeCell)

        If moForm IsNot Nothing Then
            For Each oCtrl In moForm.Controls
                If Not colCells.Exists(Function(c As TypeCell) c.oCtrl Is oCtrl) Then
                    bSkip = False
                    moForm.HideControl(oCtrl, bSkip)
                End If
            Next
        End If

        For Each oCell As TypeCell In colCells
            With oCell
                .oCtrl.SetBounds(TB_BORDER + CInt(.fX * fUnitX), TB_BORDER + CInt(.fY * fUnitY), CInt(.fW * fUnitX), CInt(.fH * fUnitY))
                .oCtrl.Visible = True
                nRight = System.Math.Max(nRight, .oCtrl.Right)
                nBottom = System.Math.Max(nBottom, .oCtrl.Bottom)
            End With
        Next
        Return New System.Drawing.Size(nRight + TB_BORDER, nBottom + TB_BORDER)
    End Function

    ''' <summary>Shows each control's Tag as its tooltip.</summary>
    Friend Sub UpdateToolTips()
        If moForm Is Nothing Then Exit Sub
        If moToolTip Is Nothing Then moToolTip = New System.Windows.Forms.ToolTip
        For Each oCtrl As System.Windows.Forms.Control In moForm.Controls
            If oCtrl.Tag IsNot Nothing Then moToolTip.SetToolTip(oCtrl, CStr(oCtrl.Tag))
        Next
    End Sub

End Class
