Option Strict Off
Option Explicit On

''' <summary>
''' A two-column list drawn by itself: caption and value rows (each with its own font style and
''' colour), horizontal rules (eHR, eHRTop) and empty rows (eNone, enuEmpty, enuEmptyHalf).
''' </summary>
<System.Runtime.InteropServices.Guid("13E94591-7B36-4CF5-8A74-EF0499B04CA4")> _
Public Class ctlListBoxOwnerDrawn
    Inherits AlbeTix.ctlBase
    Implements IOTListBoxOwnerDrawn

    ''' <summary>
    ''' One list item per row. nType defaults to enuText, so every text Add yields a text row, while
    ''' Add(nType) yields a row whose texts stay "". A Nothing oFont means the row is drawn in the
    ''' list's own font.
    ''' </summary>
    Private Class CRow
        Public nType As IOTListBoxOwnerDrawn.enuOwnerDrawn = IOTListBoxOwnerDrawn.enuOwnerDrawn.enuText
        Public sText1 As String = ""
        Public sText2 As String = ""
        Public oFont As Font
        Public oColor As Color = SystemColors.WindowText
    End Class

    Private WithEvents lstItems As New ListBox
    ''' <summary>
    ''' Pixel widths of the caption and value columns; ColumnWidth rewrites the elements, and the
    ''' value column starts at the caption width (120 by default).
    ''' </summary>
    Private ReadOnly manColumnWidth() As Integer = {120, 1000}

    Public Sub New()
        MyBase.New()
        lstItems.DrawMode = DrawMode.OwnerDrawFixed
        lstItems.IntegralHeight = False
        lstItems.Dock = DockStyle.Fill
        Me.Controls.Add(lstItems)
    End Sub

    ''' <summary>Width in pixels of column 0 (captions) or 1 (values).</summary>
    Public Property ColumnWidth(ByVal nColumn As Integer) As Integer
        Get
            ' nColumn must be 0 or 1, the only indexes of manColumnWidth; Invalidate in the setter
            ' repaints every row at the new widths.
            Return manColumnWidth(nColumn)
        End Get
        Set(ByVal value As Integer)
            manColumnWidth(nColumn) = value
            lstItems.Invalidate()
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' One CRLF-ended line per row: a text row gives its caption, plus a tab and the value when
        ' the value is non-empty, and any other row type gives an empty line. For example, rows
        ' ("Net", "12.5"), eHR and ("Trades") give "Net<tab>12.5", "" and "Trades".
        Dim oText As New System.Text.StringBuilder
        For Each oRow As CRow In lstItems.Items
            If oRow.nType = IOTListBoxOwnerDrawn.enuOwnerDrawn.enuText Then
                oText.Append(oRow.sText1)
                If oRow.sText2.Length > 0 Then oText.Append(vbTab).Append(oRow.sText2)
            End If
            oText.Append(vbCrLf)
        Next
        Return oText.ToString()
    End Function

#Region "IOTListBoxOwnerDrawn"

    Public Sub Clear() Implements IOTListBoxOwnerDrawn.Clear
        lstItems.Items.Clear()
    End Sub

    Public Sub BeginUpdate() Implements IOTListBoxOwnerDrawn.BeginUpdate
        lstItems.BeginUpdate()
    End Sub

    Public Sub EndUpdate() Implements IOTListBoxOwnerDrawn.EndUpdate
        lstItems.EndUpdate()
    End Sub

    Public Sub Add(ByVal nType As IOTListBoxOwnerDrawn.enuOwnerDrawn) Implements IOTListBoxOwnerDrawn.Add
        Dim oRow As New CRow
        oRow.nType = nType
        lstItems.Items.Add(oRow)
    End Sub

    Public Sub Add(ByVal sText As String) Implements IOTListBoxOwnerDrawn.Add
        ' CType(Nothing, Font) selects the Font overload, so the row keeps no font of its own and
        ' is drawn with the list's font.
        Add(sText, "", CType(Nothing, Font), SystemColors.WindowText)
    End Sub

    Public Sub Add(ByVal sText1 As String, ByVal sText2 As String) Implements IOTListBoxOwnerDrawn.Add
        Add(sText1, sText2, CType(Nothing, Font), SystemColors.WindowText)
    End Sub

    Public Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal nFontStyle As FontStyle, ByVal oColor As Color) Implements IOTListBoxOwnerDrawn.Add
        ' A new Font is built from the control's font at Add time, so a later Font change on the
        ' control does not restyle this row.
        Add(sText1, sText2, New Font(Me.Font, nFontStyle), oColor)
    End Sub

    Public Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal nFontStyle As FontStyle, ByVal fFontSize As Single, ByVal oColor As Color) Implements IOTListBoxOwnerDrawn.Add
        Add(sText1, sText2, New Font(Me.Font.FontFamily, fFontSize, nFontStyle), oColor)
    End Sub

    Public Sub Add(ByVal sText1 As String, ByVal sText2 As String, ByVal oFont As Font, ByVal oColor As Color) Implements IOTListBoxOwnerDrawn.Add
        Dim oRow As New CRow
        ' Nothing texts become "", which ToString's Length check relies on.
        oRow.sText1 = If(sText1, "")
        oRow.sText2 = If(sText2, "")
        oRow.oFont = oFont
        oRow.oColor = oColor
        lstItems.Items.Add(oRow)
    End Sub

#End Region

    Private Sub lstItems_DrawItem(ByVal sender As Object, ByVal e As DrawItemEventArgs) Handles lstItems.DrawItem
        ' The background is painted before the index check, so an empty list, where e.Index is -1,
        ' is still cleared.
        e.DrawBackground()
        If e.Index < 0 Then Exit Sub
        Dim oRow As CRow = CType(lstItems.Items(e.Index), CRow)
        Select Case oRow.nType
            Case IOTListBoxOwnerDrawn.enuOwnerDrawn.enuLine, IOTListBoxOwnerDrawn.enuOwnerDrawn.eHR
                ' enuLine and eHR draw a rule across the middle of the row, and eHRTop along its
                ' top edge; any other non-text type has no Case and leaves only the background.
                Dim nY As Integer = e.Bounds.Top + e.Bounds.Height \ 2
                e.Graphics.DrawLine(SystemPens.ControlDark, e.Bounds.Left, nY, e.Bounds.Right, nY)
            Case IOTListBoxOwnerDrawn.enuOwnerDrawn.eHRTop
                e.Graphics.DrawLine(SystemPens.ControlDark, e.Bounds.Left, e.Bounds.Top, e.Bounds.Right, e.Bounds.Top)
            Case IOTListBoxOwnerDrawn.enuOwnerDrawn.enuText
                ' Each text is clipped to its column rectangle; with the default widths the
                ' caption occupies x 0..120 and the value x 120..1120 of the row.
                Dim oFont As Font = If(oRow.oFont, e.Font)
                Using oBrush As New SolidBrush(oRow.oColor)
                    e.Graphics.DrawString(oRow.sText1, oFont, oBrush, New RectangleF(e.Bounds.Left, e.Bounds.Top, manColumnWidth(0), e.Bounds.Height))
                    e.Graphics.DrawString(oRow.sText2, oFont, oBrush, New RectangleF(e.Bounds.Left + manColumnWidth(0), e.Bounds.Top, manColumnWidth(1), e.Bounds.Height))
                End Using
        End Select
    End Sub

End Class
