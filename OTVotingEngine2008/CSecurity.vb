Option Strict Off
Option Explicit On

Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' The voting engine's licence flags. Each feature raises its own challenge event with a fresh
''' random key and a descriptor built from it; only the descriptor's Authorized answer is kept.
''' Every flag is False until Initialize has run and a host has authorized it.
''' </summary>
<ComClass(CSecurityClassId, CSecurityInterfaceId, CSecurityEventID)> Public Class CSecurity

    ''' <summary>
    ''' Raised by SystemsAuthorization with a fresh key, the library ID and a descriptor built from
    ''' that key. A handler grants the licence by setting the descriptor's Authorized, and only that
    ''' answer is read back into mabSystemAuthorized.
    ''' </summary>
    Public Event AuthorizeSystem(ByRef abKey() As Byte, ByVal nClassID As Integer, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    ''' <summary>
    ''' Carries the library ID, its system file and the library's name ("Unknown" when no library
    ''' object is given). It is raised just before AuthorizeSystem for the same ID.
    ''' </summary>
    Public Event UpdateSystemsAuthorization(ByVal nLibraryID As Integer, ByVal sSysFile As String, ByVal sName As String)
    Public Event AuthorizeStrategyBuilder(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePRO(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeXPress(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeNSP31(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeNSP33(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)

    ''' <summary>
    ''' These flags are assigned only in Initialize, each from its own challenge. Calling Initialize
    ''' again replaces every flag with the new answers.
    ''' </summary>
    Private mbOTXpress As Boolean
    Private mbAuthorizedPRO As Boolean
    Private mbAuthorizedStrategyBuilder As Boolean
    Private mbAuthorizedARM2Stocks As Boolean
    Private mbAuthorizedARM2Futures As Boolean
    Private mbAuthorizedARM2Funds As Boolean
    Private mbAuthorizedARM3Stocks As Boolean
    Private mbAuthorizedARM3Futures As Boolean
    Private mbAuthorizedARM3Funds As Boolean
    Private mbAuthorizedNSP31 As Boolean
    Private mbAuthorizedNSP33 As Boolean
    ''' <summary>Indexed by library ID; slot 0 (no library) is always authorized.</summary>
    Private mabSystemAuthorized() As Boolean = {True}

    ''' <summary>
    ''' Builds the 128-byte challenge key. Rnd() returns a value in [0, 1), so Int(Rnd() * 255) is 0
    ''' to 254. For example, 0.9999 * 255 = 254.97 truncates to 254, so the byte 255 never appears.
    ''' </summary>
    Private Shared Function NewKey() As Byte()
        Dim abKey(127) As Byte
        Dim i As Integer
        For i = 0 To abKey.Length - 1
            abKey(i) = CByte(Int(Rnd() * 255))
        Next
        Return abKey
    End Function

    ''' <summary>Asks the host once for every feature this part checks.</summary>
    Friend Sub Initialize()
        ' abKey is passed ByRef to each event, so a handler may replace it. The result is never
        ' read, because the next statement overwrites abKey with a new key.
        Dim abKey() As Byte
        Dim oDesc As CSecurityDescriptor

        ' Each of the eleven statements runs the same four steps in order: make a new key, wrap it
        ' in a descriptor, raise the feature's event, and copy the descriptor's Authorized into
        ' its flag. The key is never reused across features.
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeXPress(abKey, oDesc) : mbOTXpress = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizePRO(abKey, oDesc) : mbAuthorizedPRO = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeStrategyBuilder(abKey, oDesc) : mbAuthorizedStrategyBuilder = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeARM2Stocks(abKey, oDesc) : mbAuthorizedARM2Stocks = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeARM2Futures(abKey, oDesc) : mbAuthorizedARM2Futures = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeARM2Funds(abKey, oDesc) : mbAuthorizedARM2Funds = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeARM3Stocks(abKey, oDesc) : mbAuthorizedARM3Stocks = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeARM3Futures(abKey, oDesc) : mbAuthorizedARM3Futures = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeARM3Funds(abKey, oDesc) : mbAuthorizedARM3Funds = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeNSP31(abKey, oDesc) : mbAuthorizedNSP31 = oDesc.Authorized
        abKey = NewKey() : oDesc = New CSecurityDescriptor(abKey) : RaiseEvent AuthorizeNSP33(abKey, oDesc) : mbAuthorizedNSP33 = oDesc.Authorized
    End Sub

    ''' <summary>Tells the host which library owns nLibraryID, then asks for that library's licence.</summary>
    Friend Sub SystemsAuthorization(ByVal oLibrary As CLibraryBase, ByVal nLibraryID As Integer, ByVal sSysFile As String)
        ' The key and descriptor are created before either event is raised. The descriptor is only
        ' read after AuthorizeSystem returns.
        Dim abKey() As Byte = NewKey()
        Dim oDesc As New CSecurityDescriptor(abKey)
        RaiseEvent UpdateSystemsAuthorization(nLibraryID, sSysFile, If(oLibrary Is Nothing, "Unknown", oLibrary.Name))
        ' Grows the array to nLibraryID + 1 slots and keeps the existing entries. For example,
        ' with length 1 and ID 4, slots 1 to 3 are added as False and stay False until their own
        ' IDs are authorized.
        If nLibraryID >= mabSystemAuthorized.Length Then ReDim Preserve mabSystemAuthorized(nLibraryID)
        RaiseEvent AuthorizeSystem(abKey, nLibraryID, oDesc)
        mabSystemAuthorized(nLibraryID) = oDesc.Authorized
    End Sub

    ''' <summary>
    ''' Looks up the answer stored by SystemsAuthorization for that ID.
    ''' </summary>
    Friend Function AuthorizedSystem(ByVal nLibraryID As Integer) As Boolean
        ' A negative ID or one never passed to SystemsAuthorization returns False instead of
        ' throwing. Both comparisons are evaluated because Or does not short-circuit, but neither
        ' can fail.
        If nLibraryID < 0 Or nLibraryID >= mabSystemAuthorized.Length Then Return False
        Return mabSystemAuthorized(nLibraryID)
    End Function

    ''' <summary>
    ''' The flowchart editor is gated by the strategy builder licence, not a separate flag.
    ''' </summary>
    Friend Function AuthorizedEditFlowchart() As Boolean
        Return mbAuthorizedStrategyBuilder
    End Function
    Friend Function AuthorizedPRO() As Boolean
        Return mbAuthorizedPRO
    End Function
    Friend Function OTXpress() As Boolean
        Return mbOTXpress
    End Function
    Friend Function AuthorizedNSP31() As Boolean
        Return mbAuthorizedNSP31
    End Function
    Friend Function AuthorizedNSP33() As Boolean
        Return mbAuthorizedNSP33
    End Function
    Friend Function AuthorizedARM2Stocks() As Boolean
        Return mbAuthorizedARM2Stocks
    End Function
    Friend Function AuthorizedARM2Futures() As Boolean
        Return mbAuthorizedARM2Futures
    End Function
    Friend Function AuthorizedARM2Funds() As Boolean
        Return mbAuthorizedARM2Funds
    End Function
    Friend Function AuthorizedARM3Stocks() As Boolean
        Return mbAuthorizedARM3Stocks
    End Function
    Friend Function AuthorizedARM3Futures() As Boolean
        Return mbAuthorizedARM3Futures
    End Function
    Friend Function AuthorizedARM3Funds() As Boolean
        Return mbAuthorizedARM3Funds
    End Function

    ''' <summary>Funds use the funds licence, the three future months the futures licence, the rest the stocks licence.</summary>
    Friend Function AuthorizedARM2(ByVal nSymbolType As enuSymbolType) As Boolean
        ' Maps a symbol type to one of the three ARM2 licences. For example, NearMonthFuture
        ' returns the futures flag and Funds the funds flag. Any type not listed, including values
        ' outside these cases, falls to the stocks flag.
        Select Case nSymbolType
            Case enuSymbolType.Funds
                Return mbAuthorizedARM2Funds
            Case enuSymbolType.CurrentMonthFuture, enuSymbolType.NearMonthFuture, enuSymbolType.FarMonthFuture
                Return mbAuthorizedARM2Futures
            Case Else
                Return mbAuthorizedARM2Stocks
        End Select
    End Function

    ''' <summary>
    ''' Uses the same symbol-type mapping as AuthorizedARM2 but returns the ARM3 flags. A change to
    ''' one mapping likely needs the same change in the other.
    ''' </summary>
    Friend Function AuthorizedARM3(ByVal nSymbolType As enuSymbolType) As Boolean
        Select Case nSymbolType
            Case enuSymbolType.Funds
                Return mbAuthorizedARM3Funds
            Case enuSymbolType.CurrentMonthFuture, enuSymbolType.NearMonthFuture, enuSymbolType.FarMonthFuture
                Return mbAuthorizedARM3Futures
            Case Else
                Return mbAuthorizedARM3Stocks
        End Select
    End Function

End Class
