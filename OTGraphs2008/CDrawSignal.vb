Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' One signal marker on the chart: the signal (enuSignals) at a bar (TBO) and price, drawn with
''' the picture's signal symbol.
''' </summary>
<System.Runtime.InteropServices.Guid(modGUIDs.CDrawSignalClassId)> _
Public Class CDrawSignal
    Inherits CDrawTrendline

    ''' <summary>
    ''' Marks one signal on the chart by handing the signal value and the first point, in device
    ''' coordinates, to the picture's signal drawing; its settings blob wraps the base line's blob
    ''' and adds the signal.
    ''' </summary>
    Private mnSignal As enuSignals

    Public Sub New()
        MyBase.New(enuGraphType.enuGraphTypeSignal)
    End Sub

    Public Property Signal() As enuSignals
        Get
            Return mnSignal
        End Get
        Set(ByVal Value As enuSignals)
            mnSignal = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Signal"
        End Get
    End Property

    Protected Overrides Sub DrawFigure(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single)
        moPicture.DrawSignal(mnSignal, ToDevX(mafX(0)), ToDevY(mafY(0)))
    End Sub

    Public Overrides Function GetSettings() As Byte()
        ' The base blob goes first with its length ahead of it, then the signal as a 32-bit
        ' integer; SetSettings reads them back in that order.
        Dim abBase() As Byte = MyBase.GetSettings()
        Dim oMem As New MemoryStream
        Dim oBin As New BinaryWriter(oMem)
        oBin.Write(abBase.Length)
        oBin.Write(abBase)
        oBin.Write(CInt(mnSignal))
        oBin.Flush()
        Return oMem.ToArray()
    End Function

    Public Overrides Sub SetSettings(ByVal oSettings() As Byte)
        ' An empty or missing blob leaves both the base settings and the signal unchanged.
        If oSettings Is Nothing OrElse oSettings.Length = 0 Then Exit Sub
        Dim oBin As New BinaryReader(New MemoryStream(oSettings))
        MyBase.SetSettings(oBin.ReadBytes(oBin.ReadInt32()))
        mnSignal = CType(oBin.ReadInt32(), enuSignals)
    End Sub

End Class
