' Declares a drawable chart object. Initialize binds it to a picture, a graph manager and a data
' object, and Terminate is the matching teardown. Draw paints records nStartRec through nEndRec
' into the rectangle Ori_X, Ori_Y, Width, Height. The mouse, double-click and delete handlers
' receive the same rectangle with the point, so they can relate the point to the drawn area.
' Properties, settings and tag values pass as Object keyed by id.
Option Strict On
Option Explicit On

<Runtime.InteropServices.Guid("8C6C7DA7-0A96-41E9-9565-357829A45E78")> _
    Public Interface IOTGraph
        Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As IOTDP)
        Sub Terminate()
        ''' <summary>
        ''' Ori_X and Ori_Y are the origin, and Width and Height the size, of the drawing area.
        ''' </summary>
        Sub Draw(ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
        Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
        Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
        ''' <summary>
        ''' Unlike the other pointer handlers, MouseScroll receives no width or height, only the
        ''' origin.
        ''' </summary>
        Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean
        Function DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
        Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
        Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
        Function DoSettings(ByVal oParent As Object) As Boolean
        Sub Refresh()
        ''' <summary>
        ''' Takes a data object, a date span and two points, and returns a Boolean.
        ''' </summary>
        Function IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fYy As Single) As Boolean
        ''' <summary>
        ''' Properties are addressed by a Short id with Object values, so callers must know each
        ''' id's value type.
        ''' </summary>
        Function GetProperties(ByVal nPropId As Short) As Object
        Sub SetProperties(ByVal nPropId As Short, ByVal oValue As Object)
        ReadOnly Property Type() As enuGraphType
        Property GraphScale() As Integer
        ReadOnly Property Dirty() As Boolean
        Property Selected() As Boolean
        Property DataObject() As IOTDP
        ReadOnly Property PictureObject() As IOTPicture
        ''' <summary>
        ''' Settings and tags pass as untyped Object, so callers cast them to the type they expect.
        ''' </summary>
        Function GetSettings() As Object
        Sub SetSettings(ByVal oValue As Object)
        ReadOnly Property IsEmpty() As Boolean
        Function GetTag() As Object
        Sub SetTag(ByVal oValue As Object)
        ReadOnly Property Name() As String
        Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
    End Interface
