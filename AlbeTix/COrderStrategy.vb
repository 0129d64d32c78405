Option Strict Off
Option Explicit On

''' <summary>
''' One trade of a strategy: entry and exit bars, prices, profit and the stops that were active,
''' with the trade-plan orders that filled it. ToBinary and FromBinary write and read the same
''' layout, so a saved vote line gives back its orders.
''' </summary>
<System.Runtime.InteropServices.Guid(COrderStrategy_GUID)> Public Class COrderStrategy
    ''' <summary>
    ''' The record indexes and execution codes are stored as four-byte Int32 values, written and
    ''' read in declaration order.
    ''' </summary>
    Public nEntryRec As Integer
    Public nExitRec As Integer
    Public nSigEntryRec As Integer
    Public nSigExitRec As Integer
    Public nEntryExecution As Integer
    Public nExitExecution As Integer
    Public fEntryValue As Single
    Public fExitValue As Single
    Public fEntryExchangeRate As Single
    Public fExitExchangeRate As Single
    Public fProfitPctGross As Single
    Public fProfitPctNet As Single
    Public fAPR As Single
    Public fMargin As Single
    Public nADV As Integer
    Public bLong As Boolean
    Public bMechanical As Boolean
    Public sSource As String
    ''' <summary>
    ''' asStops, afStopLevels and abStopActive are matched by index. ToBinary takes the count from
    ''' asStops alone, pads a shorter level or flag array with 0 and False, and drops any extra
    ''' entries past that count.
    ''' </summary>
    Public asStops() As String
    Public afStopLevels() As Single
    Public abStopActive() As Boolean
    ''' <summary>
    ''' Slots may be Nothing. Each slot is stored behind a Boolean flag, so FromBinary leaves those
    ''' same slots Nothing.
    ''' </summary>
    Public aoOrderTradePlan() As COrderTradePlan

    ''' <summary>
    ''' Writes the scalar fields in the order FromBinary reads them, then the stop triples and the
    ''' trade-plan orders, each group led by an Int32 count. An exception stops writing part-way and
    ''' leaves the bytes already written in the stream. It is logged only when FilterNativeException
    ''' returns True; otherwise it propagates to the caller.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        Dim sNativeException As String = String.Empty
        Dim nCount As Integer
        Dim i As Integer

        Try
            oBin.Write(nEntryRec)
            oBin.Write(nExitRec)
            oBin.Write(nSigEntryRec)
            oBin.Write(nSigExitRec)
            oBin.Write(nEntryExecution)
            oBin.Write(nExitExecution)
            oBin.Write(fEntryValue)
            oBin.Write(fExitValue)
            oBin.Write(fEntryExchangeRate)
            oBin.Write(fExitExchangeRate)
            oBin.Write(fProfitPctGross)
            oBin.Write(fProfitPctNet)
            oBin.Write(fAPR)
            oBin.Write(fMargin)
            oBin.Write(nADV)
            oBin.Write(bLong)
            oBin.Write(bMechanical)
            ' BinaryWriter.Write throws on a Nothing string, so a missing source is written as an
            ' empty string and reads back as String.Empty, not Nothing.
            oBin.Write(If(sSource, String.Empty))

            ' The stop arrays run in step; a missing array counts as empty.
            nCount = If(asStops Is Nothing, 0, asStops.Length)
            oBin.Write(nCount)
            For i = 0 To nCount - 1
                oBin.Write(If(asStops(i), String.Empty))
                ' Example: three stops with only two levels and two flags write the third level as
                ' 0 and the third flag as False, so the reader still gets three full triples.
                oBin.Write(If(afStopLevels Is Nothing OrElse i > UBound(afStopLevels), 0.0!, afStopLevels(i)))
                oBin.Write(If(abStopActive Is Nothing OrElse i > UBound(abStopActive), False, abStopActive(i)))
            Next

            nCount = If(aoOrderTradePlan Is Nothing, 0, aoOrderTradePlan.Length)
            oBin.Write(nCount)
            For i = 0 To nCount - 1
                oBin.Write(aoOrderTradePlan(i) IsNot Nothing)
                If aoOrderTradePlan(i) IsNot Nothing Then aoOrderTradePlan(i).ToBinary(oBin)
            Next
        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites every field from the stream in ToBinary's order. A stored count of 0 makes ReDim
    ''' build zero-length arrays, so a strategy saved with no stops or orders reads back with empty
    ''' arrays rather than Nothing.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        Dim sNativeException As String = String.Empty
        Dim nCount As Integer
        Dim i As Integer

        Try
            nEntryRec = oBin.ReadInt32
            nExitRec = oBin.ReadInt32
            nSigEntryRec = oBin.ReadInt32
            nSigExitRec = oBin.ReadInt32
            nEntryExecution = oBin.ReadInt32
            nExitExecution = oBin.ReadInt32
            fEntryValue = oBin.ReadSingle
            fExitValue = oBin.ReadSingle
            fEntryExchangeRate = oBin.ReadSingle
            fExitExchangeRate = oBin.ReadSingle
            fProfitPctGross = oBin.ReadSingle
            fProfitPctNet = oBin.ReadSingle
            fAPR = oBin.ReadSingle
            fMargin = oBin.ReadSingle
            nADV = oBin.ReadInt32
            bLong = oBin.ReadBoolean
            bMechanical = oBin.ReadBoolean
            sSource = oBin.ReadString

            nCount = oBin.ReadInt32
            ' The three arrays are sized before any triple is read. If a read fails inside the
            ' loop, the later elements stay Nothing, 0 and False.
            ReDim asStops(nCount - 1)
            ReDim afStopLevels(nCount - 1)
            ReDim abStopActive(nCount - 1)
            For i = 0 To nCount - 1
                asStops(i) = oBin.ReadString
                afStopLevels(i) = oBin.ReadSingle
                abStopActive(i) = oBin.ReadBoolean
            Next

            nCount = oBin.ReadInt32
            ReDim aoOrderTradePlan(nCount - 1)
            For i = 0 To nCount - 1
                ' A False flag marks a slot that was Nothing when written, and it stays Nothing
                ' after the ReDim above.
                If oBin.ReadBoolean Then
                    aoOrderTradePlan(i) = New COrderTradePlan
                    aoOrderTradePlan(i).FromBinary(oBin)
                End If
            Next
        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try
    End Sub
End Class
