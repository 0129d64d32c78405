''' <summary>
''' Describes a stored result for one symbol and bar size, identified by Id, that writes itself to
''' and reads itself from a binary stream. FromBinary must read fields in exactly the order and
''' types ToBinary wrote them.
''' </summary>
<System.Runtime.InteropServices.Guid("AE27F7B4-1FD9-4835-B296-492E62E999D3")> _
Public Interface IDataStoreResult
    ReadOnly Property Symbol() As String
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property SymbolType() As enuSymbolType
    ReadOnly Property Periodicity() As enuPeriodicity
    ReadOnly Property Compression() As Integer
    ReadOnly Property Id() As String

    Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
    Sub FromBinary(ByVal oBin As System.IO.BinaryReader)

End Interface
