' Maps a paper order, identified by broker name, order type and time in force, to the order type
' and time in force that broker should receive. Each mapping is stored in a SortedList under a
' string key built by Key: AddTranslation fills it, GetTranslation reads it, and ResetTranslations
' empties it. Each public method catches only exceptions for which FilterNativeException returns
' True. It passes them to LogError with sNative appended after the stack trace; any other
' exception propagates.
Option Strict On
Option Explicit On

Imports AlbeTix

Public Class COrderTranslation

    Private mcolOrderTranslations As SortedList

    ''' <summary>
    ''' The value stored per key. As a structure, it is boxed when added to the SortedList and
    ''' unboxed by CType on read.
    ''' </summary>
    Private Structure TypeBrokerOrder
        Friend nBrokerOrderType As IOrder.enuOrderType
        Friend nBrokerTIF As IOrder.enuTimeInForce
    End Structure

    Public Sub AddTranslation(ByVal sBroker As String, ByVal nPaperOrderType As IOrder.enuOrderType, ByVal nPaperTIF As IOrder.enuTimeInForce, ByVal nBrokerOrderType As IOrder.enuOrderType, ByVal nBrokerTIF As IOrder.enuTimeInForce)
        Dim sKey As String
        Dim tBrokerOrder As TypeBrokerOrder
        Dim sNative As String = String.Empty

        Try

            sKey = Key(sBroker, nPaperOrderType, nPaperTIF)
            ' The first mapping for a broker, type and TIF wins. Later calls with the same three
            ' values are ignored unless ResetTranslations runs first.
            If mcolOrderTranslations.Contains(sKey) = False Then
                tBrokerOrder.nBrokerOrderType = nBrokerOrderType
                tBrokerOrder.nBrokerTIF = nBrokerTIF
                mcolOrderTranslations.Add(sKey, tBrokerOrder)
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    Public Sub GetTranslation(ByVal sBroker As String, ByVal nPaperOrderType As IOrder.enuOrderType, ByVal nPaperTIF As IOrder.enuTimeInForce, ByRef nBrokerOrderType As IOrder.enuOrderType, ByRef nBrokerTIF As IOrder.enuTimeInForce)
        Dim sKey As String
        Dim tBrokerOrder As TypeBrokerOrder
        Dim sNative As String = String.Empty

        Try

            sKey = Key(sBroker, nPaperOrderType, nPaperTIF)
            ' With no mapping, the ByRef outputs keep whatever the caller set, so callers should
            ' preset them to the fallback they want.
            If mcolOrderTranslations.Contains(sKey) Then
                tBrokerOrder = CType(mcolOrderTranslations(sKey), TypeBrokerOrder)
                nBrokerOrderType = tBrokerOrder.nBrokerOrderType
                nBrokerTIF = tBrokerOrder.nBrokerTIF
            End If

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    Public Sub ResetTranslations()
        Dim sNative As String = String.Empty

        Try
            mcolOrderTranslations.Clear()

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub

    Friend Function Key(ByVal sBroker As String, ByVal nPaperOrderType As IOrder.enuOrderType, ByVal nPaperTIF As IOrder.enuTimeInForce) As String
        ' Builds "broker-type-TIF" from the enum names. Broker "B" with an order type named T and
        ' a TIF named D gives "B-T-D"; an enum value with no defined name contributes its number.
        Dim sa(4) As String

        sa(0) = sBroker
        sa(1) = "-"
        sa(2) = nPaperOrderType.ToString()
        sa(3) = "-"
        sa(4) = nPaperTIF.ToString()

        Key = String.Concat(sa)
    End Function
End Class
