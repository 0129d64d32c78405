''' <summary>
''' Holds the values of one trade-plan order and moves them to and from a binary stream or into a
''' new instance. ToBinary and FromBinary share one fixed 32-byte layout (Single, Int32, Double
''' date, three Singles, Int32), so a field added to one must be added to the other at the same
''' position. Each method logs an exception only when FilterNativeException returns True; otherwise
''' the exception goes on to the caller.
''' </summary>
<System.Runtime.InteropServices.Guid("5FDAB916-006D-462c-9F91-81C4956C4E2E")> Public Class COrderTradePlan
    Public fQuantity As Single
    Public nTBO As Integer
    Public dDate As Date
    Public fPrice As Single
    Public fCommissions As Single
    Public fExchangeRate As Single
    Public nConditionIndex As Integer
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sCondition As String

    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        Dim sNativeException As String = String.Empty

        Try

            oBin.Write(fQuantity)
            oBin.Write(nTBO)
            ' The date is stored as an OLE Automation Double, so its Kind is lost, and a default
            ' Date.MinValue is written as 0 and reads back as the OLE Automation base date, not as
            ' MinValue.
            oBin.Write(dDate.ToOADate)
            oBin.Write(fPrice)
            oBin.Write(fCommissions)
            oBin.Write(fExchangeRate)
            oBin.Write(nConditionIndex)


        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        Dim sNativeException As String = String.Empty

        Try

            ' Reads in exactly the order ToBinary writes; if the stream ends part way, the fields
            ' read so far keep their new values and the rest keep their old ones.
            fQuantity = CType(oBin.ReadSingle, Single)
            nTBO = CType(oBin.ReadInt32, Integer)

            dDate = Date.FromOADate(oBin.ReadDouble)

            fPrice = CType(oBin.ReadSingle, Single)
            fCommissions = CType(oBin.ReadSingle, Single)
            fExchangeRate = CType(oBin.ReadSingle, Single)
            nConditionIndex = CType(oBin.ReadInt32, Integer)


        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

    End Sub

    Public Function Clone() As COrderTradePlan
        Dim sNativeException As String = String.Empty

        Try
            Dim oNewTradeStanding As New COrderTradePlan

            oNewTradeStanding.fQuantity = fQuantity
            oNewTradeStanding.nTBO = nTBO
            oNewTradeStanding.dDate = dDate
            oNewTradeStanding.fPrice = fPrice
            oNewTradeStanding.fCommissions = fCommissions
            oNewTradeStanding.fExchangeRate = fExchangeRate
            oNewTradeStanding.nConditionIndex = nConditionIndex

            Return oNewTradeStanding

        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

        ' Reached only after a logged exception, so callers of Clone must allow for Nothing.
        Return Nothing

    End Function
End Class
