' Draws a trade plan on the price plot as labelled, arrow-shaped "chevrons" at the left edge of
' the price scale, and draws the plan's stop conditions as plotted lines. It also turns clicks and
' drags on those chevrons into calls on the trade plan manager. Draw asks ITradePlanManager for
' the plan state and rebuilds matTradingChevron through InitializeChevrons (trading chevrons
' first, then fulcrum chevrons). It then merges chevrons whose prices collide, draws each chevron
' into its own picture buffer, and plots the conditions into a separate stops buffer that
' DrawBuffers later paints. Left MouseDown marks the chevron under the cursor, MouseMove snaps its
' price to the tick size and sends Adjust* calls, and MouseUp sends the final Replace* call or
' performs the chevron's click action. matTradingChevron and mtState persist between calls, and
' the mouse handlers do nothing until a Draw has completed.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTCore2008
Imports OTBrokerageUtility2008
Imports OTUtility2008

''' <summary>
''' Plays two roles: it is a graph hosted by the chart (the CGraphBase overrides), and it is an
''' IOTGraphManager for the child graphs it keeps in mcolGraphs and redraws at the end of
''' DrawStopsIntoBuffers.
''' </summary>
Public Class CTradePlanPlotManager
    Inherits CGraphBase
    Implements IOTGraphManager
    Implements IDisposable

    ''' <summary>
    ''' Besides naming a height, this constant is compared with moOTUtility.Mode in Draw and
    ''' ChevronAreaWidth; when the two are equal, both methods stop before doing any work.
    ''' </summary>
    Private Const MIN_CHEVRON_HEIGHT As Integer = 10
    ''' <summary>
    ''' Point size set on the private font clone that TextWidth and TextHeight measure with, so
    ''' every chevron dimension scales with this value.
    ''' </summary>
    Private Const FONT_SIZE As Integer = 6
    ''' <summary>
    ''' Number of vertices in a chevron polygon. SetPolygon sizes afX and afY to indices 0 to
    ''' CHEVRON_POINTS - 1, and Polygon is passed this count.
    ''' </summary>
    Private Const CHEVRON_POINTS As Integer = 5
    Private Const ETO_CLIPPED As Integer = &H4

    ''' <summary>
    ''' The underlying values matter: enuInitial is 0 and enuChevron is 1, and
    ''' InitializeTradingChevrons uses these values directly as matTradingChevron indices, so the
    ''' first two members must keep their order.
    ''' </summary>
    Private Enum enuChevronTypes
        enuInitial
        enuChevron
        enuOrder
        enuVirtual
        enuPosition
        enuFulcrum
    End Enum

    ''' <summary>
    ''' Source of every plan state, plan object and order or stop change. Most user actions show a
    ''' broker message when this reference is Nothing.
    ''' </summary>
    Private moTradePlanManager As ITradePlanManager
    Private moDataManager As IDataManager
    Private moGraphManager As IOTGraphManager
    Private moPlot As CSystemPlotExBase
    Private moPicture As IOTPicture
    Private WithEvents moChevronMenu As CContextMenu
    Private moTemplate As Object
    Private moDP As COTDPBase
    ''' <summary>
    ''' Holds the price plot chart zone value. It serves as the index into moPicture.UserScales
    ''' whenever the scale origin, height or area tests of the price plot are needed.
    ''' </summary>
    Private sud As Integer = enuPCDChartZone.enuChartZonePricePlot
    Private Const NoFill As Short = enuDrawingTools.NoFill
    Private moOTUtility As IOTUtility
    Private mnColorBackground As Integer
    ''' <summary>
    ''' One record per plan step, filled by SetStepInfo with the step's start bar, its x position
    ''' and whether its marker was drawn. DrawTradingChevron reads it to draw the leader line from a
    ''' step marker to a chevron.
    ''' </summary>
    Private matStepRecord() As TypeStepRecord
    ''' <summary>
    ''' Slot 0 is the initial, close or "T" chevron, and slot 1 is the main order or position
    ''' chevron. A child order, one slot per condition and one or two slots per fulcrum are appended
    ''' after them. Each slot owns a picture buffer handle, so shrinking the array without
    ''' destroying those buffers would lose the handles.
    ''' </summary>
    Private matTradingChevron() As TypeTradingChevron
    ''' <summary>
    ''' Persists across redraws: the order and stop levels currently being dragged, the clicked and
    ''' hovered chevron indexes (-1 for none), and edit mode. fOrderLevel is passed to every
    ''' TradePlanState query.
    ''' </summary>
    Private mtState As TypeState
    ''' <summary>
    ''' Set by a left MouseDown that lands on a price-based chevron and cleared by MouseUp. While it
    ''' is True, MouseMove drags the marked chevron.
    ''' </summary>
    Private mbMovingTradingChevron As Boolean
    ''' <summary>
    ''' True only once MouseMove has moved a chevron that is neither a position chevron nor a
    ''' fulcrum. MouseUp uses it to choose between committing a drag and running the chevron's click
    ''' action.
    ''' </summary>
    Private mbDragging As Boolean
    ''' <summary>
    ''' Extra device-unit margin that ClipTradingChevron keeps free at the top edge
    ''' (mnMaxHeightBottom does the same at the bottom edge), so that stacked, clipped groups stay
    ''' inside the plot. It grows to 3 pixels per stacked member and is reset to 0 after each Draw
    ''' or ChevronAreaWidth.
    ''' </summary>
    Private mnMaxHeightTop As Integer
    Private mnMaxHeightBottom As Integer
    ''' <summary>
    ''' Text height used by ClipTradingChevron as the chevron height. SetPolygon stores the height
    ''' with 2 pixels of padding, and SetTradingChevron stores it without padding, so its value
    ''' depends on which of them ran last.
    ''' </summary>
    Private mnHeight As Integer
    ''' <summary>
    ''' Chevron body width, "ABC" plus 4 pixels, set by SetPolygon. DrawChevronsIntoBuffers shifts
    ''' each stacked chevron right by mnWidth times its repeat count.
    ''' </summary>
    Private mnWidth As Integer
    Private mnChevronWidth As Integer
    ''' <summary>
    ''' Count of non-price conditions. It reserves rows at the bottom of the plot in
    ''' ClipTradingChevron and CheckPriceInRange. CalcNonPriceConditions only adds to it, so
    ''' DrawNonPriceStops and ChevronAreaWidth must reset it to 0 after each pass.
    ''' </summary>
    Private mnNonPriceConditions As Integer
    Private msFormat As String
    ''' <summary>
    ''' Device units per screen pixel in x (mfOnePixelSizeY covers y). All pixel offsets in this
    ''' class are multiplied by these values, which are copied from moPicture in InitializeChevrons.
    ''' </summary>
    Private mfOnePixelSizeX As Single
    Private mfOnePixelSizeY As Single
    ''' <summary>
    ''' Private clone of the chart's graph font, resized to FONT_SIZE. TextWidth and TextHeight
    ''' measure with it, so it must be set before any layout runs.
    ''' </summary>
    Private moFont As stdole.IFont
    Private mbScaleAtLeft As Boolean
    Private mbSelected As Boolean
    Private mnChartZone As enuPCDChartZone
    ''' <summary>
    ''' Last bar record, filled by GetLastBarInfo in Draw. DrawStopsIntoBuffers uses it as the end
    ''' bar for conditions of a plan that is not completed.
    ''' </summary>
    Private mnEndRec As Integer
    ''' <summary>
    ''' Picture buffer handle for the plotted stop conditions; 0 means no buffer exists yet.
    ''' </summary>
    Private mnStopsBuffer As Integer
    ''' <summary>
    ''' Child graphs keyed by the integer tag that AddGraph assigns from mnGraphKey.
    ''' </summary>
    Private mcolGraphs As SortedList
    Private mnGraphKey As Integer
    ''' <summary>
    ''' False until Draw completes, and cleared again by Terminate. All three mouse overrides return
    ''' False at once while it is False, because the chevron arrays are not built yet.
    ''' </summary>
    Private mbDrawn As Boolean
    ''' <summary>
    ''' Blocks a nested Draw while one is running. It is cleared in a Finally block, so an exception
    ''' or early exit cannot leave drawing disabled.
    ''' </summary>
    Private mbIsReentrant As Boolean

    ''' <summary>
    ''' Only stores collaborators. The picture and data provider arrive later through Initialize, so
    ''' drawing and hit testing do nothing until then.
    ''' </summary>
    Friend Sub New(oTradePlanManager As ITradePlanManager, oDataManager As IDataManager, oOTUtility As IOTUtility)

        moTradePlanManager = oTradePlanManager
        moDataManager = oDataManager
        moOTUtility = oOTUtility
        moChevronMenu = New CContextMenu()
        mcolGraphs = New SortedList(32)

        mbSelected = False

    End Sub

    ''' <summary>
    ''' Drops references only; picture buffers and child graphs are released by Terminate, which
    ''' must run first if they exist.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        moTradePlanManager = Nothing
        moDataManager = Nothing
        moOTUtility = Nothing
        mcolGraphs = Nothing
        moChevronMenu = Nothing
        GC.SuppressFinalize(Me)
    End Sub

#Region " I_OTGraphManager Implementation "

    ''' <summary>
    ''' The tag is assigned before the Add call because the SortedList key is read back from the
    ''' graph. Keys stay unique until DeleteGraph(Nothing) or Terminate resets the counter to 0. The
    ''' child shares this manager's picture and data provider, so graphs should be added after
    ''' Initialize.
    ''' </summary>
    Private Sub IOTGraphManager_AddGraph(oGraph As IOTGraph, nChartZone As enuPCDChartZone) Implements IOTGraphManager.AddGraph

        oGraph.SetTag(mnGraphKey)
        mnGraphKey += 1
        mcolGraphs.Add(oGraph.GetTag(), oGraph)
        oGraph.GraphScale = nChartZone
        oGraph.Initialize(moPicture, Me, moDP)

    End Sub

    ''' <summary>
    ''' Passing Nothing terminates and removes every child and restarts the tag counter. Otherwise
    ''' only the given graph is terminated and removed, by its tag.
    ''' </summary>
    Private Sub IOTGraphManager_DeleteGraph(ByRef oGraph As Object) Implements IOTGraphManager.DeleteGraph

        Dim oChildGraph As IOTGraph

        If oGraph Is Nothing Then
            For Each oChildGraph In mcolGraphs.Values
                oChildGraph.Terminate()
            Next oChildGraph
            mcolGraphs = New SortedList()
            mnGraphKey = 0
        Else
            oChildGraph = DirectCast(oGraph, IOTGraph)
            oChildGraph.Terminate()
            mcolGraphs.Remove(oChildGraph.GetTag)
        End If
    End Sub

    Private ReadOnly Property OTPicture() As IOTPicture Implements IOTGraphManager.OTPicture
        Get
            OTPicture = moPicture
        End Get
    End Property

    ''' <summary>
    ''' DrawStopsIntoBuffers gets its system plot from moGraphManager, the manager passed to
    ''' Initialize, so this class does not depend on this method.
    ''' </summary>
    Private Function IOTGraphManager_CreateSystemPlot(ByVal oDP As IOTDP, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sCaption As String, ByVal sName As String, ByVal nPlotType As enuPlotType, ByVal sProgId As String, ByVal oChild As Object) As IOTSystemPlotEx Implements IOTGraphManager.CreateSystemPlot

        Throw (New NotImplementedException("IOTGraphManager_CreateSystemPlot: not implemented."))

    End Function

    Private Sub IOTGraphManager_DeleteSystemPlot(ByVal oSystemPlot As IOTSystemPlotEx) Implements IOTGraphManager.DeleteSystemPlot

        Throw (New NotImplementedException("IOTGraphManager_DeleteSystemPlot: not implemented."))

    End Sub

    Private Property IOTGraphManager_GraphMode() As enuPCDGraphMode Implements IOTGraphManager.GraphMode
        Get
            Throw (New NotImplementedException("IOTGraphManager_GraphMode: not implemented."))
        End Get
        Set(ByVal Value As enuPCDGraphMode)
            Throw (New NotImplementedException("IOTGraphManager_GraphMode: not implemented."))
        End Set
    End Property

    Private ReadOnly Property IOTGraphManager_SelectedGraph() As IOTGraph Implements IOTGraphManager.SelectedGraph
        Get
            Throw (New NotImplementedException("IOTGraphManager_SelectedGraph: not implemented."))
        End Get
    End Property

    ''' <summary>
    ''' These interface mouse members return the default False; the chart's mouse work for this
    ''' object runs through the CGraphBase overrides further down.
    ''' </summary>
    Private Function IOTGraphManager_DoubleClick(fX As Single, fY As Single) As Boolean Implements IOTGraphManager.DoubleClick

    End Function

    Private Function IOTGraphManager_KeyDown(nKeyCode As Short, nShift As enuKeyMasks) As Boolean Implements IOTGraphManager.KeyDown

    End Function

    Private Function IOTGraphManager_MouseDown(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single) As Boolean Implements IOTGraphManager.MouseDown

    End Function

    Private Function IOTGraphManager_MouseMove(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single) As Boolean Implements IOTGraphManager.MouseMove

    End Function

    Private Function IOTGraphManager_MouseUp(nButton As enuMouseButtons, nShift As enuKeyMasks, fX As Single, fY As Single) As Boolean Implements IOTGraphManager.MouseUp

    End Function

#End Region

#Region " CGraphBase Implementation "

    ''' <summary>
    ''' Stores the picture, the parent graph manager and the data provider; layout is deferred to
    ''' Draw. A Nothing data provider leaves the object empty (see IsEmpty).
    ''' </summary>
    Public Overrides Sub Initialize(oPicture As IOTPicture, oGraphManager As IOTGraphManager, oDP As COTDPBase)

        Dim sNativeInfo As String = String.Empty

        Try
            moPicture = oPicture
            moGraphManager = oGraphManager
            moDP = oDP

            If moDP Is Nothing Then
                Exit Sub
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' Reached only when FilterNativeException accepts the exception. The filter fills
            ' sNativeInfo, which is appended to the logged stack trace, and any exception it
            ' rejects propagates to the caller. Every method here uses the same pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the object to its pre-Initialize state: buffers destroyed, references cleared, and
    ''' child graphs terminated and removed.
    ''' </summary>
    Public Overrides Sub Terminate()

        Dim sNativeInfo As String = String.Empty
        Dim oGraph As CGraphBase

        Try
            ' Runs first because DestroyBuffers needs moPicture. Clearing the picture reference
            ' before this call would leave the buffers undestroyed.
            DestroyBuffers()
            mbDrawn = False
            moDP = Nothing
            moPicture = Nothing
            moGraphManager = Nothing
            moPlot = Nothing
            moTemplate = Nothing

            ' The loop variable is CGraphBase, so each child added through AddGraph must also
            ' derive from CGraphBase, or the implicit cast fails inside the loop.
            For Each oGraph In mcolGraphs.Values
                oGraph.Terminate()
            Next oGraph

            mcolGraphs.Clear()
            mnGraphKey = 0

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reports "TradePlanPlotManager: " followed by the symbol, or the bare prefix when no data
    ''' provider is set.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Dim sName As String = "TradePlanPlotManager: "
                If moDP Is Nothing = False Then
                    ' Like the other casts in this class, this assumes the data provider is a
                    ' CNSDPBase. Any other type raises InvalidCastException.
                    sName &= DirectCast(moDP, CNSDPBase).Symbol
                End If

                Return sName

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Only the chart zone property is supported. Any other ID throws, the exception is logged if
    ''' the filter accepts it, and the function then returns Nothing.
    ''' </summary>
    Public Overrides Function GetProperties(nPropID As Short) As Object

        Dim sNativeInfo As String = String.Empty

        Try
            Select Case CType(nPropID, enuGraphProp)
                Case enuGraphProp.ChartZone
                    Return mnChartZone
                Case Else
                    Throw New ApplicationException("Invalid signal property: " & CType(nPropID, enuGraphProp).ToString)
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Mirrors GetProperties: the chart zone is stored for later reads, and any other ID throws.
    ''' </summary>
    Public Overrides Sub SetProperties(nPropID As Short, Value As Object)

        Dim sNativeInfo As String = String.Empty

        Try
            Select Case CType(nPropID, enuGraphProp)
                Case enuGraphProp.ChartZone
                    mnChartZone = CType(Value, enuPCDChartZone)

                Case Else
                    Throw New ApplicationException("Invalid signal property: " & CType(nPropID, enuGraphProp).ToString)
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Always reports 0 and ignores assignments; AddGraph sets GraphScale on children, not on this
    ''' object.
    ''' </summary>
    Public Overrides Property GraphScale() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return 0

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(Value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing whatever SetTag was given, because SetTag stores nothing.
    ''' </summary>
    Public Overrides Function GetTag() As Object

        Dim sNativeInfo As String = String.Empty

        Try
            Return Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub SetTag(oTag As Object)

        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reports the enuGraphType member whose value is 0.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As enuGraphType

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return CType(0, enuGraphType)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property


    ''' <summary>
    ''' Also written by the three mouse overrides, which store their hit-test result in mbSelected.
    ''' </summary>
    Public Overrides Property Selected() As Boolean

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return mbSelected

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)

            mbSelected = Value
        End Set
    End Property

    ''' <summary>
    ''' No settings are persisted: GetSettings returns Nothing and SetSettings ignores its input.
    ''' </summary>
    Public Overrides Function GetSettings() As Byte()

        Dim sNativeInfo As String = String.Empty

        Try
            Return Nothing

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub SetSettings(oSettings() As Byte)

        Dim sNativeInfo As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' True until Initialize supplies a data provider, and again after Terminate.
    ''' </summary>
    Public Overrides ReadOnly Property IsEmpty() As Boolean

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Return moDP Is Nothing

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Rebuilds everything on each call: it queries the plan state, destroys the old buffers, lays
    ''' out and draws the chevrons, then plots the stop conditions and child graphs. The parameters
    ''' are passed only to DrawStopsIntoBuffers.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim dtBarDate As Date
        Dim dBarOpeningPrice As Double

        Try
            If moPicture Is Nothing Then
                Exit Sub
            End If

            ' An empty series, a missing picture or a missing plan manager leaves the previous
            ' buffers and mbDrawn unchanged.
            If moDP Is Nothing OrElse DirectCast(moDP, CNSDPBase).NumRec <= 0 Then Exit Sub
            If moTradePlanManager Is Nothing Then Exit Sub
            If Me.mbIsReentrant = True Then Exit Sub

            Try
                ' Set inside the inner Try, so the Finally also clears it when the next line exits
                ' early.
                mbIsReentrant = True
                If moOTUtility.Mode = MIN_CHEVRON_HEIGHT Then Exit Sub

                ' Get the date and close for the current bar.
                moDataManager.GetLastBarInfo(DirectCast(moDP, CNSDPBase), mnEndRec, dtBarDate, dBarOpeningPrice)

                ' The template is late-bound; SetStepInfo, DrawPrice and DrawStopsIntoBuffers read
                ' display settings and the chevron font from it.
                moTemplate = DirectCast(moPicture, INSChart).Template
                ' Cloning lets FONT_SIZE be applied without changing the font the chart itself
                ' uses.
                Call DirectCast(moPicture.GetGraphFont, stdole.IFont).Clone(moFont)
                moFont.Size = FONT_SIZE

                ' Plan state is evaluated at mtState.fOrderLevel, so a level dragged earlier keeps
                ' affecting the state shown.
                Dim tStateInfo As ITradePlan.TypeTradePlanState = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel)

                ' Must precede InitializeChevrons, which shrinks matTradingChevron to two slots;
                ' buffer handles in the dropped slots would otherwise be lost without being
                ' destroyed.
                DestroyBuffers()
                InitializeChevrons(tStateInfo)
                ' Chevrons are drawn before the stops because the stop and overlap layout reads
                ' margins and non-price counts produced during chevron layout.
                DrawChevronsIntoBuffers(tStateInfo)
                DrawStopsIntoBuffers(fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)

                ' Margins accumulated during this pass are cleared so the next layout starts from
                ' zero rather than growing on every redraw.
                mnMaxHeightTop = 0
                mnMaxHeightBottom = 0
                mbDrawn = True
            Finally
                mbIsReentrant = False
            End Try

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Tracks hover and, during a left-button drag, moves the marked chevron to the cursor's price
    ''' and tells the plan manager at once. The return value reports whether the cursor is over a
    ''' chevron or a drag is in progress.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim bIsLocal As Boolean
        Dim fTempX, fTempPrice As Single
        Dim nClickedType As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If mbDrawn = False Then
                Return False
            End If

            ' Plain Or evaluates both hit tests. The first one, with bUpdate False, writes the
            ' hovered index into mtState.nMouseOver, which is 0 when nothing is hit, and
            ' DrawChevronsIntoBuffers draws a price box for that index.
            mbSelected = WithinTradingChevron(fX, fY, False, mtState.nMouseOver, bIsLocal) Or WithinNonPriceStop(fX, fY) Or mbMovingTradingChevron

            If mbSelected Or mbMovingTradingChevron Then
                If mbMovingTradingChevron Then
                    If nButton = enuMouseButtons.leftButton Then
                        ' The chevron may not be marked yet when the drag began outside it. In
                        ' that case a hit test with update marks whatever chevron lies under the
                        ' cursor now.
                        nClickedType = GetClicked()
                        If nClickedType < 0 Then
                            WithinTradingChevron(fX, fY, True, mtState.nMouseOver, bIsLocal)
                            nClickedType = GetClicked()

                        End If
                        ' With no chevron marked, the function returns the default False and
                        ' mbDragging stays unchanged.
                        If nClickedType < 0 Then Exit Function
                        ' Once the plan has been applied, don't allow chevrons to drag:
                        If matTradingChevron(nClickedType).nType = enuChevronTypes.enuPosition And PlanExists() Then
                            nClickedType = -1
                        End If

                        If nClickedType >= 0 Then
                            ' Converts the cursor y to a price on the AgY scale and rounds it to
                            ' the symbol's tick size, so the dragged level always falls on a valid
                            ' price.
                            CScaling.ConvertCoordinates(moPicture.UserScales(enuUserScales.UserScaleAgY), False, fX, fY, fTempX, fTempPrice)
                            matTradingChevron(nClickedType).fCurrentPrice = CSng(COrderUtils.RoundPrice(fTempPrice, DirectCast(moDP, CNSDPBase).TickSize))
                            mtState.nClicked = nClickedType
                            ' Stop conditions that are not virtual were given the enuOrder type,
                            ' so they take this order path. The ElseIf covers the two reserved
                            ' slots when they hold other types, and the last branch covers
                            ' price-based virtual stops.
                            If matTradingChevron(nClickedType).nType = enuChevronTypes.enuOrder Or matTradingChevron(nClickedType).nType = enuChevronTypes.enuChevron Then
                                mtState.fOrderLevel = matTradingChevron(nClickedType).fCurrentPrice
                                AdjustOrder(nClickedType)
                            ElseIf nClickedType = 0 Or nClickedType = 1 Then
                                mtState.fOrderLevel = matTradingChevron(nClickedType).fCurrentPrice
                            ElseIf matTradingChevron(nClickedType).nType = enuChevronTypes.enuVirtual And matTradingChevron(nClickedType).bPriceBased Then
                                mtState.fStopLevel = matTradingChevron(nClickedType).fCurrentPrice
                                AdjustStop(nClickedType)
                            End If
                        End If
                        ' Only draggable chevrons set mbDragging, so MouseUp on a position or
                        ' fulcrum chevron runs its click action instead of a commit.
                        If nClickedType >= 0 Then
                            If Not matTradingChevron(nClickedType).nType = enuChevronTypes.enuPosition And Not matTradingChevron(nClickedType).bFulcrum Then
                                mbDragging = True
                            End If
                        End If
                    End If
                End If
            End If

            Return mbSelected

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' A left click can start a drag (and handles slot 0's close and clear actions). A right click
    ''' outside edit mode can open the chevron context menu.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim bWithinY As Boolean
        Dim fX2, fY2 As Single
        Dim nClickedType As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            If mbDrawn = False Then
                Return False
            End If

            mbSelected = False

            If nButton = enuMouseButtons.leftButton Then
                mbSelected = AdjustTradingChevron(fX, fY)
            ElseIf nButton = enuMouseButtons.rightButton AndAlso mtState.bEditMode = False Then
                ' bWithinY receives the fulcrum flag from WithinTradingChevron. The menu therefore
                ' opens only over a chevron other than slot 0 that is not a fulcrum.
                mbSelected = WithinTradingChevron(fX, fY, False, nClickedType, bWithinY)
                If mbSelected AndAlso nClickedType <> 0 AndAlso bWithinY = False Then
                    If InitializeChevronMenu(moChevronMenu) Then
                        ' The menu needs screen coordinates relative to the chart window, so the
                        ' device position is scaled before Show.
                        moPicture.ScaleScreenCoordinates(True, fX, fY, fX2, fY2)
                        moChevronMenu.Show(New IntPtr(DirectCast(moPicture, INSChart).ChartHandle), CInt(fX2), CInt(fY2))
                    End If
                End If
            End If

            Return mbSelected

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Ends a click or drag. Without drag movement it runs the marked chevron's click action; after
    ''' a drag it sends the first marked chevron's final level to the plan manager. It then clears
    ''' the click state.
    ''' </summary>
    Public Overrides Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean

        Dim nClickedIndex, nIndex As Integer
        Dim bPriceExists As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            If mbDrawn = False Then
                Return False
            End If

            If mbMovingTradingChevron Then
                nClickedIndex = GetClicked()
                If mbDragging = False Then
                    ' The test > 0 skips slot 0 as well as the -1 "none" result. Slot 0's actions
                    ' run in AdjustTradingChevron on mouse down.
                    If nClickedIndex > 0 Then
                        matTradingChevron(nClickedIndex).bClicked = False
                        If matTradingChevron(nClickedIndex).nType = enuChevronTypes.enuPosition Then
                            ' Clicking a position chevron switches the chart to the periodicity
                            ' and compression stored on that chevron.
                            moOTUtility.PeriodicityCompression(matTradingChevron(nClickedIndex).nPeriodicity, matTradingChevron(nClickedIndex).nCompression)
                        ElseIf matTradingChevron(nClickedIndex).nType = enuChevronTypes.enuVirtual Then
                            ShowStopDetails(nClickedIndex)
                        ElseIf matTradingChevron(nClickedIndex).bFulcrum = True Then
                            ' A fulcrum on another timeframe first switches the chart to that
                            ' timeframe. Only a fulcrum on the current timeframe opens the fulcrum
                            ' editor.
                            If DirectCast(moDP, CNSDPBase).Periodicity <> matTradingChevron(nClickedIndex).nPeriodicity Or DirectCast(moDP, CNSDPBase).Compression <> matTradingChevron(nClickedIndex).nCompression Then
                                moOTUtility.PeriodicityCompression(matTradingChevron(nClickedIndex).nPeriodicity, matTradingChevron(nClickedIndex).nCompression)
                            Else
                                EditFulcrum(matTradingChevron(nClickedIndex).nFulcrumID)
                            End If
                        End If
                    End If
                Else
                    ' Starts at 1 and stops after the first order or stop that is sent, so at most
                    ' one replace request is made per drag.
                    For nIndex = 1 To matTradingChevron.Length - 1
                        If matTradingChevron(nIndex).bClicked Then
                            matTradingChevron(nIndex).bClicked = False
                            ' Dragging slot 1 (not a fulcrum) while no active plan exists means
                            ' the user is placing a first level. The plan editor is then opened
                            ' after the loop with that level.
                            bPriceExists = (nIndex = 1 AndAlso matTradingChevron(nIndex).bFulcrum = False AndAlso PlanExists() = False)
                            ' Slots 1 and 2 carry order levels; every later slot is treated as a
                            ' stop level.
                            If nIndex = 1 Or nIndex = 2 Then
                                mtState.fOrderLevel = matTradingChevron(nIndex).fCurrentPrice
                            Else
                                mtState.fStopLevel = matTradingChevron(nIndex).fCurrentPrice
                            End If
                            If matTradingChevron(nIndex).nType = enuChevronTypes.enuOrder Or matTradingChevron(nIndex).nType = enuChevronTypes.enuChevron Then
                                ReplaceOrder(nIndex)
                                Exit For
                            ElseIf matTradingChevron(nIndex).nType = enuChevronTypes.enuVirtual Then
                                ReplaceStop(nIndex)
                                Exit For
                            End If
                        End If
                    Next nIndex
                    mbDragging = False
                End If

                ' Cleared on every MouseUp after a press, so a failed replace cannot leave the
                ' chevron stuck in drag mode.
                mbMovingTradingChevron = False
                mtState.nClicked = -1
                ' goMouse is a shared object; its dragging flag is cleared here as well so the
                ' chart leaves its drag handling.
                If goMouse.Dragging = True Then goMouse.Dragging = False
            End If
            If bPriceExists Then
                EditTradePlan(mtState.fOrderLevel)
                ' Clearing slot 0's price makes the next InitializeChevrons treat the chart as
                ' being in its initial state.
                matTradingChevron(0).fCurrentPrice = 0
            End If

            ' mbMovingTradingChevron is False on every path that reaches this line, so MouseUp
            ' returns False unless an exception occurs.
            mbSelected = mbMovingTradingChevron

            Return mbSelected

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' The menu IDs are compared in upper case because InitializeChevronMenu registers them in
    ''' mixed case. Apply and Edit both call EditTradePlan(0), which edits an active plan or
    ''' otherwise creates one.
    ''' </summary>
    Private Sub moChevronMenu_Click(sParentId As String, sId As String) Handles moChevronMenu.Click

        Dim sNativeInfo As String = String.Empty

        Try
            Select Case UCase(sId)
                Case "MNUCLOSEPOSITION"
                    ClosePosition()
                Case "MNUAPPLYTRADEPLAN"
                    EditTradePlan(0)
                Case "MNUUNAPPLYTRADEPLAN"
                    UnapplyTradePlan()
                Case "MNUEDITTRADEPLAN"
                    EditTradePlan(0)
            End Select

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    '******************************************************************************/
    ' Method:       ChevronAreaWidth
    ' Purpose:      Returns the pixel width of the area to the right of the chevrons.
    ' Inputs:       none
    ' Returns:      Pixel width of the area to the right of the chevron areas.
    '******************************************************************************/
    Friend Function ChevronAreaWidth() As Integer

        ' Runs a measuring pass of the chevron layout without drawing, and reports the widest
        ' horizontal extent needed by the overlap groups. The function returns 0 when any guard
        ' exits early.
        Dim nOverlaps, nMaxOverlaps As Integer
        Dim tStateInfo As ITradePlan.TypeTradePlanState

        If moPicture Is Nothing Then Exit Function
        If moDP Is Nothing OrElse DirectCast(moDP, CNSDPBase).NumRec <= 0 Then Exit Function
        If moTradePlanManager Is Nothing Then Exit Function

        ' If the chart is too small don't calculate:
        If moOTUtility.Mode = MIN_CHEVRON_HEIGHT Then Exit Function
        ' The font and mnHeight must be set before InitializeChevrons, because the layout measures
        ' text through moFont and clips with mnHeight.
        Call DirectCast(moPicture.GetGraphFont, stdole.IFont).Clone(moFont)
        moFont.Size = FONT_SIZE
        mnHeight = CInt(TextHeight("AB") + 2 * mfOnePixelSizeY)

        tStateInfo = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel)
        ' InitializeChevrons cuts the array back to two slots, so the buffers of the other slots
        ' are released first.
        If matTradingChevron Is Nothing = False Then
            For nIndex As Integer = 2 To matTradingChevron.Length - 1
                ' The slot's handle is not zeroed here, because InitializeChevrons discards slots
                ' 2 and above right afterwards.
                If matTradingChevron(nIndex).nBuffer <> 0 Then moPicture.DestroyBuffer(matTradingChevron(nIndex).nBuffer)
            Next
        End If
        InitializeChevrons(tStateInfo)
        ' The matTradingChevron() array is now filled out, so the overlaps of each
        ' chevron tell how far the chevron area extends.

        Dim typTradingChevron As TypeTradingChevron
        For Each typTradingChevron In matTradingChevron
            If Not typTradingChevron.anOverlapPairs Is Nothing AndAlso typTradingChevron.anOverlapPairs.Length > 0 Then
                If typTradingChevron.bClipped = False Then
                    ' Every overlap list ends with an empty trailing slot, so an unclipped chevron
                    ' with no overlaps has length 1 and gives 1*18 + 18 = 36. A chevron with two
                    ' overlaps gives 3*18 + 18 = 72. Clipped chevrons are ignored.
                    nOverlaps = (typTradingChevron.anOverlapPairs.Length * 18) + 18
                    If nOverlaps > nMaxOverlaps Then nMaxOverlaps = nOverlaps
                End If
            End If
        Next

        ' Zeroed so the margins and non-price count from this measuring pass don't carry into the
        ' next Draw.
        mnMaxHeightTop = 0
        mnMaxHeightBottom = 0
        mnNonPriceConditions = 0

        Return nMaxOverlaps

    End Function

    '******************************************************************************/
    ' Method:       InitializeChevrons
    ' Purpose:      Calculates the number of chevrons and initializes them with price
    '               values (if an order has been entered).
    '               Given a trade plan state object, the relevant order and condition
    '               information is then extracted before chevrons are initialized,
    '               allowing the matTradingChevron array to be filled out.
    ' Inputs:       tStateInfo (ITradePlan.TypeTradePlanState) The typTradePlanState
    '                                                          object containing trade
    '                                                          plan information.
    ' Outputs:      none
    '******************************************************************************/
    Private Sub InitializeChevrons(tStateInfo As ITradePlan.TypeTradePlanState)

        ' Resets the chevron array to its two reserved slots, caches the picture metrics used by
        ' the layout, decides whether the chart is in its initial state, and appends the trading
        ' and fulcrum chevrons.
        If moPicture Is Nothing Then
            Exit Sub
        End If

        Dim bPosition As Boolean
        Dim dtBarDate As Date
        Dim dBarOpeningPrice As Double
        Dim fLargestOffScreenPrice, fLargestOnScreenPrice As Single
        Dim fScreenTop, fScreenBottom As Single
        Dim fTitleY, fVolumeY As Single
        Dim nNextRec As Integer
        Dim nTBORightDate As Integer

        If moDP Is Nothing = False Then

            If DirectCast(moDP, CNSDPBase).NumRec <= 0 Then Exit Sub
            If moTradePlanManager Is Nothing Then Exit Sub

            ' DrawScale, line style and line width are set once here, so the Line and Polygon
            ' calls of this pass draw solid lines one pixel wide.
            moPicture.DrawScale = 0
            moPicture.LineStyle = enuLineStyle.Solid
            moPicture.LineWidth = 1

            ' Get the date and close for the current bar.
            moDataManager.GetLastBarInfo(DirectCast(moDP, CNSDPBase), nNextRec, dtBarDate, dBarOpeningPrice)
            ' The time value at the chart's right edge; SetStepInfo uses it to skip step markers
            ' that lie beyond the visible bars.
            nTBORightDate = moPicture.RightTBO

            ' Preserve keeps slots 0 and 1, including slot 0's stored price, which the next test
            ' depends on. Any slots beyond them are discarded.
            ReDim Preserve matTradingChevron(1)
            ' Pre-loading all chevrons as unavailable is done so that no chevrons are mistakenly leftover and drawn
            ' from chevron change
            For nNextRec = 0 To (matTradingChevron.Length - 1)
                matTradingChevron(nNextRec).bAvailable = False
            Next nNextRec

            ' Cached once per layout. The colour choices, pixel offsets and hit-test selection in
            ' the methods below all read these fields.
            mnColorBackground = moPicture.BackColor
            mfOnePixelSizeX = moPicture.OnePixelSizeX
            mfOnePixelSizeY = moPicture.OnePixelSizeY

            mbScaleAtLeft = (moPicture.PriceScalePosition = enuPriceScalePosition.[Left])
            ' Only the top and bottom edge values are used afterwards. fLargestOffScreenPrice is
            ' passed twice as a scratch variable.
            Call moPicture.GetScaleInfo(1, False, fLargestOffScreenPrice, fScreenTop, fLargestOffScreenPrice, fScreenBottom)

            fTitleY = fScreenTop
            fVolumeY = fScreenTop + fScreenBottom
            ' Find out where the top of the screen is currently (price).
            ' Then, check if we're completely off the screen.
            Call CScaling.ConvertCoordinates(moPicture.UserScales(enuUserScales.UserScaleAgY), False, 0, fVolumeY, fLargestOffScreenPrice, fLargestOnScreenPrice)

            ' A zero price in slot 0 means no initial level has been set, so the initial layout is
            ' used. Otherwise the initial layout is used only while slot 0's price is at or above
            ' the largest on-screen price.
            If matTradingChevron(0).fCurrentPrice = 0 Then
                bPosition = True
            Else
                bPosition = (fLargestOnScreenPrice <= matTradingChevron(0).fCurrentPrice)
            End If

            InitializeTradingChevrons(bPosition, tStateInfo, nTBORightDate, dBarOpeningPrice)

            ' Fulcrums are appended after all trading chevrons, so their indexes are always higher
            ' than any order or condition chevron.
            InitializeFulcrumChevrons(tStateInfo)

        End If

    End Sub

    '******************************************************************************/
    ' Method:       EditTradePlan
    ' Purpose:      Brings up the OTs Trade Plan form.
    ' Inputs:       none
    ' Outputs:      none
    '******************************************************************************/
    Private Sub EditTradePlan(fPrice As Single)

        ' Opens the plan editor at fPrice for an active plan. Otherwise, unless the current state
        ' is completed, it creates a buy plan starting at the last bar. A completed state with no
        ' active plan does nothing.
        If moPicture Is Nothing Then Exit Sub
        If moDP Is Nothing Then Exit Sub
        If DirectCast(moDP, CNSDPBase).NumRec <= 0 Then Exit Sub

        Dim dtBarDate As Date
        Dim dBarOpeningPrice As Double
        Dim sMsg As String
        Dim nBar As Integer

        If moTradePlanManager Is Nothing = False Then
            If moTradePlanManager.HasActiveTradePlan(DirectCast(moDP, CNSDPBase).Symbol, DirectCast(moDP, CNSDPBase).Country, DirectCast(moDP, CNSDPBase).Exchange, DirectCast(moDP, CNSDPBase).SymbolType) Then
                If moTradePlanManager.EditTradePlan(DirectCast(moDP, CNSDPBase), fPrice, False, sMsg) = False Then
                    If Len(sMsg) > 0 Then MsgBox(sMsg, MsgBoxStyle.Information, TL("Could not edit Trade Plan!"))
                End If
            ElseIf moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel).bCompleted = False Then
                ' Get the date and close for the current bar.
                moDataManager.GetLastBarInfo(DirectCast(moDP, CNSDPBase), nBar, dtBarDate, dBarOpeningPrice)
                If moTradePlanManager.CreateTradePlan(DirectCast(moDP, CNSDPBase), nBar, fPrice, IOrder.enuOrderAction.Buy, False, moOTUtility.ProfileName, True, sMsg) = False Then
                    If Len(sMsg) > 0 Then MsgBox(sMsg, MsgBoxStyle.Information, TL("Could not create or edit Trade Plan!"))
                End If
            End If
        Else
            ' A missing plan manager is reported to the user as a missing broker connection.
            MsgBox(TL("No broker is connected, please connect to a broker before trying to edit a Trade Plan."), MsgBoxStyle.Information, TL("Could not create or edit Trade Plan!"))
        End If

    End Sub

    '******************************************************************************/
    ' Method:       UnapplyTradePlan
    ' Purpose:      Removes the trade plan from the symbol.
    ' Inputs:       none
    ' Outputs:      none
    '******************************************************************************/
    Private Sub UnapplyTradePlan()

        ' Asks the plan manager to remove the symbol's plan and shows its message if it refuses.
        If moPicture Is Nothing Then Exit Sub
        If moDP Is Nothing Then Exit Sub
        If DirectCast(moDP, CNSDPBase).NumRec <= 0 Then Exit Sub

        Dim sMsg As String

        If moTradePlanManager Is Nothing = False Then
            If moTradePlanManager.UnapplyTradePlan(DirectCast(moDP, CNSDPBase).Symbol, DirectCast(moDP, CNSDPBase).Country, DirectCast(moDP, CNSDPBase).Exchange, DirectCast(moDP, CNSDPBase).SymbolType, sMsg) = False Then
                If Len(sMsg) > 0 Then MsgBox(sMsg, MsgBoxStyle.Information, TL("Could not unapply trade plan!"))
            End If
        Else
            MsgBox(TL("No broker is connected, please connect to a broker before trying to unapply a trade plan."), MsgBoxStyle.Information, TL("Could not edit position!"))
        End If

    End Sub

    '******************************************************************************/
    ' Method:       AdjustOrder
    ' Purpose:      Function that sends single request to TradePlanManager that a
    '               chevron that represents an order has been moved.
    '               It passes only a single request because orders are only plotted
    '               on the screen once (not grouped like stop conditions).
    ' Inputs:       ByVal nIndex (integer) Specific chevron index of matTradingChevron
    '                                      to check for movement
    ' Outputs:      none
    '******************************************************************************/
    Private Sub AdjustOrder(nIndex As Integer)

        Dim tStateInfo As ITradePlan.TypeTradePlanState

        ' Like ReplaceOrder, AdjustStop and ReplaceStop, this sends the request only while the
        ' plan is not completed and is either active or in edit mode. The chevron's nStep and
        ' nIndex identify the order within the plan.
        If moPicture Is Nothing Then Exit Sub

        If moTradePlanManager Is Nothing = False Then
            tStateInfo = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel)
            If tStateInfo.bCompleted = False AndAlso (tStateInfo.bActive = True Or tStateInfo.bEditMode = True) Then
                moTradePlanManager.AdjustOrder(DirectCast(moDP, CNSDPBase), matTradingChevron(nIndex).nStep, matTradingChevron(nIndex).nIndex, mtState.fOrderLevel, matTradingChevron(nIndex).bThreshold)
            End If
        End If

    End Sub

    '******************************************************************************/
    ' Method:       ReplaceOrder
    ' Purpose:      Function that sends single request to TradePlanManager that an
    '               order has been changed after the mouse has been released after
    '               dragging an order (and an order has been changed).
    ' Inputs:       ByVal nIndex (integer) Specific chevron index of
    '                                      matTradingChevron to check release
    ' Outputs:      none
    '******************************************************************************/
    Private Sub ReplaceOrder(nIndex As Integer)

        Dim tStateInfo As ITradePlan.TypeTradePlanState
        Dim sMsg As String

        ' Sent once when a drag ends. A refusal is shown to the user, and the chevron is redrawn
        ' from plan state on the next Draw.
        If moPicture Is Nothing Then Exit Sub

        If moTradePlanManager Is Nothing = False Then
            tStateInfo = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel)
            If tStateInfo.bCompleted = False AndAlso (tStateInfo.bActive = True Or tStateInfo.bEditMode = True) Then
                If moTradePlanManager.ReplaceOrder(DirectCast(moDP, CNSDPBase), matTradingChevron(nIndex).nStep, matTradingChevron(nIndex).nIndex, mtState.fOrderLevel, matTradingChevron(nIndex).bThreshold, sMsg) = False Then
                    If Len(sMsg) > 0 Then MsgBox(TL("Replace order failed for the following reason:") & vbNewLine & TL(sMsg), MsgBoxStyle.Information, TL("Replace Order Failed"))
                End If
            End If
        End If

    End Sub

    '******************************************************************************/
    ' Method:       ClosePosition
    ' Purpose:      Calls Close Position in the TradePlanManager and resets state
    '               info to allow reinitialization of the form.
    ' Inputs:       none
    ' Outputs:      none
    '******************************************************************************/

    Private Sub ClosePosition()

        Dim sMsg As String

        ' The local state is reset even when the close request fails, so that the next Draw
        ' rebuilds from the plan manager's view. Setting nClicked to -1 stops SetTypeInfo from
        ' re-marking a chevron.
        If moTradePlanManager Is Nothing = False Then
            If moTradePlanManager.CloseTradePlan(DirectCast(moDP, CNSDPBase).Symbol, DirectCast(moDP, CNSDPBase).Country, DirectCast(moDP, CNSDPBase).Exchange, DirectCast(moDP, CNSDPBase).SymbolType, sMsg) = False Then
                If Len(sMsg) > 0 Then MsgBox(sMsg, MsgBoxStyle.Information, TL("Could not close position!"))
            End If

            mtState.fOrderLevel = 0
            mtState.fStopLevel = 0
            mtState.nClicked = -1
            mtState.nMouseOver = -1
            mtState.bEditMode = False
        End If

    End Sub

    '******************************************************************************/
    ' Method:       AdjustStop
    ' Purpose:      Function that sends single request to TradePlanManager that a
    '               chevron that represents a stop has been moved.
    ' Inputs:       ByVal nIndex (integer) Specific chevron index of matTradingChevron
    '                                      to check for movement
    ' Outputs:      none
    '******************************************************************************/
    Private Sub AdjustStop(nIndex As Integer)

        Dim tStateInfo As ITradePlan.TypeTradePlanState

        If moPicture Is Nothing Then Exit Sub

        If moTradePlanManager Is Nothing = False Then
            tStateInfo = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel)
            If tStateInfo.bCompleted = False AndAlso (tStateInfo.bActive = True Or tStateInfo.bEditMode = True) Then
                ' Both the chevron's price and mtState.fStopLevel are sent. When called from
                ' MouseMove, both were just set to the same snapped price.
                moTradePlanManager.AdjustStop(DirectCast(moDP, CNSDPBase), matTradingChevron(nIndex).nStep, matTradingChevron(nIndex).nIndex, matTradingChevron(nIndex).bThreshold, matTradingChevron(nIndex).fCurrentPrice, mtState.fStopLevel)
            End If
        End If

    End Sub

    '******************************************************************************/
    ' Method:       ReplaceStop
    ' Purpose:      Function that sends a request to TradePlanManager that a stop or
    '               stop(s) is or are being changed after the mouse is released after
    '               dragging a stop.
    ' Inputs:       nIndex (Integer) Specific chevron index of matTradingChevron
    '                                to check release.
    ' Outputs:      none
    '******************************************************************************/
    Private Sub ReplaceStop(nIndex As Integer)

        Dim tStateInfo As ITradePlan.TypeTradePlanState
        Dim sMsg As String

        If moPicture Is Nothing Then Exit Sub

        If moTradePlanManager Is Nothing = False Then
            tStateInfo = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel)
            If tStateInfo.bCompleted = False AndAlso (tStateInfo.bActive = True Or tStateInfo.bEditMode = True) Then
                ' On refusal the message is shown and the drag state is cleared here too; MouseUp
                ' clears it again afterwards.
                If moTradePlanManager.ReplaceStop(DirectCast(moDP, CNSDPBase), matTradingChevron(nIndex).nStep, matTradingChevron(nIndex).nIndex, matTradingChevron(nIndex).bThreshold, matTradingChevron(nIndex).fCurrentPrice, mtState.fStopLevel, sMsg) = False Then
                    If Len(sMsg) > 0 Then MsgBox(sMsg, MsgBoxStyle.Information, TL("Invalid Stop Adjustment"))
                    mbMovingTradingChevron = False
                    mtState.nClicked = -1
                End If
            End If
        End If

    End Sub

    '******************************************************************************/
    ' Method:       ShowStopDetails
    ' Purpose:      Calls TradePlanManager routine to display stop dialog.
    ' Inputs:       nIndex (integer) Chevron index (decreased by 2 to access the
    '                                conditions of the trade plan state).
    ' Outputs:      none
    '******************************************************************************/

    Private Sub ShowStopDetails(nIndex As Integer)

        Dim tStateInfo As ITradePlan.TypeTradePlanState

        If moPicture Is Nothing Then Exit Sub

        If moTradePlanManager Is Nothing = False Then
            tStateInfo = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), mtState.fOrderLevel)
            ' Details open only for an active plan outside edit mode. Subtracting 2 maps the
            ' chevron index to a condition index by skipping the two reserved slots, the same
            ' offset SetTypeInfo adds to nParent.
            If tStateInfo.bActive = True And tStateInfo.bEditMode = False Then
                moTradePlanManager.ShowStopDetails(DirectCast(moDP, CNSDPBase), tStateInfo.anConditionSteps(nIndex - 2), tStateInfo.anConditionIndexes(nIndex - 2))
            End If
        End If

    End Sub

    '******************************************************************************/
    ' Method:       AdjustTradingChevron
    ' Purpose:      Function that detects whether a trading chevron has been clicked
    '               to allow the mouse-up function to update and account for
    '               movement to the TradePlanManager.
    ' Inputs:       ByVal fX (Single) Horizontal screen-relative position of mouse
    '               ByVal fY (Single) Vertical screen-relative position of mouse
    ' Outputs:      none
    ' Returns:      Boolean representing whether a trading chevron is being moved.
    '******************************************************************************/
    Private Function AdjustTradingChevron(fX As Single, fY As Single) As Boolean

        Dim nClicked As Integer
        Dim fScaleBottom, fScaleTop As Single
        Dim tStateInfo As ITradePlan.TypeTradePlanState
        Dim bLocal As Boolean

        ' Starts a drag on a left mouse down. While a drag is already active it returns True
        ' without hit testing again.
        If moPicture Is Nothing Then Exit Function

        ' Chevrons can be moved if the target position is the same as the original position that was clicked
        ' and the no conditions have been actuated OR the target position is the same as a column which has not
        ' initialized.
        If mbMovingTradingChevron = False Then
            fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
            fScaleBottom = fScaleTop + moPicture.UserScales(sud).tDevScale.fHeight
            fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY

            ' The hit test uses update mode, so the chevron under the cursor becomes the only one
            ' marked as clicked, which GetClicked later reports.
            If WithinTradingChevron(fX, fY, True, nClicked, bLocal) = True Then
                mbMovingTradingChevron = True
                ' Slot 0 acts as a button. As a close button it closes the position; otherwise it
                ' clears the plan if the state at slot 1's price is completed. The drag flag is
                ' set in either case.
                If nClicked = 0 Then
                    If moTradePlanManager Is Nothing = False And moDP Is Nothing = False Then

                        If matTradingChevron(nClicked).bCloseButton Then
                            ClosePosition()
                        Else
                            tStateInfo = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), matTradingChevron(1).fCurrentPrice)
                            If tStateInfo.bCompleted Then
                                moTradePlanManager.ClearCompletedPlan(DirectCast(moDP, CNSDPBase).Symbol, DirectCast(moDP, CNSDPBase).Country, DirectCast(moDP, CNSDPBase).Exchange, DirectCast(moDP, CNSDPBase).SymbolType)
                            End If
                        End If

                    End If
                End If
            Else
                mbMovingTradingChevron = False
            End If
        End If

        Return mbMovingTradingChevron

    End Function

    Private Sub EditFulcrum(nFulcrumID As Integer)

        If moPicture Is Nothing Then Exit Sub
        Dim oSymbol As INSSymbol

        ' The fulcrum editor opens only when symbol information can be found for the chart's
        ' symbol and country.
        If moOTUtility.GetSymbolInfo(DirectCast(moDP, CNSDPBase).Symbol, DirectCast(moDP, CNSDPBase).Country, oSymbol) Then
            moTradePlanManager.FulcrumManager.EditFulcrum(nFulcrumID, oSymbol, DirectCast(moDP, CNSDPBase), moOTUtility.ProfileName)
        End If

    End Sub

    '******************************************************************************/
    ' Method:       WithinTradingChevron
    ' Purpose:      Function that checks whether the mouse-down or mouse-up position
    '               is within a chevron object that is visible.
    ' Inputs:       fCurrentX (Single) The horizontal pixel position of the mouse.
    '               fCurrentY (Single) The vertical pixel position of the mouse.
    '               bUpdate (Boolean) Specifies whether updating should occur (mouse-
    '                                 down or mouse-move must occur).
    ' Outputs:      nClickedType (Integer) Chevron index for matTradingChevron that was hit.
    '               bFulcrum (Boolean) Whether the chevron that was hit is a fulcrum chevron.
    ' Returns:      Boolean determining whether the mouse is within the chevron's
    '               upper surface area.
    '******************************************************************************/
    Private Function WithinTradingChevron(fCurrentX As Single, fCurrentY As Single, ByVal bUpdate As Boolean, ByRef nClickedType As Integer, ByRef bFulcrum As Boolean) As Boolean

        Dim nChevron, nReverseIndex As Integer
        Dim bOpenChevron As Boolean
        Dim bOpenReverse As Boolean

        ' nClickedType defaults to 0 when nothing is hit, so callers cannot tell a miss from slot
        ' 0 by this value alone. bFulcrum is assigned only on a hit.
        nChevron = 0
        nClickedType = 0
        bOpenChevron = False
        bOpenReverse = False

        If bUpdate Then
            ' With bUpdate, every clicked mark is cleared first, so at most one chevron is marked
            ' after the scan.
            For nReverseIndex = 0 To (matTradingChevron.Length - 1)
                matTradingChevron(nReverseIndex).bClicked = False
            Next nReverseIndex
        End If

        ' These boolean variables ensure that only one open position chevron is active
        ' at a time and that inverse signals do not accidentally show up when all other
        ' chevrons are not active.
        Do While (nChevron <= matTradingChevron.Length - 1) And bOpenReverse = False
            If Not (matTradingChevron(nChevron).afX Is Nothing) And Not (matTradingChevron(nChevron).afY Is Nothing) And matTradingChevron(nChevron).bPriceBased = True And matTradingChevron(nChevron).bAvailable = True Then
                ' The hit area starts 4 pixels right of the tip, so clicks on the pointed end are
                ' ignored. Example: tip 100, one pixel = 1 unit, right edge 130: x = 102 misses
                ' and x = 104 hits.
                If fCurrentX >= (matTradingChevron(nChevron).afX(0) + (4 * mfOnePixelSizeX)) And fCurrentX <= matTradingChevron(nChevron).afX(2) Then
                    ' The bounds are strict. With a centre at 200 and a height of 12, afY(4) = 194
                    ' and afY(2) = 206, so y = 200 hits and y = 206 misses.
                    If fCurrentY < matTradingChevron(nChevron).afY(2) And fCurrentY > matTradingChevron(nChevron).afY(4) Then
                        bOpenChevron = True
                        bOpenReverse = True
                        nClickedType = nChevron
                        bFulcrum = matTradingChevron(nChevron).bFulcrum
                        If bUpdate = True Then
                            matTradingChevron(nChevron).bClicked = True
                        End If
                    End If
                End If
            End If
            nChevron = nChevron + 1
        Loop
        ' Both flags are set together on a hit, so the scale side does not change the result.
        If mbScaleAtLeft Then
            Return bOpenChevron
        Else
            Return bOpenReverse
        End If

    End Function

    '******************************************************************************/
    ' Method:       WithinNonPriceStop
    ' Purpose:      Function that checks whether the mouse-down or mouse-up position
    '               is within a chevron object that is visible.
    ' Inputs:       fX (Single) The horizontal pixel position of the mouse.
    '               fY (Single) The vertical pixel position of the mouse.
    ' Outputs:      none
    ' Returns:      Boolean pertaining to whether the mouse is within a non-price
    '               chevron's area.
    '******************************************************************************/
    Private Function WithinNonPriceStop(fX As Single, fY As Single) As Boolean

        ' Hit-tests the rectangles that DrawNonPriceStops stored in afX(0..1) and afY(0..1).
        ' Non-price chevrons without a rectangle are skipped.
        Dim nReverseIndex As Integer
        Dim bOpenChevron As Boolean

        nReverseIndex = 0
        bOpenChevron = False

        Do While (nReverseIndex <= matTradingChevron.Length - 1) And bOpenChevron = False
            If Not (matTradingChevron(nReverseIndex).afX Is Nothing) And Not (matTradingChevron(nReverseIndex).afY Is Nothing) And matTradingChevron(nReverseIndex).bPriceBased = False Then
                If fX >= matTradingChevron(nReverseIndex).afX(0) And fX <= matTradingChevron(nReverseIndex).afX(1) Then
                    If fY < matTradingChevron(nReverseIndex).afY(1) And fY > matTradingChevron(nReverseIndex).afY(0) Then
                        bOpenChevron = True
                    End If
                End If
            End If
            nReverseIndex = nReverseIndex + 1
        Loop
        Return bOpenChevron

    End Function

    '******************************************************************************/
    ' Method:       SetStepInfo
    ' Purpose:      Records the start bars of the trade plan steps and draws the
    '               step start markers.
    ' Inputs:       tStateInfo      Trade plan information.
    '               nTBORightDate   TBO of the right edge of the chart.
    ' Outputs:      matStepRecord (TypeStepRecord) Stores start dates of the steps
    '                                              while linking with condition
    '                                              information.
    ' Returns:      none
    '******************************************************************************/
    Private Sub SetStepInfo(ByRef tStateInfo As ITradePlan.TypeTradePlanState, nTBORightDate As Integer)

        ' Records where each step starts and draws a vertical marker at each visible start bar.
        ' The last step gets special handling so that a step starting left of the view still
        ' anchors a leader line.
        If moPicture Is Nothing Then Exit Sub
        If moTemplate Is Nothing Then Exit Sub
        If tStateInfo.nNumSteps = 0 Then Exit Sub

        ' ReDim gives nNumSteps + 1 entries; only indexes 0 to nNumSteps - 1 are filled.
        ReDim matStepRecord(tStateInfo.nNumSteps)

        Dim fXpos, fScaleTop, fScaleBottom, fX, fZero As Single
        ' The marker colour comes from the template's display settings, passed through
        ' CUtility.ReverseColor, with the top byte forced on by the Or.
        Dim nLineToColor As Integer = CUtility.ReverseColor(DirectCast(moTemplate.GetDisplaySettings, INSDisplaySettings).LineColor("ChartOptions", "ColorTPMarkersBrokerage", Color.White.ToArgb)) Or &HFF000000
        Dim nStep As Integer

        ' Plot the step start dates of the current plan.
        ' Make up the structure matStepRecord to track this.

        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight

        For nStep = 0 To tStateInfo.nNumSteps - 1
            matStepRecord(nStep).nRecNum = tStateInfo.anStepRecs(nStep)
            ' Marks the step that holds the last order; DrawTradingChevron draws the main
            ' chevron's leader line from that step.
            matStepRecord(nStep).bLastOrder = tStateInfo.nLastOrderStep = nStep
        Next nStep

        For nStep = 0 To tStateInfo.nNumSteps - 2
            ' A step gets a marker only when its start record lies inside the series and not
            ' beyond the record at the right edge.
            If matStepRecord(nStep).nRecNum >= 0 And matStepRecord(nStep).nRecNum < DirectCast(moDP, CNSDPBase).NumRec And matStepRecord(nStep).nRecNum <= moDP.FindRecordByTBO(nTBORightDate) Then
                Call CScaling.ConvertCoordinates(moPicture.UserScales(sud), True, moDP.TBO(matStepRecord(nStep).nRecNum), 0, fXpos, fZero)
                If moPicture.WithinArea(sud, fXpos, fScaleTop, False) Then
                    ' Each marker is two segments: one from each edge of the price scale to one
                    ' pixel beyond the start bar's Low and High.
                    moPicture.Line(0, fXpos, fScaleTop, fXpos, moPicture.YUserToDev(DirectCast(moDP, CNSDPBase).Low(matStepRecord(nStep).nRecNum), sud) + mfOnePixelSizeY, nLineToColor)
                    moPicture.Line(0, fXpos, fScaleBottom, fXpos, moPicture.YUserToDev(DirectCast(moDP, CNSDPBase).High(matStepRecord(nStep).nRecNum), sud) - mfOnePixelSizeY, nLineToColor)
                End If
                ' The x position is stored even when the marker lies outside the drawing area, and
                ' leader lines start from it.
                matStepRecord(nStep).fXPos = fXpos
                matStepRecord(nStep).bDrawn = True
            Else
                matStepRecord(nStep).bDrawn = False
            End If
        Next nStep
        ' The previous loop ends with nStep equal to nNumSteps - 1, so the Low and High reads
        ' below use the last step's record. With a single step, that loop does not run and nStep
        ' is 0.
        If matStepRecord(tStateInfo.nNumSteps - 1).nRecNum >= 0 And matStepRecord(tStateInfo.nNumSteps - 1).nRecNum <= DirectCast(moDP, CNSDPBase).NumRec And matStepRecord(tStateInfo.nNumSteps - 1).nRecNum <= moDP.FindRecordByTBO(nTBORightDate) Then
            Call CScaling.ConvertCoordinates(moPicture.UserScales(sud), True, moDP.TBO(matStepRecord(tStateInfo.nNumSteps - 1).nRecNum), 0, fXpos, fZero)
            Call CScaling.ConvertCoordinates(moPicture.UserScales(sud), True, nTBORightDate, 0, fX, fZero)
            ' fZero is reused to hold the x origin of the price scale.
            fZero = moPicture.UserScales(sud).tDevScale.fOriginX
            If fX >= fXpos And moPicture.WithinArea(sud, fXpos, fScaleTop, False) Then
                moPicture.Line(0, fXpos, fScaleTop, fXpos, moPicture.YUserToDev(DirectCast(moDP, CNSDPBase).Low(matStepRecord(nStep).nRecNum), sud) + mfOnePixelSizeY, nLineToColor)
                moPicture.Line(0, fXpos, fScaleBottom, fXpos, moPicture.YUserToDev(DirectCast(moDP, CNSDPBase).High(matStepRecord(nStep).nRecNum), sud) - mfOnePixelSizeY, nLineToColor)
                matStepRecord(tStateInfo.nNumSteps - 1).bDrawn = True
            Else
                ' A start left of the view is clamped to the scale origin and still counts as
                ' drawn, so leader lines begin at the left edge. A start to the right of the right
                ' edge stays undrawn.
                If fXpos < fZero Then fXpos = fZero
                matStepRecord(tStateInfo.nNumSteps - 1).bDrawn = fXpos = fZero
            End If
            matStepRecord(tStateInfo.nNumSteps - 1).fXPos = fXpos
        Else
            matStepRecord(tStateInfo.nNumSteps - 1).bDrawn = False
        End If

    End Sub

    ''' <summary>
    ''' True only for a plan that exists, is active and is not completed; dragging and MouseUp use
    ''' this to freeze chevrons or to open the plan editor.
    ''' </summary>
    Private Function PlanExists() As Boolean

        Dim oPlan As ITradePlan
        If moPicture Is Nothing Then Exit Function

        oPlan = moTradePlanManager.TradePlan(DirectCast(moDP, CNSDPBase).Symbol, DirectCast(moDP, CNSDPBase).Country, DirectCast(moDP, CNSDPBase).Exchange, DirectCast(moDP, CNSDPBase).SymbolType)
        If oPlan Is Nothing OrElse oPlan.Active = False OrElse oPlan.Completed = True Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns the lowest index with bClicked set, or -1 when none is set.
    ''' </summary>
    Private Function GetClicked() As Integer

        Dim nClickedIndex As Integer
        Dim nIndex As Integer

        nIndex = 0
        nClickedIndex = -1
        Do While nIndex <= matTradingChevron.Length - 1 And Not nClickedIndex >= 0
            If matTradingChevron(nIndex).bClicked Then
                nClickedIndex = nIndex
            Else
                nClickedIndex = -1
            End If
            nIndex = nIndex + 1
        Loop
        Return nClickedIndex

    End Function

    ''' <summary>
    ''' Fills slots 0 and 1 and appends the child order and condition slots according to the plan
    ''' state. With no plan it places either the initial chevron in slot 0 or the draggable order
    ''' chevron in slot 1.
    ''' </summary>
    Private Sub InitializeTradingChevrons(ByVal bInitial As Boolean, tStateInfo As ITradePlan.TypeTradePlanState, nTBORightDate As Integer, dLastClose As Double)

        Dim bPosition As Boolean
        Dim fCurrentSignal As Single
        Dim nFillColor, nOrderColor, nStopIndex, nColor, nPositiveStopColor As Integer
        Dim nChevronType As enuChevronTypes
        Dim nNegativeStopColor As Integer
        Dim nStopType As enuChevronTypes
        Dim nInfoIndex, nTextColor, nCyanColor As Integer
        Dim sSign As String
        Dim sText As String
        Dim pd As New CPeriod

        nCyanColor = &HFF00FFFF
        nOrderColor = &HFFFF6600

        ' Change the negative stop color based on the background color.
        If (mnColorBackground And 255) > 128 Then
            nNegativeStopColor = 208
        Else
            nNegativeStopColor = 255
        End If
        nNegativeStopColor = nNegativeStopColor Or &HFF000000

        ' Change the order fill color based on the background color.
        If (mnColorBackground Or 0) > 0 Then
            nFillColor = 0
        Else
            nFillColor = &HFFFFFF
        End If
        nFillColor = nFillColor Or &HFF000000

        ' Change the positive stop color based on the background color.
        If (mnColorBackground And &HFF00) > 32768 Then
            nPositiveStopColor = &HC000
        Else
            nPositiveStopColor = &HFF00
        End If
        nPositiveStopColor = nPositiveStopColor Or &HFF000000
        nTextColor = &HFFFFFF

        ' Gives the plan's timeframe to pd, whose short description becomes part of position
        ' chevron labels.
        pd.Periodicity = tStateInfo.nPeriodicity
        pd.Compression = tStateInfo.nCompression
        If tStateInfo.bExists Then
            mtState.bEditMode = tStateInfo.bEditMode
            bPosition = (tStateInfo.dLastEntryPrice > 0)
            ' Adds to mnNonPriceConditions rather than setting it, so the count is correct only
            ' while it was reset after the previous pass.
            CalcNonPriceConditions(tStateInfo)
            ' A plan on the chart's own timeframe gets the full set of order, child and condition
            ' chevrons. On any other timeframe it is shown as a single position chevron.
            If (DirectCast(moDP, CNSDPBase).Periodicity = tStateInfo.nPeriodicity And DirectCast(moDP, CNSDPBase).Compression = tStateInfo.nCompression) Then

                If tStateInfo.bActive Or tStateInfo.bExists Then
                    SetStepInfo(tStateInfo, nTBORightDate)
                End If
                ' A completed plan without a position has its order chevron coloured like the
                ' background.
                If tStateInfo.bCompleted And Not tStateInfo.bPosition Then
                    nOrderColor = mnColorBackground Or &HFF000000
                Else
                    ' First trading chevron set.
                    ' Must be it's step start date or entry/execution date:
                    If tStateInfo.bActive Then
                        ' nChevronType has not been assigned on this path, so it is enuInitial
                        ' (0). Slot 0 thus becomes the "C" close-button chevron.
                        SetTypeInfo(0, 0, 0, "C", 0, True, nChevronType, nOrderColor, nTextColor, True, False, -1, False, -1, True, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                    End If
                    If (Not tStateInfo.bActive Or Not tStateInfo.bOrderFilled) And Not tStateInfo.bEditMode And Not tStateInfo.bPosition Then
                        nOrderColor = nTextColor
                    End If
                End If
                ' Length - 1 is 1 at this point, so the main order chevron always lands in slot 1.
                ' The text colour is the fill colour when the plan is completed or unfilled and
                ' not in edit or position state.
                SetTypeInfo(matTradingChevron.Length - 1, CSng(tStateInfo.dLastEntryPrice), tStateInfo.nLastOrderIndex, tStateInfo.sLastOrderAbbrev, tStateInfo.nLastOrderStep, True, enuChevronTypes.enuChevron, nOrderColor, CInt(IIf((tStateInfo.bCompleted Or Not tStateInfo.bOrderFilled) And Not tStateInfo.bEditMode And Not tStateInfo.bPosition, nFillColor, nTextColor)), bPosition, False, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                If tStateInfo.bLastOrderHasChild Then
                    ' Each ReDim Preserve appends one empty slot, which the following SetTypeInfo
                    ' call fills.
                    ReDim Preserve matTradingChevron(matTradingChevron.Length)
                    SetTypeInfo(matTradingChevron.Length - 1, CSng(tStateInfo.dLastOrderChildLevel), tStateInfo.nLastOrderIndex, tStateInfo.sLastOrderChildAbbrev, tStateInfo.nLastOrderStep, True, enuChevronTypes.enuOrder, nTextColor, nFillColor, bPosition, tStateInfo.bLastOrderHasChild, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                End If

                For nStopIndex = 0 To tStateInfo.nNumConditions - 1
                    ReDim Preserve matTradingChevron(matTradingChevron.Length)
                    If (tStateInfo.bActive Or tStateInfo.bEditMode) And Not tStateInfo.bCompleted Then
                        ' Threshold conditions use the text colour. Other conditions use the
                        ' negative or positive colour by their loss type when they are filled and
                        ' active, or in edit mode, or when they belong to step 0.
                        If (tStateInfo.bOrderFilled And tStateInfo.abConditionActive(nStopIndex)) Or tStateInfo.bEditMode = True Then
                            If tStateInfo.abConditionThreshold(nStopIndex) Then
                                nColor = nTextColor
                            ElseIf tStateInfo.abConditionLossType(nStopIndex) Then
                                nColor = nNegativeStopColor
                            Else
                                nColor = nPositiveStopColor
                            End If
                        ElseIf tStateInfo.anConditionSteps(nStopIndex) = 0 Then
                            If tStateInfo.abConditionLossType(nStopIndex) Then
                                nColor = nNegativeStopColor
                            Else
                                nColor = nPositiveStopColor
                            End If
                        Else
                            nColor = nTextColor
                        End If
                    ElseIf tStateInfo.bCompleted Then
                        nColor = mnColorBackground Or &HFF000000
                    Else
                        nColor = nTextColor
                    End If
                    ' nInfoIndex becomes the chevron's text colour. Completed plans and inactive
                    ' conditions outside edit mode use the fill colour; otherwise the sign test
                    ' picks between the two remaining constants.
                    If tStateInfo.bCompleted Or (Not tStateInfo.abConditionActive(nStopIndex) And Not tStateInfo.bEditMode) Then
                        nInfoIndex = nFillColor
                    Else
                        If (nColor Or 0) > 0 Or nColor = nTextColor Then
                            nInfoIndex = -16777216
                        Else
                            nInfoIndex = nTextColor
                        End If
                    End If
                    ' Virtual conditions become enuVirtual chevrons; all others become enuOrder,
                    ' which the drag code treats like orders.
                    If tStateInfo.abConditionVirtual(nStopIndex) Then
                        nStopType = enuChevronTypes.enuVirtual
                    Else
                        nStopType = enuChevronTypes.enuOrder
                    End If
                    SetTypeInfo(matTradingChevron.Length - 1, tStateInfo.afConditionLevels(nStopIndex), tStateInfo.anConditionIndexes(nStopIndex), tStateInfo.asConditionAbbrev(nStopIndex), tStateInfo.anConditionSteps(nStopIndex), tStateInfo.abConditionPriceBased(nStopIndex), nStopType, nColor, nInfoIndex, True, tStateInfo.abConditionThreshold(nStopIndex), tStateInfo.anConditionParentIndex(nStopIndex), False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                Next nStopIndex

                If tStateInfo.bCompleted And Not tStateInfo.bPosition Then
                    ' nChevronType is still 0 here, so slot 0 keeps its own stored price while
                    ' being relabelled "T".
                    SetTypeInfo(0, matTradingChevron(nChevronType).fCurrentPrice, 0, "T", 0, True, enuChevronTypes.enuInitial, nCyanColor, nFillColor, True, False, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                End If
            Else
                ' Label example: a long plan produces "L-" followed by pd's short timeframe text.
                If (tStateInfo.bLong = True) Then
                    sSign = "L-"
                Else
                    sSign = "S-"
                End If
                sSign &= pd.XShortDescriptionTL
                If tStateInfo.dLastEntryPrice > 0 Then
                    If tStateInfo.bCompleted Then
                        nColor = mnColorBackground Or &HFF000000
                        nInfoIndex = nFillColor
                    ElseIf tStateInfo.bActive And tStateInfo.bOrderFilled Then
                        If tStateInfo.bLong Then
                            nColor = nPositiveStopColor
                        Else
                            nColor = nNegativeStopColor
                        End If
                        nInfoIndex = nTextColor
                    Else
                        nColor = nTextColor
                        nInfoIndex = nFillColor
                    End If
                    ' Length - 1 is still 1, so the position chevron occupies slot 1. It is placed
                    ' at the entry price when one exists; otherwise it is placed at the last
                    ' close.
                    SetTypeInfo(matTradingChevron.Length - 1, CSng(tStateInfo.dLastEntryPrice), 0, sSign, 0, True, enuChevronTypes.enuPosition, nColor, nInfoIndex, True, False, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                Else
                    SetTypeInfo(matTradingChevron.Length - 1, CSng(dLastClose), 0, pd.XShortDescriptionTL, 0, True, enuChevronTypes.enuPosition, nOrderColor, nTextColor, True, False, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                End If
                If tStateInfo.bCompleted Then
                    SetTypeInfo(0, matTradingChevron(nChevronType).fCurrentPrice, 0, " T", 0, True, enuChevronTypes.enuInitial, nCyanColor, nFillColor, True, False, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
                End If
            End If
        ElseIf Not tStateInfo.bExists Then
            sText = "T"
            ' Outside the initial state, slot 1 becomes the dragged order chevron at
            ' mtState.fOrderLevel. Slot 0 is hidden, and slot 1 is marked clicked so the drag
            ' continues after the rebuild.
            If Not bInitial Then
                nColor = nOrderColor
                nInfoIndex = nTextColor
                nChevronType = enuChevronTypes.enuChevron
                fCurrentSignal = mtState.fOrderLevel
                matTradingChevron(nChevronType - 1).bClicked = False
                matTradingChevron(nChevronType - 1).bAvailable = False
                matTradingChevron(nChevronType).bClicked = True
            Else
                ' In the initial state, slot 0 shows "T" at its stored price, and the pending
                ' order level is discarded.
                nColor = nCyanColor
                nInfoIndex = -16777216
                nChevronType = enuChevronTypes.enuInitial
                mtState.fOrderLevel = 0
                fCurrentSignal = matTradingChevron(nChevronType).fCurrentPrice
            End If
            SetTypeInfo(nChevronType, fCurrentSignal, 0, sText, 0, True, nChevronType, nColor, nInfoIndex, True, False, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
        ElseIf (tStateInfo.bExists = False And tStateInfo.bEditMode = False) Then
            SetTypeInfo(0, matTradingChevron(nChevronType).fCurrentPrice, 0, " T", 0, True, enuChevronTypes.enuInitial, nCyanColor, nTextColor, True, False, -1, False, -1, False, tStateInfo.nPeriodicity, tStateInfo.nCompression)
        End If

    End Sub

    ''' <summary>
    ''' Appends one chevron per fulcrum, or two for a fulcrum that trades both above and below. Fill
    ''' and text colours show whether each side is armed or being edited.
    ''' </summary>
    Private Sub InitializeFulcrumChevrons(tStateInfo As ITradePlan.TypeTradePlanState)

        Dim nFillColor, nOrangeColor, nIndex, nPositiveColor As Integer
        Dim nLowerFillColor, nLowerTextColor, nNegativeColor, nUpperFillColor, nUpperTextColor, nTextColor, nCyanColor As Integer
        Dim sText As String
        Dim pd As New CPeriod

        ' No fulcrums, no slots; none of the colour work below runs.
        If Not tStateInfo.nNumFulcrums > 0 Then Exit Sub

        nCyanColor = &HFF00FFFF
        nOrangeColor = &HFFFF6600

        ' Change the negative stop color based on the background color.
        If (mnColorBackground And 255) > 128 Then
            nNegativeColor = 208
        Else
            nNegativeColor = 255
        End If
        nNegativeColor = nNegativeColor Or &HFF000000

        ' Change the order fill color based on the background color.
        If (mnColorBackground Or 0) > 0 Then
            nFillColor = 0
        Else
            nFillColor = &HFFFFFF
        End If
        nFillColor = nFillColor Or &HFF000000

        ' Change the positive stop color based on the background color.
        If (mnColorBackground And &HFF00) > 32768 Then
            nPositiveColor = &HC000
        Else
            nPositiveColor = &HFF00
        End If
        nPositiveColor = nPositiveColor Or &HFF000000
        nTextColor = &HFFFFFF

        For nIndex = 0 To tStateInfo.nNumFulcrums - 1
            ReDim Preserve matTradingChevron(matTradingChevron.Length)
            pd.Periodicity = tStateInfo.anFulcrumPeriodicity(nIndex)
            pd.Compression = tStateInfo.anFulcrumCompression(nIndex)
            ' A fulcrum on the chart's own timeframe is labelled "F"; otherwise its timeframe text
            ' is added after "F-".
            If DirectCast(moDP, CNSDPBase).Periodicity = tStateInfo.anFulcrumPeriodicity(nIndex) And DirectCast(moDP, CNSDPBase).Compression = tStateInfo.anFulcrumCompression(nIndex) Then
                sText = "F"
            Else
                sText = "F-" & pd.XShortDescriptionTL
            End If

            ' An armed fulcrum colours only its armed side(s); the other side gets the neutral
            ' text and fill pair. Edit mode colours both sides with the orange constant.
            If tStateInfo.abFulcrumArmed(nIndex) Then
                If tStateInfo.anFulcrumArmedCondition(nIndex) = IFulcrum.enuFulcrumTradeCondition.ftcBoth Then
                    nUpperFillColor = nPositiveColor
                    nUpperTextColor = nTextColor
                    nLowerFillColor = nNegativeColor
                    nLowerTextColor = nTextColor
                ElseIf tStateInfo.anFulcrumArmedCondition(nIndex) = IFulcrum.enuFulcrumTradeCondition.ftcAbove Then
                    nUpperFillColor = nPositiveColor
                    nUpperTextColor = nTextColor
                    nLowerFillColor = nTextColor
                    nLowerTextColor = nFillColor
                Else
                    nLowerFillColor = nNegativeColor
                    nLowerTextColor = nTextColor
                    nUpperFillColor = nTextColor
                    nUpperTextColor = nFillColor
                End If
            ElseIf tStateInfo.abFulcrumEdit(nIndex) Then
                nUpperFillColor = nOrangeColor
                nUpperTextColor = nTextColor
                nLowerFillColor = nOrangeColor
                nLowerTextColor = nTextColor
            Else
                nUpperFillColor = nTextColor
                nUpperTextColor = nFillColor
                nLowerFillColor = nTextColor
                nLowerTextColor = nFillColor
            End If

            Select Case tStateInfo.anFulcrumTradeCondition(nIndex)
                Case IFulcrum.enuFulcrumTradeCondition.ftcBoth
                    ' The upper level fills the slot appended at the top of this iteration, and
                    ' the lower level needs a second appended slot.
                    SetTypeInfo(matTradingChevron.Length - 1, tStateInfo.afFulcrumUpperTradingLevel(nIndex), 0, sText, 0, True, enuChevronTypes.enuChevron, nUpperFillColor, nUpperTextColor, True, False, -1, True, tStateInfo.anFulcrumID(nIndex), False, tStateInfo.anFulcrumPeriodicity(nIndex), tStateInfo.anFulcrumCompression(nIndex))
                    ReDim Preserve matTradingChevron(matTradingChevron.Length)
                    SetTypeInfo(matTradingChevron.Length - 1, tStateInfo.afFulcrumLowerTradingLevel(nIndex), 0, sText, 0, True, enuChevronTypes.enuChevron, nLowerFillColor, nLowerTextColor, True, False, -1, True, tStateInfo.anFulcrumID(nIndex), False, tStateInfo.anFulcrumPeriodicity(nIndex), tStateInfo.anFulcrumCompression(nIndex))
                Case IFulcrum.enuFulcrumTradeCondition.ftcAbove
                    SetTypeInfo(matTradingChevron.Length - 1, tStateInfo.afFulcrumUpperTradingLevel(nIndex), 0, sText, 0, True, enuChevronTypes.enuChevron, nUpperFillColor, nUpperTextColor, True, False, -1, True, tStateInfo.anFulcrumID(nIndex), False, tStateInfo.anFulcrumPeriodicity(nIndex), tStateInfo.anFulcrumCompression(nIndex))
                Case IFulcrum.enuFulcrumTradeCondition.ftcBelow
                    SetTypeInfo(matTradingChevron.Length - 1, tStateInfo.afFulcrumLowerTradingLevel(nIndex), 0, sText, 0, True, enuChevronTypes.enuChevron, nLowerFillColor, nLowerTextColor, True, False, -1, True, tStateInfo.anFulcrumID(nIndex), False, tStateInfo.anFulcrumPeriodicity(nIndex), tStateInfo.anFulcrumCompression(nIndex))
                Case Else
                    ' IFulcrum.enuFulcrumTradeCondition.ftcAny Is not relevant in this context
            End Select
        Next nIndex

    End Sub

    '******************************************************************************/
    ' Method:       CalcNonPriceConditions
    ' Purpose:      Determines how many conditions are non-price based.
    ' Inputs:       tStateInfo (TypeTradePlanState) Trade plan state information.
    ' Outputs:      mnNonPriceConditions (Integer) Number of non-price based
    '                                              conditions.
    ' Returns:      none
    '******************************************************************************/
    Private Sub CalcNonPriceConditions(ByRef tStateInfo As ITradePlan.TypeTradePlanState)

        ' Adds each non-price condition to mnNonPriceConditions. The field is not reset here.
        Dim nCount As Integer

        For nCount = 0 To tStateInfo.nNumConditions - 1
            If Not tStateInfo.abConditionPriceBased(nCount) Then
                mnNonPriceConditions = mnNonPriceConditions + 1
            End If
        Next nCount

    End Sub

    '******************************************************************************/
    ' Method:       DrawChevronsIntoBuffers
    ' Purpose:      Positions all chevrons, merging overlapping ones into groups, and
    '               draws each of them into its own buffer. Non-price chevrons are
    '               collected and drawn separately.
    ' Inputs:       tStateInfo(TypeTradePlanState) State information trade plan.
    ' Outputs:      none
    ' Returns:      none
    '******************************************************************************/
    Private Sub DrawChevronsIntoBuffers(ByRef tStateInfo As ITradePlan.TypeTradePlanState)

        Dim anNonPrice() As Integer
        Dim bArrowDown, bArrowUp, bClippedBottom, bClippedTop As Boolean
        Dim fScaleBottom, fScaleTop, fTitleX As Single
        Dim nIndex, nIncremental As Integer

        ' Chevron tips sit 3 pixels right of the AgY scale's x origin.
        fTitleX = moPicture.UserScales(enuUserScales.UserScaleAgY).tDevScale.fOriginX + 3 * mfOnePixelSizeX

        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight
        ' First, merge overlapping numbers into groups:
        MergeOverlapList()
        ' Slot 0 is visited first, while nIncremental is still 0, so it is never shifted. Each
        ' later chevron is shifted right by mnWidth times its repeat count: with mnWidth 30 and
        ' nRepeat 2 the shift is 60.
        For nIndex = 0 To (matTradingChevron.Length - 1)
            If matTradingChevron(nIndex).bAvailable = True And matTradingChevron(nIndex).bPriceBased = True Then
                If nIndex <> 0 Then
                    ' A grouped chevron first takes the vertical position of its lowest-index
                    ' group member (HighestOrLowestOverlap with True), so that the group stacks on
                    ' one line. It is then clipped.
                    matTradingChevron(nIndex).fPriceDev2 = ClipTradingChevron(matTradingChevron(HighestOrLowestOverlap(nIndex, True)).fPriceDev2, fScaleBottom, fScaleTop, bClippedTop, bClippedBottom)
                    If bClippedTop = True Then
                        ' A clipped group widens the matching edge margin to 3 pixels per stacked
                        ' member, so that later clipping keeps the whole stack on screen.
                        If mnMaxHeightTop > 3 * matTradingChevron(nIndex).nRepeat * mfOnePixelSizeY Then
                            mnMaxHeightTop = mnMaxHeightTop
                        Else
                            mnMaxHeightTop = CInt(3 * matTradingChevron(nIndex).nRepeat * mfOnePixelSizeY)
                        End If
                    ElseIf bClippedBottom = True Then
                        If mnMaxHeightBottom > 3 * matTradingChevron(nIndex).nRepeat * mfOnePixelSizeY Then
                            mnMaxHeightBottom = mnMaxHeightBottom
                        Else
                            mnMaxHeightBottom = CInt(3 * matTradingChevron(nIndex).nRepeat * mfOnePixelSizeY)
                        End If
                    End If
                    matTradingChevron(nIndex).fPriceDev2 = ClipTradingChevron(matTradingChevron(nIndex).fPriceDev2, fScaleBottom, fScaleTop, bClippedTop, bClippedBottom)
                    nIncremental = mnWidth * matTradingChevron(nIndex).nRepeat
                End If
                SetPolygon(fTitleX + nIncremental, matTradingChevron(nIndex).fPriceDev2, nIndex, 0)
            End If
        Next nIndex

        ' Walks from the highest index down and resets nRepeat after drawing, so that the next
        ' layout rebuilds the groups from zero.
        For nIndex = matTradingChevron.Length - 1 To 0 Step -1
            If matTradingChevron(nIndex).bPriceBased = True Then
                DrawTradingChevron(nIndex, tStateInfo, bArrowUp, bArrowDown)
                matTradingChevron(nIndex).nRepeat = 0

                ' The price box is drawn only for the hovered chevron. Index 0 is excluded because
                ' the hit test reports 0 for "nothing hovered".
                If mtState.nMouseOver = nIndex And nIndex <> 0 And Not matTradingChevron(nIndex).bClipped Then
                    DrawPrice(nIndex)
                End If
            Else
                ' Non-price indexes are collected in descending order; DrawNonPriceStops walks the
                ' array backwards, so the boxes appear in ascending index order.
                If anNonPrice Is Nothing Then
                    ReDim anNonPrice(0)
                Else
                    ReDim Preserve anNonPrice(anNonPrice.Length)
                End If
                anNonPrice(anNonPrice.Length - 1) = nIndex
            End If
        Next nIndex

        If mnNonPriceConditions > 0 Then DrawNonPriceStops(anNonPrice)

    End Sub

    ''' <summary>
    ''' Fills one chevron slot from plan data and computes its polygon, label, colours and overlap
    ''' grouping. The slot at nCount must already exist.
    ''' </summary>
    Private Sub SetTypeInfo(nCount As Integer, fPrice As Single, nIndex As Integer, sText As String, nStep As Integer, bPriceBased As Boolean, ByVal nType As enuChevronTypes, nFillColor As Integer, nTextColor As Integer, bAvailable As Boolean, bThreshold As Boolean, nParent As Integer, bFulcrum As Boolean, nFulcrumID As Integer, bCloseButton As Boolean, nPeriodicity As enuPeriodicity, nCompression As Short)

        ' Each slot starts with a single empty overlap slot. Lists grow by writing into that
        ' trailing slot and appending a new empty one, so every scan stops one short of the end.
        ReDim matTradingChevron(nCount).anOverlapPairs(0)

        Dim bClippedTop, bClippedBottom As Boolean
        Dim fScaleTop, fScaleBottom, fX, fY, fTitleX As Single

        fTitleX = moPicture.UserScales(enuUserScales.UserScaleAgY).tDevScale.fOriginX + 3 * mfOnePixelSizeX

        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight

        Call CScaling.ConvertCoordinates(moPicture.UserScales(enuUserScales.UserScaleAgY), True, 0, fPrice, fX, fY)
        ' Only the OR of the two flags is used below, so the order in which they are passed does
        ' not matter here.
        ClipTradingChevron(fY, fScaleBottom, fScaleTop, bClippedBottom, bClippedTop)

        matTradingChevron(nCount).bAvailable = bAvailable
        matTradingChevron(nCount).bClipped = bClippedBottom Or bClippedTop
        matTradingChevron(nCount).fCurrentPrice = fPrice
        matTradingChevron(nCount).bPriceBased = bPriceBased
        matTradingChevron(nCount).bThreshold = bThreshold
        matTradingChevron(nCount).nType = nType
        matTradingChevron(nCount).nIndex = nIndex
        matTradingChevron(nCount).nStep = nStep

        If matTradingChevron(nCount).bThreshold Then
            ' Condition parents are numbered from 0 among conditions; adding 2 turns the number
            ' into a matTradingChevron index past the two reserved slots.
            matTradingChevron(nCount).nParent = nParent + 2
        Else
            matTradingChevron(nCount).nParent = -1
        End If

        ' Keeps the clicked mark on the chevron being dragged across the rebuild that each Draw
        ' performs. This applies only to order and virtual stop chevrons.
        If nCount = mtState.nClicked And (nType = enuChevronTypes.enuVirtual Or nType = enuChevronTypes.enuOrder) Then
            matTradingChevron(nCount).bClicked = True
        End If
        ' Slot 0 gets its y position from SetTradingChevron, which pins it to the bottom of the
        ' scale.
        If nCount <> 0 Then matTradingChevron(nCount).fPriceDev2 = fY
        matTradingChevron(nCount).bFulcrum = bFulcrum
        matTradingChevron(nCount).nFulcrumID = nFulcrumID
        matTradingChevron(nCount).bCloseButton = bCloseButton
        matTradingChevron(nCount).nPeriodicity = nPeriodicity
        matTradingChevron(nCount).nCompression = nCompression

        If bPriceBased Then
            SetPolygon(fTitleX, fY, nCount, 0)
        End If
        SetTradingChevron(nCount, fPrice, sText, nFillColor, nTextColor)

    End Sub

    ''' <summary>
    ''' Computes a chevron's five vertices: point 0 at the tip, points 1 and 4 on the base 4 pixels
    ''' to the right, and points 2 and 3 at the far end. Points 1 and 2 lie half a height to one
    ''' side of the centre, and points 3 and 4 to the other.
    ''' </summary>
    Private Sub SetPolygon(fX As Single, fPriceDev As Single, ByVal nType As Integer, nCount As Integer)

        Dim afX(0 To CHEVRON_POINTS) As Single
        Dim afY(0 To CHEVRON_POINTS) As Single
        Dim nHeight, nPercentWidth As Integer
        Dim sPercent As String

        If matTradingChevron(nType).nType = enuChevronTypes.enuPosition Or matTradingChevron(nType).bFulcrum Then
            ' Position and fulcrum labels longer than three characters get extra width equal to
            ' the width of "A". Only position chevrons use it below.
            If Len(matTradingChevron(nType).sLabel) > Len("L-D") Then
                sPercent = "A"
            Else
                sPercent = ""
            End If
        End If

        If matTradingChevron(nType).nType = enuChevronTypes.enuPosition Then
            nPercentWidth = CInt(TextWidth(sPercent))
        Else
            nPercentWidth = 0
        End If
        mnWidth = CInt(TextWidth("ABC") + 4 * mfOnePixelSizeX)
        nHeight = CInt(TextHeight("AB") + 2 * mfOnePixelSizeY)
        mnHeight = nHeight
        ' Each call replaces the arrays, so stored polygons always have exactly CHEVRON_POINTS
        ' points.
        ReDim matTradingChevron(nType).afX(0 To CHEVRON_POINTS - 1)
        ReDim matTradingChevron(nType).afY(0 To CHEVRON_POINTS - 1)
        If matTradingChevron(nType).bCloseButton Then
            ' The close button is a flat-ended box, because points 0, 1 and 4 share one x value.
            matTradingChevron(nType).afX(0) = Fix(fX)
            matTradingChevron(nType).afX(1) = Fix(fX)
            matTradingChevron(nType).afX(2) = Fix(fX + mnWidth - (5 * mfOnePixelSizeX))
            matTradingChevron(nType).afX(3) = Fix(fX + mnWidth - (5 * mfOnePixelSizeX))
            matTradingChevron(nType).afX(4) = Fix(fX)
        Else
            matTradingChevron(nType).afX(0) = Fix(fX)
            matTradingChevron(nType).afX(1) = Fix(fX + (4 * mfOnePixelSizeX))
            ' With nCount 0 (all callers here), fX 100, one pixel = 1 unit and mnWidth 30, the x
            ' values are 100, 104, 130, 130 and 104.
            matTradingChevron(nType).afX(2) = Fix(fX + mnWidth + nPercentWidth + (3 * mfOnePixelSizeX * nCount))
            matTradingChevron(nType).afX(3) = Fix(fX + mnWidth + nPercentWidth + (3 * mfOnePixelSizeX * nCount))
            matTradingChevron(nType).afX(4) = Fix(fX + (4 * mfOnePixelSizeX))
        End If
        matTradingChevron(nType).afY(0) = Fix(fPriceDev)
        matTradingChevron(nType).afY(1) = Fix(CSng(fPriceDev + (nHeight / 2) + (3 * mfOnePixelSizeY * nCount)))
        matTradingChevron(nType).afY(2) = Fix(CSng(fPriceDev + (nHeight / 2) + (3 * mfOnePixelSizeY * nCount)))
        matTradingChevron(nType).afY(3) = Fix(CSng(fPriceDev - (nHeight / 2) - (3 * mfOnePixelSizeY * nCount)))
        matTradingChevron(nType).afY(4) = Fix(CSng(fPriceDev - (nHeight / 2) - (3 * mfOnePixelSizeY * nCount)))

    End Sub

    ''' <summary>
    ''' Stores the label and colours, and sets the y position: slot 0 is pinned near the bottom
    ''' edge, and every other price-based chevron is clipped and then checked for overlap with the
    ''' other chevrons.
    ''' </summary>
    Private Sub SetTradingChevron(nType As Integer, fCurrentPrice As Single, sCurrentText As String, nCtrlColor As Integer, nTextColor As Integer)

        Dim bClippedTop, bClippedBottom As Boolean
        Dim fX, fY, fNewY, fScaleBottom, fCurrentPriceDev2, fScaleTop, fTitleX As Single
        Dim nOverlap As Integer = 0

        fTitleX = moPicture.UserScales(enuUserScales.UserScaleAgY).tDevScale.fOriginX + 3 * mfOnePixelSizeX

        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight

        mnHeight = CInt(TextHeight("AB"))
        If matTradingChevron(nType).bPriceBased Then
            If nType = 0 Then
                ' Slot 0 sits half a text height above the scale's bottom edge, whatever its
                ' price.
                fCurrentPriceDev2 = fScaleBottom
                fNewY = fCurrentPriceDev2 - (mnHeight / 2)
                matTradingChevron(nType).fPriceDev2 = fNewY
            Else
                Call CScaling.ConvertCoordinates(moPicture.UserScales(enuUserScales.UserScaleAgY), True, 0, fCurrentPrice, fX, fY)
                fCurrentPriceDev2 = ClipTradingChevron(fY, fScaleBottom, fScaleTop, bClippedBottom, bClippedTop)
                fNewY = fCurrentPriceDev2
                ' CheckOverlappingPrices may change fNewY through ByRef and may record this
                ' chevron in a group. A chevron that ends up grouped is clipped again using the
                ' widened margins.
                nOverlap = CheckOverlappingPrices(nType, fNewY)
                If nOverlap > 0 Then
                    fNewY = ClipTradingChevron(fNewY, fScaleBottom, fScaleTop, bClippedBottom, bClippedTop)
                End If
                matTradingChevron(nType).fPriceDev2 = fNewY
            End If
        End If
        matTradingChevron(nType).sLabel = sCurrentText
        matTradingChevron(nType).nFillColor = nCtrlColor
        matTradingChevron(nType).nTextColor = nTextColor

    End Sub

    '******************************************************************************/
    ' Method:       MergeOverlapList
    ' Purpose:      If an overlapping group contains a subgroup, then add the items of the
    '               subgroup into the first group, repeat examination of items in the first
    '               until all overlaps are accounted for.
    '******************************************************************************/
    Private Sub MergeOverlapList()

        ' One forward pass over neighbouring slots that joins transitively overlapping groups.
        ' When slot i+1 is paired with slot i, slot i's members it lacks are copied to it;
        ' otherwise slot i joins slot i+1 if they share a member.
        Dim bClippedBottom, bClippedTop, bFound As Boolean
        Dim fOverlapPrice, fScaleBottom, fScaleTop As Single
        Dim nTypeLocationCheck, nIndex, nIndex2 As Integer

        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight
        For nIndex = 1 To (matTradingChevron.Length - 2)
            bFound = False
            nIndex2 = 0
            ' Only slots that are already grouped are examined; a slot with nRepeat 0 contributes
            ' nothing.
            If matTradingChevron(nIndex).nRepeat > 0 And IsPaired(nIndex + 1, nIndex) Then
                Do While nIndex2 < matTradingChevron(nIndex).anOverlapPairs.Length - 1
                    If nIndex + 1 > matTradingChevron(nIndex).anOverlapPairs(nIndex2) Then
                        bFound = IsPaired(nIndex + 1, matTradingChevron(nIndex).anOverlapPairs(nIndex2))
                    Else
                        bFound = IsPaired(matTradingChevron(nIndex).anOverlapPairs(nIndex2), nIndex + 1)
                    End If
                    If Not bFound Then
                        ' The copied member overwrites the trailing empty slot, and the ReDim then
                        ' appends a fresh one.
                        matTradingChevron(nIndex + 1).anOverlapPairs(matTradingChevron(nIndex + 1).anOverlapPairs.Length - 1) = matTradingChevron(nIndex).anOverlapPairs(nIndex2)
                        ReDim Preserve matTradingChevron(nIndex + 1).anOverlapPairs(matTradingChevron(nIndex + 1).anOverlapPairs.Length)
                        matTradingChevron(nIndex + 1).nRepeat = matTradingChevron(nIndex + 1).nRepeat + 1

                        ' Only the clip flags are used here; fOverlapPrice is not used again.
                        fOverlapPrice = ClipTradingChevron(matTradingChevron(nIndex + 1).fPriceDev2, fScaleBottom, fScaleTop, bClippedTop, bClippedBottom)

                        If bClippedTop Then
                            nTypeLocationCheck = 1
                        ElseIf bClippedBottom Then
                            nTypeLocationCheck = 2
                        Else
                            nTypeLocationCheck = 0
                        End If
                        If nTypeLocationCheck = 1 Then
                            If mnMaxHeightTop > 3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY Then
                                mnMaxHeightTop = mnMaxHeightTop
                            Else
                                mnMaxHeightTop = CInt(3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY)
                            End If
                        End If
                        If nTypeLocationCheck = 2 Then
                            If mnMaxHeightBottom > 3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY Then
                                mnMaxHeightBottom = mnMaxHeightBottom
                            Else
                                mnMaxHeightBottom = CInt(3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY)
                            End If
                        End If
                    End If
                    nIndex2 = nIndex2 + 1
                Loop
            ElseIf matTradingChevron(nIndex).nRepeat > 0 And Not IsPaired(nIndex + 1, nIndex) Then
                ' The scan stops at the first shared member, so slot i is added to slot i+1 at
                ' most once.
                Do While nIndex2 < matTradingChevron(nIndex).anOverlapPairs.Length - 1 And Not bFound
                    If nIndex + 1 > matTradingChevron(nIndex).anOverlapPairs(nIndex2) Then
                        bFound = IsPaired(nIndex + 1, matTradingChevron(nIndex).anOverlapPairs(nIndex2))
                    Else
                        bFound = IsPaired(matTradingChevron(nIndex).anOverlapPairs(nIndex2), nIndex + 1)
                    End If
                    If bFound Then
                        matTradingChevron(nIndex + 1).anOverlapPairs(matTradingChevron(nIndex + 1).anOverlapPairs.Length - 1) = nIndex
                        ReDim Preserve matTradingChevron(nIndex + 1).anOverlapPairs(matTradingChevron(nIndex + 1).anOverlapPairs.Length)
                        matTradingChevron(nIndex + 1).nRepeat = matTradingChevron(nIndex + 1).nRepeat + 1

                        fOverlapPrice = ClipTradingChevron(matTradingChevron(nIndex + 1).fPriceDev2, fScaleBottom, fScaleTop, bClippedTop, bClippedBottom)

                        If bClippedTop Then
                            nTypeLocationCheck = 1
                        ElseIf bClippedBottom Then
                            nTypeLocationCheck = 2
                        Else
                            nTypeLocationCheck = 0
                        End If

                        If nTypeLocationCheck = 1 Then
                            If mnMaxHeightTop > 3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY Then
                                mnMaxHeightTop = mnMaxHeightTop
                            Else
                                mnMaxHeightTop = CInt(3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY)
                            End If
                        End If
                        If nTypeLocationCheck = 2 Then
                            If mnMaxHeightBottom > 3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY Then
                                mnMaxHeightBottom = mnMaxHeightBottom
                            Else
                                mnMaxHeightBottom = CInt(3 * matTradingChevron(nIndex + 1).nRepeat * mfOnePixelSizeY)
                            End If
                        End If
                    End If
                    nIndex2 = nIndex2 + 1
                Loop
            End If
        Next nIndex

    End Sub

    '******************************************************************************/
    ' Method:       DrawNonPriceStops
    ' Purpose:      Plots the non-price based conditions on the screen.
    ' Inputs:       anNonPrice (ByRef Integer) Indeces for the chevron array that
    '                                          represent non-price conditions.
    ' Outputs:      none
    ' Returns:      none
    '******************************************************************************/
    Private Sub DrawNonPriceStops(ByRef anNonPrice() As Integer)

        ' Lays out the non-price conditions as small labelled boxes two per row, starting at the
        ' origin edge of the price scale. Each row is placed one text height plus 2 pixels further
        ' from that edge (lower y).
        If moPicture Is Nothing Then Exit Sub

        Dim fX, fY, fTitleY, fTitleX As Single
        Dim nRow As Integer = 0
        Dim nBgColor, nCount As Integer

        fTitleX = moPicture.UserScales(enuUserScales.UserScaleAgY).tDevScale.fOriginX + 4 * mfOnePixelSizeX

        fTitleY = moPicture.UserScales(sud).tDevScale.fOriginY

        fX = fTitleX
        fY = fTitleY - (1 * mfOnePixelSizeY)

        ' Same sign test as elsewhere: it selects the box fill and label colour from the
        ' background.
        If (mnColorBackground Or 0) > 0 Then
            nBgColor = 0
        Else
            nBgColor = 16777130
        End If
        For nCount = anNonPrice.Length - 1 To 0 Step -1
            ' An outline in the background colour is drawn first, then a filled box in the label
            ' colour over the same rectangle.
            moPicture.Line(enuDrawingTools.FilledBoxWithLine, fX, fY - (TextHeight("AB")), fX + TextWidth("AB") + (4 * mfOnePixelSizeX), fY, mnColorBackground)
            moPicture.Line(enuDrawingTools.FilledBox, fX, fY - (TextHeight("AB")), fX + TextWidth("AB") + (4 * mfOnePixelSizeX), fY, nBgColor)
            ' Stores the box as the hit rectangle that WithinNonPriceStop tests.
            ReDim matTradingChevron(anNonPrice(nCount)).afX(0 To 1)
            ReDim matTradingChevron(anNonPrice(nCount)).afY(0 To 1)
            matTradingChevron(anNonPrice(nCount)).afX(0) = fX
            matTradingChevron(anNonPrice(nCount)).afX(1) = fX + TextWidth("AB") + (4 * mfOnePixelSizeX)
            matTradingChevron(anNonPrice(nCount)).afY(0) = fY - (TextHeight("AB"))
            matTradingChevron(anNonPrice(nCount)).afY(1) = fY
            ' Buffers are created once per slot and reused until DestroyBuffers zeroes the handle.
            If matTradingChevron(anNonPrice(nCount)).nBuffer = 0 Then
                matTradingChevron(anNonPrice(nCount)).nBuffer = moPicture.CreateBuffer(Me, enuZOrder.Background, "TradingChevron: " & matTradingChevron(anNonPrice(nCount)).sLabel)
            End If
            moPicture.ClearBuffer(matTradingChevron(anNonPrice(nCount)).nBuffer)
            moPicture.EnableBuffer(matTradingChevron(anNonPrice(nCount)).nBuffer, True, 0)
            moPicture.Text(matTradingChevron(anNonPrice(nCount)).sLabel, fX + (8 * mfOnePixelSizeX), fY - TextHeight("AB") + (6 * mfOnePixelSizeY), TextWidth("AB"), TextHeight("AB"), nBgColor, moFont, enuTextFormat.DT_PATH_ELLIPSIS + enuTextFormat.DT_VCENTER)

            nRow = nRow + 1
            ' After every second box, x returns to the first column and the row steps one text
            ' height plus 2 pixels further from the origin edge.
            If nRow Mod 2 = 0 Then
                fX = fTitleX
                fY = fY - TextHeight("AB") - (2 * mfOnePixelSizeY)
            Else
                fX = fX + TextWidth("AB") + (6 * mfOnePixelSizeX)
                fY = fY
            End If
        Next nCount

        ' Reset so the next CalcNonPriceConditions starts from zero.
        mnNonPriceConditions = 0

    End Sub

    '******************************************************************************/
    ' Method:       DrawTradingChevron
    ' Purpose:      Handles performing the actual line drawing for the chevron and
    '               identifies additional processing requirements for chevron.
    ' Inputs:       nChevron (integer) Identifies chevron index number of
    '                                  overlapping chevron set to painting.
    ' Outputs:      matTradingChevron (TypeTradingChevron) All chevron data needed
    '                                                      to represent a chevron
    '                                                      is stored into the
    '                                                      matTradingChevron
    '                                                      array.
    ' Returns:      none
    '******************************************************************************/
    Private Sub DrawTradingChevron(nChevron As Integer, ByRef tStateInfo As ITradePlan.TypeTradePlanState, ByRef bArrowUp As Boolean, ByRef bArrowDown As Boolean)

        ' Draws one price-based chevron into its own buffer: an off-screen arrow or the polygon
        ' with shadow, threshold connector lines, the B/V flag, the label, and a leader line from
        ' its step marker.
        Dim bClippedBottom, bClippedTop As Boolean
        Dim nArrowIndex As Integer

        If moPicture Is Nothing Then
            Exit Sub
        End If

        ' Unavailable slots, for example a hidden slot 0, get no buffer and are not drawn.
        If matTradingChevron(nChevron).bAvailable = False Then
            Exit Sub
        End If

        Dim afX(0 To CHEVRON_POINTS - 1) As Single
        Dim afY(0 To CHEVRON_POINTS - 1) As Single
        Dim fTitleX, fScaleBottom, fScaleTop As Single
        Dim nLineToColor, nTemp As Integer

        ' Sign test on the background that selects the polygon outline colour, also used for the
        ' leader lines.
        If (mnColorBackground Or 0) > 0 Then
            nTemp = &HFF000000
        Else
            nTemp = -1
        End If
        Dim nOverlapCounter, nOldRight, nParentLeft, nNewY, xoffset, nFillToColor As Integer
        If (mnColorBackground And 255) > 128 Then
            nFillToColor = &HFF0000D0
        Else
            nFillToColor = &HFF0000FF
        End If
        Dim nStepIndex As Integer
        Dim nCyanColor As Integer = &HFF00FFFF
        ' Only chevrons with higher indexes are checked for grouping, because IsPaired reads the
        ' list held by the higher index.
        nOverlapCounter = nChevron + 1
        Dim tTempRect As TypeRect
        ' For a quick draw just make all the text the same color as the background fill color otherwise
        ' the text on the edges of chevrons next to each other will look weird (colored)
        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight
        fTitleX = moPicture.UserScales(enuUserScales.UserScaleAgY).tDevScale.fOriginX

        ' Uniquely buffer chevron if object does not already exist:
        If matTradingChevron(nChevron).nBuffer = 0 Then
            matTradingChevron(nChevron).nBuffer = moPicture.CreateBuffer(Me, enuZOrder.Background, "TradingChevron: " & matTradingChevron(nChevron).sLabel)
        End If
        moPicture.ClearBuffer(matTradingChevron(nChevron).nBuffer)
        moPicture.EnableBuffer(matTradingChevron(nChevron).nBuffer, True, 0)

        ' Except for the initial and "T" chevrons, a chevron off either edge is replaced by a
        ' single arrow per direction. bArrowUp and bArrowDown are passed by reference through the
        ' whole drawing loop, so only the first clipped chevron draws each arrow.
        If matTradingChevron(nChevron).nType <> enuChevronTypes.enuInitial AndAlso StrComp(matTradingChevron(nChevron).sLabel, "T", CompareMethod.Text) <> 0 Then
            ClipTradingChevron(matTradingChevron(nChevron).afY(0), fScaleBottom, fScaleTop, bClippedTop, bClippedBottom)
            nLineToColor = nFillToColor
            If bClippedTop And Not bArrowUp Then
                moPicture.Line(enuDrawingTools.NoFill, fTitleX, fScaleBottom, fTitleX, fScaleBottom + (15 * mfOnePixelSizeY), nLineToColor)
                moPicture.Triangle(fTitleX, fScaleBottom, fTitleX + (4 * mfOnePixelSizeX), fScaleBottom + (4 * mfOnePixelSizeY), fTitleX - (4 * mfOnePixelSizeX), fScaleBottom + (4 * mfOnePixelSizeY), nLineToColor, nLineToColor)
                bArrowUp = True
            ElseIf bClippedBottom And Not bArrowDown Then
                moPicture.Line(enuDrawingTools.NoFill, fTitleX, fScaleTop, fTitleX, fScaleTop - (15 * mfOnePixelSizeY), nLineToColor)
                moPicture.Triangle(fTitleX, fScaleTop, fTitleX + (4 * mfOnePixelSizeX), fScaleTop - (4 * mfOnePixelSizeY), fTitleX - (4 * mfOnePixelSizeX), fScaleTop - (4 * mfOnePixelSizeY), nLineToColor, nLineToColor)
                bArrowDown = True
            End If
            ' A clipped chevron exits after the arrow step, so it gets no polygon, label or leader
            ' line.
            If bClippedTop Then
                Exit Sub
            ElseIf bClippedBottom Then
                Exit Sub
            End If
        End If

        moPicture.Polygon(matTradingChevron(nChevron).afX, matTradingChevron(nChevron).afY, CHEVRON_POINTS, nTemp, matTradingChevron(nChevron).nFillColor)

        ' Chevron and initial types, unless they are a close button, get an inset copy drawn over
        ' the first polygon.
        If (matTradingChevron(nChevron).nType = enuChevronTypes.enuChevron Or matTradingChevron(nChevron).nType = enuChevronTypes.enuInitial) And Not matTradingChevron(nChevron).bCloseButton Then
            CreateShadow(nChevron, afX, afY)
            moPicture.Polygon(afX, afY, CHEVRON_POINTS, nTemp, matTradingChevron(nChevron).nFillColor)
        End If

        If (matTradingChevron(nChevron).nType = enuChevronTypes.enuChevron Or matTradingChevron(nChevron).nType = enuChevronTypes.enuInitial Or matTradingChevron(nChevron).nType = enuChevronTypes.enuOrder) And Not mnColorBackground = 0 Then
            moPicture.Line(0, afX(0) + (1 * mfOnePixelSizeX), afY(0), afX(1) + (1 * mfOnePixelSizeY), afY(1), 0)
            moPicture.Line(0, afX(0) + (1 * mfOnePixelSizeX), afY(0), afX(4) + (1 * mfOnePixelSizeY), afY(4), 0)
        End If
        ' Counts higher-index price-based chevrons grouped with this one. A non-zero count
        ' suppresses the flag, because stacked chevrons cover that area.
        Do While nOverlapCounter <= matTradingChevron.Length - 1
            If IsPaired(nOverlapCounter, nChevron) And matTradingChevron(nOverlapCounter).bPriceBased Then
                nArrowIndex = nArrowIndex + 1
            Else
                nArrowIndex = nArrowIndex
            End If
            nOverlapCounter = nOverlapCounter + 1
        Loop
        ' Fulcrum labels start at the tip; all other labels start at the base, past the point.
        If matTradingChevron(nChevron).bFulcrum Then
            tTempRect.nLeft = matTradingChevron(nChevron).afX(0)
        Else
            tTempRect.nLeft = matTradingChevron(nChevron).afX(1)
        End If

        tTempRect.nRight = matTradingChevron(nChevron).afX(2)
        tTempRect.nTop = matTradingChevron(nChevron).afY(4) + (1 * mfOnePixelSizeY)
        tTempRect.nBottom = matTradingChevron(nChevron).afY(2) - (1 * mfOnePixelSizeY)

        ' A threshold condition is joined to its parent chevron by three segments: out from its
        ' own right edge, along a vertical line to the parent's y, and in from the parent's right
        ' edge. nParent must therefore index a valid slot.
        If matTradingChevron(nChevron).bThreshold Then

            ' The vertical line moves past whichever of the two chevrons is stacked further right,
            ' plus room for a flag when the parent is not the main chevron type.
            If (matTradingChevron(nChevron).nRepeat = 0 And matTradingChevron(matTradingChevron(nChevron).nParent).nRepeat = 0) Or matTradingChevron(matTradingChevron(nChevron).nParent).nRepeat > matTradingChevron(nChevron).nRepeat Then
                If matTradingChevron(matTradingChevron(nChevron).nParent).nType <> enuChevronTypes.enuChevron Then
                    nParentLeft = matTradingChevron(matTradingChevron(nChevron).nParent).afX(2) + TextWidth("V") + (3 * mfOnePixelSizeX) + (4 * mfOnePixelSizeX)
                Else
                    nParentLeft = matTradingChevron(matTradingChevron(nChevron).nParent).afX(2) + (4 * mfOnePixelSizeX)
                End If
            ElseIf matTradingChevron(nChevron).nRepeat > matTradingChevron(matTradingChevron(nChevron).nParent).nRepeat Then
                If matTradingChevron(matTradingChevron(nChevron).nParent).nType <> enuChevronTypes.enuChevron Then
                    nParentLeft = matTradingChevron(nChevron).afX(2) + TextWidth("V") + (3 * mfOnePixelSizeX) + (4 * mfOnePixelSizeX)
                Else
                    nParentLeft = matTradingChevron(nChevron).afX(2) + (4 * mfOnePixelSizeX)
                End If
            Else
                nParentLeft = tTempRect.nRight + (4 * mfOnePixelSizeX)
            End If
            If matTradingChevron(matTradingChevron(nChevron).nParent).nRepeat = 0 Then
                If matTradingChevron(matTradingChevron(nChevron).nParent).nType <> enuChevronTypes.enuChevron Then
                    nOldRight = matTradingChevron(matTradingChevron(nChevron).nParent).afX(2) + TextWidth("V") + (4 * mfOnePixelSizeX)
                Else
                    nOldRight = matTradingChevron(matTradingChevron(nChevron).nParent).afX(2) + (1 * mfOnePixelSizeX)
                End If
            Else
                nOldRight = matTradingChevron(matTradingChevron(nChevron).nParent).afX(2) + (1 * mfOnePixelSizeX)
            End If
            ' The parent end of the vertical line stops one pixel short of the parent's centre, on
            ' the side facing this chevron.
            If matTradingChevron(nChevron).afY(0) > matTradingChevron(matTradingChevron(nChevron).nParent).afY(0) Then
                nNewY = matTradingChevron(matTradingChevron(nChevron).nParent).afY(0) - (1 * mfOnePixelSizeY)
            ElseIf matTradingChevron(nChevron).afY(0) < matTradingChevron(matTradingChevron(nChevron).nParent).afY(0) Then
                nNewY = matTradingChevron(matTradingChevron(nChevron).nParent).afY(0) + (1 * mfOnePixelSizeY)
            Else
                nNewY = matTradingChevron(matTradingChevron(nChevron).nParent).afY(0)
            End If
            moPicture.Line(NoFill, tTempRect.nRight, matTradingChevron(nChevron).afY(0), nParentLeft, matTradingChevron(nChevron).afY(0), nFillToColor)
            moPicture.Line(NoFill, nParentLeft, matTradingChevron(nChevron).afY(0), nParentLeft, nNewY, nFillToColor)
            moPicture.Line(NoFill, nOldRight, matTradingChevron(matTradingChevron(nChevron).nParent).afY(0), nParentLeft, matTradingChevron(matTradingChevron(nChevron).nParent).afY(0), nFillToColor)
        End If

        ' Only a lone, ungrouped chevron that is not a threshold gets a flag.
        If nArrowIndex = 0 And matTradingChevron(nChevron).nRepeat = 0 And Not matTradingChevron(nChevron).bThreshold Then
            DrawFlag(nChevron, tTempRect)
        End If

        ' Shorter labels are shifted right to roughly centre them: 5 pixels for one character, 2
        ' for two, and none for longer labels.
        If Len(matTradingChevron(nChevron).sLabel) = 1 Then
            xoffset = 5 * mfOnePixelSizeX
        ElseIf Len(matTradingChevron(nChevron).sLabel) = 2 Then
            xoffset = 2 * mfOnePixelSizeX
        Else
            xoffset = 0
        End If

        moPicture.ClipText(matTradingChevron(nChevron).afX(1) + xoffset, matTradingChevron(nChevron).afY(4) + (1 * mfOnePixelSizeY), enuTextFormat.DT_PATH_ELLIPSIS, tTempRect.nLeft, tTempRect.nRight, tTempRect.nTop, tTempRect.nBottom, matTradingChevron(nChevron).sLabel, matTradingChevron(nChevron).nTextColor, moFont)

        ' Leader lines are drawn only when the plan has steps and the chevron is ungrouped and not
        ' a position or initial chevron. The main chevron starts its line from the last-order
        ' step; other chevrons start theirs from the last step.
        If tStateInfo.nNumSteps > 0 And matTradingChevron(nChevron).nType <> enuChevronTypes.enuPosition And matTradingChevron(nChevron).nType <> enuChevronTypes.enuInitial And matTradingChevron(nChevron).nRepeat = 0 Then
            If matTradingChevron(nChevron).nType = enuChevronTypes.enuChevron Then
                For nStepIndex = 0 To matStepRecord.Length - 1
                    If matStepRecord(nStepIndex).bLastOrder AndAlso matStepRecord(nStepIndex).bDrawn Then
                        moPicture.Line(0, matStepRecord(nStepIndex).fXPos, matTradingChevron(nChevron).fPriceDev2, matTradingChevron(nChevron).afX(0), matTradingChevron(nChevron).fPriceDev2, nTemp)
                        Exit For
                    End If
                Next nStepIndex
            Else
                If matStepRecord(tStateInfo.nNumSteps - 1).bDrawn Then
                    moPicture.Line(0, matStepRecord(tStateInfo.nNumSteps - 1).fXPos, matTradingChevron(nChevron).fPriceDev2, matTradingChevron(nChevron).afX(0), matTradingChevron(nChevron).fPriceDev2, nTemp)
                End If
            End If
        End If

    End Sub

    '******************************************************************************/
    ' Method:       DrawPrice
    ' Purpose:      Draws the price of a chevron in a box above the chevron.
    ' Inputs:       nType (integer) Chevron index.
    ' Outputs:      none
    ' Returns:      none
    '******************************************************************************/
    Private Sub DrawPrice(nType As Integer)

        ' Draws the chevron's price as text in a box on the afY(3) side of the polygon, using the
        ' template's chevron font, into the chevron's existing buffer.
        If moPicture Is Nothing Then Exit Sub

        If matTradingChevron(nType).bAvailable = False Then
            Exit Sub
        End If

        Dim fTextHeight, fTextWidth As Single
        Dim nTextColor As Integer = &HFF000000
        Dim nOffset As Integer
        Dim sText As String = CStr(matTradingChevron(nType).fCurrentPrice)

        ' Prices longer than five characters are shifted 4 pixels left to make room for the wider
        ' text.
        If Len(sText) > 5 Then
            nOffset = CInt(4 * mfOnePixelSizeX)
        Else
            nOffset = 0
        End If

        fTextWidth = (moPicture.TextWidthEx(sText, moTemplate.ChevronFont))
        fTextHeight = (moPicture.TextHeightEx(sText, moTemplate.ChevronFont))
        ' create for background erasing
        moPicture.EnableBuffer(matTradingChevron(nType).nBuffer, True, 0)
        ' When the low 24 bits of the background are all set, the box uses a fixed colour
        ' constant; otherwise it uses -1.
        moPicture.Line(enuDrawingTools.FilledBoxWithLine, matTradingChevron(nType).afX(1) - nOffset, matTradingChevron(nType).afY(3) - (fTextHeight * mfOnePixelSizeY), matTradingChevron(nType).afX(1) - nOffset + fTextWidth, matTradingChevron(nType).afY(3), CInt(IIf((mnColorBackground And &HFFFFFF) = &HFFFFFF, &HFFD0D0D0, -1)))
        moPicture.Text(sText, matTradingChevron(nType).afX(1) - nOffset, matTradingChevron(nType).afY(3) - (fTextHeight * mfOnePixelSizeY), fTextWidth, fTextHeight, nTextColor, moTemplate.ChevronFont, enuTextFormat.DT_RIGHT)

    End Sub

    '******************************************************************************/
    ' Method:       CreateShadow
    ' Purpose:      Handles creating a chevron shadow.
    ' Inputs:       nType (integer) Identifier of chevron index.
    ' Outputs:      afX (single array) Horizontal array of pixel positions.
    '               afY (single array) Vertical array of pixel positions.
    ' Returns:      none
    '******************************************************************************/
    Private Sub CreateShadow(nType As Integer, ByRef afX() As Single, ByRef afY() As Single)

        ' Storing shadow for colors:
        afX(0) = matTradingChevron(nType).afX(0) + (1 * mfOnePixelSizeX)
        afX(1) = matTradingChevron(nType).afX(1)
        afX(2) = matTradingChevron(nType).afX(2) - (1 * mfOnePixelSizeX)
        afX(3) = matTradingChevron(nType).afX(3) - (1 * mfOnePixelSizeX)
        afX(4) = matTradingChevron(nType).afX(4)
        afY(0) = matTradingChevron(nType).afY(0)
        afY(1) = matTradingChevron(nType).afY(1) - (1 * mfOnePixelSizeY)
        afY(2) = matTradingChevron(nType).afY(2) - (1 * mfOnePixelSizeY)
        afY(3) = matTradingChevron(nType).afY(3) + (1 * mfOnePixelSizeY)
        afY(4) = matTradingChevron(nType).afY(4) + (1 * mfOnePixelSizeY)

    End Sub

    ''' <summary>
    ''' Draws a small "V" (virtual stop) or "B" (order) box to the right of the label rectangle.
    ''' Other chevron types and rectangles under 2 pixels tall get none.
    ''' </summary>
    Private Sub DrawFlag(nType As Integer, ByRef tRec As TypeRect)

        If moPicture Is Nothing Then Exit Sub

        Dim nFill, nLine As Integer
        Dim sSign As String
        Select Case matTradingChevron(nType).nType
            Case enuChevronTypes.enuVirtual
                sSign = "V"
            Case enuChevronTypes.enuOrder
                sSign = "B"
            Case Else
                Exit Sub
        End Select
        ' bckground color not black
        If (mnColorBackground Or 0) > 0 Then
            nFill = &HFF000000
        Else
            nFill = -1
        End If
        nLine = -1
        If tRec.nBottom - tRec.nTop < (2 * mfOnePixelSizeY) Then
            Exit Sub
        End If
        moPicture.Line(enuDrawingTools.FilledBoxWithLine, tRec.nRight, tRec.nTop - (1 * mfOnePixelSizeY), tRec.nRight + TextWidth(sSign) + (3 * mfOnePixelSizeX), tRec.nBottom + (1 * mfOnePixelSizeY), nLine)
        moPicture.Line(enuDrawingTools.FilledBox, tRec.nRight, tRec.nTop - (1 * mfOnePixelSizeY), tRec.nRight + TextWidth(sSign) + (3 * mfOnePixelSizeX), tRec.nBottom + (1 * mfOnePixelSizeY), nFill)
        moPicture.ClipText(matTradingChevron(nType).afX(3) + (2 * mfOnePixelSizeX), matTradingChevron(nType).afY(3) + (1 * mfOnePixelSizeY), enuTextFormat.DT_PATH_ELLIPSIS, tRec.nLeft + TextWidth(sSign), tRec.nRight + TextWidth(sSign) + (3 * mfOnePixelSizeX), tRec.nTop, tRec.nBottom, sSign, &HFF000000, moFont)

    End Sub

    '******************************************************************************/
    ' Method:       IsPaired
    ' Purpose:      Determines whether a chevron is within overlap data.
    ' Inputs:       nType1 (integer) Active chevron in screen.
    '               nType2 (integer) Specific active chevron to be compared to nType1
    ' Outputs:      none
    ' Returns:      Boolean indicating if the two chevrons are in the same group e.g.
    '               2 and 3 have nType1 = 3, and nType2 = 2 or vice versa.
    '******************************************************************************/
    Private Function IsPaired(nType1 As Integer, nType2 As Integer) As Boolean

        ' Looks only in the higher index's overlap list, because groups are recorded on their
        ' higher member. A call with nType1 <= nType2 or an unavailable nType1 returns False.
        Dim nCounter As Integer
        Dim bInSameGroup As Boolean

        nCounter = 0
        bInSameGroup = False

        If matTradingChevron(nType1).bAvailable = True And nType1 > nType2 Then
            Do While nCounter < matTradingChevron(nType1).anOverlapPairs.Length - 1 And bInSameGroup = False
                If matTradingChevron(nType1).anOverlapPairs(nCounter) = nType2 Then
                    bInSameGroup = True
                End If
                nCounter = nCounter + 1
            Loop
        End If
        Return bInSameGroup

    End Function

    '******************************************************************************/
    ' Method:       HighestOrLowestOverlap
    ' Purpose:      Gets the highest or lowest (out of overlaps in the group)
    '               index number within matTradingChevron.
    ' Inputs:       nType(integer) Active chevron in screen.
    '               bIsHigh(Boolean) If true then looking for highest integer,
    '                                otherwise the lowest is sought.
    ' Outputs:      none
    ' Returns:      Integer, specifying the highest/lowest index number in the
    '               group of chevrons for the chevron of index nType.
    '******************************************************************************/
    Private Function HighestOrLowestOverlap(nType As Integer, ByVal bIsHigh As Boolean) As Integer

        ' With bIsHigh True it returns the smallest index in the group, the member drawn on top;
        ' with False it returns the largest. Example: slot 5 with members {2, 3} returns 2 or 5
        ' respectively.
        Dim nCounter As Integer
        Dim nChevronIndex As Integer

        nCounter = 0
        nChevronIndex = nType
        Do While nCounter < matTradingChevron(nType).anOverlapPairs.Length - 1
            If bIsHigh Then
                If matTradingChevron(nType).anOverlapPairs(nCounter) < nChevronIndex Then
                    nChevronIndex = matTradingChevron(nType).anOverlapPairs(nCounter)
                End If
            Else
                If matTradingChevron(nType).anOverlapPairs(nCounter) > nChevronIndex Then
                    nChevronIndex = matTradingChevron(nType).anOverlapPairs(nCounter)
                End If
            End If
            nCounter = nCounter + 1
        Loop

        Return nChevronIndex

    End Function

    ''' <summary>
    ''' Groups chevron nType with every earlier, or not yet paired, price-based visible chevron
    ''' whose polygon overlaps it vertically. It returns nType's repeat count, or 0 when skipped.
    ''' </summary>
    Private Function CheckOverlappingPrices(nType As Integer, ByRef fPrice As Single) As Integer

        Dim bClippedBottom, bClippedTop, bValueMerged As Boolean

        ' Skipped while any chevron other than slot 0 is marked clicked, so the dragged chevron is
        ' not regrouped during the drag.
        If GetClicked() > 0 Then
            Exit Function
        End If

        Dim fMergePrice As Single = 0
        Dim fScaleBottom, fScaleTop, fTitleX As Single
        Dim nTypeLocationCheck2, nHost, nTypeLocationCheck, nDirectionY1, nGuest As Integer
        Dim nOverlapCounter As Integer = 0

        fTitleX = moPicture.UserScales(enuUserScales.UserScaleAgY).tDevScale.fOriginX + 3 * mfOnePixelSizeX
        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY
        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight

        For nTypeLocationCheck = 1 To matTradingChevron.Length - 1
            ' This call passes bClippedBottom in the top-flag position, so nDirectionY1 = 1 means
            ' clipped at the top edge, which grows mnMaxHeightTop below. fPrice is ByRef, so the
            ' caller's y is clipped as well.
            fPrice = ClipTradingChevron(fPrice, fScaleBottom, fScaleTop, bClippedBottom, bClippedTop)
            If bClippedBottom Then
                nDirectionY1 = 1
            ElseIf bClippedTop Then
                nDirectionY1 = 2
            Else
                nDirectionY1 = 0
            End If
            If matTradingChevron(nTypeLocationCheck).bAvailable And Not matTradingChevron(nTypeLocationCheck).bClipped And matTradingChevron(nTypeLocationCheck).bPriceBased And (nTypeLocationCheck < nType Or (nType < nTypeLocationCheck And Not IsPaired(nTypeLocationCheck, nType))) Then
                If Not nTypeLocationCheck = 0 And CheckPriceInRange(nType, nTypeLocationCheck, fMergePrice, bValueMerged) Then
                    If Not matTradingChevron(nTypeLocationCheck).bClicked Then
                        nOverlapCounter = nOverlapCounter + 1
                        ' The higher index becomes the host that holds the list. The guest and
                        ' every member of the guest's group not yet in the host's list are added,
                        ' and each addition raises the host's nRepeat.
                        If nType > nTypeLocationCheck Then
                            nHost = nType
                            nGuest = nTypeLocationCheck
                        Else
                            nHost = nTypeLocationCheck
                            nGuest = nType
                        End If
                        matTradingChevron(nHost).anOverlapPairs(matTradingChevron(nHost).anOverlapPairs.Length - 1) = nGuest
                        ReDim Preserve matTradingChevron(nHost).anOverlapPairs(matTradingChevron(nHost).anOverlapPairs.Length)
                        matTradingChevron(nHost).nRepeat = matTradingChevron(nHost).nRepeat + 1
                        For nTypeLocationCheck2 = 0 To matTradingChevron(nGuest).anOverlapPairs.Length - 2
                            If Not ContainsOverlap(nHost, matTradingChevron(nGuest).anOverlapPairs(nTypeLocationCheck2)) Then
                                matTradingChevron(nHost).anOverlapPairs(matTradingChevron(nHost).anOverlapPairs.Length - 1) = matTradingChevron(nGuest).anOverlapPairs(nTypeLocationCheck2)
                                ReDim Preserve matTradingChevron(nHost).anOverlapPairs(matTradingChevron(nHost).anOverlapPairs.Length)
                                nOverlapCounter = nOverlapCounter + 1
                                matTradingChevron(nHost).nRepeat = matTradingChevron(nHost).nRepeat + 1
                            End If
                        Next nTypeLocationCheck2
                        ' The host takes the guest's vertical position, as returned by
                        ' CheckPriceInRange, so the group shares one line.
                        matTradingChevron(nHost).fPriceDev2 = fMergePrice
                    End If
                    If nDirectionY1 = 1 Then
                        If mnMaxHeightTop > 3 * nOverlapCounter * mfOnePixelSizeY Then
                            mnMaxHeightTop = mnMaxHeightTop
                        Else
                            mnMaxHeightTop = CInt(3 * nOverlapCounter * mfOnePixelSizeY)
                        End If
                    End If
                    If nDirectionY1 = 2 Then
                        If mnMaxHeightBottom > 3 * nOverlapCounter * mfOnePixelSizeY Then
                            mnMaxHeightBottom = mnMaxHeightBottom
                        Else
                            mnMaxHeightBottom = CInt(3 * nOverlapCounter * mfOnePixelSizeY)
                        End If
                    End If
                End If
            End If
        Next nTypeLocationCheck
        ' Returns nType's own repeat count. When nType was the guest, its count is unchanged.
        Return matTradingChevron(nType).nRepeat

    End Function

    ''' <summary>
    ''' Searches every filled slot of the overlap list, excluding the trailing empty slot.
    ''' </summary>
    Private Function ContainsOverlap(nType As Integer, nTypeToSearch As Integer) As Boolean

        For nTypeCounter As Integer = 0 To matTradingChevron(nType).anOverlapPairs.Length - 2
            If matTradingChevron(nType).anOverlapPairs(nTypeCounter) = nTypeToSearch Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Decides whether two chevron polygons overlap vertically. A tolerance widens the test when
    ''' one chevron belongs to a taller stacked group or sits in a clipped margin. On a match it
    ''' returns the lower index's y through fUpdatedPrice.
    ''' </summary>
    Private Function CheckPriceInRange(nType As Integer, nChevronType As Integer, ByRef fUpdatedPrice As Single, ByRef bOverlap As Boolean) As Boolean

        Dim bClippedBottom, bClippedTop As Boolean
        Dim fTolerance, fCheckPrice, fY, fX, fHostCenterY, fGuestCenterY, fScaleTop, fScaleBottom As Single
        Dim nTypeHigh, nPriceLimit, nTypeLow As Integer

        ' Find out if the type is high or low by its position.
        If nType > nChevronType Then
            nTypeLow = nChevronType
            nTypeHigh = nType
        Else
            nTypeLow = nType
            nTypeHigh = nChevronType
        End If

        ' nTypeLow constantly represents either the second option, or it is the lower chevron control type.
        ' nTypeHigh constantly represents either the original type or it is the highest chevron control type
        ' When cycling through all controls, the higher chevron control gets the list of controls it overlaps
        ' with, so we can use nTypeHigh in order to check what pairs have been added to the object to determine
        ' if it has already been grouped with the chosen candidate.

        fHostCenterY = (matTradingChevron(nTypeHigh).afY(2) + matTradingChevron(nTypeHigh).afY(4)) / 2
        fGuestCenterY = (matTradingChevron(nTypeLow).afY(2) + matTradingChevron(nTypeLow).afY(4)) / 2

        ' Height in device units already taken by the host's stack, at 3 pixels per member.
        nPriceLimit = CInt(matTradingChevron(nTypeHigh).nRepeat * 3 * mfOnePixelSizeY)

        ' Check the height limit:
        fTolerance = (matTradingChevron(HighestOrLowestOverlap(nTypeHigh, False)).nRepeat * 3 * mfOnePixelSizeY) - (matTradingChevron(nTypeHigh).nRepeat * 3 * mfOnePixelSizeY)

        fScaleBottom = moPicture.UserScales(sud).tDevScale.fOriginY - ((mnNonPriceConditions \ 4 + 1) * ((2 * mfOnePixelSizeY) + TextHeight("AB")))
        fScaleTop = moPicture.UserScales(sud).tDevScale.fOriginY + moPicture.UserScales(sud).tDevScale.fHeight

        fY = matTradingChevron(nTypeLow).fPriceDev2
        Call CScaling.ConvertCoordinates(moPicture.UserScales(enuUserScales.UserScaleAgY), True, 0, fY, fX, fCheckPrice)
        fCheckPrice = ClipTradingChevron(fCheckPrice, fScaleTop, fScaleBottom, bClippedTop, bClippedBottom)
        ' If the guest's centre pushed by the bottom margin falls in a clip band, the tolerance
        ' becomes that margin, or 0 when the host's own stack already covers it. The next probe
        ' does the same for the top margin.
        ClipTradingChevron(fGuestCenterY + mnMaxHeightBottom, fScaleTop, fScaleBottom, bClippedTop, bClippedBottom)
        If bClippedBottom Then
            If nPriceLimit >= mnMaxHeightBottom Then
                fTolerance = 0
            Else
                fTolerance = mnMaxHeightBottom
            End If
        End If
        ClipTradingChevron(fGuestCenterY - mnMaxHeightTop, fScaleTop, fScaleBottom, bClippedTop, bClippedBottom)
        If bClippedTop Then
            If nPriceLimit >= mnMaxHeightTop Then
                fTolerance = 0
            Else
                fTolerance = mnMaxHeightTop
            End If
        End If

        ' Check and see if the control Y values overlap:
        If (matTradingChevron(nTypeLow).afY(2) > fHostCenterY And matTradingChevron(nTypeLow).afY(2) <= Math.Round(matTradingChevron(nTypeHigh).afY(2)) + fTolerance) Or (matTradingChevron(nTypeLow).afY(4) < fHostCenterY And matTradingChevron(nTypeLow).afY(4) >= Math.Round(matTradingChevron(nTypeHigh).afY(4)) - fTolerance) Or (matTradingChevron(nTypeHigh).afY(2) + fTolerance > fGuestCenterY + 2 And matTradingChevron(nTypeHigh).afY(2) + fTolerance <= matTradingChevron(nTypeLow).afY(2)) Or (matTradingChevron(nTypeHigh).afY(4) - fTolerance < fGuestCenterY - 2 And matTradingChevron(nTypeHigh).afY(4) - fTolerance >= matTradingChevron(nTypeLow).afY(4)) Then
            fUpdatedPrice = fY
            Return True
        End If
        Return False

    End Function

    '******************************************************************************/
    ' Method:       ClipTradingChevron
    ' Purpose:      Determines if a chevron is at screen limits.
    ' Inputs:       fPriceDev (single) Price deviation for the specific chevron.
    '               fTitleY
    '               fVolumeY
    '               bClippedTop (Boolean) Boolean determining if the chevron is
    '                                       partially off the top of the screen.
    '               bClippedBottom (Boolean) Boolean determining if the chevron is
    '                                         partially off the bottom of the screen.
    ' Outputs:      none
    ' Returns:      fModifiedPriceDev (single) Price deviation that is modified if
    '                                          the chevron is clipped to be closer
    '                                          to the center of the screen.
    '******************************************************************************/
    Private Function ClipTradingChevron(fPriceDev As Single, ByVal fTitleY As Single, ByVal fVolumeY As Single, ByRef bClippedTop As Boolean, ByRef bClippedBottom As Boolean) As Single

        ' Pulls a y position back inside the plot, keeping half a chevron height plus one pixel
        ' and the edge margin free. It reports which edge was hit through the ByRef flags.
        Dim fModifiedPriceDev, fCondition As Single
        If mnNonPriceConditions > 0 Then
            ' Each row holds up to four non-price conditions, and one row is always reserved: 5
            ' conditions give 5 \ 4 + 1 = 2 rows, each a text height plus 2 pixels tall.
            fCondition = (mnNonPriceConditions \ 4 + 1) * ((2 * mfOnePixelSizeY) + TextHeight("AB"))
        Else
            fCondition = 0
        End If
        Dim fScaleBottom As Single = fVolumeY - fCondition
        ' Example with one pixel = 1 unit, mnHeight 12, no margins or conditions, and edges at 20
        ' and 500: a y of 495 becomes 493 (clipped at the bottom), and a y of 25 becomes 27
        ' (clipped at the top).
        If fPriceDev >= fScaleBottom - (((mnHeight / 2) + (1)) * mfOnePixelSizeY + mnMaxHeightBottom) Then
            fModifiedPriceDev = fScaleBottom - (((mnHeight / 2) + (1)) * mfOnePixelSizeY + mnMaxHeightBottom)
            bClippedBottom = True
            bClippedTop = False
        ElseIf fPriceDev <= fTitleY + (((mnHeight / 2) + (1)) * mfOnePixelSizeY + mnMaxHeightTop) Then
            fModifiedPriceDev = fTitleY + (((mnHeight / 2) + (1)) * mfOnePixelSizeY + mnMaxHeightTop)
            bClippedTop = True
            bClippedBottom = False
        Else
            fModifiedPriceDev = fPriceDev
            bClippedBottom = False
            bClippedTop = False
        End If

        Return fModifiedPriceDev

    End Function

    '******************************************************************************/
    ' Method:       TextHeight
    ' Purpose:      Returns height of text in terms of its pixel height.
    ' Inputs:       sText (string) Text to be measured in terms of its height.
    ' Outputs:      none
    ' Returns:      Single, specifying a text height measurement.
    '******************************************************************************/
    Private Function TextHeight(sText As String) As Single

        ' Measures with moFont, which Draw or ChevronAreaWidth must have cloned first.
        TextHeight = moPicture.TextHeightEx(sText, moFont)

    End Function

    '******************************************************************************/
    ' Method:       TextWidth
    ' Purpose:      Returns the width of text in terms of its pixel width.
    ' Inputs:       sText (string) Text to be measured in terms of its width.
    ' Outputs:      none
    ' Returns:      Single, specifying a text width measurement.
    '******************************************************************************/
    Private Function TextWidth(sText As String) As Single

        TextWidth = moPicture.TextWidthEx(sText, moFont)

    End Function

    ''' <summary>
    ''' Rebuilds the chevron context menu from the current plan state. It returns False only when no
    ''' picture is attached.
    ''' </summary>
    Private Function InitializeChevronMenu(ByRef oChevronMenu As CContextMenu) As Boolean

        If moPicture Is Nothing Then Exit Function

        Dim oMenuItem As CMenuItem
        Dim tState As ITradePlan.TypeTradePlanState

        oChevronMenu.Dispose()
        oMenuItem = New CMenuItem()

        oMenuItem.Initialize(TL("Chevron Menu"), "mnuChartMenu", False)
        ' The state is queried at level 0 rather than at the dragged level.
        tState = moTradePlanManager.TradePlanState(DirectCast(moDP, CNSDPBase), 0)
        If tState.bCompleted = False Then
            ' The same menu ID closes a position or cancels the order, depending on whether a
            ' position exists.
            If tState.bPosition Then
                oMenuItem.AddItem(TL("Close Position"), "mnuClosePosition", False)
            Else
                oMenuItem.AddItem(TL("Cancel Order"), "mnuClosePosition", False)
            End If

            ' Apply, Edit and Remove are offered only when the chart shows the plan's own
            ' timeframe; a completed plan offers only Remove.
            If DirectCast(moDP, CNSDPBase).Periodicity = tState.nPeriodicity AndAlso DirectCast(moDP, CNSDPBase).Compression = tState.nCompression Then
                oMenuItem.AddItem("-", "mnuApplyTradePlanBreak", False)
                If tState.nNumSteps = 0 Then
                    oMenuItem.AddItem(TL("Apply Trade Plan"), "mnuApplyTradePlan", False)
                Else
                    oMenuItem.AddItem(TL("Edit Trade Plan"), "mnuEditTradePlan", False)
                    oMenuItem.AddItem(TL("Remove Trade Plan"), "mnuUnapplyTradePlan", False)
                End If
            End If
        Else
            oMenuItem.AddItem(TL("Remove Trade Plan"), "mnuUnapplyTradePlan", False)
        End If
        oChevronMenu.Initialize(oMenuItem)

        Return True

    End Function

    '******************************************************************************/
    ' Method:       DrawStopsIntoBuffers
    ' Purpose:      Draws stops into the screen.
    ' Inputs:       ByVal fOri_X           (Single) origin position for x coordinate of the chart.
    '               ByVal fOri_Y           (Single) origin position for y coordinate of the chart.
    '               ByVal fWidth           (Single) Width of the graph in pixels.
    '               ByVal fHeight          (Single) Height of the graph in pixels.
    '               ByVal nStartRec        (Integer) Start TBO on the current graph to plot.
    '               ByVal nEndRec          (Integer) End TBO on the current graph to plot.
    ' Outputs:      none
    ' Returns:      none
    '******************************************************************************/
    Private Sub DrawStopsIntoBuffers(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)

        ' Plots each started step's conditions into the stops buffer through a system plot, marks
        ' the completion bar of a completed plan, and then draws the child graphs.
        Dim fOrderLevel As Single
        Dim nNextRec, nHoldRec, nEndBarRec, nColorHolder, nHoldEndBarRec As Integer
        Dim tConditionType As enuSignals
        Dim nProgress As Integer
        Dim oTradeCondition As ITradeCondition
        Dim oDisplaySettings As INSDisplaySettings
        Dim oAltGraph As CGraphBase
        Dim oPlan As ITradePlan
        Dim oStep As ITradeStep

        If moDP Is Nothing Then
            Exit Sub
        End If

        If DirectCast(moDP, CNSDPBase).NumRec <= 0 Then
            Exit Sub
        End If

        ' The stops buffer is created once and cleared on each call. DestroyBuffers zeroes the
        ' handle, so the buffer is created again after each Draw.
        If mnStopsBuffer = 0 Then
            mnStopsBuffer = moPicture.CreateBuffer(Me, enuZOrder.Background, "TradePlanStops")
        End If

        moPicture.ClearBuffer(mnStopsBuffer)
        moPicture.EnableBuffer(mnStopsBuffer, True, 0)

        If moPlot Is Nothing Then
            ' Created on first use through the parent graph manager, then reinitialised with this
            ' object as owner. Later calls only call Terminate(True) on the existing plot.
            moPlot = DirectCast(moGraphManager.CreateSystemPlot(moDP, DirectCast(moDP, CNSDPBase).Periodicity, DirectCast(moDP, CNSDPBase).Compression, "", "CTradePlanPlotManager", enuPlotType.Bar, "CTradePlanPlotManager", Me), CSystemPlotExBase)
            moPlot.Terminate(False)
            moPlot.ProgID = "CTradePlanPlotManager"
            moPlot.Initialize(Me, moDP, DirectCast(moDP, CNSDPBase).Periodicity, DirectCast(moDP, CNSDPBase).Compression, "", enuPlotType.Bar, CType(-1, enuPCDChartZone))
            moPlot.Name = "CTradePlanPlotManager"
        Else
            moPlot.Terminate(True)
        End If

        oPlan = moTradePlanManager.TradePlan(DirectCast(moDP, CNSDPBase).Symbol, DirectCast(moDP, CNSDPBase).Country, DirectCast(moDP, CNSDPBase).Exchange, DirectCast(moDP, CNSDPBase).SymbolType)

        ' Check if an active trade plan for the selected symbol exists.
        If oPlan Is Nothing Then
            Exit Sub
        End If
        ' Stops are plotted only when the chart shows the plan's own timeframe.
        If oPlan.Periodicity <> DirectCast(moDP, CNSDPBase).Periodicity Or oPlan.Compression <> DirectCast(moDP, CNSDPBase).Compression Then
            Exit Sub
        End If

        oDisplaySettings = moTemplate.GetDisplaySettings

        If oPlan.Completed Then
            ' For a completed plan, nNextRec holds the bar of the completion date; it caps every
            ' step's end bar and positions the completion marker.
            nNextRec = COrderUtils.FindRecordByDate(DirectCast(moDP, CNSDPBase), oPlan.CompletedDate)
        End If

        nColorHolder = CUtility.ReverseColor(oDisplaySettings.LineColor("ChartOptions", "ColorTPMarkersBrokerage", Color.White.ToArgb)) Or &HFF000000
        For nProgress = 0 To oPlan.CurrentStep
            oStep = oPlan.Steps(nProgress)
            If oPlan.Completed = True Then
                nEndBarRec = nNextRec
            Else
                nEndBarRec = mnEndRec
            End If
            If oStep.Started Then
                If oStep.IsLong = True Then
                    tConditionType = enuSignals.Bullish
                Else
                    tConditionType = enuSignals.Bearish
                End If
                ' Find the max end date.
                For Each oTradeCondition In oStep.Conditions
                    ' The end bar is the earliest valid execution or satisfaction bar among the
                    ' step's conditions. Example: a start of 500, a stop executed at 480 and a
                    ' volume order at 490 give 480, because later or negative bars fall back to
                    ' the running value.
                    nHoldEndBarRec = nEndBarRec
                    Select Case oTradeCondition.ConditionType
                        Case ITradeCondition.enuConditionType.Volume
                            nEndBarRec = COrderUtils.FindRecordByDate(DirectCast(moDP, CNSDPBase), CType(oTradeCondition, ITradePlanOrder).DateExecuted)
                        Case ITradeCondition.enuConditionType.ReverseSignal
                            nEndBarRec = COrderUtils.FindRecordByDate(DirectCast(moDP, CNSDPBase), oTradeCondition.DateSatisfied)
                        Case ITradeCondition.enuConditionType.StopOrder
                            nEndBarRec = COrderUtils.FindRecordByDate(DirectCast(moDP, CNSDPBase), CType(oTradeCondition, ITradePlanOrder).DateExecuted)
                    End Select
                    If nEndBarRec > nHoldEndBarRec Or nEndBarRec < 0 Then
                        nEndBarRec = nHoldEndBarRec
                    End If
                Next
                If nEndBarRec < 0 Then
                    nEndBarRec = mnEndRec
                End If
                ' Step through and plot all supported conditions.
                For Each oTradeCondition In oStep.Conditions

                    Dim oChainSignals As New CSignals
                    ' Check if the trade step was created before the trade condition was created.
                    If oTradeCondition.DateModified > oStep.StartDate Then
                        nHoldRec = COrderUtils.FindRecordByDate(DirectCast(moDP, CNSDPBase), oTradeCondition.DateModified)
                    Else
                        nHoldRec = COrderUtils.FindRecordByDate(DirectCast(moDP, CNSDPBase), oStep.StartDate)
                    End If
                    ' Add a buy or sell signal to the signals
                    ' Make sure that the lower bound is >= 0 and that the
                    ' the lower bound <= upper bound.
                    If nHoldRec >= 0 And nEndBarRec >= nHoldRec Then
                        ' Only later steps set a level. For step 0 fOrderLevel keeps its initial
                        ' 0, and each later step keeps the previous value unless it sets one.
                        If nProgress > 0 Then
                            If oTradeCondition.UseInitialOrderLevel And oPlan.InitialOrderLevel > 0 Then
                                fOrderLevel = CSng(oPlan.InitialOrderLevel)
                            Else
                                fOrderLevel = CSng(oPlan.GetOrderLevel(DirectCast(moDP, CNSDPBase), nProgress, mnEndRec))
                            End If
                        End If
                        ' Add the rotating signals.
                        oChainSignals.AddSignal(tConditionType, fOrderLevel, nHoldRec)
                        oChainSignals.AddSignal(enuSignals.EndOfChainID, nEndBarRec)

                        Call oTradeCondition.Plot(DirectCast(moDP, CNSDPBase), oChainSignals, moOTUtility.IndicatorLib(), moPlot, oDisplaySettings, Nothing, Nothing)
                    End If
                    oChainSignals.Reset()
                Next ' oTradeCondition
            End If
        Next
        ' Paint in the first order line if it has already been completed:
        If oPlan.Completed Then
            If nNextRec >= 0 Then
                ' The completion bar gets a vertical marker spanning its High to Low, in the
                ' step-marker colour converted to an OLE colour.
                moPlot.PlotPriceVerticalMarker(nNextRec, DirectCast(moDP, CNSDPBase).High(nNextRec), DirectCast(moDP, CNSDPBase).Low(nNextRec), ColorTranslator.ToOle(Color.FromArgb(nColorHolder)), enuLineStyle.Solid, 1)
            End If
        End If

        ' Draw all the child graphs.
        For Each oAltGraph In mcolGraphs.Values
            oAltGraph.Draw(fOri_X, fOri_Y, fWidth, fHeight, nStartRec, nEndRec)
        Next oAltGraph

    End Sub

    ''' <summary>
    ''' Paints every chevron buffer and then the stops buffer; slots whose handle is 0 are skipped.
    ''' </summary>
    Friend Sub DrawBuffers()

        Dim tTradingChevron As TypeTradingChevron

        If moPicture Is Nothing Or matTradingChevron Is Nothing Then Exit Sub

        For Each tTradingChevron In matTradingChevron
            If tTradingChevron.nBuffer <> 0 Then
                moPicture.DrawBuffer(tTradingChevron.nBuffer)
            End If
        Next

        If mnStopsBuffer <> 0 Then
            moPicture.DrawBuffer(mnStopsBuffer)
        End If

    End Sub

    '******************************************************************************/
    ' Method:       DestroyBuffers
    ' Purpose:      Destroys buffers holding chevron data.
    ' Inputs:       none
    ' Outputs:      none
    ' Returns:      none
    '******************************************************************************/
    Private Sub DestroyBuffers()

        Dim nIndex As Integer

        ' Every handle is zeroed after destruction, so the drawing methods create fresh buffers on
        ' the next Draw.
        If moPicture Is Nothing = False Then
            ' Destroy the trade plan buffer.
            If matTradingChevron Is Nothing = False Then
                For nIndex = 0 To matTradingChevron.Length - 1
                    If matTradingChevron(nIndex).nBuffer <> 0 Then
                        moPicture.DestroyBuffer(matTradingChevron(nIndex).nBuffer)
                        matTradingChevron(nIndex).nBuffer = 0
                    End If
                Next
            End If

            If mnStopsBuffer <> 0 Then
                moPicture.DestroyBuffer(mnStopsBuffer)
                mnStopsBuffer = 0
            End If
        End If

    End Sub

    Friend ReadOnly Property Dragging As Boolean
        Get
            ' Lets other code see whether a chevron drag with movement is in progress; MouseUp
            ' resets it.
            Return mbDragging
        End Get
    End Property

#Region "Structures"

    ' Rectangle type.
    Private Structure TypeRect
        ''' <summary>
        ''' The fields are Integers, so the Single coordinates that DrawTradingChevron assigns are
        ''' converted and rounded on assignment.
        ''' </summary>
        Friend nLeft As Integer
        Friend nTop As Integer
        Friend nRight As Integer
        Friend nBottom As Integer
    End Structure

    ' State type trade plan.
    Private Structure TypeState
        ''' <summary>
        ''' Level most recently dragged on a virtual stop chevron; fOrderLevel holds the order level
        ''' and is passed to every TradePlanState query.
        ''' </summary>
        Friend fStopLevel As Single
        Friend fOrderLevel As Single
        ''' <summary>
        ''' Index of the chevron being dragged, or -1. SetTypeInfo uses it to keep the clicked mark
        ''' across rebuilds.
        ''' </summary>
        Friend nClicked As Integer
        ''' <summary>
        ''' Index under the cursor from the last MouseMove, or 0 when nothing is hovered; it selects
        ''' which chevron gets a price box.
        ''' </summary>
        Friend nMouseOver As Integer
        Friend bEditMode As Boolean
    End Structure

    Private Structure TypeStepRecord
        ''' <summary>
        ''' Device x of the step's start marker, clamped to the scale origin for the last step when
        ''' it starts left of the view.
        ''' </summary>
        Friend fXPos As Single
        Friend nRecNum As Integer
        Friend bLastOrder As Boolean
        ''' <summary>
        ''' True when a leader line may start at fXPos.
        ''' </summary>
        Friend bDrawn As Boolean
    End Structure

    ' Type of trading chevron.
    Private Structure TypeTradingChevron
        Friend fCurrentPrice As Single
        ''' <summary>
        ''' Device y after clipping and grouping. For a stacked chevron it is the shared line of its
        ''' group, and the leader line is drawn at it.
        ''' </summary>
        Friend fPriceDev2 As Single
        ''' <summary>
        ''' Five polygon points for price-based chevrons, or two rectangle corners for non-price
        ''' ones (set in DrawNonPriceStops).
        ''' </summary>
        Friend afX() As Single
        Friend afY() As Single
        Friend sLabel As String
        ''' <summary>
        ''' Together with nStep, identifies the order or condition in the plan for Adjust and
        ''' Replace calls.
        ''' </summary>
        Friend nIndex As Integer
        ''' <summary>
        ''' Indexes of lower chevrons grouped with this one, always ending in one empty trailing
        ''' slot.
        ''' </summary>
        Friend anOverlapPairs() As Integer
        ''' <summary>
        ''' Number of group members recorded on this chevron. It sets the rightward shift and the
        ''' margin growth, and is reset to 0 after drawing.
        ''' </summary>
        Friend nRepeat As Integer
        Friend nType As enuChevronTypes
        Friend nStep As Integer
        Friend bClicked As Boolean
        Friend bAvailable As Boolean
        Friend bPriceBased As Boolean
        Friend bThreshold As Boolean
        Friend bCloseButton As Boolean
        Friend nFillColor As Integer
        Friend nTextColor As Integer
        ''' <summary>
        ''' Index of the parent chevron for a threshold condition (condition parent + 2), or -1
        ''' otherwise.
        ''' </summary>
        Friend nParent As Integer
        ''' <summary>
        ''' Picture buffer handle owned by this slot; 0 means no buffer exists.
        ''' </summary>
        Friend nBuffer As Integer
        Friend bFulcrum As Boolean
        Friend nFulcrumID As Integer
        Friend nPeriodicity As enuPeriodicity
        Friend nCompression As Short
        ''' <summary>
        ''' True when the chevron's price fell into a clip band when it was set; clipped chevrons
        ''' are skipped by the overlap search and the width measure.
        ''' </summary>
        Friend bClipped As Boolean
    End Structure
#End Region

End Class
