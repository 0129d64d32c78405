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

    ''' <summary>Takes over the stops edited in frmSignalWithStopsSettings.</summary>
    Friend Sub SetStopsData(ByVal dtStops As DataTable, ByVal dtParameters As DataTable, ByVal dsData As DataSet)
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
        moPicture = Nothing
        moGraphManager = Nothing
        moDP = Nothing
    End Sub

    Public Sub Draw(ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer) Implements IOTGraph.Draw
        Throw New NotImplementedException()
    End Sub

    Public Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseDown
        Throw New NotImplementedException()
    End Function

    Public Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseMove
        Throw New NotImplementedException()
    End Function

    Public Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.MouseUp
        Throw New NotImplementedException()
    End Function

    Public Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean Implements IOTGraph.MouseScroll
        Return False
    End Function

    Public Function DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.DblClick
        Throw New NotImplementedException()
    End Function

    Public Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements IOTGraph.KeyDown
        Return False
    End Function

    Public Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements IOTGraph.Delete
        Throw New NotImplementedException()
    End Function

    ''' <summary>Opens the settings dialog of the signal and its stops.</summary>
    Public Function DoSettings(ByVal oParent As Object) As Boolean Implements IOTGraph.DoSettings
        Dim oForm As New frmSignalWithStopsSettings
        oForm.Initialize(Me, moPicture, mnExitExecution, mnOptimizeExitsBy, mdtStops, mdtParameters, mdsData)
        oForm.ShowDialog()
        oForm.GetValues(mnExitExecution, mnOptimizeExitsBy)
        oForm.Dispose()
        Return mbDirty
    End Function

    Public Sub Refresh() Implements IOTGraph.Refresh
        If moPicture IsNot Nothing Then moPicture.Refresh()
    End Sub

    Public Function IsOutdated(ByVal oDP As IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fYy As Single) As Boolean Implements IOTGraph.IsOutdated
        Return mfX < fX1
    End Function

    Public Function GetProperties(ByVal nPropId As Short) As Object Implements IOTGraph.GetProperties
        If nPropId = -9999 Then Return mnGraphScale
        Return Nothing
    End Function

    Public Sub SetProperties(ByVal nPropId As Short, ByVal oValue As Object) Implements IOTGraph.SetProperties
        If nPropId = -9999 Then mnGraphScale = CInt(oValue)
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
        Dim oData As Object() = {mfX, mfY, mnGraphScale, CInt(mnExitExecution), CInt(mnOptimizeExitsBy), mdtStops, mdtParameters}
        Call New BinaryFormatter().Serialize(oStream, oData)
        Return oStream.ToArray()
    End Function

    Public Sub SetSettings(ByVal oValue As Object) Implements IOTGraph.SetSettings
        Dim oData As Object()
        If oValue Is Nothing Then Exit Sub
        oData = CType(New BinaryFormatter().Deserialize(New MemoryStream(CType(oValue, Byte()))), Object())
        mfX = CSng(oData(0))
        mfY = CSng(oData(1))
        mnGraphScale = CInt(oData(2))
        mnExitExecution = CType(oData(3), CBlockStops.enumExitExecution)
        mnOptimizeExitsBy = CType(oData(4), enuCalculationType)
        mdtStops = CType(oData(5), DataTable)
        mdtParameters = CType(oData(6), DataTable)
        mbDirty = False
    End Sub

    Public ReadOnly Property IsEmpty() As Boolean Implements IOTGraph.IsEmpty
        Get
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
        mfX = fX
        mfY = fY
        mbDirty = True
    End Sub

End Class
