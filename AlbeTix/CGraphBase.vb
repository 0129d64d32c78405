Option Strict Off
Option Explicit On

''' <summary>
''' Base of the graphs drawn on a chart (OTTradePlanEngine2008.CTradePlanPlotManager): the members
''' a graph must supply are MustOverride; the IOTGraph members a graph may leave alone answer that
''' nothing was handled. IOTGraph reaches all of them through the forwarders below.
''' </summary>
Public MustInherit Class CGraphBase
    Implements IOTGraph

    ''' <summary>
    ''' Holds whatever SetTag last stored, Nothing until then; the class reads it only to hand it
    ''' back through GetTag.
    ''' </summary>
    Private moTag As Object

    ''' <summary>
    ''' Takes a COTDPBase while IOTGraph.Initialize supplies an IOTDP: the forwarder below relies on
    ''' Option Strict Off to convert it at run time, so the data object passed through IOTGraph must
    ''' be a COTDPBase (or Nothing) or the call throws InvalidCastException.
    ''' </summary>
    Public MustOverride Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
    Public MustOverride Sub Terminate()
    Public MustOverride Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
    Public MustOverride Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    Public MustOverride Function MouseMove(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    Public MustOverride Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
    Public MustOverride Function GetProperties(ByVal nPropID As Short) As Object
    Public MustOverride Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
    Public MustOverride ReadOnly Property Type() As enuGraphType
    Public MustOverride Property GraphScale() As Integer
    Public MustOverride Property Selected() As Boolean
    ''' <summary>
    ''' These use Byte arrays while IOTGraph exchanges settings as Object; the forwarders convert at
    ''' run time, so a value given to IOTGraph.SetSettings that is not a Byte array (or Nothing)
    ''' throws InvalidCastException.
    ''' </summary>
    Public MustOverride Function GetSettings() As Byte()
    Public MustOverride Sub SetSettings(ByVal oSettings() As Byte)
    Public MustOverride ReadOnly Property IsEmpty() As Boolean
    Public MustOverride ReadOnly Property Name() As String

    ''' <summary>
    ''' GetTag and SetTag share moTag; a subclass that overrides one of them should override the
    ''' other, or the value it stores is not the one returned.
    ''' </summary>
    Public Overridable Function GetTag() As Object
        Return moTag
    End Function
    Public Overridable Sub SetTag(ByVal oTag As Object)
        moTag = oTag
    End Sub
    ''' <summary>
    ''' Unlike the other pointer handlers, MouseScroll gets no width or height, only the origin.
    ''' </summary>
    Public Overridable Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single) As Boolean
        Return False
    End Function
    Public Overridable Function DblClick(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function
    Public Overridable Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
        Return False
    End Function
    Public Overridable Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Return False
    End Function
    Public Overridable Function DoSettings(ByVal oParent As Object) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Refresh and Move have empty bodies, so in the base class they change nothing; a subclass
    ''' that needs either overrides it.
    ''' </summary>
    Public Overridable Sub Refresh()
    End Sub
    ''' <summary>
    ''' Reports no graph as outdated unless a subclass overrides it, whatever data object, date
    ''' range or coordinates are passed.
    ''' </summary>
    Public Overridable Function IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Always False here, so IOTGraph.Dirty reads False for any graph that does not override this.
    ''' </summary>
    Public Overridable ReadOnly Property Dirty() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Auto-implemented: it starts as Nothing and stores whatever is assigned, including through
    ''' IOTGraph.DataObject; nothing in this class copies Initialize's oDP into it, so it stays
    ''' Nothing until a caller or subclass sets it.
    ''' </summary>
    Public Overridable Property DataObject() As IOTDP
    ''' <summary>
    ''' Returns Nothing unless overridden, even after Initialize has received a picture, since the
    ''' base keeps no reference to it.
    ''' </summary>
    Public Overridable ReadOnly Property PictureObject() As IOTPicture
        Get
            Return Nothing
        End Get
    End Property
    Public Overridable Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
    End Sub

#Region "   Implements IOTGraph"
	''' <summary>
	''' These IOTGraph members are Private, so outside callers reach them only through the
	''' interface; each calls the Overridable or MustOverride member of the same name, so a subclass
	''' override is what IOTGraph callers get.
	''' </summary>
	Private Sub IOTGraph_Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As IOTDP) Implements IOTGraph.Initialize
		Initialize(oPicture, oGraphManager, oDP)
	End Sub
	Private Sub IOTGraph_Terminate() Implements IOTGraph.Terminate
		Terminate()
	End Sub
	''' <summary>
	''' Arguments pass through by position; the differing names (Ori_X against fOri_X) change
	''' nothing.
	''' </summary>
	Private Sub IOTGraph_Draw(ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer) Implements IOTGraph.Draw
		Draw(Ori_X, Ori_Y, Width, Height, nStartRec, nEndRec)
	End Sub
	Private Function IOTGraph_MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseDown
		Return MouseDown(nButton, nShift, fX, fY, Ori_X, Ori_Y, Width, Height)
	End Function
	Private Function IOTGraph_MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseMove
		Return MouseMove(nButton, nShift, fX, fY, Ori_X, Ori_Y, Width, Height)
	End Function
	Private Function IOTGraph_MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseUp
		Return MouseUp(nButton, nShift, fX, fY, Ori_X, Ori_Y, Width, Height)
	End Function
	Private Function IOTGraph_MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean Implements IOTGraph.MouseScroll
		Return MouseScroll(bScrollUp, nKey, fX, fY, Ori_X, Ori_Y)
	End Function
	Private Function IOTGraph_DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.DblClick
		Return DblClick(fX, fY, Ori_X, Ori_Y, Width, Height)
	End Function
	Private Function IOTGraph_KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraph.KeyDown
		Return KeyDown(nKeyCode, nShift)
	End Function
	Private Function IOTGraph_Delete(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.Delete
		Return Delete(fX, fY, Ori_X, Ori_Y, Width, Height)
	End Function
	Private Function IOTGraph_DoSettings(ByVal oParent As Object) As Boolean Implements IOTGraph.DoSettings
		Return DoSettings(oParent)
	End Function
	Private Sub IOTGraph_Refresh() Implements IOTGraph.Refresh
		Refresh()
	End Sub
	''' <summary>
	''' fYy is handed on as IsOutdated's fY2; all seven arguments keep their order.
	''' </summary>
	Private Function IOTGraph_IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fYy As Single) As Boolean Implements IOTGraph.IsOutdated
		Return IsOutdated(oDP, dMinX, dMaxX, fX1, fY1, fX2, fYy)
	End Function
	Private Function IOTGraph_GetProperties(ByVal nPropId As Short) As Object Implements IOTGraph.GetProperties
		Return GetProperties(nPropId)
	End Function
	Private Sub IOTGraph_SetProperties(ByVal nPropId As Short, ByVal oValue As Object) Implements IOTGraph.SetProperties
		SetProperties(nPropId, oValue)
	End Sub
	Private ReadOnly Property IOTGraph_Type() As enuGraphType Implements IOTGraph.Type
		Get
			Return Type
		End Get
	End Property
	''' <summary>
	''' The setter writes through to the subclass's GraphScale, so whatever that setter does also
	''' runs for IOTGraph callers.
	''' </summary>
	Private Property IOTGraph_GraphScale() As Integer Implements IOTGraph.GraphScale
		Get
			Return GraphScale
		End Get
		Set(ByVal Value As Integer)
			GraphScale = Value
		End Set
	End Property
	Private ReadOnly Property IOTGraph_Dirty() As Boolean Implements IOTGraph.Dirty
		Get
			Return Dirty
		End Get
	End Property
	''' <summary>
	''' As with GraphScale, setting IOTGraph.Selected runs the subclass's Selected setter.
	''' </summary>
	Private Property IOTGraph_Selected() As Boolean Implements IOTGraph.Selected
		Get
			Return Selected
		End Get
		Set(ByVal Value As Boolean)
			Selected = Value
		End Set
	End Property
	Private Property IOTGraph_DataObject() As IOTDP Implements IOTGraph.DataObject
		Get
			Return DataObject
		End Get
		Set(ByVal Value As IOTDP)
			DataObject = Value
		End Set
	End Property
	Private ReadOnly Property IOTGraph_PictureObject() As IOTPicture Implements IOTGraph.PictureObject
		Get
			Return PictureObject
		End Get
	End Property
	''' <summary>
	''' The Byte array from GetSettings goes out typed as Object; IOTGraph callers must cast it
	''' back.
	''' </summary>
	Private Function IOTGraph_GetSettings() As Object Implements IOTGraph.GetSettings
		Return GetSettings()
	End Function
	''' <summary>
	''' oValue is converted to Byte() at run time under Option Strict Off as SetSettings is called.
	''' </summary>
	Private Sub IOTGraph_SetSettings(ByVal oValue As Object) Implements IOTGraph.SetSettings
		SetSettings(oValue)
	End Sub
	Private ReadOnly Property IOTGraph_IsEmpty() As Boolean Implements IOTGraph.IsEmpty
		Get
			Return IsEmpty
		End Get
	End Property
	''' <summary>
	''' Tag access goes through the Overridable GetTag and SetTag, so an override replaces moTag for
	''' IOTGraph callers too.
	''' </summary>
	Private Function IOTGraph_GetTag() As Object Implements IOTGraph.GetTag
		Return GetTag()
	End Function
	Private Sub IOTGraph_SetTag(ByVal oValue As Object) Implements IOTGraph.SetTag
		SetTag(oValue)
	End Sub
	Private ReadOnly Property IOTGraph_Name() As String Implements IOTGraph.Name
		Get
			Return Name
		End Get
	End Property
	''' <summary>
	''' With the base Move empty, this call has no effect for graphs that do not override Move.
	''' </summary>
	Private Sub IOTGraph_Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IOTGraph.Move
		Move(fX, fY, fWidth, fHeight)
	End Sub
#End Region
End Class
