Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports AlbeTix

''' <summary>
''' A chart drawing: a signal placed on the chart together with the stops that exit it. Its
''' settings (exit execution, optimization measure, stops and their parameters, scale and tag) are
''' kept as one serialized blob, as the chart stores every drawing.
''' </summary>
Public Class CSignalWithStops
    Implements IOTGraph

    ''' <summary>
    ''' Draws a user-placed trade signal on a chart and, using the stops in its settings, the bar
    ''' and price where those stops would close it. Mouse handlers place the signal on the first
    ''' left click and then select it and drag it. Draw uses the current data to pick the signal's
    ''' bar, its direction and the first stop exit. The position, chart zone, exit settings and stop
    ''' tables go into one binary blob (GetSettings) and are read back in the same order
    ''' (SetSettings). Nothing is drawn and mouse input is ignored until Initialize supplies a
    ''' picture and after Terminate clears it.
    ''' </summary>
    Private moPicture As IOTPicture
    Private moGraphManager As IOTGraphManager
    Private moDP As IOTDP
    Private mnGraphScale As Integer
    Private mbSelected As Boolean
    Private mbDirty As Boolean
    Private moTag As Object
    Private mnExitExecution As CBlockStops.enumExitExecution
    Private mnOptimizeExitsBy As enuCalculationType
    Private mdsData As DataSet
    Private mdtStops As DataTable
    Private mdtParameters As DataTable
    Private mfX As Single
    Private mfY As Single
    Private mbPlaced As Boolean
    Private mbDragging As Boolean

    ''' <summary>How near (pixels) a click must come to the signal to take it.</summary>
    Private Const HIT_PIXELS As Single = 5

    ''' <summary>Takes over the stops edited in frmSignalWithStopsSettings.</summary>
    Friend Sub SetStopsData(ByVal dtStops As DataTable, ByVal dtParameters As DataTable, ByVal dsData As DataSet)
        ' The tables are kept as given, so later edits to them reach this drawing. Setting mbDirty
        ' is what makes DoSettings report a change.
        mdtStops = dtStops
        mdtParameters = dtParameters
        mdsData = dsData
        mbDirty = True
    End Sub

    Public Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As IOTDP) Implements IOTGraph.Initialize
        moPicture = oPicture
        moGraphManager = oGraphManager
        moDP = oDP
    End Sub

    Public Sub Terminate() Implements IOTGraph.Terminate
        ' With the picture cleared, the mouse, Delete and Refresh handlers test for Nothing and do
        ' nothing.
        moPicture = Nothing
        moGraphManager = Nothing
        moDP = Nothing
    End Sub

    Private Function ToDevX(ByVal fUserX As Single) As Single
        ' mfX and mfY are kept in user units, so the conversion is done again on each call and
        ' follows zooming and scrolling. mnGraphScale selects which chart zone's scale is used.
        Return moPicture.XUserToDev(fUserX, mnGraphScale)
    End Function

    Private Function ToDevY(ByVal fUserY As Single) As Single
        Return moPicture.YUserToDev(fUserY, mnGraphScale)
    End Function

    ''' <summary>The record of the signal's bar (its x is the bar's TBO), or -1.</summary>
    Private Function SignalRec(ByVal oDP As COTDPBase) As Integer
        Dim nRec As Integer
        ' Without COTDPBase data, or with no bars, there is no bar to place the signal on, so Draw
        ' stops.
        If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return -1
        ' BinarySearch relies on ArrTBO being in ascending order over the first NumRec entries. An
        ' exact match returns its index.
        nRec = Array.BinarySearch(oDP.ArrTBO, 0, oDP.NumRec, CInt(Math.Round(mfX)))
        ' When there is no exact match, Not gives the insertion point, and one less is the last
        ' bar before mfX. With ArrTBO {10, 20, 30}: mfX 25 returns -3, so 2 - 1 = 1, the bar at
        ' 20. mfX 5 gives -1, so the signal is not drawn. mfX 40 gives the last bar.
        If nRec < 0 Then nRec = (Not nRec) - 1
        Return nRec
    End Function

    ''' <summary>
    ''' Where the stops take the signal on nRec out: the earliest stop exit (its price, else the close there); -1 when no
    ''' stop exits before the last bar.
    ''' </summary>
    Private Function StopExit(ByVal oDP As COTDPBase, ByVal nRec As Integer, ByVal bLong As Boolean, ByRef fExitValue As Single) As Integer
        Dim nExitRec As Integer = -1
        Dim tExit As INSStops.TypeExitInfo
        ' The stops are rebuilt from the two tables each time, so edits to the tables show on the
        ' next Draw.
        For Each oStop As CStopBase In CBlockStops.CreateStops(mdtStops, mdtParameters, oDP)
            ' nExitBar is passed in as the earliest exit found so far, or the last bar if there is
            ' none yet.
            tExit = New INSStops.TypeExitInfo With {.nExitBar = If(nExitRec < 0, oDP.NumRec - 1, nExitRec)}
            oStop.CalculateExit(bLong, oDP, goIndiLib, nRec, oDP.Close(nRec), False, Nothing, Nothing, tExit)
            ' A stop is kept only when it signals an exit after the entry bar and strictly earlier
            ' than the best so far. On a tie the earlier stop in the list wins.
            If tExit.nSigExit <> 0 AndAlso tExit.nExitBar > nRec AndAlso (nExitRec < 0 OrElse tExit.nExitBar < nExitRec) Then
                nExitRec = tExit.nExitBar
                ' Profit level first, then loss level, then the close on the exit bar. A level of
                ' exactly 0 counts as not set. fExitValue is left untouched when no stop
                ' qualifies.
                fExitValue = If(tExit.fCurrentProfitLevel <> 0, tExit.fCurrentProfitLevel, If(tExit.fCurrentLossLevel <> 0, tExit.fCurrentLossLevel, oDP.Close(nExitRec)))
            End If
        Next
        Return nExitRec
    End Function

    ''' <summary>
    ''' The signal at its bar and price (long when placed at or below the bar's close), and, when a stop takes it out, a
    ''' line from its entry on the close to the exit with the exit's marker.
    ''' </summary>
    Public Sub Draw(ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer) Implements IOTGraph.Draw
        Dim oDP As COTDPBase = TryCast(moDP, COTDPBase)
        Dim nRec As Integer = SignalRec(oDP)
        Dim nExitRec As Integer
        Dim fExitValue As Single
        Dim bLong As Boolean
        ' nRec is already -1 when oDP is Nothing, so Close is never read on missing data.
        If Not mbPlaced OrElse moPicture Is Nothing OrElse nRec < 0 Then Exit Sub
        ' Example: a close of 50 with the signal at 48 or 50 gives a long signal; 51 gives a short
        ' one.
        bLong = mfY <= oDP.Close(nRec)
        moPicture.LineWidth = CShort(If(mbSelected, 2, 1))
        moPicture.DrawSignal(If(bLong, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort), ToDevX(mfX), ToDevY(mfY))
        nExitRec = StopExit(oDP, nRec, bLong, fExitValue)
        If nExitRec < 0 Then Exit Sub
        ' The trade line starts at the entry bar's close, not at the clicked price mfY.
        moPicture.Line(0, ToDevX(mfX), ToDevY(oDP.Close(nRec)), ToDevX(oDP.ArrTBO(nExitRec)), ToDevY(fExitValue), &HFF)
        moPicture.DrawSignal(enuSignals.enuSignalsExit, ToDevX(oDP.ArrTBO(nExitRec)), ToDevY(fExitValue))
    End Sub

    ''' <summary>True when the device point (fX, fY) is within HIT_PIXELS of the signal.</summary>
    Private Function Hit(ByVal fX As Single, ByVal fY As Single) As Boolean
        ' The absolute value and the 0.0001 floor keep the tolerance from becoming zero or
        ' negative. Example: OnePixelSizeX of 0.5 allows a distance of 2.5 on x.
        Dim fPixelX As Single = Math.Max(Math.Abs(moPicture.OnePixelSizeX), 0.0001!)
        Dim fPixelY As Single = Math.Max(Math.Abs(moPicture.OnePixelSizeY), 0.0001!)
        Return mbPlaced AndAlso Math.Abs(fX - ToDevX(mfX)) <= HIT_PIXELS * fPixelX AndAlso Math.Abs(fY - ToDevY(mfY)) <= HIT_PIXELS * fPixelY
    End Function

    ''' <summary>The first left click places the signal; later a click on it selects it and starts moving it.</summary>
    Public Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseDown
        ' Only the left button bit counts, so other buttons pressed with it don't prevent placing
        ' or selecting.
        If (nButton And enuMouseButtons.enuLeftButton) = 0 OrElse moPicture Is Nothing Then Return False
        If Not mbPlaced Then
            ' The device point is converted to user units before it is stored. Move marks the
            ' drawing dirty.
            Move(moPicture.XDevToUser(fX, mnGraphScale), moPicture.YDevToUser(fY, mnGraphScale), 0, 0)
            mbPlaced = True
            mbSelected = True
            Return True
        End If
        ' A click away from the signal deselects it. The drag starts only on a hit.
        mbSelected = Hit(fX, fY)
        mbDragging = mbSelected
        If mbSelected Then moPicture.GraphSelChange(Me)
        Return mbSelected
    End Function

    Public Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseMove
        ' Without a drag started by a hit in MouseDown, movement is ignored. Each move stores the
        ' new position and marks the drawing dirty.
        If Not mbDragging OrElse moPicture Is Nothing Then Return False
        Move(moPicture.XDevToUser(fX, mnGraphScale), moPicture.YDevToUser(fY, mnGraphScale), 0, 0)
        Return True
    End Function

    Public Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseUp
        If Not mbDragging Then Return False
        ' GraphChange is raised once per drag, on release. MouseUp returns True only when a drag
        ' was in progress.
        mbDragging = False
        If moPicture IsNot Nothing Then moPicture.GraphChange(Me)
        Return True
    End Function

    Public Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean Implements IOTGraph.MouseScroll
        Return False
    End Function

    ''' <summary>A double click on the signal opens its settings.</summary>
    Public Function DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.DblClick
        If moPicture Is Nothing OrElse Not Hit(fX, fY) Then Return False
        DoSettings(Nothing)
        Return True
    End Function

    Public Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraph.KeyDown
        Return False
    End Function

    ''' <summary>True (delete it) when the point is on the signal.</summary>
    Public Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.Delete
        Return moPicture IsNot Nothing AndAlso Hit(fX, fY)
    End Function

    ''' <summary>Opens the settings dialog of the signal and its stops.</summary>
    Public Function DoSettings(ByVal oParent As Object) As Boolean Implements IOTGraph.DoSettings
        Dim oForm As New frmSignalWithStopsSettings
        ' The form gets this object so that it can hand edited tables back through SetStopsData.
        oForm.Initialize(Me, moPicture, mnExitExecution, mnOptimizeExitsBy, mdtStops, mdtParameters, mdsData)
        oForm.ShowDialog()
        ' The exit settings are read back however the dialog was closed. Changing only them does
        ' not set mbDirty.
        oForm.GetValues(mnExitExecution, mnOptimizeExitsBy)
        oForm.Dispose()
        ' True when stops were handed back or the signal was moved since it was last loaded.
        Return mbDirty
    End Function

    Public Sub Refresh() Implements IOTGraph.Refresh
        If moPicture IsNot Nothing Then moPicture.Refresh()
    End Sub

    Public Function IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fYy As Single) As Boolean Implements IOTGraph.IsOutdated
        ' The signal counts as outdated once its x is left of fX1.
        Return mfX < fX1
    End Function

    Public Function GetProperties(ByVal nPropId As Short) As Object Implements IOTGraph.GetProperties
        ' The chart zone is the only property supported; it is the same value as GraphScale.
        If nPropId = enuGraphProp.enuGraphPropChartZone Then Return mnGraphScale
        Return Nothing
    End Function

    Public Sub SetProperties(ByVal nPropId As Short, ByVal oValue As Object) Implements IOTGraph.SetProperties
        If nPropId = enuGraphProp.enuGraphPropChartZone Then mnGraphScale = CInt(oValue)
    End Sub

    Public ReadOnly Property Type() As enuGraphType Implements IOTGraph.Type
        Get
            Return enuGraphType.enuSignal
        End Get
    End Property

    Public Property GraphScale() As Integer Implements IOTGraph.GraphScale
        Get
            Return mnGraphScale
        End Get
        Set(ByVal Value As Integer)
            mnGraphScale = Value
        End Set
    End Property

    Public ReadOnly Property Dirty() As Boolean Implements IOTGraph.Dirty
        Get
            Return mbDirty
        End Get
    End Property

    Public Property Selected() As Boolean Implements IOTGraph.Selected
        Get
            Return mbSelected
        End Get
        Set(ByVal Value As Boolean)
            mbSelected = Value
        End Set
    End Property

    Public Property DataObject() As IOTDP Implements IOTGraph.DataObject
        Get
            Return moDP
        End Get
        Set(ByVal Value As IOTDP)
            moDP = Value
        End Set
    End Property

    Public ReadOnly Property PictureObject() As IOTPicture Implements IOTGraph.PictureObject
        Get
            Return moPicture
        End Get
    End Property

    ''' <summary>The settings blob: position, scale, exit settings and the stop tables.</summary>
    Public Function GetSettings() As Object Implements IOTGraph.GetSettings
        Dim oStream As New MemoryStream
        ' The slot order here is the contract with SetSettings. Enums are stored as Integer, and
        ' mdsData is not stored.
        Dim oData As Object() = {mfX, mfY, mnGraphScale, CInt(mnExitExecution), CInt(mnOptimizeExitsBy), mdtStops, mdtParameters}
        Call New BinaryFormatter().Serialize(oStream, oData)
        Return oStream.ToArray()
    End Function

    Public Sub SetSettings(ByVal oValue As Object) Implements IOTGraph.SetSettings
        Dim oData As Object()
        ' A Nothing blob leaves the current state as it is.
        If oValue Is Nothing Then Exit Sub
        oData = CType(New BinaryFormatter().Deserialize(New MemoryStream(CType(oValue, Byte()))), Object())
        mfX = CSng(oData(0))
        mfY = CSng(oData(1))
        mnGraphScale = CInt(oData(2))
        mnExitExecution = CType(oData(3), CBlockStops.enumExitExecution)
        mnOptimizeExitsBy = CType(oData(4), enuCalculationType)
        mdtStops = CType(oData(5), DataTable)
        mdtParameters = CType(oData(6), DataTable)
        ' A loaded signal is treated as already placed, so the first click selects it instead of
        ' moving it. It starts out not dirty.
        mbPlaced = True
        mbDirty = False
    End Sub

    Public ReadOnly Property IsEmpty() As Boolean Implements IOTGraph.IsEmpty
        Get
            ' Empty until a stop table arrives through SetStopsData or SetSettings.
            Return mdtStops Is Nothing
        End Get
    End Property

    Public Function GetTag() As Object Implements IOTGraph.GetTag
        Return moTag
    End Function

    Public Sub SetTag(ByVal oValue As Object) Implements IOTGraph.SetTag
        moTag = oValue
    End Sub

    Public ReadOnly Property Name() As String Implements IOTGraph.Name
        Get
            Return TL("Signal with stops")
        End Get
    End Property

    Public Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTGraph.Move
        ' Only the point is used: a signal has no size, so fWidth and fHeight are ignored.
        mfX = fX
        mfY = fY
        mbDirty = True
    End Sub

End Class
