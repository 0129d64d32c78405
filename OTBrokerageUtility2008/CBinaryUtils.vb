' Converts orders, positions and accounts to and from a compact binary record format built on
' BinaryWriter and BinaryReader over in-memory streams. Each record is a fixed sequence of fields,
' with strings stored as a one-byte length followed by the characters and dates stored as OLE
' Automation doubles. The reader must pull fields in exactly the order the writer wrote them,
' because nothing in a record marks where a field starts. The byte-array entry points wrap a
' MemoryStream around the data and hand a shared reader to the per-record decoders. Each decoder
' advances the stream by exactly one record, so records can be read back to back. Each method logs
' exceptions accepted by FilterNativeException and then returns its default value.
Imports System.IO
Imports System.Runtime.InteropServices
Imports AlbeTix

Partial Public Class CBinaryUtils
#Region "Orders"

    ''' <summary>
    ''' Serialises one order into anBytes and returns its length, or 0 when the catch path runs. The
    ''' fields are written by the BinaryWriter overload, and OrderFromBinary(BinaryReader) reads
    ''' them back in the same order.
    ''' </summary>
    Public Shared Function OrderToBinary(ByVal oOrder As IOrder, ByRef anBytes() As Byte) As Integer
        Dim sNativeInfo As String = String.Empty

        Try

            Dim oStream As New MemoryStream
            Dim oBin As New BinaryWriter(oStream)

            OrderToBinary(oOrder, oBin)

            ' ReDim takes an upper bound, so the array gets one byte more than the stream holds; a
            ' 50-byte record yields 51 elements, with the last one left at zero.
            ReDim anBytes(CInt(oStream.Length))
            ' GetBuffer returns the stream's whole internal buffer, which can be larger than its
            ' content, so only oStream.Length bytes are copied.
            Array.Copy(oStream.GetBuffer, anBytes, oStream.Length)

            oBin.Close()

            If Not anBytes Is Nothing Then Return anBytes.Length

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            ' Only exceptions for which the FilterNativeException filter returns True reach this
            ' point; the stack trace and sNativeInfo are logged, and the function falls through to
            ' return 0.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Decodes a buffer of back-to-back order records into the open-order collection, keyed by each
    ''' order's OrderNumber. A Nothing or empty buffer adds nothing.
    ''' </summary>
    Public Shared Sub OrdersFromBinary(ByVal colOpenOrders As IOrderCollection, ByVal anOrderData() As Byte)
        Dim sNativeInfo As String = String.Empty

        Try
            If Not anOrderData Is Nothing AndAlso anOrderData.Length > 0 Then
                Dim oStream As New MemoryStream(anOrderData)
                Dim oBin As New BinaryReader(oStream)
                Dim oOrder As IOrder

                ' Reading stops once one byte or fewer remains, so a single trailing byte, like
                ' the padding the ToBinary functions add, is never taken as the start of a record.
                Do While oStream.Position < oStream.Length - 1
                    oOrder = OrderFromBinary(oBin)
                    colOpenOrders.AddOrder(oOrder.OrderNumber, oOrder)
                Loop

                oBin.Close()
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same record loop as the open-order overload, but it appends to a history list without a key
    ''' and stops at the first record that decodes to Nothing.
    ''' </summary>
    Public Shared Sub OrdersFromBinary(ByVal colHistOrders As IOrderHistoryList, ByVal anOrderData() As Byte)
        Dim sNativeInfo As String = String.Empty

        Try
            If Not anOrderData Is Nothing AndAlso anOrderData.Length > 0 Then
                Dim oStream As New MemoryStream(anOrderData)
                Dim oBin As New BinaryReader(oStream)

                Dim oOrder As IOrder

                Do While oStream.Position < oStream.Length - 1
                    oOrder = OrderFromBinary(oBin)
                    ' A decoder returns Nothing when its catch path runs, and the rest of the
                    ' stream can no longer be trusted to line up on a record boundary.
                    If oOrder Is Nothing Then Exit Do
                    colHistOrders.AddOrder(oOrder)
                Loop

                oBin.Close()
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Decodes a single order from a standalone buffer and returns Nothing for a Nothing or empty
    ''' buffer; any bytes after the first record are ignored.
    ''' </summary>
    Public Shared Function OrderFromBinary(ByVal anOrderData() As Byte) As IOrder
        Dim sNativeInfo As String = String.Empty

        Try
            If Not anOrderData Is Nothing AndAlso anOrderData.Length > 0 Then
                Dim oStream As New MemoryStream(anOrderData)
                Dim oBin As New BinaryReader(oStream)
                Dim oOrder As IOrder

                oOrder = OrderFromBinary(oBin)

                oBin.Close()

                Return oOrder
            Else
                Return Nothing
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads one order record from the reader's current position and leaves the reader just past
    ''' it, so callers can loop over concatenated records. The field order here is the wire format:
    ''' inserting, removing or reordering a read shifts every later field.
    ''' </summary>
    Public Shared Function OrderFromBinary(ByVal oReader As BinaryReader) As IOrder
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oOrder As IOrder = New COrder()

            oOrder.AccountName = StringFromBinary(oReader)
            oOrder.Symbol = StringFromBinary(oReader)
            oOrder.Country = StringFromBinary(oReader)
            oOrder.Exchange = StringFromBinary(oReader)
            ' Enumeration-style fields are stored as 2-byte Int16 values, TimeLimit as a 4-byte
            ' Int32, and booleans as one byte each.
            oOrder.SymbolType = oReader.ReadInt16
            oOrder.Periodicity = oReader.ReadInt16
            oOrder.Compression = oReader.ReadInt16
            oOrder.OrderNumber = StringFromBinary(oReader)
            oOrder.Token = StringFromBinary(oReader)
            oOrder.Message = StringFromBinary(oReader)
            oOrder.RemoteID = StringFromBinary(oReader)
            oOrder.TraderID = StringFromBinary(oReader)
            oOrder.OrigTraderID = StringFromBinary(oReader)
            oOrder.Route = StringFromBinary(oReader)
            oOrder.OrderAction = oReader.ReadInt16
            oOrder.OrderType = oReader.ReadInt16
            oOrder.OrderEvent = oReader.ReadInt16
            oOrder.TimeInForce = oReader.ReadInt16
            oOrder.VolumeType = oReader.ReadInt16
            oOrder.TimeLimit = oReader.ReadInt32
            oOrder.Acknowledged = oReader.ReadBoolean
            ' Dates are stored as OLE Automation doubles; for example, 0.0 decodes to 30 December
            ' 1899 midnight, and the fractional part is the time of day.
            oOrder.BarExecutedDate = Date.FromOADate(oReader.ReadDouble)
            oOrder.BarSubmittedDate = Date.FromOADate(oReader.ReadDouble)
            oOrder.OrderDate = Date.FromOADate(oReader.ReadDouble)
            oOrder.ExecutionDate = Date.FromOADate(oReader.ReadDouble)
            oOrder.OrderAtTime = Date.FromOADate(oReader.ReadDouble)
            oOrder.ExecutionPrice = oReader.ReadDouble
            oOrder.PriceFactor = oReader.ReadDouble
            oOrder.Margin = oReader.ReadDouble
            oOrder.LastPrice = oReader.ReadDouble
            oOrder.LimitPrice = oReader.ReadDouble
            oOrder.StopPrice = oReader.ReadDouble
            ' Quantities are 4-byte Singles, while prices and money amounts are 8-byte Doubles.
            oOrder.Quantity = oReader.ReadSingle
            oOrder.QuantityFilled = oReader.ReadSingle
            oOrder.Commission = oReader.ReadDouble
            oOrder.Submitted = oReader.ReadBoolean

            Return oOrder

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

#Region "Positions"

    ''' <summary>
    ''' Serialises one position and returns its length, with the same one-byte padding and
    ''' zero-on-error behaviour as OrderToBinary.
    ''' </summary>
    Public Shared Function PositionToBinary(ByVal oPosition As IPosition, ByRef anBytes() As Byte) As Integer
        Dim sNativeInfo As String = String.Empty

        Try

            Dim oStream As New MemoryStream
            Dim oBin As New BinaryWriter(oStream)

            PositionToBinary(oPosition, oBin)

            ReDim anBytes(CInt(oStream.Length))
            Array.Copy(oStream.GetBuffer, anBytes, oStream.Length)

            oBin.Close()

            If Not anBytes Is Nothing Then Return anBytes.Length

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Decodes concatenated position records into the open-position collection and stops at the
    ''' first record that fails to decode.
    ''' </summary>
    Public Shared Sub PositionsFromBinary(ByVal colOpenPositions As IPositionCollection, ByVal anPositionData() As Byte)
        Dim sNativeInfo As String = String.Empty

        Try
            If Not anPositionData Is Nothing AndAlso anPositionData.Length > 0 Then
                Dim oStream As New MemoryStream(anPositionData)
                Dim oBin As New BinaryReader(oStream)

                Do While oStream.Position < oStream.Length - 1
                    Dim oPosition As IPosition = PositionFromBinary(oBin)
                    If oPosition Is Nothing Then Exit Do
                    colOpenPositions.AddPosition(oPosition)
                Loop

                oBin.Close()
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same loop as the open-position overload, but it fills a position history list.
    ''' </summary>
    Public Shared Sub PositionsFromBinary(ByVal colHistPositions As IPositionHistoryList, ByVal anPositionData() As Byte)
        Dim sNativeInfo As String = String.Empty

        Try
            If Not anPositionData Is Nothing AndAlso anPositionData.Length > 0 Then
                Dim oStream As New MemoryStream(anPositionData)
                Dim oBin As New BinaryReader(oStream)

                Do While oStream.Position < oStream.Length - 1
                    Dim oPosition As IPosition = PositionFromBinary(oBin)
                    If oPosition Is Nothing Then Exit Do
                    colHistPositions.AddPosition(oPosition)
                Loop

                oBin.Close()
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Decodes a single position from a standalone buffer; a Nothing or empty buffer returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function PositionFromBinary(ByVal anPositionData() As Byte) As IPosition
        Dim sNativeInfo As String = String.Empty

        Try

            If Not anPositionData Is Nothing AndAlso anPositionData.Length > 0 Then
                Dim oStream As New MemoryStream(anPositionData)
                Dim oBin As New BinaryReader(oStream)
                Dim oPosition As IPosition

                oPosition = PositionFromBinary(oBin)

                oBin.Close()

                Return oPosition
            Else
                Return Nothing
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads one position record plus its variable-length transaction list, leaving the reader at
    ''' the start of the next record.
    ''' </summary>
    Public Shared Function PositionFromBinary(ByVal oReader As BinaryReader) As IPosition
        Dim sNativeInfo As String = String.Empty

        Try

            Dim lCnt As Integer
            Dim lNumTrans As Integer
            Dim tTransRec As IPosition.TypePositionTransaction

            Dim oPosition As IPosition = New CPosition

            oPosition.AccountName = StringFromBinary(oReader)
            oPosition.Symbol = StringFromBinary(oReader)
            oPosition.Country = StringFromBinary(oReader)
            oPosition.Exchange = StringFromBinary(oReader)
            oPosition.SymbolType = oReader.ReadInt16
            oPosition.Periodicity = oReader.ReadInt16
            oPosition.Compression = oReader.ReadInt16
            oPosition.BarEntryDate = Date.FromOADate(oReader.ReadDouble)
            oPosition.BarExitDate = Date.FromOADate(oReader.ReadDouble)
            oPosition.EntryDate = Date.FromOADate(oReader.ReadDouble)
            oPosition.ExitDate = Date.FromOADate(oReader.ReadDouble)
            oPosition.CloseableQuantity = oReader.ReadSingle
            oPosition.PendingBuyQuantity = oReader.ReadSingle
            oPosition.PendingSellQuantity = oReader.ReadSingle
            ' AggregateQuantity is never stored; it is rebuilt from the three stored quantities,
            ' for example 100 closeable + 20 pending buy − 30 pending sell = 90.
            oPosition.AggregateQuantity = oPosition.CloseableQuantity + oPosition.PendingBuyQuantity - oPosition.PendingSellQuantity
            oPosition.PriceFactor = oReader.ReadDouble
            oPosition.Margin = oReader.ReadDouble
            oPosition.EntryPrice = oReader.ReadDouble
            oPosition.ExitPrice = oReader.ReadDouble
            oPosition.OrderPrice = oReader.ReadDouble
            oPosition.CurrentPL = oReader.ReadDouble
            oPosition.RealizedPL = oReader.ReadDouble
            oPosition.CurrentCommission = oReader.ReadDouble
            oPosition.LastPrice = oReader.ReadDouble
            oPosition.Advisor = oReader.ReadInt32()
            oPosition.Memo = StringFromBinary(oReader)

            ' The transaction count precedes the transactions; a count of zero or less skips the
            ' loop, and each transaction takes 40 bytes (8+2+2+4+8+8+8).
            lNumTrans = oReader.ReadInt32
            For lCnt = 0 To lNumTrans - 1
                tTransRec.dTransDate = Date.FromOADate(oReader.ReadDouble)
                tTransRec.nOrderAction = oReader.ReadInt16
                tTransRec.nOrderType = oReader.ReadInt16
                tTransRec.fQuantity = oReader.ReadSingle
                tTransRec.dPrice = oReader.ReadDouble
                tTransRec.dCommission = oReader.ReadDouble
                tTransRec.dAmount = oReader.ReadDouble

                ' tTransRec is a single structure reused for every transaction, and its fields are
                ' passed by value, so each call receives that iteration's values.
                oPosition.AddTransaction(tTransRec.dTransDate, tTransRec.nOrderAction, tTransRec.nOrderType, tTransRec.fQuantity, tTransRec.dPrice, tTransRec.dCommission, tTransRec.dAmount)
            Next lCnt

            Return oPosition

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

#Region "Accounts"

    ''' <summary>
    ''' Serialises one account and returns its length, with the same one-byte padding and
    ''' zero-on-error behaviour as OrderToBinary.
    ''' </summary>
    Public Shared Function AccountToBinary(ByVal oAccount As IAccount, ByRef anBytes() As Byte) As Integer
        Dim sNativeInfo As String = String.Empty

        Try

            Dim oStream As New MemoryStream
            Dim oBin As New BinaryWriter(oStream)

            AccountToBinary(oAccount, oBin)

            ReDim anBytes(CInt(oStream.Length))
            Array.Copy(oStream.GetBuffer, anBytes, oStream.Length)

            oBin.Close()

            If Not anBytes Is Nothing Then Return anBytes.Length

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Decodes concatenated account records into the account collection, keyed by AccountName.
    ''' </summary>
    Public Shared Sub AccountsFromBinary(ByVal colAccounts As IAccountCollection, ByVal anAccountData() As Byte)
        Dim sNativeInfo As String = String.Empty

        Try
            If Not anAccountData Is Nothing AndAlso anAccountData.Length > 0 Then
                Dim oStream As New MemoryStream(anAccountData)
                Dim oBin As New BinaryReader(oStream)
                Dim oAccount As IAccount

                Do While oStream.Position < oStream.Length - 1
                    oAccount = AccountFromBinary(oBin)
                    colAccounts.AddAccount(oAccount.AccountName, oAccount)
                Loop

                oBin.Close()
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Decodes a single account from a standalone buffer; a Nothing or empty buffer returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function AccountFromBinary(ByVal anAccountData() As Byte) As IAccount
        Dim sNativeInfo As String = String.Empty

        Try

            If Not anAccountData Is Nothing AndAlso anAccountData.Length > 0 Then
                Dim oStream As New MemoryStream(anAccountData)
                Dim oBin As New BinaryReader(oStream)
                Dim oAccount As IAccount

                oAccount = AccountFromBinary(oBin)

                oBin.Close()

                Return oAccount
            Else
                Return Nothing
            End If

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Reads one account record: identity fields, a commission block, balance figures, and then a
    ''' counted statement of transactions, in that fixed order.
    ''' </summary>
    Public Shared Function AccountFromBinary(ByVal oReader As BinaryReader) As IAccount
        Dim sNativeInfo As String = String.Empty

        Try

            Dim lNumTrans As Integer
            Dim lCnt As Integer

            Dim tAcctComms As IAccount.TypeAccountCommission
            Dim dTransDate As Date
            Dim nTransType As IAccount.enuTransactionType
            Dim dAmount As Double
            Dim sMemo As String

            Dim oAccount As IAccount = New CAccount

            oAccount.AccountName = StringFromBinary(oReader)
            oAccount.AccountNumber = StringFromBinary(oReader)
            oAccount.Bank = StringFromBinary(oReader)
            oAccount.Branch = StringFromBinary(oReader)
            oAccount.CustomerInfo = StringFromBinary(oReader)
            oAccount.AccountType = oReader.ReadInt16
            oAccount.DefaultAccount = oReader.ReadBoolean

            ' The commission fields are gathered into one structure and applied together through
            ' SetCommissions rather than set one by one.
            With tAcctComms
                .dCommissionStocks = oReader.ReadDouble
                .nCommissionTypeStocks = oReader.ReadInt16
                .nCommissionReferenceStocks = oReader.ReadInt16
                .bIncrementalCommissionEnabled = oReader.ReadBoolean
                .dIncrementalCommission = oReader.ReadDouble
                .nIncrementalCommissionType = oReader.ReadInt16
                .nIncrementalCommissionLimit = oReader.ReadInt32
                .bMaxCommissionEnabled = oReader.ReadBoolean
                .dMaxCommission = oReader.ReadDouble
                .nMaxCommissionType = oReader.ReadInt16
                .bMinCommissionEnabled = oReader.ReadBoolean
                .dMinCommission = oReader.ReadDouble
                .dCommissionFunds = oReader.ReadDouble
                .nCommissionTypeFunds = oReader.ReadInt16
                .dCommissionOptions = oReader.ReadDouble
                .nCommissionTypeOptions = oReader.ReadInt16
                .dCommissionFutures = oReader.ReadDouble
                .nCommissionTypeFutures = oReader.ReadInt16
                .nCommissionReferenceFutures = oReader.ReadInt16
            End With

            oAccount.SetCommissions(tAcctComms)

            oAccount.Credit = oReader.ReadDouble
            oAccount.CurrentCash = oReader.ReadDouble
            oAccount.CurrentBP = oReader.ReadDouble
            oAccount.CurrentEquity = oReader.ReadDouble
            oAccount.LongPositionsValue = oReader.ReadDouble
            oAccount.ShortPositionsValue = oReader.ReadDouble
            oAccount.CurrentExcess = oReader.ReadDouble
            oAccount.RealizedPL = oReader.ReadDouble
            oAccount.Margin = oReader.ReadDouble
            oAccount.MorningBP = oReader.ReadDouble
            oAccount.MorningCash = oReader.ReadDouble
            oAccount.MorningEquity = oReader.ReadDouble
            oAccount.MorningExcess = oReader.ReadDouble
            oAccount.MorningOvernightBP = oReader.ReadDouble
            oAccount.OpeningBalance = oReader.ReadDouble
            oAccount.QuantityToday = oReader.ReadSingle
            oAccount.TaxType = oReader.ReadInt16
            oAccount.TradesToday = oReader.ReadInt32
            oAccount.RequireNotificationConfirmation = oReader.ReadBoolean

            ' This is the end of the account's properties
            ' Now we load the statement into the account
            lNumTrans = oReader.ReadInt32
            ' Each statement entry is a date double, a 2-byte type, an amount double and a
            ' length-prefixed memo, so entries vary in size; a count of zero or less reads none.
            For lCnt = 0 To lNumTrans - 1
                dTransDate = Date.FromOADate(oReader.ReadDouble)
                nTransType = oReader.ReadInt16
                dAmount = oReader.ReadDouble
                sMemo = StringFromBinary(oReader)
                oAccount.AddTransaction(dTransDate, nTransType, dAmount, sMemo)
            Next lCnt

            Return oAccount

        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

#Region "General Conversion Utils"

    ''' <summary>
    ''' Writes a one-byte character count followed by the characters, and Nothing is written as an
    ''' empty string. Strings longer than 255 characters are cut to 255, because the count is a
    ''' single byte in this format.
    ''' </summary>
    Public Shared Sub StringToBinary(ByVal sString As String, ByVal oBin As BinaryWriter)
        Dim sNativeInfo As String = String.Empty

        Try
            If sString Is Nothing Then sString = ""
            If sString.Length > Byte.MaxValue Then sString = sString.Substring(0, Byte.MaxValue)

            ' The Byte count is what caps strings at 255 characters; a length of 300 would not
            ' fit, which is why the string is cut first.
            oBin.Write(CByte(sString.Length))
            ' Write(Char()) writes the characters' encoded bytes without any count of its own, so
            ' the byte written above is the only length marker.
            oBin.Write(sString.ToCharArray)
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the one-byte character count and then that many characters, so "abc" is stored as the
    ''' count 3 followed by its three characters. A count of 0 yields an empty string, and the catch
    ''' path returns Nothing.
    ''' </summary>
    Public Shared Function StringFromBinary(ByVal oBin As BinaryReader) As String
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nLength As Byte

            nLength = oBin.ReadByte
            StringFromBinary = New String(oBin.ReadChars(nLength))
        Catch ex As System.Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

#End Region

End Class
