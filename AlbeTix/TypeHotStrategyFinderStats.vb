''' <summary>
''' Holds eight result figures for one strategy and serializes them as a fixed 32-byte record.
''' ToBinary and FromBinary use the same field order and types, and that shared order is all that
''' makes a stream readable, so changing one without the other misreads every later field.
''' </summary>
<System.Runtime.InteropServices.Guid("6F5BD244-59D0-441d-AF3C-98B94FE0937E")> Public Structure TypeHotStrategyFinderStats
    Public fPPTNT As Single
    Public nNT As Integer
    Public nNL As Integer
    Public nNS As Integer
    Public fHR As Single
    Public fAPR As Single
    Public fPPT As Single
    Public fPPercent As Single

    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)

        Dim sNativeException As String = String.Empty

        Try

            ' Layout: one Single, three Int32s, four Singles, 4 bytes each, little-endian.
            oBin.Write(fPPTNT)
            oBin.Write(nNT)
            oBin.Write(nNL)
            oBin.Write(nNS)
            oBin.Write(fHR)
            oBin.Write(fAPR)
            oBin.Write(fPPT)
            oBin.Write(fPPercent)

        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)

        Dim sNativeException As String = String.Empty

        Try

            ' Assigns into Me, so call it on a variable, not a copy; on a short stream the fields
            ' already read keep their new values.
            fPPTNT = CType(oBin.ReadSingle, Single)
            nNT = CType(oBin.ReadInt32, Integer)
            nNL = CType(oBin.ReadInt32, Integer)
            nNS = CType(oBin.ReadInt32, Integer)
            fHR = CType(oBin.ReadSingle, Single)
            fAPR = CType(oBin.ReadSingle, Single)
            fPPT = CType(oBin.ReadSingle, Single)
            fPPercent = CType(oBin.ReadSingle, Single)

        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

    End Sub

End Structure
