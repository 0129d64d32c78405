' Holds three cooperating helpers. CNSException carries an event class, category and enuNSError
' code, and its shared helpers walk InnerException chains to find codes and sort each code into a
' protocol, internet or runtime group. CNSLock wraps a ReaderWriterLock with a default timeout,
' logs a warning and rethrows when an acquire fails, and makes release a no-op when the lock isn't
' held. COrderCollection stores orders by order number and keeps a second sorted index from an
' account-symbol-country-exchange-type key to the order numbers under it. AddOrder and RemoveOrder
' are the only members that update both maps together.
Imports System.Net.Sockets
Imports AlbeTix.modOTError
Imports AlbeTix

''' <summary>
''' The class, category and code are fixed at construction and exposed read-only, so catch blocks
''' can branch on them instead of parsing the message.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CNSException
    Inherits System.ApplicationException

    Private mnClass As enuEventClass
    Private mnCategory As enuEventCategory
    Private mnErrorCode As enuNSError

    Public Sub New(ByVal nClass As enuEventClass, ByVal nCategory As enuEventCategory, ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)

        Source = sSource
        mnClass = nClass
        mnCategory = nCategory
        mnErrorCode = nErrorCode

    End Sub

    Public Sub New(ByVal nClass As enuEventClass, ByVal nCategory As enuEventCategory, ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String, ByVal oInnerException As System.Exception)
        MyBase.New(sMessage, oInnerException)

        Source = sSource
        mnClass = nClass
        mnCategory = nCategory
        mnErrorCode = nErrorCode

    End Sub

    ''' <summary>
    ''' Without a class or category, these default to enuNormal and enuOther.
    ''' </summary>
    Public Sub New(ByVal sSource As String, ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)

        Source = sSource
        mnClass = enuEventClass.enuNormal
        mnCategory = enuEventCategory.enuOther
        mnErrorCode = nErrorCode

    End Sub

    ''' <summary>
    ''' Source is not assigned here, so it keeps whatever the base exception reports.
    ''' </summary>
    Public Sub New(ByVal nErrorCode As enuNSError, ByVal sMessage As String)
        MyBase.New(sMessage)

        mnClass = enuEventClass.enuNormal
        mnCategory = enuEventCategory.enuOther
        mnErrorCode = nErrorCode

    End Sub

    ''' <summary>
    ''' When the inner exception is a CNSException, its class, category and code are copied so
    ''' wrapping keeps the classification; GetException relies on this. Any other inner exception
    ''' gives enuNormal, enuOther and enuUnknown.
    ''' </summary>
    Public Sub New(ByVal sMessage As String, ByVal oInnerException As System.Exception)
        MyBase.New(sMessage, oInnerException)

        If TypeOf oInnerException Is CNSException Then
            mnClass = CType(oInnerException, CNSException).ExceptionClass
            mnCategory = CType(oInnerException, CNSException).Category
            mnErrorCode = CType(oInnerException, CNSException).ErrorCode
        Else
            mnClass = enuEventClass.enuNormal
            mnCategory = enuEventCategory.enuOther
            mnErrorCode = enuNSError.enuUnknown
        End If

    End Sub

    ''' <summary>
    ''' The message comes from ErrorCodeToString, so callers only supply the code.
    ''' </summary>
    Public Sub New(ByVal nErrorCode As enuNSError)
        MyBase.New(ErrorCodeToString(nErrorCode))

        mnClass = enuEventClass.enuNormal
        mnCategory = enuEventCategory.enuOther
        mnErrorCode = nErrorCode

    End Sub

    Public ReadOnly Property ExceptionClass() As enuEventClass
        Get
            Return mnClass
        End Get
    End Property

    Public ReadOnly Property Category() As enuEventCategory
        Get
            Return mnCategory
        End Get
    End Property

    Public ReadOnly Property ErrorCode() As enuNSError
        Get
            Return mnErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Walks the exception and all its inner exceptions and stops at the first CNSException with
    ''' the requested code. A CNSException with another code does not end the search. Falling out of
    ''' the loop returns the default False, as does a Nothing argument.
    ''' </summary>
    Public Shared Function IsNSException(ByVal e As System.Exception, ByVal nErrorCode As enuNSError) As Boolean
        While Not e Is Nothing
            If TypeOf e Is CNSException Then
                If CType(e, CNSException).ErrorCode = nErrorCode Then Return True
            End If
            e = e.InnerException
        End While
    End Function

    ''' <summary>
    ''' The fields are joined with commas and then every comma becomes a semicolon, including any
    ''' inside the message or stack text from the base. The enum fields appear as their names, and
    ''' vbCrLf puts a line break before the base text, giving Source;Class;Category;Code; then a new
    ''' line, then ;base text.
    ''' </summary>
    Overrides Function ToString() As String
        Dim s As String

        s = String.Format("{0},{1},{2},{3},{4},{5}", _
            Source, mnClass, mnCategory, mnErrorCode, vbCrLf, MyBase.ToString)
        Return s.Replace(",", ";")
    End Function

    ''' <summary>
    ''' Each listed code maps to a fixed English text passed through TL. Any other value, such as
    ''' enuConfigError or enuBadData, falls to Case Else, which passes the code's ToString as the
    ''' {0} argument.
    ''' </summary>
    Public Shared Function ErrorCodeToString(ByVal nError As enuNSError) As String
        Select Case nError
            Case enuNSError.enuNoError
                Return TL("No error")
            Case enuNSError.enuNotInitialized
                Return TL("Not initialized")
            Case enuNSError.enuUserAbort
                Return TL("User abort")
            Case enuNSError.enuServerNotAvailable
                Return TL("Server not available")
            Case enuNSError.enuDistrServerNotAvailable
                Return TL("Distribution server not available")
            Case enuNSError.enuHistServerNotAvailable
                Return TL("Historical server not available")
            Case enuNSError.enuServerBusy
                Return TL("Server busy")
            Case enuNSError.enuInvalidUserPassword
                Return TL("Invalid user name or password")
            Case enuNSError.enuInvalidCookie
                Return TL("Invalid cookie")
            Case enuNSError.enuAccountViolation
                Return TL("Another user connected using the same account")
            Case enuNSError.enuAccessDenied
                Return TL("Access Denied")
            Case enuNSError.enuNotEntitled
                Return TL("Not entitled")
            Case enuNSError.enuInvalidSymbol
                Return TL("Invalid symbol")
            Case enuNSError.enuTooManySymbols
                Return TL("Too many symbols")
            Case enuNSError.enuTimeout
                Return TL("Timeout")
            Case enuNSError.enuWinSock
                Return TL("Winsock error")
            Case enuNSError.enuOutOfMemory
                Return TL("Out of memory")
            Case enuNSError.enuSystemException
                Return TL("System error")
            Case enuNSError.enuParsingError
                Return TL("Parsing error")
            Case enuNSError.enuInvalidPC
                Return TL("Invaliad periodicity/compression")
            Case enuNSError.enuNoDataAvailable
                Return TL("No data available")
            Case enuNSError.enuNotConnected
                Return TL("Not connected")
            Case enuNSError.enuServerDisconnect
                Return TL("Disconnected from server")
            Case enuNSError.enuUnknown
                Return TL("Unknown error")
            Case Else
                Return TL("Unknown error ({0})", nError.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Or evaluates every comparison, which is harmless since they have no side effects. Among the
    ''' codes named in this file, enuNoError, enuUserAbort, enuOutOfMemory and enuParsingError
    ''' belong to none of the three groups.
    ''' </summary>
    Public Shared Function IsProtocolError(ByVal nError As enuNSError) As Boolean
        Return nError = enuNSError.enuDistrServerNotAvailable Or _
               nError = enuNSError.enuHistServerNotAvailable Or _
               nError = enuNSError.enuServerBusy Or _
               nError = enuNSError.enuInvalidUserPassword Or _
               nError = enuNSError.enuInvalidCookie Or _
               nError = enuNSError.enuAccountViolation Or _
               nError = enuNSError.enuAccessDenied Or _
               nError = enuNSError.enuNotEntitled Or _
               nError = enuNSError.enuNoDataAvailable Or _
               nError = enuNSError.enuInvalidSymbol Or _
               nError = enuNSError.enuTooManySymbols Or _
               nError = enuNSError.enuServerDisconnect
    End Function


    Public Shared Function IsInternetError(ByVal nError As enuNSError) As Boolean
        Return nError = enuNSError.enuServerNotAvailable Or _
               nError = enuNSError.enuTimeout Or _
               nError = enuNSError.enuWinSock Or _
               nError = enuNSError.enuNotConnected Or _
               nError = enuNSError.enuInternetError
    End Function


    Public Shared Function IsRuntimeError(ByVal nError As enuNSError) As Boolean
        Return nError = enuNSError.enuNotInitialized Or _
               nError = enuNSError.enuSystemException Or _
               nError = enuNSError.enuInvalidPC Or _
               nError = enuNSError.enuConfigError Or _
               nError = enuNSError.enuBadData Or _
               nError = enuNSError.enuInvalidArgument Or _
               nError = enuNSError.enuUnknown
    End Function

    ''' <summary>
    ''' Searches the exception and its inner chain for a SocketException and returns the default
    ''' False when none is found.
    ''' </summary>
    Public Shared Function IsSocketException(ByVal e As System.Exception) As Boolean
        Do
            If TypeOf e Is SocketException Then Return True
            e = e.InnerException
        Loop While Not e Is Nothing
    End Function

    ''' <summary>
    ''' Only the outermost CNSException in the chain is examined. Its code is always written to
    ''' nError, even when the result is False because the code is a runtime error. If no
    ''' CNSException exists, nError is left as the caller passed it.
    ''' </summary>
    Public Shared Function IsNSError(ByVal e As System.Exception, ByRef nError As enuNSError) As Boolean
        Do
            If TypeOf e Is CNSException Then
                nError = CType(e, CNSException).ErrorCode
                Return Not CNSException.IsRuntimeError(nError)
            End If
            e = e.InnerException
        Loop While Not e Is Nothing
    End Function

    ''' <summary>
    ''' Prefixes the caller's text to the original message; for example "Login" and "Timeout" give
    ''' "Login - Timeout". An empty prefix keeps the original message alone. A CNSException is
    ''' rewrapped as a CNSException so its codes survive, and anything else becomes a plain
    ''' Exception.
    ''' </summary>
    Public Shared Function GetException(ByVal sMessage As String, ByVal e As System.Exception) As System.Exception
        Dim s As String

        If sMessage.Length > 0 Then
            s = sMessage & " - " & e.Message
        Else
            s = e.Message
        End If

        If TypeOf e Is CNSException Then
            Return New CNSException(s, e)
        Else
            Return New System.Exception(s, e)
        End If
    End Function

    ''' <summary>
    ''' Recurses down InnerException and returns the deepest exception, or e itself when it has no
    ''' inner one.
    ''' </summary>
    Public Shared Function GetInnerException(ByVal e As System.Exception) As System.Exception
        If e.InnerException Is Nothing Then
            Return e
        Else
            Return GetInnerException(e.InnerException)
        End If
    End Function
End Class

''' <summary>
''' Each instance owns one ReaderWriterLock, and every acquire must be paired with the matching
''' release on the same thread.
''' </summary>
Public Class CNSLock
    Private moLock As New System.Threading.ReaderWriterLock

    Private msPerfCategory As String
    Private msName As String
    ''' <summary>
    ''' Default timeout used by the parameterless acquire overloads; ReaderWriterLock reads it as
    ''' milliseconds, with -1 meaning wait forever.
    ''' </summary>
    Private mnTimeout As Integer

    Public Sub New(ByVal sPerfCategory As String, ByVal sName As String, ByVal nTimeout As Integer)
        msPerfCategory = sPerfCategory
        msName = sName
        mnTimeout = nTimeout
    End Sub

    'Reader lock
    Public Sub AcquireReaderLock()
        AcquireReaderLock(mnTimeout)
    End Sub

    ''' <summary>
    ''' ReaderWriterLock throws when the timeout expires, so the catch logs the lock name before
    ''' rethrowing and callers still see the failure.
    ''' </summary>
    Public Sub AcquireReaderLock(ByVal nTimeout As Integer)
        Try
            moLock.AcquireReaderLock(nTimeout)
        Catch ex As Exception
            SetDeadlockCounter()
            LogWarning(msName & " lock", "AcquireReaderLock timeout.")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The IsReaderLockHeld check makes a release without a matching acquire do nothing, instead of
    ''' the exception ReaderWriterLock would raise. Each call releases one level of a nested reader
    ''' lock.
    ''' </summary>
    Public Sub ReleaseReaderLock()
        If moLock.IsReaderLockHeld Then
            moLock.ReleaseReaderLock()
        End If
    End Sub

    'Writer lock
    Public Sub AcquireWriterLock()
        AcquireWriterLock(mnTimeout)
    End Sub

    Public Sub AcquireWriterLock(ByVal nTimeout As Integer)
        Try
            moLock.AcquireWriterLock(nTimeout)
        Catch ex As Exception
            SetDeadlockCounter()
            LogWarning(msName & " lock", "AcquireWriterLock timeout.")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' As with the reader release, the held check turns an unmatched release into a no-op.
    ''' </summary>
    Public Sub ReleaseWriterLock()
        If moLock.IsWriterLockHeld Then
            moLock.ReleaseWriterLock()
        End If
    End Sub

    ''' <summary>
    ''' Releases one level of each lock type the current thread holds, so it can run in cleanup code
    ''' without tracking which lock was taken.
    ''' </summary>
    Public Sub ReleaseAll()
        ReleaseReaderLock()
        ReleaseWriterLock()
    End Sub

    ''' <summary>
    ''' Shared and stateless: the lock name arrives through sSource and is joined to the format as
    ''' "name lock: text" before being passed to modOTError.Log with the arguments.
    ''' </summary>
    Private Shared Sub LogWarning(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        modOTError.Log(sSource & ": " & sFormat, aoArg)
    End Sub

    Private Sub SetDeadlockCounter()
    End Sub
End Class

''' <summary>
''' The base dictionary maps order number to IOrder, while mcolKeys groups order numbers by
''' composite key for fast per-symbol lookups.
''' </summary>
Public Class COrderCollection
    Inherits System.Collections.DictionaryBase
    Implements AlbeTix.IOrderCollection

    ''' <summary>
    ''' Maps a Key string to an ArrayList of order numbers in insertion order. RemoveOrder deletes a
    ''' key once its list is empty, so Contains on a key means at least one order exists for it.
    ''' </summary>
    Private mcolKeys As New System.Collections.SortedList

    'Event handlers
    Protected Overrides Sub OnInsert(ByVal oKey As Object, ByVal oValue As Object)
    End Sub


    Protected Overrides Sub OnSet(ByVal oKey As Object, ByVal oOldValue As Object, ByVal oNewValue As Object)
    End Sub

    Protected Overrides Sub OnRemove(ByVal oKey As Object, ByVal oValue As Object)
    End Sub


    Protected Overrides Function OnGet(ByVal oKey As Object, ByVal oCurrentValue As Object) As Object
        Return oCurrentValue
    End Function

    'Public Methods
    Private Sub AddOrder(ByVal sOrderNumber As String, ByVal oOrder As AlbeTix.IOrder) Implements AlbeTix.IOrderCollection.AddOrder
        Dim sKey As String
        Dim arrOrders As System.Collections.ArrayList

        sKey = Key(oOrder.AccountName, oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType)

        Dictionary.Add(sOrderNumber, oOrder)

        If mcolKeys.Contains(sKey) Then
            arrOrders = mcolKeys.Item(sKey)
            arrOrders.Add(sOrderNumber)
        Else
            arrOrders = New System.Collections.ArrayList
            arrOrders.Add(sOrderNumber)
            mcolKeys.Add(sKey, arrOrders)
        End If

    End Sub

    ''' <summary>
    ''' Both maps are cleared so the index never points at removed orders.
    ''' </summary>
    Private Sub ClearOrders() Implements AlbeTix.IOrderCollection.ClearOrders
        mcolKeys.Clear()
        Clear()
    End Sub

    Private Function ContainsOrder(ByVal sOrderNumber As String) As Boolean Implements AlbeTix.IOrderCollection.ContainsOrder
        Return Dictionary.Contains(sOrderNumber)
    End Function

    ''' <summary>
    ''' Answers from the index alone, without scanning orders.
    ''' </summary>
    Private Function ContainsOrderEx(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As Boolean Implements AlbeTix.IOrderCollection.ContainsOrderEx
        Dim sKey As String

        sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
        Return mcolKeys.Contains(sKey)
    End Function

    ''' <summary>
    ''' Scans every order and keeps those whose AccountName equals sAccountName by String.CompareTo,
    ''' which is case-sensitive and culture-aware. The array grows by one per match. With no match
    ''' the result is an empty array, never Nothing.
    ''' </summary>
    Private Function OrdersByAccount(ByVal sAccountName As String) As AlbeTix.IOrder() Implements AlbeTix.IOrderCollection.OrdersByAccount
        Dim anOrders(-1) As AlbeTix.IOrder
        Dim nCount As Integer
        Dim oEnumerator As IEnumerator
        Dim oOrder As AlbeTix.IOrder
        Dim nNumOrders As Integer

        oEnumerator = Dictionary.Values.GetEnumerator
        While oEnumerator.MoveNext
            oOrder = oEnumerator.Current
            If oOrder.AccountName.CompareTo(sAccountName) = 0 Then
                nNumOrders = nCount + 1
                ReDim Preserve anOrders(nNumOrders - 1)
                anOrders(nCount) = oOrder
                nCount = nCount + 1
            End If
        End While

        Return anOrders

    End Function

    ''' <summary>
    ''' Unknown order numbers are ignored. The stored order is read first because its fields are
    ''' needed to rebuild the key and find the index list that holds this number.
    ''' </summary>
    Private Sub RemoveOrder(ByVal sOrderNumber As String) Implements AlbeTix.IOrderCollection.RemoveOrder
        If ContainsOrder(sOrderNumber) Then
            Dim oOrder As AlbeTix.IOrder
            Dim sKey As String
            Dim arrOrders As System.Collections.ArrayList

            oOrder = Dictionary.Item(sOrderNumber)
            sKey = Key(oOrder.AccountName, oOrder.Symbol, oOrder.Country, oOrder.Exchange, oOrder.SymbolType)

            arrOrders = mcolKeys.Item(sKey)
            arrOrders.Remove(sOrderNumber)
            If arrOrders.Count = 0 Then
                mcolKeys.Remove(sKey)
            End If

            Dictionary.Remove(sOrderNumber)
        End If
    End Sub

    ''' <summary>
    ''' Fills aoOrders with the OrdersEx result for that key and returns its length, 0 when the key
    ''' is absent.
    ''' </summary>
    Private Function OrdersExVB6(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType, ByRef aoOrders() As AlbeTix.IOrder) As Integer Implements AlbeTix.IOrderCollection.OrdersExVB6
        aoOrders = Me.Orders(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)

        If Not aoOrders Is Nothing Then
            Return aoOrders.Length
        End If
    End Function

    ''' <summary>
    ''' Symbols are de-duplicated by Symbol text only, so the first order seen for a symbol supplies
    ''' its country, exchange and type. The four arrays grow together and stay the same length. When
    ''' the account has no orders, they are left as the caller passed them and 0 is returned.
    ''' </summary>
    Private Function GetSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As AlbeTix.enuSymbolType) As Integer Implements AlbeTix.IOrderCollection.GetSymbols
        Dim colSymbols As New System.Collections.Specialized.StringCollection
        Dim oOrder As AlbeTix.IOrder
        Dim nCount As Integer

        For Each oOrder In OrdersByAccount(sAccountName)
            With oOrder
                If Not colSymbols.Contains(.Symbol) Then
                    ReDim Preserve asSymbols(nCount)
                    ReDim Preserve asCountries(nCount)
                    ReDim Preserve asExchanges(nCount)
                    ReDim Preserve anSymbolTypes(nCount)
                    asSymbols(nCount) = .Symbol
                    asCountries(nCount) = .Country
                    asExchanges(nCount) = .Exchange
                    anSymbolTypes(nCount) = .SymbolType
                    nCount = nCount + 1
                    colSymbols.Add(.Symbol)
                End If
            End With
        Next

        Return nCount

    End Function

    'Public Properties
    Private Property Item(ByVal sOrderNumber As String) As AlbeTix.IOrder Implements AlbeTix.IOrderCollection.Item, AlbeTix.IOrderCollection.Order
        Get
            ' A missing order number returns Nothing.
            If ContainsOrder(sOrderNumber) Then
                Return CType(Dictionary.Item(sOrderNumber), AlbeTix.IOrder)
            End If
        End Get
        Set(ByVal Value As AlbeTix.IOrder)
            ' The setter only replaces existing entries; an unknown number is not added and the
            ' key index is not changed.
            If ContainsOrder(sOrderNumber) Then
                Dictionary.Item(sOrderNumber) = Value
            End If
        End Set
    End Property

    Private ReadOnly Property Orders() As AlbeTix.IOrder() Implements AlbeTix.IOrderCollection.Orders
        Get
            Dim aoOrders() As AlbeTix.IOrder

            ' Locks the underlying dictionary while sizing and copying, so the count and the copy
            ' match. With zero orders ReDim(-1) gives an empty array.
            SyncLock Dictionary
                ReDim aoOrders(Dictionary.Count - 1)
                Dictionary.Values.CopyTo(aoOrders, 0)
            End SyncLock

            Return aoOrders
        End Get
    End Property

    ''' <summary>
    ''' Looks up the index list for the composite key and returns its orders in the order they were
    ''' added. An absent key gives an empty array.
    ''' </summary>
    Private ReadOnly Property Orders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As AlbeTix.IOrder() Implements AlbeTix.IOrderCollection.OrdersEx
        Get
            Dim aoOrders(-1) As AlbeTix.IOrder
            Dim sKey As String
            Dim arrOrders As System.Collections.ArrayList
            Dim nCount As Integer
            Dim sOrderNumber As String

            sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            If mcolKeys.Contains(sKey) Then
                arrOrders = mcolKeys.Item(sKey)
                For Each sOrderNumber In arrOrders
                    ReDim Preserve aoOrders(nCount)
                    aoOrders(nCount) = Dictionary.Item(sOrderNumber)
                    nCount = nCount + 1
                Next
            End If

            Return aoOrders

        End Get
    End Property

    Private ReadOnly Property NumOrders() As Integer Implements AlbeTix.IOrderCollection.NumOrders
        Get
            Return Count()
        End Get
    End Property

    ''' <summary>
    ''' OrdersByAccount always returns an array, so this yields the match count, 0 when the account
    ''' has none.
    ''' </summary>
    Private ReadOnly Property NumOrders(ByVal sAccountName As String) As Integer Implements AlbeTix.IOrderCollection.NumOrdersByAccount
        Get
            Dim aoOrders() As AlbeTix.IOrder

            aoOrders = OrdersByAccount(sAccountName)
            If Not aoOrders Is Nothing Then
                Return aoOrders.Length
            End If
        End Get
    End Property

    ''' <summary>
    ''' Joins the parts with hyphens, with the symbol type appended as text. For example, account
    ''' A1, symbol IBM, country US and exchange NYSE give "A1-IBM-US-NYSE-" followed by the type.
    ''' AddOrder, RemoveOrder, ContainsOrderEx and OrdersEx must all build keys here so the keys
    ''' match.
    ''' </summary>
    Private Function Key(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As AlbeTix.enuSymbolType) As String
        Return sAccountName & "-" & sSymbol & "-" & sCountry & "-" & sExchange & "-" & nSymbolType
    End Function
End Class
