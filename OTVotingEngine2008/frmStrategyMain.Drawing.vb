#Region "imports"
Imports AlbeTix
Imports AlbeTix.modMain
Imports AlbeTix.modTradingUserinterface
Imports AlbeTix.modCalcEquations
Imports AlbeTix.modEditor
Imports AlbeTix.modRandom
Imports AlbeTix.modLinkLibrary
Imports AlbeTix.CStrategyBlockBase
Imports AlbeTix.CTimeFrameBase
Imports AlbeTix.CEntryExitEquBase
Imports AlbeTix.CStrategyBase
Imports AlbeTix.CParameterListBase
Imports AlbeTix.CStrategyFinderBase
Imports AlbeTix.CStrategyConnectorBase
Imports AlbeTix.COTReadSignalsBase
Imports AlbeTix.COTResultBase
Imports AlbeTix.COTResultSQLBase
Imports AlbeTix.CDataPoint
Imports AlbeTix.CParameterBase
Imports AlbeTix.CVBAEquationBase
Imports AlbeTix.modOTError
Imports AlbeTix.CNSDPBase
Imports AlbeTix.modStrategyStudio
Imports AlbeTix.modSignals
Imports AlbeTix.CEquationBase
Imports AlbeTix.CGridBase
Imports AlbeTix.CEquationGridContainerBase
Imports AlbeTix.CEquationToolbarBase
Imports AlbeTix.CEquationManagerGridBase
Imports AlbeTix.CEquationTabBase
Imports AlbeTix.CVolatilityGridContainerBase
Imports AlbeTix.CVolatilityGridBase
Imports AlbeTix.CVolatilityFormulaBase
Imports AlbeTix.CMoneyManagementGridBase
Imports AlbeTix.CMoneyManagementGridContainerBase
Imports AlbeTix.CProbabilityParameterBase
Imports AlbeTix.CVoteBase
Imports AlbeTix.CStopLimitBase
Imports AlbeTix.CVotingSignalsBase
Imports AlbeTix.CVotingResultBase
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports AlbeTix.CLanguageBase
Imports AlbeTix.COTEntryExitBase
Imports AlbeTix.COTStopLimitBase
Imports AlbeTix.COTStrategdataBase
Imports AlbeTix.COTStrategyBase
Imports AlbeTix.COTVoteBase
Imports AlbeTix.COTParameterBase
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports AlbeTix.CTestingProgressFormBase
imports System.Drawing.Bitmap
Imports System.Threading.Thread

#End Region
Partial Friend Class frmStrategyMain
    Inherits AlbeTix.frmBase

#Region "Members and Constants"


#Region "Constants"

    '** Y difference between lines

    '** the y offset of the vertical line from the top of the source block

#End Region

#Region "Declarations and Enumerations"

    '** Support variables for Tree Processing

    '** collection of blocks

#Region "Editor Objects"
    '** collection of all timeframe objects

    '** collection of enabled timeframe objects

    '** Timeframe Data table hidden from editor form


    '** Flag indicating if we are in edit mode

#End Region

#Region "Simulator Engine Objects"

    '** Data Point Object that will be set to User Control(s)

    '** Symbol that is being retrieved and run the Strategy on

    '** Current location in the recordset 

    '** Signals Object

    '** Object that stores the current Strategy results

#End Region

    '** Declare a drag cursor.

    '** Property that indicates we have a drawing box

    '** indicate we are dragging

    '** Property that gets the current block width

    '** Property that gets the current block height

    '** X position for Rectangle

    '** Y Position for Rectangle

    '** Offset of rectangle

    '** font size for zoom in - reset zoom - zoom out

    '** Properties set when user context clicks the block and selects a design option

    '** Parent and child idents set after user context clicks the block and selects
    '** a design option


#End Region

#End Region

    Private Sub cmdProbeBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmdProbeBack.Click

        Dim sNativeErrorString As String = String.Empty

        Try

            ' At record 0 the click does nothing.
            If mnRec > 0 Then
                '** terminate current run
                Terminate()
                ' Stepping back terminates the current run and starts a new probe run at mnRec - 1
                ' with the same paths, tree, timeframes and objects.
                Call InitVoteProbeMode(msStrategyPath, msProfilePath, msResultsPath, moTree, msProfileName, msStrategyName, mcolAllTimeFrames, mcolEnabledTimeFrames, mbAllTimeFrames, Me.Text, moDP, moSignals, moSymbol, moResult, mnRec - 1)

            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeErrorString)
            ' The When filter runs FilterNativeException and fills sNativeErrorString. Exceptions
            ' it rejects are not caught here and propagate.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorString, True)
        End Try
    End Sub


    Private Sub tdbTimeFrames_BeforeColUpdate(ByVal sender As Object, _
                                              ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) _
                                              Handles tdbTimeframes.BeforeColUpdate
        Dim sNativeErrorString As String = String.Empty
        Try
            Dim sField As String = e.Column.DataColumn.DataField
            '** CERTIFY THAT THE NEW DATA THAT IS ABOUT TO POPULATE THIS FIELD IS OF THE VALID DATA TYPE
            If OTUtility2008.CGrid.ValidateGridData(e, mdtTimeFrames.Columns(sField).DataType, tdbTimeframes.Columns(e.ColIndex).Text) = False Then
                ' On failure the cell text is put back to the old value; the update itself is not
                ' cancelled.
                tdbTimeframes.Columns(e.ColIndex).Text = e.OldValue
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeErrorString)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorString, True)
        End Try
    End Sub


    Private Sub InitDrawing(ByVal sUniqueID As String)

        Dim oSize As Size
        Dim nMaxX As Integer, nMaxY As Integer

        oSize = New Size(mnCurrentBlockWidth, mnCurrentBlockHeight)

        '** If any values were normalized, set all the minimums and maximums
        If mnSpacingY > 25 Then
            mnSpacingY = 25
        End If
        If mnSpacingX > 25 Then
            mnSpacingX = 25
        End If
        If mnArrowSize > 4 Then
            mnArrowSize = 4
        End If
        If mnVerticalLineOffSet > ORIG_VERT_OFFSET Then
            mnVerticalLineOffSet = ORIG_VERT_OFFSET
        End If
        If mnLineSpacingX > ORIG_LINE_SPACING_X Then
            mnLineSpacingX = ORIG_LINE_SPACING_X
        End If
        If mnLineSpacingY > ORIG_LINE_SPACING_Y Then
            mnLineSpacingY = ORIG_LINE_SPACING_Y
        End If

        ' Layout stays suspended while the second pass adds blocks and is resumed only after
        ' Refresh.
        pnlFlowChart.SuspendLayout()


        '** Only process the tree if we have one. If there are no strategies,
        '** there will be no strategy tree
        If Not moTree Is Nothing Then

            ' This is a two-pass layout. The first pass (bDetermineSize True) only measures:
            ' blocks are created but not added, and nMaxX is lowered to the leftmost X reached,
            ' since inputs go to the left of the root at negative X. The second pass starts the
            ' root at -nMaxX + 10, so the leftmost column lands at X = 10. For example, a leftmost
            ' block at -360 puts the root at 370.
            ProcessTree(moTree, _
                        New System.Drawing.Point(0, 0), _
                        oSize, _
                        New System.Drawing.Point(mnCurrentBlockWidth + mnSpacingX, 0), _
                        True, _
                        nMaxX, _
                        nMaxY, _
                        sUniqueID, _
                        0)
            '** MAX y represents the center of the source block
            '** the line must begin ORIG_LINE_SPACING_Y above the source block
            '** the line must end ALSO 10 points to the left of the highest line
            '** The duration of the line must extend to nMaxX. If the highest line is horizontal the
            '** difference should be mnSpacingY
            '** else it will likely need to expand to the x location of the
            '** destination tangent
            ProcessTree(moTree, _
                        New System.Drawing.Point(-nMaxX + ORIG_LINE_SPACING_Y, ORIG_LINE_SPACING_Y), _
                        oSize, New System.Drawing.Point(mnCurrentBlockWidth + mnSpacingX, 0), _
                        False, 0, 0, sUniqueID, 0)
        End If

        pnlFlowChart.Refresh()
        pnlFlowChart.ResumeLayout()
    End Sub

    ''' *****************************************************************************************************
    '''<summary>
    ''' Determines the top of one or more Control(s) [Position] to the left based on 
    ''' the indicated size and connectors. If bDetermineSize is true, then recurses
    ''' through all siblings and children in the hierarchy to determine the maximum X and 
    ''' maximum Y of the indicated block.
    '''</summary>
    ''' *****************************************************************************************************
    Private Sub ProcessTree(ByVal oTree As CVotingTree, _
        ByVal oPosition As System.Drawing.Point, _
        ByVal oSize As Size, _
        ByVal oConnectTo As System.Drawing.Point, _
        ByVal bDetermineSize As Boolean, _
        ByRef nMaxX As Integer, _
        ByRef nMaxY As Integer, _
        ByVal sUniqueID As String, _
        ByVal nLevel As Integer)

        Dim oStartPos As System.Drawing.Point
        Dim oControlBlock As ctlBlock
        Dim nVertSize As Integer
        Dim nHoriz As Integer
        Dim nVert As Integer
        Dim oNewPosition As System.Drawing.Point
        Dim i As Integer

        oStartPos = oPosition
        Dim sName As String = ""

        If oTree.moBlock Is Nothing Then Exit Sub

        nMaxY = 0
        oControlBlock = New ctlBlock
        sName = oTree.moBlock.Description
        ' The block whose UniqueID matches sUniqueID is drawn with an empty description. An empty
        ' sUniqueID leaves every name in place.
        If Len(sUniqueID) > 0 Then
            If oTree.moBlock.UniqueID = sUniqueID Then
                sName = ""
            End If
        End If

        ' The last argument is True only in edit mode with no mdelAddParam set.
        oControlBlock.Initialize(oTree.moBlock.UniqueID, _
                                 sName, oConnectTo, nLevel, mdelAddParam Is Nothing And mbEditMode)
        oControlBlock.Size = oSize
        oControlBlock.Location = oPosition
        oControlBlock.lblType.Font = New Font(oControlBlock.Font.FontFamily, mfFontSize, FontStyle.Bold, GraphicsUnit.Point)
        oControlBlock.lblDescription.Font = New Font(oControlBlock.Font.FontFamily, mfFontSize, FontStyle.Regular, GraphicsUnit.Point)

        ' nMaxX only ever moves toward the leftmost X, so callers pass 0 and a tree that never
        ' goes below X = 0 reports 0.
        If oPosition.X < nMaxX Then
            nMaxX = oPosition.X
        End If
        If oPosition.Y > nMaxY Then
            nMaxY = oPosition.Y
        End If


        If Not bDetermineSize Then
            ' Only the drawing pass adds controls to the panel, wires handlers and records the
            ' block. SortedList.Add throws on a duplicate key, so each UniqueID may appear once in
            ' the tree and mcolStrategies must not already hold it.
            pnlFlowChart.Controls.Add(oControlBlock)
            AddHandler oControlBlock.DoubleClick, AddressOf BlockDoubleClick
            AddHandler oControlBlock.MouseUp, AddressOf BlockMouseUp
            AddHandler oControlBlock.MouseDown, AddressOf BlockMouseDown
            AddHandler oControlBlock.MouseMove, AddressOf BlockMouseMove
            AddHandler oControlBlock.DeleteBlock, AddressOf DeleteBlock
            AddHandler oControlBlock.CopyBlock, AddressOf BlockCopy
            AddHandler oControlBlock.PasteBlock, AddressOf BlockPaste
            mcolStrategies.Add(oTree.moBlock.UniqueID, oTree.moBlock)
        End If

        ' Inputs form a column one block width plus mnSpacingX to the left of this block, starting
        ' level with it.
        oPosition.Offset(-(oControlBlock.Size.Width + mnSpacingX), 0)
        For i = 0 To oTree.maoTree.Length - 1
            nHoriz = i * mnLineSpacingX
            nVert = IIf((i < 2), i * mnLineSpacingY, mnVerticalLineOffSet)
            ' oNewPosition is the parent's position measured from the child's, shifted by nHoriz
            ' and nVert so each input line enters at its own point. With block width 100 and
            ' mnSpacingX 25, the first input gets (125, 0). The second, with mnLineSpacingX 15 and
            ' mnLineSpacingY 10, gets (140, 10 minus its downward step). The third and later
            ' inputs all use mnVerticalLineOffSet as the vertical part.
            oNewPosition = New Point(oStartPos.X - oPosition.X + nHoriz, oStartPos.Y - oPosition.Y + nVert)

            ' nVertSize is never reset inside the loop, and GetVerticalSize adds to it. It holds
            ' only the first input's subtree height at i = 0, which is the only iteration that
            ' reads it.
            GetVerticalSize(oTree.maoTree(i), nVertSize)
            ' nLevel receives the sibling index i, not the depth. Level 0 is the first input of
            ' its parent and Level 1 the second. The Level < 2 tests in SetOffsets and
            ' DrawConnectingLine rely on this.
            ProcessTree(oTree.maoTree(i), _
                        oPosition, _
                        oSize, _
                        oNewPosition, _
                        bDetermineSize, _
                        nMaxX, _
                        nMaxY, sUniqueID, i)

            ' The first input's whole subtree height is added, so the second input sits below
            ' everything hanging off the first. Later inputs step down only one block height plus
            ' mnSpacingY.
            If i = 0 Then
                oPosition.Offset(0, oControlBlock.Size.Height + mnSpacingY + nVertSize)
            Else
                oPosition.Offset(0, oControlBlock.Size.Height + mnSpacingY)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Adds to nSize rather than setting it, so callers must start from 0. Each input after the
    ''' first, at any depth, adds one block height plus mnSpacingX. First inputs add nothing because
    ''' they sit on their parent's row. For example, a block with three inputs, height 40 and
    ''' mnSpacingX 25 adds 2 x 65 = 130.
    ''' </summary>
    Private Sub GetVerticalSize(ByVal oTree As CVotingTree, ByRef nSize As Integer)

        Dim i As Integer

        For i = 0 To oTree.maoTree.Length() - 1

            GetVerticalSize(oTree.maoTree(i), nSize)

            '** if not the top one
            If i > 0 Then
                nSize = nSize + mnCurrentBlockHeight + mnSpacingX
            End If
        Next
    End Sub


    ''' <summary>
    ''' DrawReversibleLine inverts screen pixels, so a second call with the same mnX, mnY and
    ''' offsets erases the outline. It must be redrawn at the old position before those fields
    ''' change.
    ''' </summary>
    Private Sub DrawReversibleRect()

        '** draw the current rectangle
        Dim nVertOffset As Integer
        Dim nHorizOffset As Integer
        Dim oTopLeft As Point
        Dim oTopRight As Point
        Dim oBottomLeft As Point
        Dim oBottomRight As Point
        nVertOffset = mnCurrentBlockHeight \ 2
        nHorizOffset = mnCurrentBlockWidth \ 2

        oTopLeft = pnlFlowChart.PointToScreen(New Point(mnX - mnOffsetX, _
                                       mnY - mnOffsetY))
        oTopRight = pnlFlowChart.PointToScreen(New Point(mnX - mnOffsetX + mnCurrentBlockWidth, _
                                       mnY - mnOffsetY))
        oBottomLeft = pnlFlowChart.PointToScreen(New Point(mnX - mnOffsetX, _
                                       mnY - mnOffsetY + mnCurrentBlockHeight))
        oBottomRight = pnlFlowChart.PointToScreen(New Point(mnX - mnOffsetX + mnCurrentBlockWidth, _
                                       mnY - mnOffsetY + mnCurrentBlockHeight))

        ControlPaint.DrawReversibleLine(oTopLeft, _
                            oTopRight, _
                            Color.Black)
        ControlPaint.DrawReversibleLine(oTopLeft, _
                            oBottomLeft, _
                            Color.Black)
        ControlPaint.DrawReversibleLine(oBottomLeft, _
                            oBottomRight, _
                            Color.Black)
        ControlPaint.DrawReversibleLine(oTopRight, _
                            oBottomRight, _
                            Color.Black)

        ' A drop is allowed only when the outline's centre lies strictly inside the panel's
        ' bounds. The drag cursor is set only in that case.
        If mnX - mnOffsetX + nHorizOffset >= pnlFlowChart.Left + pnlFlowChart.Width _
            Or mnX - mnOffsetX + nHorizOffset <= pnlFlowChart.Left _
            Or mnY - mnOffsetY + nVertOffset >= pnlFlowChart.Bottom _
            Or mnY - mnOffsetY + nVertOffset <= pnlFlowChart.Top Then
            goMouse.DropSupported = False
        Else
            goMouse.DropSupported = True
            Cursor.Current = moDragCursor
        End If

    End Sub


    Private Sub HighlightBlock(ByVal sBlockID As String)

        Dim oControl As Control
        Dim oGraphics As Graphics
        Dim oPen As Pen

        Dim oRect As New Rectangle
        Dim oSize As Size
        Dim oPos As Point
        For Each oControl In pnlFlowChart.Controls
            If oControl.Name = sBlockID Then
                ' The border is drawn straight on the panel outside its paint handling, so the
                ' next repaint removes it.
                oGraphics = pnlFlowChart.CreateGraphics
                oPen = New Pen(Color.Black, 2)
                ' The border is 2 px larger and 1 px up and left so it surrounds the block. Only
                ' the first control named sBlockID is outlined.
                oSize = New Size(mnCurrentBlockWidth + 2, mnCurrentBlockHeight + 2)
                oPos = New Point(oControl.Location.X - 1, oControl.Location.Y - 1)
                '** Suspend layout to hopefully prevent the image from disappearing
                pnlFlowChart.SuspendLayout()
                oRect = New Rectangle(oPos, oSize)
                oGraphics.DrawRectangle(oPen, oRect)
                pnlFlowChart.ResumeLayout()
                oPen.Dispose()
                oGraphics.Dispose()
                Exit For
            End If
        Next
    End Sub


    Private Sub DrawConnectingLine(ByVal oBlock As ctlBlock, _
    ByVal oGraphics As Graphics, _
    ByVal oPen As Pen, _
    ByVal nPosX1 As Integer, _
    ByVal nPosX2 As Integer, _
    ByVal nPosY As Integer)

        '** Connector offset was modified when the block was dragged
        '** must draw from the ORIG_ right side of the from block
        '** to the x offset stored for the left side of the to block
        '** The y distance drawn depends on the y offset of the to
        With oBlock
            ' With a vertical offset the connector is an elbow: out to nPosX1, then up or down to
            ' nPosY, then across to nPosX2 for Level 0 or 1 only. With no vertical offset a single
            ' straight line runs to (nPosX2, nPosY).
            If .ConnectOffsetY <> 0 Then
                oGraphics.DrawLine(oPen, .Left + .Width, .Top + .Height \ 2, _
                    nPosX1, .Top + .Height \ 2)
                '** draw vertical line to the actual offset
                oGraphics.DrawLine(oPen, nPosX1, .Top + .Height \ 2, nPosX1, nPosY)
                '** we must draw the horizontal portion for level 0's
                If .Level < 2 Then
                    oGraphics.DrawLine(oPen, nPosX1, nPosY, _
                        nPosX2, nPosY)
                End If
            Else
                oGraphics.DrawLine(oPen, .Left + .Width, .Top + .Height \ 2, _
                    nPosX2, nPosY)
            End If

        End With

    End Sub
    Private Sub DrawSignalForBlock(ByVal oBlock As ctlBlock, _
        ByVal oGraphics As Graphics)

        Dim aoTriangle() As PointF
        Dim nBaseLine As Integer = 2
        Dim nSize As Integer
        Dim oBrush As SolidBrush = New SolidBrush(Color.Black)

        ' This reduces to mnZoomInCount + 5, giving 5 px unzoomed and 8 px after three zoom-ins.
        nSize = (mnZoomInCount * 2) + 5 - mnZoomInCount
        ReDim aoTriangle(2)
        With oBlock
            '** Base the X on 'baseline' pixels off of the end of the block.
            '** Middle is half of the triangle size
            '** End is the size of the triangle
            aoTriangle(0).X = .Left + .Width + nBaseLine
            ' CInt rounds half to even, so a 5 px triangle has its tip 2 px in and a 7 px one 4 px
            ' in.
            aoTriangle(1).X = .Left + .Width + nBaseLine + CInt(nSize / 2)
            aoTriangle(2).X = .Left + .Width + nBaseLine + nSize

            ' The two tests are independent, so a block can get a green triangle above its centre
            ' line and a red one below. Each triangle sits nBaseLine px off the centre line and
            ' they share the X values.
            If .FirstSignal = enuSignals.LongChangeIn Or _
                .SecondSignal = enuSignals.ShortChangeOut Then
                '** draw green for long change in/short change out
                aoTriangle(0).Y = .Top + .Height \ 2 - nBaseLine
                aoTriangle(1).Y = .Top + .Height \ 2 - nBaseLine - nSize
                aoTriangle(2).Y = .Top + .Height \ 2 - nBaseLine
                oBrush.Color = Color.Green
                oGraphics.FillPolygon(oBrush, aoTriangle)
            End If
            If .FirstSignal = enuSignals.ShortChangeIn Or _
                .SecondSignal = enuSignals.LongChangeOut Then
                '** draw red for short change in/long change out
                aoTriangle(0).Y = .Top + .Height \ 2 + nBaseLine
                aoTriangle(1).Y = .Top + .Height \ 2 + nBaseLine + nSize
                aoTriangle(2).Y = .Top + .Height \ 2 + nBaseLine
                oBrush.Color = Color.Red
                oGraphics.FillPolygon(oBrush, aoTriangle)
            End If
        End With

        oBrush.Dispose()
    End Sub

    Private Sub DrawChildBlockConnection(ByRef oBlock As ctlBlock, _
        ByRef oGraphics As Graphics, _
        ByRef oPen As Pen)
        '** Check to see if we need this based on ExistsInTree.
        '** The parent block for the current tree cannot move.
        If Not ValidChildConnection() Then
            Exit Sub
        End If

        With oBlock

            ' The ByRef pen is replaced and the caller receives the new one, so the caller owns
            ' and disposes it. moTree must be set, because its root ID is read below without a
            ' Nothing check.
            oPen = New Pen(Color.Black, 2)

            '** if we have a previous parent that means we are not at the top
            '** we also check the unique ID of the selected block against the
            '** parent block of the current tree. If we match these then you
            '** are NOT at the top. The top block does not have a previous
            '** parent.
            '** If we are at the top (i.e., have no parent but we are still
            '** moving) then we need to draw a different connector
            If Len(msLastParentBlockID) > 0 Or moTree.moBlock.UniqueID = oBlock.Name Then
                '** ALWAYS draw a connected line from the right of the origin
                '** block to the left of the destination.
                '** Remember the connect offset (Affects Vertical) and the offset 
                '** of the block (Affects Horizontal)
                '** Draw CONNECTOR FROM RIGHT OF SOURCE BLOCK
                DrawLineAndRectangle(oGraphics, _
                             oPen, _
                             .Left + .Width, _
                             .Top + .Height \ 2, _
                             .Left + .Width + mnSpacingX, _
                             .Top + .Height \ 2, _
                             .Left + .Width + mnSpacingX \ 2 - 5, _
                             .Top + .Height \ 2 - 5, _
                             ORIG_LINE_SPACING_Y, _
                             ORIG_LINE_SPACING_Y)
            Else
                '*** Draw Line to top of FIRST SERIES
                DrawLineAndRectangle(oGraphics, oPen, _
                            .Left + .Width, _
                            .Top + .Height \ 2, _
                            .Left + .Width + mnSpacingX \ 2, _
                            .Top + .Height \ 2, _
                            .Left + .Width + mnSpacingX \ 2 - 5, _
                            .Top + .Height \ 2 - 5, _
                            ORIG_LINE_SPACING_Y, _
                            ORIG_LINE_SPACING_Y)
                ' At the top of the tree the stub stops at the gap midpoint, where the marker is
                ' centred, and a tick rises mnSpacingY / 2 from there.
                oGraphics.DrawLine(oPen, _
                        .Left + .Width + mnSpacingX \ 2, _
                        .Top + .Height \ 2, _
                        .Left + .Width + mnSpacingX \ 2, _
                        .Top + .Height \ 2 - mnSpacingY \ 2)
            End If
        End With
    End Sub
    Private Sub DrawParentBlockConnection(ByRef oBlock As ctlBlock, _
        ByRef oGraphics As Graphics, _
        ByRef oPen As Pen)
        '** Check to see if we need this based on ExistsInTree.
        '** The parent block for the current tree cannot move.
        With oBlock

            ' Parent connectors are drawn only while no child block is targeted.
            If Len(msLastChildBlockID) = 0 Then
                If Not ValidParentConnection() Then
                    Exit Sub
                End If
                ' As with the child connector, the caller receives and must dispose this pen.
                oPen = New Pen(Color.Black, 2)

                '** this contains the X of the block then widens to the left to twice the original
                '** and down 10 point to be ORIG_ 10 points above the block
                If DetermineVerticalParent() = .Name Then
                    '** Determine if any connections already exist
                    Dim nNumConnections As Integer
                    Dim nX As Integer
                    Dim nXLine As Integer
                    Dim nYLine As Integer
                    Dim nYRect As Integer

                    ' GetNumConnections returns the input count minus one: 0 for a single input
                    ' and -1 for none. Both take the first layout.
                    nNumConnections = GetNumConnections(.Name)

                    If nNumConnections < 1 Then
                        nX = .Left
                        nXLine = .Left - mnSpacingX \ 2
                        nYLine = .Bottom - mnSpacingY + mnLineSpacingY \ 2
                        nYRect = .Bottom + mnSpacingY

                    Else
                        nX = .Left
                        nXLine = .Left
                        nYLine = .Bottom
                        nYRect = .Bottom + mnSpacingY

                    End If
                    If nNumConnections > 0 Then
                        ' Each further connection moves the attachment point right by
                        ' mnLineSpacingY - 2 plus a fixed 2, and down by mnLineSpacingY - 2. With
                        ' three connections and mnLineSpacingY 10 that is 18 px right and 16 px
                        ' down, so nYRect becomes Bottom + mnSpacingY + 16.
                        nX += ((nNumConnections - 1) * ((mnLineSpacingY - 2)) + 2)
                        nXLine += ((nNumConnections - 1) * ((mnLineSpacingY - 2)) + 2)
                        nYLine += ((nNumConnections - 1) * (mnLineSpacingY - 2))
                        nYRect += ((nNumConnections - 1) * (mnLineSpacingY - 2))
                    End If
                    ' The vertical line never starts below the block's bottom edge. In the example
                    ' above nYLine would be Bottom + 16 and is pulled back to Bottom.
                    If nYLine > .Bottom Then
                        nYLine = .Bottom
                    End If
                    If nNumConnections < 1 Then
                        ' The horizontal stub from the left edge is drawn only for the first
                        ' connection. Later ones start on the bottom edge.
                        oGraphics.DrawLine(oPen, nX, nYLine, nXLine, nYLine)
                    End If
                    DrawLineAndRectangle(oGraphics, _
                                oPen, _
                                nXLine, _
                                nYLine, _
                                nXLine, _
                                nYRect, _
                                nXLine - 5, _
                                nYRect, _
                                ORIG_LINE_SPACING_Y, _
                                ORIG_LINE_SPACING_Y)
                Else
                    ' The +5 stops the line at the right edge of the marker, which is centred
                    ' mnSpacingX / 2 left of the block.
                    DrawLineAndRectangle(oGraphics, oPen, _
                            .Left, _
                            .Top + .Height \ 2, _
                            .Left - mnSpacingX \ 2 + 5, _
                            .Top + .Height \ 2, _
                            .Left - mnSpacingX \ 2 - 5, _
                            .Top + .Height \ 2 - 5, _
                            ORIG_LINE_SPACING_Y, _
                            ORIG_LINE_SPACING_Y)
                End If

            End If
        End With
    End Sub
    ''' <summary>
    ''' The rectangle is a 10 x 10 marker (ORIG_LINE_SPACING_Y). The -5 offsets callers pass are
    ''' half of that size, so changing the constant moves markers off centre.
    ''' </summary>
    Private Sub DrawLineAndRectangle(ByRef oGraphics As Graphics, _
    ByRef oPen As Pen, _
    ByVal nLineX1 As Integer, _
    ByVal nLineY1 As Integer, _
    ByVal nLineX2 As Integer, _
    ByVal nLineY2 As Integer, _
    ByVal nRectX As Integer, _
    ByVal nRectY As Integer, _
    ByVal nRectWidth As Integer, _
    ByVal nRectHeight As Integer)

        '** Draw line
        oGraphics.DrawLine(oPen, nLineX1, nLineY1, nLineX2, nLineY2)

        '*** Draw rectange 
        oGraphics.DrawRectangle(oPen, _
               New Rectangle(nRectX, _
                   nRectY, _
                   nRectWidth, _
                   nRectHeight))

    End Sub
    ''' <summary>
    ''' With no block being moved (empty msBlockID), every connection is allowed.
    ''' </summary>
    Private Function ValidChildConnection() As Boolean
        '** check to see if this child/moving parent is actually one and the same
        If Len(msBlockID) > 0 Then
            ' CompareMethod.Text makes this match ignore case.
            If StrComp(msBlockID, msLastChildBlockID, CompareMethod.Text) = 0 Or _
                StrComp(msBlockID, msLastParentBlockID, CompareMethod.Text) = 0 Then
                '** If this is the one we are about to drop on, we do not need to care about its location
                Return False
            End If
            Dim asTreeColl As SortedList
            asTreeColl = moTree.GetTreeCollection()
            Dim oTree As CVotingTree
            ' SortedList.Item returns Nothing for a missing key, so msBlockID must be a key of the
            ' tree collection or the next line throws.
            oTree = asTreeColl.Item(msBlockID)

            '** if the block is a TRANSFORM (allowing single connection), then no child is allowed
            If oTree.maoTree.Length > 1 Then
                If ExistsInTree(oTree, msLastChildBlockID, True) Then
                    '** cannot move a child to the same tree
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    Private Function ValidParentConnection() As Boolean
        '** check to see if this parent and moving parent are one and the same
        If Len(msBlockID) > 0 Then
            If msBlockID = msLastParentBlockID Then
                '** if we are trying to put in front of self don't allow
                Return False
            End If
            Dim asTreeColl As SortedList
            asTreeColl = moTree.GetTreeCollection()
            Dim oTree As CVotingTree
            ' msBlockID must be a key of the tree collection here too.
            oTree = asTreeColl.Item(msBlockID)

            '** if the block is a TRANSFORM (allowing single connection), then no parent is allowed
            If oTree.maoTree.Length > 1 Then
                If ExistsInTree(oTree, msLastParentBlockID, True) Then
                    '** cannot move a parent in front of the same block
                    Return False
                End If
            End If
        End If

        Return True
    End Function


    Private Sub SetOffsets(ByVal oBlock As ctlBlock, _
        ByRef nPosX1 As Integer, _
        ByRef nPosX2 As Integer, _
        ByRef nPosY As Integer)

        Dim nOffsetX As Single
        Dim nOffsetY As Single

        nOffsetX = oBlock.ConnectOffsetX - oBlock.Width
        nOffsetY = oBlock.ConnectOffsetY
        ' nOffsetX is Single, so the half gap is rounded when stored in the Integer nPosX1, with a
        ' .5 going to the even value. Example: Width 100, ConnectOffsetX 140 and Left + Width 300
        ' give nOffsetX 40 and nPosX1 320. Level 0 or 1 gives nPosX2 = 300 + mnSpacingX, and
        ' deeper levels give 340. nPosY is the block's mid height plus ConnectOffsetY.
        nPosX1 = oBlock.Left + oBlock.Width + nOffsetX / 2
        If oBlock.Level < 2 Then
            nPosX2 = oBlock.Left + oBlock.Width + mnSpacingX
        Else
            nPosX2 = oBlock.Left + oBlock.Width + nOffsetX
        End If
        nPosY = oBlock.Top + oBlock.Height \ 2 + nOffsetY
    End Sub
    Private Function GetNumConnections(ByVal sUniqueID As String) As Integer
        Dim oTree As CVotingTree
        Dim asTreeColl As SortedList

        If moTree Is Nothing Then Return 0

        asTreeColl = moTree.GetTreeCollection()
        oTree = asTreeColl.Item(sUniqueID)

        If Not oTree Is Nothing Then
            ' An ID missing from the collection falls through and returns the Integer default 0,
            ' the same as having no tree.
            Return (oTree.maoTree.Length - 1)
        End If
    End Function

    Private Sub ResetMove()

        ' The outline is erased first because DrawReversibleRect reads mnX, mnY, mnOffsetX and
        ' mnOffsetY. Zeroing the offsets beforehand would invert a different rectangle and leave
        ' the old one on screen. msBlockID is not cleared here.
        If mbDrawRect Then DrawReversibleRect()

        msAddProgID = ""
        msStartChildBlockID = ""
        msStartParentBlockID = ""
        msLastParentBlockID = ""
        msLastChildBlockID = ""
        mnOffsetX = 0
        mnOffsetY = 0
        goMouse.Dragging = False
        goMouse.Reset()
        mbDrawRect = False
        mbDragging = False
    End Sub

    Private Sub DetermineInitialChildParentBlocks(ByRef sChildBlockID As String, _
    ByRef sParentBlockID As String)
        '** Determine if there is a block at position
        Dim nVertOffset As Integer
        Dim nHorizOffset As Integer

        nVertOffset = mnCurrentBlockHeight \ 2
        nHorizOffset = mnCurrentBlockWidth \ 2

        sChildBlockID = ""
        sParentBlockID = ""
        Dim oControl As Control
        Dim nLeft As Integer

        '** First check for vertical movement based on being within the x/y
        '** boundaries of the form. If there is no block to the right of the
        '** x then this can be a parent
        '** This used to be coded as a boolean to say there was nothing on 
        '** the left - no more and no less coded now in the result.
        For i As Integer = 0 To pnlFlowChart.Controls.Count - 1
            oControl = pnlFlowChart.Controls(i)

            If TypeOf oControl Is ctlBlock Then
                ' A block is in range when the outline's centre Y is within mnSpacingY / 2 of its
                ' top or bottom edge.
                If mnY - mnOffsetY + nVertOffset <= _
                    oControl.Bottom + mnSpacingY \ 2 And _
                    mnY - mnOffsetY + nVertOffset >= _
                    oControl.Top - mnSpacingY \ 2 Then
                    '** we are within range of the block
                    If oControl.Left + nHorizOffset > mnX Then
                        '** there is something to the right so this can only be
                        '** part of a greater hierarchy
                        nLeft = oControl.Left
                        ' Later matches in Controls order overwrite earlier ones, so the last
                        ' block whose half-width point is right of mnX wins.
                        sParentBlockID = oControl.Name
                    End If
                    If mnY - mnOffsetY + nVertOffset <= _
                        oControl.Bottom + mnSpacingY \ 2 And _
                        mnY - mnOffsetY + nVertOffset >= _
                        oControl.Top - mnSpacingY \ 2 Then
                        '** we are within range of the block
                        If oControl.Left + oControl.Width + mnSpacingX >= mnX - nHorizOffset And _
                            oControl.Left + oControl.Width < nLeft Then
                            ' nLeft is the Left of the last parent found so far, or 0 before any.
                            ' A child is picked only when its right edge is left of that parent,
                            ' so the order of Controls decides the result.
                            sChildBlockID = oControl.Name
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    Private Sub DetermineCurrentChildParentBlocks(ByRef sChildBlockID As String, _
    ByRef sParentBlockID As String)

        Dim nVertOffset As Integer
        Dim nHorizOffset As Integer

        nVertOffset = mnCurrentBlockHeight \ 2
        nHorizOffset = mnCurrentBlockWidth \ 2
        sChildBlockID = ""
        sParentBlockID = ""

        ' If the outline's centre is outside the panel, both IDs stay empty.
        If mnX - mnOffsetX + nHorizOffset <= pnlFlowChart.Left _
            Or mnX - mnOffsetX + nHorizOffset >= pnlFlowChart.Left + pnlFlowChart.Width _
            Or mnY - mnOffsetY + nVertOffset >= pnlFlowChart.Bottom _
            Or mnY - mnOffsetY + nVertOffset <= pnlFlowChart.Top Then
            Exit Sub
        End If
        Dim oControl As Control
        Dim nLeft As Integer

        '** First check for vertical movement based on being within the x/y
        '** boundaries of the form. If there is no block to the right of the
        '** x then this can be a parent
        '** This used to be coded as a boolean to say there was nothing on 
        '** the left - no more and no less coded now in the result.
        For i As Integer = 0 To pnlFlowChart.Controls.Count - 1
            oControl = pnlFlowChart.Controls(i)
            If TypeOf oControl Is ctlBlock Then
                If mnY - mnOffsetY + nVertOffset <= _
                        oControl.Bottom + mnSpacingY \ 2 And _
                        mnY - mnOffsetY + nVertOffset >= _
                    oControl.Top - mnSpacingY \ 2 Then
                    '** we are within range of the block
                    If oControl.Left + nHorizOffset >= mnX - mnOffsetX + nHorizOffset And _
                        oControl.Left - (mnSpacingX + nHorizOffset) <= mnX - mnOffsetX + nHorizOffset Then
                        '** there is something to the right so this can only be
                        '** part of a greater hierarchy
                        nLeft = oControl.Left
                        ' The parent is a block whose left edge lies at or right of the outline
                        ' centre, by at most mnSpacingX plus half a block width. With Left 300,
                        ' mnSpacingX 25 and width 100, the centre X may range from 225 to 300.
                        sParentBlockID = oControl.Name
                    End If

                    If mnY - mnOffsetY + nVertOffset <= _
                        oControl.Bottom + mnSpacingY \ 2 And _
                        mnY - mnOffsetY + nVertOffset >= _
                        oControl.Top - mnSpacingY \ 2 Then
                        '** we are within range of the block
                        If oControl.Left + oControl.Width + mnSpacingX + nHorizOffset >= mnX - mnOffsetX + nHorizOffset And _
                            oControl.Left + oControl.Width < nLeft Then
                            ' A child's right edge must lie left of the parent's Left, and the
                            ' outline centre may be at most mnSpacingX plus half a block width
                            ' past that edge.
                            sChildBlockID = oControl.Name
                        End If
                    End If

                End If
            End If
        Next
    End Sub

    Private Function DetermineFirstHorizontalParent() As String
        '** First check for horizontal movement - to the right of a block or 
        '** to the left of a block. This must be the leftmost (considering 
        '** the mid point??) after being linked with a previous parent
        Dim nVertOffset As Integer
        Dim nHorizOffset As Integer

        nVertOffset = mnCurrentBlockHeight \ 2
        nHorizOffset = mnCurrentBlockWidth \ 2
        Dim oControl As Control
        Dim sLeftVerticalParentID As String = ""
        Dim sRightVerticalParentID As String = ""
        Dim sPotentialBlockID As String = ""
        Dim nLeft As Integer
        Dim nLeftVert As Integer
        Dim nRightVert As Integer

        If mnX - mnOffsetX + nHorizOffset <= pnlFlowChart.Left Then
            Return ""
        End If

        For i As Integer = 0 To pnlFlowChart.Controls.Count - 1
            oControl = pnlFlowChart.Controls(i)
            If TypeOf oControl Is ctlBlock Then
                If mnY - mnOffsetY + nVertOffset <= _
                    oControl.Bottom + mnSpacingY \ 2 And _
                    mnY - mnOffsetY + nVertOffset >= _
                    oControl.Top - mnSpacingY \ 2 Then
                    ' Candidates start more than mnSpacingY / 2 to the right of the outline
                    ' centre.
                    If oControl.Left - (mnSpacingY \ 2) > mnX - mnOffsetX + nHorizOffset Then
                        If nLeft = 0 Then
                            nLeft = oControl.Left
                        End If
                        ' nLeft is set once, from the first candidate in Controls order, and never
                        ' updated. Any later candidate at or left of that Left replaces the
                        ' result, so the last one wins. A first candidate at Left 0 does not fix
                        ' nLeft.
                        If oControl.Left <= nLeft Then
                            sPotentialBlockID = oControl.Name
                        End If
                    End If
                End If
            End If
        Next
        If Len(sPotentialBlockID) > 0 Then
            '** if we are already hooked to a vertical parent, then we cannot go to the
            '** left of the parent. 
            sLeftVerticalParentID = GetLeftVerticalParent(nLeftVert)
            sRightVerticalParentID = GetRightVerticalParent(nRightVert)

            If Len(sLeftVerticalParentID) > 0 Or Len(sRightVerticalParentID) > 0 Then
                ' When a vertical parent exists, the candidate is dropped once the outline's left
                ' edge is mnSpacingX or more to the left of nLeft.
                If mnX - mnOffsetX <= (nLeft - mnSpacingX) Then
                    sPotentialBlockID = ""
                End If
            End If
        End If

        Return sPotentialBlockID
    End Function
    Private Function DetermineFinalHorizontalParent() As String

        '** First check for horizontal movement - to the right of a block or 
        '** to the left of a block. This must be the preceding block if
        '** a block is hooked to an existing multi-input block and a block
        '** added (the combine) directly after the multi-input block has been 
        '** selected but is to THE LEFT HOLDS TRUE for any other condition too
        Dim nVertOffset As Integer
        Dim nHorizOffset As Integer

        nVertOffset = mnCurrentBlockHeight \ 2
        nHorizOffset = mnCurrentBlockWidth \ 2
        Dim oControl As Control
        Dim sHorizontalLeftParentID As String = ""
        Dim sLeftVerticalParentID As String = ""
        Dim sRightVerticalParentID As String = ""
        Dim nCheckRight As Integer
        Dim nPotentialRight As Integer

        Dim nLeftVert As Integer
        Dim nRightVert As Integer

        If mnX - mnOffsetX + nHorizOffset >= pnlFlowChart.Left + pnlFlowChart.Width Then
            Return ""
        End If

        For i As Integer = 0 To pnlFlowChart.Controls.Count - 1
            oControl = pnlFlowChart.Controls(i)

            If TypeOf oControl Is ctlBlock Then
                If mnY - mnOffsetY + nVertOffset <= _
                    oControl.Bottom + mnSpacingY \ 2 And _
                    mnY - mnOffsetY + nVertOffset >= _
                    oControl.Top - mnSpacingY \ 2 Then
                    '** we are within the y of the block. Determine which block is to the
                    '** left of the current block continually updating the temp LEFT variable so
                    '** that it is set to the ORIG_LEFT of the rightmost previous block. The last
                    '** block will be the block to the direct left of the current block and will 
                    '** be the preceding block
                    If oControl.Left + oControl.Width > nCheckRight Then
                        nCheckRight = oControl.Left + oControl.Width
                        '** If the right/left of current block is to the right of the
                        '** currently processed block then the block becomes the current block
                        '** potential (based on first in Order and the last in the order to meet
                        '** the criteria)
                        If nCheckRight - nHorizOffset < mnX - mnOffsetX + nHorizOffset Then
                            sHorizontalLeftParentID = oControl.Name
                            nPotentialRight = oControl.Left + oControl.Width
                        End If
                    End If
                End If
            End If
        Next
        If Len(sHorizontalLeftParentID) > 0 Then
            '** if we are already hooked to a vertical parent, then we cannot go to the
            '** left of the parent. 
            sLeftVerticalParentID = GetLeftVerticalParent(nLeftVert)
            sRightVerticalParentID = GetRightVerticalParent(nRightVert)

            If Len(sLeftVerticalParentID) > 0 Or Len(sRightVerticalParentID) > 0 Then
                ' When a vertical parent exists, the result is dropped once the outline's left
                ' edge is mnSpacingX or more past the chosen block's right edge.
                If mnX - mnOffsetX >= (nPotentialRight + mnSpacingX) Then
                    sHorizontalLeftParentID = ""
                End If
            End If

        End If

        Return sHorizontalLeftParentID
    End Function

    Private Function DetermineVerticalParent() As String
        Dim nVertOffset As Integer
        Dim nHorizOffset As Integer

        nVertOffset = mnCurrentBlockHeight \ 2
        nHorizOffset = mnCurrentBlockWidth \ 2

        Dim nLeftPos As Integer
        Dim nRightPos As Integer

        Dim sHorizontalRightParentID As String = ""
        Dim sHorizontalLeftParentID As String = ""
        Dim sVerticalParentID As String = ""

        If mnX - mnOffsetX + nHorizOffset >= pnlFlowChart.Left + pnlFlowChart.Width _
            Or mnX - mnOffsetX + nHorizOffset <= pnlFlowChart.Left _
            Or mnY - mnOffsetY + nVertOffset >= pnlFlowChart.Bottom _
            Or mnY - mnOffsetY + nVertOffset <= pnlFlowChart.Top Then
            Return ""
        End If

        '** See if there is a vertical parent. If the closest vertical parent 
        '** is closer than the closest horizontal parent use the vertical parent
        sHorizontalLeftParentID = GetLeftVerticalParent(nLeftPos)
        sHorizontalRightParentID = GetRightVerticalParent(nRightPos)

        '*** check to see if the right and left are the same. Mainly for the original movement to the second level and
        ''' the second movement to the right.
        If sHorizontalLeftParentID = sHorizontalRightParentID Then
            Return sHorizontalLeftParentID
        End If

        '** Might want to keep the horizontal generic so we can use it for the horizontal block
        ''** if no left or left and not right HORIZONTAL disregard
        '*** if both then it is possible that both are LEFT of the block
        If Len(sHorizontalLeftParentID) > 0 And Len(sHorizontalRightParentID) = 0 Then
            '*** THIS PREVENTS BAD MOVES
            sVerticalParentID = sHorizontalLeftParentID
        ElseIf Len(sHorizontalLeftParentID) = 0 And (Len(sHorizontalRightParentID)) > 0 Then
            sVerticalParentID = sHorizontalRightParentID
        ElseIf mnX - mnOffsetX + nHorizOffset - nLeftPos < nRightPos - (mnX - mnOffsetX + nHorizOffset) Then
            sVerticalParentID = sHorizontalLeftParentID
        Else
            sVerticalParentID = sHorizontalRightParentID
        End If

        Return sVerticalParentID
    End Function

    ''' <summary>
    ''' nLeftPos is written only when a parent is found; otherwise the caller's value is kept.
    ''' moTree must be set.
    ''' </summary>
    Private Function GetLeftVerticalParent(ByRef nLeftPos As Integer) As String
        Dim nVertOffset As Integer
        Dim nHorizOffset As Integer

        nVertOffset = mnCurrentBlockHeight \ 2
        nHorizOffset = mnCurrentBlockWidth \ 2
        Dim oControl As Control
        Dim sHorizontalLeftParentID As String = ""
        Dim asTreeColl As SortedList
        Dim oTree As CVotingTree
        Dim nLeft As Integer

        asTreeColl = moTree.GetTreeCollection()

        '** check for any parent to the left. The FIRST parent to the left of the current block should
        '** be the closest. While the X physically MIGHT be to the right the CHRONOLOGICAL 
        '*** order should include the shortest one (checking for most recent based on the ORIGINA Z-ORDER)
        '** use the first one based on the 0 block as the parent. 
        For i As Integer = 0 To pnlFlowChart.Controls.Count - 1
            oControl = pnlFlowChart.Controls(i)
            If TypeOf oControl Is ctlBlock Then
                ' Candidates lie wholly above the outline centre, with no limit on how far, and
                ' their left edge less half a spacing is left of the centre.
                If mnY - mnOffsetY + nVertOffset > oControl.Bottom Then
                    If oControl.Left - mnSpacingX \ 2 < mnX - mnOffsetX + nHorizOffset Then
                        '*** Get tree collection
                        oTree = asTreeColl.Item(oControl.Name)
                        If oTree.moBlock.AcceptsMultipleConnections Then

                            If nLeft = 0 Then
                                nLeft = mnX - mnOffsetX + nHorizOffset - oControl.Left
                            End If
                            '** test for both being 0 this is the first one as it is sorted chronologically
                            If mnX - mnOffsetX + nHorizOffset - oControl.Left <= nLeft Then
                                sHorizontalLeftParentID = oControl.Name
                                ' The reported position is half a spacing left of the block, where
                                ' the vertical connector runs.
                                nLeftPos = oControl.Left - mnSpacingX \ 2
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Return sHorizontalLeftParentID
    End Function

End Class
