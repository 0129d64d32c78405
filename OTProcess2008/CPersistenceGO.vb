Option Strict Off
Option Explicit On

Imports System.IO
Imports AlbeTix

''' <summary>
''' The stored form of a chart's graphical objects: one blob (BBlob) that holds each object's settings blob
''' (SBlob) with its chart area. Layout: Int32 count, then per object the area ID (string), Int32 size and the
''' settings bytes. A settings blob starts with Int32 version, Int32 graph type (as the graphs write them).
''' </summary>
Public Class CPersistenceGO

    Private ReadOnly mlstItems As New List(Of KeyValuePair(Of String, Byte()))
    Private mnEnum As Integer
    Private msEnumArea As String = ""

    Public Sub AddSBlob2BBlob(ByVal abySBlob() As Byte, ByVal nSize As Integer, ByVal sAreaID As String)
        Dim aby(nSize - 1) As Byte
        Array.Copy(abySBlob, aby, nSize)
        mlstItems.Add(New KeyValuePair(Of String, Byte())(sAreaID, aby))
    End Sub

    Public Property BBlob() As Byte()
        Get
            Dim oMem As New MemoryStream
            Dim oBin As New BinaryWriter(oMem)
            oBin.Write(mlstItems.Count)
            For Each oItem As KeyValuePair(Of String, Byte()) In mlstItems
                oBin.Write(If(oItem.Key, ""))
                oBin.Write(oItem.Value.Length)
                oBin.Write(oItem.Value)
            Next
            oBin.Flush()
            Return oMem.ToArray()
        End Get
        Set(ByVal abyBlob() As Byte)
            Dim oBin As BinaryReader
            Dim nCount As Integer
            mlstItems.Clear()
            If abyBlob Is Nothing OrElse abyBlob.Length < 4 Then Exit Property
            oBin = New BinaryReader(New MemoryStream(abyBlob))
            nCount = oBin.ReadInt32()
            For i As Integer = 1 To nCount
                Dim sArea As String = oBin.ReadString()
                Dim nSize As Integer = oBin.ReadInt32()
                mlstItems.Add(New KeyValuePair(Of String, Byte())(sArea, oBin.ReadBytes(nSize)))
            Next
        End Set
    End Property

    ''' <summary>Starts an enumeration over the objects of one chart area ("" = all).</summary>
    Public Sub EnumBegin(ByVal sAreaID As String)
        mnEnum = 0
        msEnumArea = If(sAreaID, "")
    End Sub

    ''' <summary>The next object: its graph type, chart area and settings blob; False at the end.</summary>
    Public Function EnumNextSBlob(ByRef nGraphType As enuGraphType, ByRef sAreaID As String, ByRef abySBlob() As Byte) As Boolean
        Do While mnEnum < mlstItems.Count
            Dim oItem As KeyValuePair(Of String, Byte()) = mlstItems(mnEnum)
            mnEnum += 1
            If Len(msEnumArea) = 0 OrElse oItem.Key = msEnumArea Then
                sAreaID = oItem.Key
                abySBlob = oItem.Value
                nGraphType = CType(If(abySBlob.Length >= 8, BitConverter.ToInt32(abySBlob, 4), -1), enuGraphType)
                Return True
            End If
        Loop
        Return False
    End Function

End Class
