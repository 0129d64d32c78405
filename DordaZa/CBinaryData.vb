Imports System.Collections.Generic
Imports System.IO

''' <summary>
''' Commands of the download-server (Gateway) protocol.
''' </summary>
Public Enum enuNSCommand As Short
    ''' <summary>
    ''' Each command goes on the wire as its Int16 value (see ToBytes and FromBody), so the numbers
    ''' must stay as the peer expects them.
    ''' </summary>
    enuNone = 0
    enuNSLogin = 1
    enuNSLogout = 2
    enuPing = 3
    enuPong = 4
End Enum

''' <summary>
''' One protocol message: a command and numbered, typed fields. On the wire (little-endian):
''' Int32 length of the rest, Int16 command, Int16 field count, then per field Int16 number,
''' Byte kind and the value (Byte; Int16; Int32; Double (dates as OLE Automation); Int32 length +
''' UTF-8 bytes for strings; Int32 length + bytes; Int32 count + strings; Int32 count + Int32s).
''' </summary>
Public Class CBinaryData

    ''' <summary>
    ''' These byte codes are written before each field's value. FromBody maps them back, and an
    ''' unknown code there ends the read with an exception.
    ''' </summary>
    Private Enum enuFieldKind As Byte
        enuByte = 1
        enuShort = 2
        enuInt = 3
        enuDate = 4
        enuString = 5
        enuByteArray = 6
        enuStringArray = 7
        enuIntArray = 8
    End Enum

    Private mnType As enuNSCommand
    ''' <summary>
    ''' Sorted by field number, so ToBytes writes fields in ascending number order. Setting a number
    ''' again replaces its value, so each number appears at most once.
    ''' </summary>
    Private moFields As New SortedList(Of Short, Object)

    Public Property Type() As enuNSCommand
        Get
            Return mnType
        End Get
        Set(ByVal Value As enuNSCommand)
            mnType = Value
        End Set
    End Property

    Public Sub Reset()
        mnType = enuNSCommand.enuNone
        moFields.Clear()
    End Sub

    Public Function HasField(ByVal nField As Short) As Boolean
        Return moFields.ContainsKey(nField)
    End Function

    Public Sub SetByte(ByVal nField As Short, ByVal nValue As Byte)
        ' The stored .NET type of the value chooses its wire kind in ToBytes, so SetShort and
        ' SetInt on the same number go out with different kinds and sizes.
        moFields(nField) = nValue
    End Sub
    Public Sub SetShort(ByVal nField As Short, ByVal nValue As Short)
        moFields(nField) = nValue
    End Sub
    Public Sub SetInt(ByVal nField As Short, ByVal nValue As Integer)
        moFields(nField) = nValue
    End Sub
    Public Sub SetDate(ByVal nField As Short, ByVal dValue As Date)
        moFields(nField) = dValue
    End Sub
    Public Sub SetString(ByVal nField As Short, ByVal sValue As String)
        ' Nothing is stored as an empty value (here an empty string), so ToBytes never meets
        ' Nothing and the field reads back empty, not Nothing; the three array setters do the
        ' same.
        moFields(nField) = If(sValue, "")
    End Sub
    Public Sub SetByteArray(ByVal nField As Short, ByVal abValue() As Byte)
        moFields(nField) = If(abValue, New Byte() {})
    End Sub
    Public Sub SetStringArray(ByVal nField As Short, ByVal asValue() As String)
        moFields(nField) = If(asValue, New String() {})
    End Sub
    Public Sub SetIntArray(ByVal nField As Short, ByVal anValue() As Integer)
        moFields(nField) = If(anValue, New Integer() {})
    End Sub

    Private Function GetField(ByVal nField As Short) As Object
        ' A missing field throws instead of yielding a default, so callers should test optional
        ' fields with HasField first.
        If Not moFields.ContainsKey(nField) Then Throw New InvalidDataException("Field " & nField & " missing in the message.")
        Return moFields(nField)
    End Function

    Public Function GetByte(ByVal nField As Short) As Byte
        ' The getters convert the stored value. A field stored with SetInt as 300 and read with
        ' GetByte throws OverflowException. The array getters need the exact array type or throw
        ' InvalidCastException.
        Return CByte(GetField(nField))
    End Function
    Public Function GetShort(ByVal nField As Short) As Short
        Return CShort(GetField(nField))
    End Function
    Public Function GetInt(ByVal nField As Short) As Integer
        Return CInt(GetField(nField))
    End Function
    Public Function GetDate(ByVal nField As Short) As Date
        Return CDate(GetField(nField))
    End Function
    Public Function GetString(ByVal nField As Short) As String
        Return CStr(GetField(nField))
    End Function
    Public Function GetByteArray(ByVal nField As Short) As Byte()
        Return CType(GetField(nField), Byte())
    End Function
    Public Function GetStringArray(ByVal nField As Short) As String()
        Return CType(GetField(nField), String())
    End Function
    Public Function GetIntArray(ByVal nField As Short) As Integer()
        Return CType(GetField(nField), Integer())
    End Function

    Private Shared Sub WriteString(ByVal oWriter As BinaryWriter, ByVal sValue As String)
        ' The length prefix counts UTF-8 bytes, not characters: "é" is written as length 2
        ' followed by two bytes.
        Dim abValue() As Byte = System.Text.Encoding.UTF8.GetBytes(sValue)
        oWriter.Write(abValue.Length)
        oWriter.Write(abValue)
    End Sub

    Private Shared Function ReadString(ByVal oReader As BinaryReader) As String
        Return System.Text.Encoding.UTF8.GetString(oReader.ReadBytes(oReader.ReadInt32()))
    End Function

    ''' <summary>
    ''' The whole message, length prefix included.
    ''' </summary>
    Public Function ToBytes() As Byte()
        ' The body is built first because the length prefix needs its size. A ping with no fields
        ' gives a 4-byte body and the 8-byte message 04 00 00 00 03 00 00 00.
        Dim oBody As New MemoryStream
        Dim oWriter As New BinaryWriter(oBody)
        oWriter.Write(CShort(mnType))
        ' The field count goes out as Int16, so CShort throws OverflowException beyond 32767
        ' fields.
        oWriter.Write(CShort(moFields.Count))
        For Each oPair As KeyValuePair(Of Short, Object) In moFields
            oWriter.Write(oPair.Key)
            Dim oValue As Object = oPair.Value
            If TypeOf oValue Is Byte Then
                oWriter.Write(enuFieldKind.enuByte) : oWriter.Write(CByte(oValue))
            ElseIf TypeOf oValue Is Short Then
                oWriter.Write(enuFieldKind.enuShort) : oWriter.Write(CShort(oValue))
            ElseIf TypeOf oValue Is Integer Then
                oWriter.Write(enuFieldKind.enuInt) : oWriter.Write(CInt(oValue))
            ElseIf TypeOf oValue Is Date Then
                ' Dates travel as OLE Automation doubles and return through Date.FromOADate.
                oWriter.Write(enuFieldKind.enuDate) : oWriter.Write(CDate(oValue).ToOADate())
            ElseIf TypeOf oValue Is String Then
                oWriter.Write(enuFieldKind.enuString) : WriteString(oWriter, CStr(oValue))
            ElseIf TypeOf oValue Is Byte() Then
                Dim abValue() As Byte = CType(oValue, Byte())
                oWriter.Write(enuFieldKind.enuByteArray) : oWriter.Write(abValue.Length) : oWriter.Write(abValue)
            ElseIf TypeOf oValue Is String() Then
                Dim asValue() As String = CType(oValue, String())
                oWriter.Write(enuFieldKind.enuStringArray) : oWriter.Write(asValue.Length)
                For Each sValue As String In asValue
                    ' A Nothing element is written as an empty string and so reads back as empty.
                    WriteString(oWriter, If(sValue, ""))
                Next
            Else
                Dim anValue() As Integer = CType(oValue, Integer())
                oWriter.Write(enuFieldKind.enuIntArray) : oWriter.Write(anValue.Length)
                For Each nValue As Integer In anValue
                    oWriter.Write(nValue)
                Next
            End If
        Next
        oWriter.Flush()
        ' Sized for the body plus the 4-byte prefix (upper bound Length + 3). BitConverter uses
        ' the machine's byte order, which is little-endian on x86 and x64 and matches
        ' BinaryWriter.
        Dim abMessage(CInt(oBody.Length) + 3) As Byte
        BitConverter.GetBytes(CInt(oBody.Length)).CopyTo(abMessage, 0)
        ' GetBuffer can be longer than the written data, so only oBody.Length bytes are copied.
        Array.Copy(oBody.GetBuffer(), 0, abMessage, 4, CInt(oBody.Length))
        Return abMessage
    End Function

    ''' <summary>
    ''' Reads a message body (the bytes after the length prefix).
    ''' </summary>
    Public Shared Function FromBody(ByVal abBody() As Byte) As CBinaryData
        ' The caller must strip the 4-byte length prefix first. Past the end of abBody the
        ' fixed-size reads throw EndOfStreamException. A field number met twice keeps its last
        ' value, and the command is cast without checking its range.
        Dim oData As New CBinaryData
        Dim oReader As New BinaryReader(New MemoryStream(abBody))
        Dim nCount As Short
        oData.mnType = CType(oReader.ReadInt16(), enuNSCommand)
        nCount = oReader.ReadInt16()
        For i As Integer = 1 To nCount
            Dim nField As Short = oReader.ReadInt16()
            Select Case CType(oReader.ReadByte(), enuFieldKind)
                Case enuFieldKind.enuByte : oData.moFields(nField) = oReader.ReadByte()
                Case enuFieldKind.enuShort : oData.moFields(nField) = oReader.ReadInt16()
                Case enuFieldKind.enuInt : oData.moFields(nField) = oReader.ReadInt32()
                Case enuFieldKind.enuDate : oData.moFields(nField) = Date.FromOADate(oReader.ReadDouble())
                Case enuFieldKind.enuString : oData.moFields(nField) = ReadString(oReader)
                Case enuFieldKind.enuByteArray : oData.moFields(nField) = oReader.ReadBytes(oReader.ReadInt32())
                Case enuFieldKind.enuStringArray
                    ' An array count of 0 gives an empty array (upper bound -1).
                    Dim asValue(oReader.ReadInt32() - 1) As String
                    For j As Integer = 0 To asValue.Length - 1
                        asValue(j) = ReadString(oReader)
                    Next
                    oData.moFields(nField) = asValue
                Case enuFieldKind.enuIntArray
                    Dim anValue(oReader.ReadInt32() - 1) As Integer
                    For j As Integer = 0 To anValue.Length - 1
                        anValue(j) = oReader.ReadInt32()
                    Next
                    oData.moFields(nField) = anValue
                Case Else
                    ' Without the kind the value's size is unknown, so no later field could be
                    ' found; the whole message is refused.
                    Throw New InvalidDataException("Unknown field kind in the message.")
            End Select
        Next
        Return oData
    End Function

End Class

