' Keeps a set of feature flags and per-library authorization flags. Each flag is filled by raising
' an event with a freshly randomized 128-byte key and a CSecurityDescriptor built from it, then
' copying the descriptor's Authorized value once the handlers return. Initialize must run first.
' It marks library slot 0 as authorized, checks a fixed list of library IDs through
' InitializeSystem, then checks each feature in turn, and finally picks the settings file from the
' XPress result. SystemsAuthorization re-runs one library's check after raising an update event.
' The Authorized functions and the three properties only read the stored flags and the settings
' file, so they reflect the last authorization pass.
Option Strict Off
Option Explicit On

Imports System.io
Imports AlbeTix
Imports OTUtility2008

Imports OTBrokerageUtility2008
<ComClass("BF0914F5-0BE8-4BFE-B871-D4DC2F20729F", "6DE028E8-F460-4590-8F67-E2099F9D55AD", "ECBA4990-BD7B-4B90-BA0E-22359488BAA3")> Public Class CSecurity
	'private data-member for event handling
    Public Event AuthorizeSystem(ByRef abKey() As Byte, ByVal nClassID As Integer, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM2Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Stocks(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Futures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeARM3Funds(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    ''' <summary>
    ''' Carries no descriptor and decides nothing itself. SystemsAuthorization raises it just before
    ''' the library is checked again.
    ''' </summary>
    Public Event UpdateSystemsAuthorization(ByVal nLibraryID As Integer, ByVal sSysFile As String, ByVal sName As String)
    Public Event AuthorizeStrategyBuilder(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePatternRecognition(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeCPRM3(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeFutures(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeRT(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizePRO(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeXPress(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeGroupTrader(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeBrokerage(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeFOLIOfn(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeFulcrum(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeNSP31(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeNSP33(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    Public Event AuthorizeHotStrategyFinder(ByRef abKey() As Byte, ByVal oSecurityDescriptor As CSecurityDescriptor)
    ' private data-member for member variables
    Private msPath As String
    ''' <summary>
    ''' Result of the XPress check. Besides being returned by OTXpress, it chooses which settings
    ''' file msPath names.
    ''' </summary>
    Private mbOTXpress As Boolean
    Private mbAuthorizedFutures As Boolean
    Private mbAuthorizedRT As Boolean
    Private mbAuthorizedPRO As Boolean
    Private mbAuthorizedStrategyBuilder As Boolean
    Private mbAuthorizedPatterns As Boolean
    Private mbAuthorizedCPRM3 As Boolean
    Private mbAuthorizedARM2Stocks As Boolean
    Private mbAuthorizedARM2Futures As Boolean
    Private mbAuthorizedARM2Funds As Boolean
    Private mbAuthorizedARM3Stocks As Boolean
    Private mbAuthorizedARM3Futures As Boolean
    Private mbAuthorizedARM3Funds As Boolean
    Private mbAuthorizedGroupTrader As Boolean
    Private mbAuthorizedBrokerage As Boolean
    Private mbAuthorizedFOLIOfn As Boolean
    Private mbAuthorizedFulcrum As Boolean
    Private mbAuthorizedNSP31 As Boolean
    Private mbAuthorizedNSP33 As Boolean
    Private mbAuthorizedHotStrategyFinder As Boolean
    ''' <summary>
    ''' Indexed directly by library ID. InitializeSystem grows it, so its upper bound is the largest
    ''' ID checked so far, and slots for IDs never checked stay False.
    ''' </summary>
    Private mabSystemAuthorized() As Boolean
    ''' <summary>
    ''' Set True as the last step of Initialize.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Runs every authorization check in a fixed order and then sets msPath. Each check refills the
    ''' same key buffer with random bytes and creates a new descriptor before its event is raised.
    ''' Running it again resets the per-library array, discarding results from earlier
    ''' SystemsAuthorization calls.
    ''' </summary>
    Friend Sub Initialize()
        'add all AuthorizeSystem calls here

        Dim abKey() As Byte
        Dim oSecurityDescriptor As CSecurityDescriptor
        Dim oUtility As New CUtility
        Dim sSecureFile As String
        Dim i As Integer

        ' The upper bound is inclusive, so the key holds 128 bytes (indices 0 to 127).
        ReDim abKey(127)

        ' ReDim without Preserve starts the array at a single slot, and slot 0 is authorized
        ' without raising any event.
        ReDim mabSystemAuthorized(0)
        mabSystemAuthorized(0) = True

        ' The list skips 216, so that slot stays False unless SystemsAuthorization later checks
        ' it. IDs 215 and 220 also trigger the NSP31 and NSP33 checks inside InitializeSystem.
        InitializeSystem(200)
        InitializeSystem(201)
        InitializeSystem(202)
        InitializeSystem(203)
        InitializeSystem(204)
        InitializeSystem(205)
        InitializeSystem(206)
        InitializeSystem(207)
        InitializeSystem(208)
        InitializeSystem(209)
        InitializeSystem(210)
        InitializeSystem(211)
        InitializeSystem(212)
        InitializeSystem(213)
        InitializeSystem(214)
        InitializeSystem(215)
        InitializeSystem(217)
        InitializeSystem(218)
        InitializeSystem(219)
        InitializeSystem(220)
        InitializeSystem(221)
        InitializeSystem(222)
        InitializeSystem(223)

        ' Rnd returns a Single in [0, 1), so the product lies in [0, 255). With Option Strict Off
        ' the conversion to Byte rounds, for example 0.5 gives 127.5, which becomes 128, and 0.999
        ' gives 254.745, which becomes 255. The bound uses the current abKey.Length because a
        ' ByRef handler may have swapped in a different array.
        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        ' A new descriptor is created for every check, so an Authorized value set for one feature
        ' never carries over to the next.
        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeStrategyBuilder(abKey, oSecurityDescriptor)
        mbAuthorizedStrategyBuilder = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizePatternRecognition(abKey, oSecurityDescriptor)
        mbAuthorizedPatterns = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeCPRM3(abKey, oSecurityDescriptor)
        mbAuthorizedCPRM3 = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM2Stocks(abKey, oSecurityDescriptor)
        mbAuthorizedARM2Stocks = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM2Futures(abKey, oSecurityDescriptor)
        mbAuthorizedARM2Futures = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM2Funds(abKey, oSecurityDescriptor)
        mbAuthorizedARM2Funds = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM3Stocks(abKey, oSecurityDescriptor)
        mbAuthorizedARM3Stocks = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM3Futures(abKey, oSecurityDescriptor)
        mbAuthorizedARM3Futures = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeARM3Funds(abKey, oSecurityDescriptor)
        mbAuthorizedARM3Funds = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeXPress(abKey, oSecurityDescriptor)
        ' Stored in mbOTXpress rather than in a flag named after the event, because it later
        ' decides which settings file is used.
        mbOTXpress = oSecurityDescriptor.Authorized


        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeFutures(abKey, oSecurityDescriptor)
        mbAuthorizedFutures = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeRT(abKey, oSecurityDescriptor)
        mbAuthorizedRT = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizePRO(abKey, oSecurityDescriptor)
        mbAuthorizedPRO = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeGroupTrader(abKey, oSecurityDescriptor)
        mbAuthorizedGroupTrader = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeBrokerage(abKey, oSecurityDescriptor)
        mbAuthorizedBrokerage = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeFOLIOfn(abKey, oSecurityDescriptor)
        mbAuthorizedFOLIOfn = oSecurityDescriptor.Authorized

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeFulcrum(abKey, oSecurityDescriptor)
        mbAuthorizedFulcrum = oSecurityDescriptor.Authorized

        ' NSP31 and NSP33 were already checked when InitializeSystem handled 215 and 220. Their
        ' events are raised again here, and these later results are what the flags keep.
        InitializeNSP31()
        InitializeNSP33()

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next

        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeHotStrategyFinder(abKey, oSecurityDescriptor)
        mbAuthorizedHotStrategyFinder = oSecurityDescriptor.Authorized

        ' Must come after the XPress event, since the file name depends on its result.
        If mbOTXpress Then
            sSecureFile = "OTX.lfi"
        Else
            sSecureFile = "OT2008.lfi"
        End If
        ' The path is the common application data directory, a backslash, and then the chosen file
        ' name.
        msPath = oUtility.GetDirectoryCommonApplicationData() & "\" & sSecureFile

        mbInitialized = True

    End Sub

    ''' <summary>
    ''' Same key-and-event pattern with its own buffer. It is called from Initialize and from
    ''' InitializeSystem for ID 215, so re-checking 215 through SystemsAuthorization also refreshes
    ''' the NSP31 flag.
    ''' </summary>
    Private Sub InitializeNSP31()
        Dim abKey() As Byte
        Dim oSecurityDescriptor As CSecurityDescriptor
        Dim i As Integer

        ReDim abKey(127)

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next
        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeNSP31(abKey, oSecurityDescriptor)
        mbAuthorizedNSP31 = oSecurityDescriptor.Authorized

    End Sub

    ''' <summary>
    ''' Mirror of InitializeNSP31 for the NSP33 flag. InitializeSystem calls it for ID 220.
    ''' </summary>
    Private Sub InitializeNSP33()
        Dim abKey() As Byte
        Dim oSecurityDescriptor As CSecurityDescriptor
        Dim i As Integer

        ReDim abKey(127)

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next
        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeNSP33(abKey, oSecurityDescriptor)
        mbAuthorizedNSP33 = oSecurityDescriptor.Authorized

    End Sub
    ''' <summary>
    ''' Lets handlers learn the library ID, file and display name first, and only then re-runs the
    ''' library's authorization. This order means a handler that updates its state during the update
    ''' event affects the new result. A missing library object is reported with the name "Unknown".
    ''' </summary>
    Friend Sub SystemsAuthorization(ByVal oLibrary As CLibraryBase, ByVal nLibraryID As Integer, ByVal sSysFile As String)
        Dim sSysName As String
        If oLibrary Is Nothing Then
            sSysName = "Unknown"
        Else
            sSysName = oLibrary.Name
        End If
        RaiseEvent UpdateSystemsAuthorization(nLibraryID, sSysFile, sSysName)

        InitializeSystem(nLibraryID)

    End Sub
    ''' <summary>
    ''' Checks one library ID and stores the result at that index, growing the array first when
    ''' needed. IDs 215 and 220 additionally refresh the NSP31 and NSP33 flags.
    ''' </summary>
    Private Sub InitializeSystem(ByVal nLibraryID As Integer)
        'add all AuthorizeSystem calls here
        Dim abKey() As Byte
        Dim oSecurityDescriptor As CSecurityDescriptor
        Dim i As Integer


        ReDim abKey(127)

        ' Example: with only slot 0 present, Length is 1, so ID 200 grows the array to indices 0
        ' to 200. Slots 1 to 199 are False and existing values are kept. A negative ID skips the
        ' growth and fails when it is used as an index.
        If nLibraryID >= mabSystemAuthorized.Length Then
            ReDim Preserve mabSystemAuthorized(nLibraryID)
        End If

        For i = 0 To abKey.Length - 1
            abKey(i) = Rnd() * 255
        Next
        oSecurityDescriptor = New CSecurityDescriptor(abKey)
        RaiseEvent AuthorizeSystem(abKey, nLibraryID, oSecurityDescriptor)
        ' Overwrites any earlier result for this ID, so the latest check always wins.
        mabSystemAuthorized(nLibraryID) = oSecurityDescriptor.Authorized

        If nLibraryID = 215 Then
            InitializeNSP31()
        End If

        If nLibraryID = 220 Then
            InitializeNSP33()
        End If

    End Sub
    ''' <summary>
    ''' Converts the stored value only when IsNumeric accepts it, for example "123" gives 123 and
    ''' "abc" gives 0. CInt rounds a fractional value such as "1.5" to 2, and it throws
    ''' OverflowException for numbers outside the Integer range.
    ''' </summary>
    Friend ReadOnly Property CustomerNumber() As Integer
        Get
            Dim sValue As String = CIni.LoadStringFromIni(msPath, "KEYS_LNG", "1", "0")
            If IsNumeric(sValue) Then
                CustomerNumber = CInt(sValue)
            Else
                CustomerNumber = 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reads key 2 of KEYS_STR. Company reads key 1 of the same section.
    ''' </summary>
    Friend ReadOnly Property UserName() As String
        Get
            Dim sValue As String = CIni.LoadStringFromIni(msPath, "KEYS_STR", "2", "")
            UserName = sValue
        End Get
    End Property
    Friend ReadOnly Property Company() As String
        Get
            Dim sValue As String = CIni.LoadStringFromIni(msPath, "KEYS_STR", "1", "")
            Company = sValue
        End Get
    End Property
    ''' <summary>
    ''' Uses the same flag as the StrategyBuilder check.
    ''' </summary>
    Friend Function AuthorizedEditFlowchart() As Boolean
        AuthorizedEditFlowchart = mbAuthorizedStrategyBuilder
    End Function
    ''' <summary>
    ''' True when the StrategyBuilder check or any of the three ARM3 checks passed.
    ''' </summary>
    Friend Function AuthorizedRunAdvancedStrategies() As Boolean
        AuthorizedRunAdvancedStrategies = mbAuthorizedStrategyBuilder Or mbAuthorizedARM3Stocks Or mbAuthorizedARM3Futures Or mbAuthorizedARM3Funds
    End Function
    Friend Function AuthorizedPatterns() As Boolean
        AuthorizedPatterns = mbAuthorizedPatterns
    End Function
    Friend Function AuthorizedCPRM3() As Boolean
        AuthorizedCPRM3 = mbAuthorizedCPRM3
    End Function

    Friend Function AuthorizedARM2Stocks() As Boolean
        AuthorizedARM2Stocks = mbAuthorizedARM2Stocks
    End Function

    Friend Function AuthorizedARM2Futures() As Boolean
        AuthorizedARM2Futures = mbAuthorizedARM2Futures
    End Function

    Friend Function AuthorizedARM2Funds() As Boolean
        AuthorizedARM2Funds = mbAuthorizedARM2Funds
    End Function

    Friend Function AuthorizedARM3Stocks() As Boolean
        AuthorizedARM3Stocks = mbAuthorizedARM3Stocks
    End Function

    Friend Function AuthorizedARM3Futures() As Boolean
        AuthorizedARM3Futures = mbAuthorizedARM3Futures
    End Function

    Friend Function AuthorizedARM3Funds() As Boolean
        AuthorizedARM3Funds = mbAuthorizedARM3Funds
    End Function

    ''' <summary>
    ''' Picks one of the three ARM2 flags by symbol type. Lookups go through goSecurity, not Me, so
    ''' the result reflects that instance's flags.
    ''' </summary>
    Friend Function AuthorizedARM2(ByVal nSymbolType As enuSymbolType) As Boolean

        Select Case nSymbolType
            Case enuSymbolType.Stock
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.ETF
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.Index
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            ' Only Funds uses the Funds flag, while MutualFunds further down uses the Stocks flag.
            Case enuSymbolType.Funds
                AuthorizedARM2 = goSecurity.AuthorizedARM2Funds
            ' The three future-month types share the Futures flag. FutureOption, Options and the
            ' remaining listed types fall back to the Stocks flag.
            Case enuSymbolType.CurrentMonthFuture
                AuthorizedARM2 = goSecurity.AuthorizedARM2Futures
            Case enuSymbolType.NearMonthFuture
                AuthorizedARM2 = goSecurity.AuthorizedARM2Futures
            Case enuSymbolType.FarMonthFuture
                AuthorizedARM2 = goSecurity.AuthorizedARM2Futures
            Case enuSymbolType.FutureOption
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.MutualFunds
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.Options
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.Unknown
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.Currency
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            Case enuSymbolType.Bond
                AuthorizedARM2 = goSecurity.AuthorizedARM2Stocks
            ' Reached only for values that are not among the listed members, which are then
            ' refused.
            Case Else
                AuthorizedARM2 = False
        End Select

    End Function

    ''' <summary>
    ''' Same mapping as AuthorizedARM2, using the three ARM3 flags read through goSecurity.
    ''' </summary>
    Friend Function AuthorizedARM3(ByVal nSymbolType As enuSymbolType) As Boolean

        Select Case nSymbolType
            Case enuSymbolType.Stock
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.ETF
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.Index
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.Funds
                AuthorizedARM3 = goSecurity.AuthorizedARM3Funds
            Case enuSymbolType.CurrentMonthFuture
                AuthorizedARM3 = goSecurity.AuthorizedARM3Futures
            Case enuSymbolType.NearMonthFuture
                AuthorizedARM3 = goSecurity.AuthorizedARM3Futures
            Case enuSymbolType.FarMonthFuture
                AuthorizedARM3 = goSecurity.AuthorizedARM3Futures
            Case enuSymbolType.FutureOption
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.MutualFunds
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.Options
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.Unknown
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.Currency
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case enuSymbolType.Bond
                AuthorizedARM3 = goSecurity.AuthorizedARM3Stocks
            Case Else
                AuthorizedARM3 = False
        End Select

    End Function

    ''' <summary>
    ''' Refuses a Futures profile when the Futures check failed, before the mode is considered.
    ''' Example: Futures with Trading, where Futures passed but RT failed, returns False at the RT
    ''' check.
    ''' </summary>
    Friend Function AuthorizedProfile(ByVal nProfileType As enuProfileType, ByVal nProfileMode As enuProfileMode) As Boolean

        If nProfileType = enuProfileType.Futures Then
            If Not AuthorizedFutures() Then
                AuthorizedProfile = False
                Exit Function
            End If
        End If

        Select Case nProfileMode
            ' Backtesting needs no further check and falls through to True.
            Case enuProfileMode.Backtesting
            Case enuProfileMode.PaperTrading
                ' PaperTrading and Trading both require the RT flag.
                If Not (AuthorizedRT()) Then
                    AuthorizedProfile = False
                    Exit Function
                End If
            Case enuProfileMode.Trading
                If Not (AuthorizedRT()) Then
                    AuthorizedProfile = False
                    Exit Function
                End If
        End Select

        ' Reached for every mode not refused above, including modes not listed in the Select.
        AuthorizedProfile = True

    End Function
    Friend Function AuthorizedFutures() As Boolean
        AuthorizedFutures = mbAuthorizedFutures
    End Function
    Friend Function AuthorizedRT() As Boolean
        AuthorizedRT = mbAuthorizedRT
    End Function
    Friend Function AuthorizedPRO() As Boolean
        AuthorizedPRO = mbAuthorizedPRO
    End Function
    Friend Function AuthorizedGroupTrader() As Boolean
        AuthorizedGroupTrader = mbAuthorizedGroupTrader
    End Function
    Friend Function AuthorizedBrokerage() As Boolean
        AuthorizedBrokerage = mbAuthorizedBrokerage
    End Function

    Friend Function AuthorizedFOLIOfn() As Boolean
        AuthorizedFOLIOfn = mbAuthorizedFOLIOfn
    End Function
    Friend Function AuthorizedFulcrum() As Boolean
        AuthorizedFulcrum = mbAuthorizedFulcrum
    End Function
    Friend Function AuthorizedNSP31() As Boolean
        AuthorizedNSP31 = mbAuthorizedNSP31
    End Function
    Friend Function AuthorizedNSP33() As Boolean
        AuthorizedNSP33 = mbAuthorizedNSP33
    End Function
    Friend Function AuthorizedHotStrategyFinder() As Boolean
        AuthorizedHotStrategyFinder = mbAuthorizedHotStrategyFinder
    End Function
    ''' <summary>
    ''' Returns the XPress result that also chose the settings file.
    ''' </summary>
    Friend Function OTXpress() As Boolean
        OTXpress = mbOTXpress
    End Function
    ''' <summary>
    ''' Four library IDs are answered from feature flags, and every other ID is answered from the
    ''' per-library array.
    ''' </summary>
    Friend Function AuthorizedSystem(ByVal nLibraryID As Integer) As Boolean
        If nLibraryID = enuLibraryID.CFuturesPro_ARM2Stocks Then
            ' The ARM2 library entry is authorized by any of the three ARM2 flags and never reads
            ' the array.
            AuthorizedSystem = (AuthorizedARM2Stocks() Or AuthorizedARM2Futures() Or AuthorizedARM2Funds())
        ElseIf nLibraryID = enuLibraryID.CFuturesPro_ARM3Stocks Then
            ' The ARM3 library entry also accepts its own array slot, so the ID must be within the
            ' array's bounds.
            AuthorizedSystem = (AuthorizedARM3Stocks() Or AuthorizedARM3Futures() Or AuthorizedARM3Funds() Or mabSystemAuthorized(nLibraryID))
        ElseIf nLibraryID = enuLibraryID.CFuturesPro_NSP31 Then
            AuthorizedSystem = AuthorizedNSP31()
        ElseIf nLibraryID = enuLibraryID.CFuturesPro_NSP33 Then
            AuthorizedSystem = AuthorizedNSP33()
        Else
            ' The ID must lie within the array's current bounds, meaning it is no larger than the
            ' largest ID checked so far. A larger or negative ID throws IndexOutOfRangeException
            ' instead of returning False.
            AuthorizedSystem = mabSystemAuthorized(nLibraryID)
        End If
    End Function
End Class
