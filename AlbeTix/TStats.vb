''' <summary>
''' Holds signal fields and backtest and forward-test statistics for one strategy run, but only the
''' backtest counters and ratios plus BarsPerYear are persisted. ToBinaryBTOnly and FromBinaryBTOnly
''' must stay mirror images, because the record has no field markers or length and the reader just
''' takes bytes in the order they were written. As a structure it is copied on assignment, so
''' statistics read into a copy do not reach the original.
''' </summary>
<System.Runtime.InteropServices.Guid("7986B5A3-9FF6-4BBA-B591-7EF0834C95B9")> Public Structure TSTATS
    Public sig As Integer
    Public sigUnMasked As Integer
    Public adv As Short
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> Public sStrategy As String
    Public fATR As Single
    Public nAdvCutoff As Short
    Public dBTBeginDate As Date
    Public dBTEndDate As Date
    Public bthr As Integer
    Public btsr As Single
    Public btapr As Single
    Public btnp As Single
    Public fBTAvgPerTrade As Single '-- Backtested average percent per trade
    Public btnl As Short
    Public btns As Short
    Public btnt As Short
    Public btpl As Short
    Public btps As Short
    Public btpt As Short
    Public btzs As Single
    Public bttdays As Short
    Public fthr As Integer
    Public ftsr As Single
    Public ftapr As Single
    Public ftnp As Single
    Public fFTAvgPerTrade As Single
    Public ftnl As Short
    Public ftns As Short
    Public ftnt As Short
    Public ftpl As Short
    Public ftps As Short
    Public ftpt As Short
    Public ftzs As Single
    Public fttdays As Short
    Public DaysInSig As Short
    Public SigType As Short

    Public BarsPerYear As Integer 'Synch Backtest with Forward Test
    Public lGSig As Integer 'GSD-Specific-For GSD Trading Mode
    Public fGSigCount As Single 'GSD-Specific-For GSD Trading Mode

    ''' <summary>
    ''' Writes a 38-byte record: one Int32 (4), four Singles (16), seven Int16s (14) and one Int32
    ''' (4), little-endian as BinaryWriter always writes. Members not written here keep whatever the
    ''' reading instance already holds after a round trip.
    ''' </summary>
    Public Sub ToBinaryBTOnly(ByVal oBin As System.IO.BinaryWriter)

        Dim sNativeException As String = String.Empty

        Try
            oBin.Write(bthr)
            oBin.Write(btsr)
            oBin.Write(btapr)
            oBin.Write(btnp)
            oBin.Write(fBTAvgPerTrade) '-- Backtested average percent per trade
            oBin.Write(btnl)
            oBin.Write(btns)
            oBin.Write(btnt)
            oBin.Write(btpl)
            oBin.Write(btps)
            oBin.Write(btpt)
            oBin.Write(bttdays)

            oBin.Write(BarsPerYear)

        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

    End Sub

    ''' <summary>
    ''' Assigns into Me, so call it on a variable or an array element; on a copy returned by a
    ''' property or function, the values read are lost with the copy.
    ''' </summary>
    Public Sub FromBinaryBTOnly(ByVal oBin As System.IO.BinaryReader)

        Dim sNativeException As String = String.Empty

        Try
            ' Types and order must match ToBinaryBTOnly exactly, since a reader one field off
            ' shifts every later value; on a short stream the fields already assigned keep their
            ' new values.
            bthr = CType(oBin.ReadInt32, Integer)
            btsr = CType(oBin.ReadSingle, Single)
            btapr = CType(oBin.ReadSingle, Single)
            btnp = CType(oBin.ReadSingle, Single)
            fBTAvgPerTrade = CType(oBin.ReadSingle, Single) '-- Backtested average percent per trade
            btnl = CType(oBin.ReadInt16, Short)
            btns = CType(oBin.ReadInt16, Short)
            btnt = CType(oBin.ReadInt16, Short)
            btpl = CType(oBin.ReadInt16, Short)
            btps = CType(oBin.ReadInt16, Short)
            btpt = CType(oBin.ReadInt16, Short)
            bttdays = CType(oBin.ReadInt16, Short)
            BarsPerYear = CType(oBin.ReadInt32, Integer)

        Catch oEX As System.Exception When FilterNativeException(IntPtr.Zero, sNativeException)
            LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
        End Try

    End Sub

End Structure
