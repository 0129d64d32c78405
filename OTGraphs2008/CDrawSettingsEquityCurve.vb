Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' The colours the equity curves of the portfolio simulation are drawn in, one per method plus
''' the summary; all CDrawEquityCurve objects of the window share one instance.
''' </summary>
Public Class CDrawSettingsEquityCurve

    Private Shared ReadOnly manDefaultColors() As Integer = { _
        &HFF0000FF, &HFF008000, &HFFFF0000, &HFF800080, &HFFFF8000, &HFF008080, &HFF808000, &HFF000080, &HFF800000, &HFF404040}

    Private manColor() As Integer
    Private mnLineWidth As Short = 1

    Public Sub New(ByVal nNumMethods As Integer)
        ReDim manColor(nNumMethods)
        For i As Integer = 0 To nNumMethods
            manColor(i) = manDefaultColors(i Mod manDefaultColors.Length)
        Next
    End Sub

    Public ReadOnly Property NumMethods() As Integer
        Get
            Return manColor.Length - 1
        End Get
    End Property

    ''' <summary>The colour of method nMethod (NumMethods = the summary).</summary>
    Public Property Color(ByVal nMethod As Integer) As Integer
        Get
            Return manColor(nMethod)
        End Get
        Set(ByVal Value As Integer)
            manColor(nMethod) = Value
        End Set
    End Property

    Public Property LineWidth() As Short
        Get
            Return mnLineWidth
        End Get
        Set(ByVal Value As Short)
            mnLineWidth = Value
        End Set
    End Property

    Public Function GetSettings() As Byte()
        Dim oMem As New MemoryStream
        Dim oBin As New BinaryWriter(oMem)
        oBin.Write(manColor.Length)
        For Each nColor As Integer In manColor
            oBin.Write(nColor)
        Next
        oBin.Write(mnLineWidth)
        oBin.Flush()
        Return oMem.ToArray()
    End Function

    ''' <summary>Takes the stored colours; a blob of another method count keeps the rest.</summary>
    Public Sub SetSettings(ByVal abSettings() As Byte)
        If abSettings Is Nothing OrElse abSettings.Length < 4 Then Exit Sub
        Dim oBin As New BinaryReader(New MemoryStream(abSettings))
        Dim nCount As Integer = oBin.ReadInt32()
        For i As Integer = 0 To nCount - 1
            Dim nColor As Integer = oBin.ReadInt32()
            If i < manColor.Length Then manColor(i) = nColor
        Next
        mnLineWidth = oBin.ReadInt16()
    End Sub

End Class
