Option Strict On
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Runtime.InteropServices
Imports AlbeTix
Imports OTUtility2008

''' <summary>
''' Every member follows one pattern: only exceptions accepted by FilterNativeException are
''' caught and logged, with sNativeInfo appended to the stack. A function that catches one then
''' returns its default value, or the partial value already assigned.
''' </summary>
Public Module modNSDataStorage
    '
    ' Constants
    '
    Public Const QUOTES_FILE_VERSION As Short = 2
    ''' <summary>
    ''' CORR_FILE_VERSION has the same Short type as QUOTES_FILE_VERSION and as the nVersion field
    ''' of each header below. It can therefore be assigned to TypeCorrectionsHeader.nVersion without
    ''' a conversion, which Option Strict would otherwise demand for a narrowing one.
    ''' </summary>
    Public Const CORR_FILE_VERSION As Short = 3
    ''' <summary>
    ''' SPLITS_FILE_VERSION is a Short for the same reason. It fits TypeSplitsHeader.nVersion, which
    ''' the splits header reads and writes as Int16.
    ''' </summary>
    Public Const SPLITS_FILE_VERSION As Short = 2
    ''' <summary>
    ''' CA_FILE_VERSION and FUN_FILE_VERSION are strings, unlike the Short versions above. Neither
    ''' can go into the Int16 nVersion field of any header defined here without being parsed first.
    ''' </summary>
    Public Const CA_FILE_VERSION As String = "2005.1"
    Public Const FUN_FILE_VERSION As String = "2005.1"
    ''' <summary>
    ''' HIST_FILE_VERSION is a Short, matching TypeHistHeader.nVersion, which FromBinary and
    ''' ToBinary move as Int16.
    ''' </summary>
    Public Const HIST_FILE_VERSION As Short = 2
    ''' <summary>
    ''' This is a custom format pattern: two-digit month, two-digit day, four-digit year. In .NET
    ''' custom patterns the "/" is the current culture's date separator, not a literal slash, so the
    ''' output can vary by culture unless an invariant culture is passed.
    ''' </summary>
    Public Const DATE_FORMAT As String = "MM/dd/yyyy"
    ''' <summary>
    ''' This is the value readers store when a posted time cannot be read. It equals MIN_DATE.
    ''' </summary>
    Public Const INVALID_DATE As Date = #1/1/1900#
    ''' <summary>
    ''' Because the two constants are equal, a posted time that a reader replaced with INVALID_DATE
    ''' also compares equal to MIN_DATE under CompareDates. Code cannot tell an unreadable time from
    ''' one genuinely at this minimum.
    ''' </summary>
    Public Const MIN_DATE As Date = #1/1/1900#

    ''' <summary>
    ''' Sorting an array of these with Array.Sort orders them by dFileDate to the second, oldest
    ''' first. CompareTo returns a CompareDates result, which is ascending. Two files stamped within
    ''' the same second compare equal, whatever their other fields hold.
    ''' </summary>
    Public Structure TypeFileInfo : Implements IComparable
        Dim sFileName As String
        Dim nFileSize As Long
        Dim dFileDate As Date
        Dim dLastUpdated As Date
        Dim bTimeStamps As Boolean
        ''' <summary>
        ''' colData is a reference type inside a structure. Copying a TypeFileInfo copies only the
        ''' reference, so every copy shares and mutates the same SortedList.
        ''' </summary>
        Dim colData As SortedList

        ''' <summary>
        ''' A 0 result means the two file dates share the same second, not that the records are
        ''' identical. Array.BinarySearch over these can therefore land on any record with that
        ''' second.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim sNativeInfo As String = String.Empty
            Try
                ' Any argument that is not a TypeFileInfo makes CType throw InvalidCastException,
                ' and the handler below then decides whether it is logged.
                Dim info As TypeFileInfo = CType(obj, TypeFileInfo)
                ' File records are ordered by file date to the second. Name, size and the
                ' other fields are ignored.
                Return CompareDates(dFileDate, info.dFileDate)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This structure is a history file header. It holds a self-inclusive byte size, a format
    ''' version, the price type and the symbol's identifying fields. The stored price type is the
    ''' same enuPriceType value that TypeBar.FromBinary and TypeBar.Size take as an argument.
    ''' </summary>
    Public Structure TypeHistHeader
        ''' <summary>
        ''' nSize is the header's total byte count as ToBinary computes it, and it counts its own
        ''' two bytes too. FromBinary only stores the value it reads. Nothing here uses it to skip
        ''' or check bytes.
        ''' </summary>
        Dim nSize As Short
        Dim nVersion As Short
        ''' <summary>
        ''' enuPriceType is declared As Short, so the CShort conversions used when writing lose no
        ''' information.
        ''' </summary>
        Dim nPriceType As enuPriceType
        ''' <summary>
        ''' Only the fields TypeSymbol.ToBinary writes survive a write and read: symbol, name,
        ''' country, exchange and type.
        ''' </summary>
        Dim tSymbol As TypeSymbol

        ''' <summary>
        ''' The reader must be positioned at the header's first byte. The reader then advances by
        ''' exactly the bytes ToBinary wrote, including the variable-length symbol strings.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim sNativeInfo As String = String.Empty
            Try
                ' Field order is size, version, price type, then symbol, and must match
                ' ToBinary. The price type is stored as Int16.
                nSize = oBin.ReadInt16
                nVersion = oBin.ReadInt16
                nPriceType = CType(oBin.ReadInt16, enuPriceType)
                ' tSymbol is a field of this structure, so FromBinary fills it in place. Calling
                ' the same method on a copy, such as a value returned from a property, would fill
                ' a temporary and lose the data.
                tSymbol.FromBinary(oBin)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim sNativeInfo As String = String.Empty
            Try
                ' nSize is recomputed on every write, so a value read earlier is never written
                ' back.
                nSize = CShort(Len(nSize) + Len(nVersion) + Len(nPriceType) + tSymbol.Size)
                ' nSize is already a Short, so this CShort changes nothing. Because the symbol
                ' part depends on string lengths, changing any of the four stored strings changes
                ' the written size.
                oBin.Write(CShort(nSize))
                oBin.Write(CShort(nVersion))
                oBin.Write(CShort(nPriceType))
                ' The symbol bytes follow the three Int16 fields directly, with no padding or tag.
                ' This is why the read order in FromBinary must be identical.
                tSymbol.ToBinary(oBin)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub
    End Structure

    ''' <summary>
    ''' This structure holds an instrument's identity and descriptive text. Symbol, country,
    ''' exchange and type are the fields that Key, DBKey, SQLFilter, ToString and CompareTo all use.
    ''' Name, sector, group, subgroup and class take no part in any of them, so two symbols
    ''' differing only there count as the same instrument.
    ''' </summary>
    Public Structure TypeSymbol : Implements IComparable
        ''' <summary>
        ''' sSymbol must not be Nothing when Size, CompareTo or StringToBinary run, because each of
        ''' them reads a member of the string.
        ''' </summary>
        Dim sSymbol As String
        Dim sName As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sSector As String
        Dim sGroup As String
        Dim sSubGroup As String
        Dim nType As enuSymbolType
        ''' <summary>
        ''' This holds values of the flags type that SymbolClassEnum produces. ToBinary and
        ''' FromBinary do not store it, so it does not survive a file round trip.
        ''' </summary>
        Dim nClass As enuSymbolClass

        ''' <summary>
        ''' Concatenating an enum with &amp; in Visual Basic gives its numeric value as text, not
        ''' the member name. Example: symbol IBM, country US, exchange NYSE and a type with value 3
        ''' give "IBM;US;NYSE;3".
        ''' </summary>
        Public Function Key() As String
            Dim sNativeInfo As String = String.Empty
            Try
                ' Fields are joined with ";" in the order symbol, country, exchange, type, the
                ' same fields CompareTo uses for ordering.
                Return sSymbol & ";" & sCountry & ";" & sExchange & ";" & nType
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' ExchangeNameToCode always yields two characters, and Format pads type values below 100
        ''' to two digits. So for a fixed-length country, the symbol always starts at the same
        ''' offset in the key.
        ''' </summary>
        Public Function DBKey() As String
            Dim sNativeInfo As String = String.Empty
            Try
                ' Example: country "US", exchange "NYSE", a type with value 3 and symbol "IBM"
                ' give "USSC03IBM". An exchange name with no code makes ExchangeNameToCode
                ' throw.
                Return sCountry & ExchangeNameToCode(sExchange) & Format(CInt(nType), "00") & sSymbol
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim sNativeInfo As String = String.Empty
            Try
                ' Only symbol, name, country, exchange and type are stored. Sector, group,
                ' subgroup and class are left as they were.
                sSymbol = StringFromBinary(oBin)
                sName = StringFromBinary(oBin)
                sCountry = StringFromBinary(oBin)
                sExchange = StringFromBinary(oBin)
                ' The type is stored as a single byte, so enuSymbolType values must fit in 0
                ' to 255.
                nType = CType(oBin.ReadByte, enuSymbolType)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' ToBinary writes the same five fields in the order FromBinary reads them. Size counts
        ''' exactly these bytes only when each character takes one byte in the writer's encoding, as
        ''' ASCII text does under BinaryWriter's default UTF-8 encoding.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim sNativeInfo As String = String.Empty
            Try
                StringToBinary(sSymbol, oBin)
                StringToBinary(sName, oBin)
                StringToBinary(sCountry, oBin)
                StringToBinary(sExchange, oBin)
                ' CByte raises OverflowException for a type value above 255 or below 0, so such a
                ' symbol cannot be written.
                oBin.Write(CByte(nType))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Function Size() As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                ' One length byte per string plus one byte per character plus the type byte.
                ' Example: "IBM", "Intl Bus", "US", "NYSE" gives 4 + 3 + 8 + 2 + 4 + 1 = 22.
                Size = 4 * Len(CByte(0)) + sSymbol.Length + sName.Length + sCountry.Length + sExchange.Length + Len(CByte(nType))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' ToString builds the same text as Key, so both give the same string for display or
        ''' lookup.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sNativeInfo As String = String.Empty
            Try
                Return sSymbol & ";" & sCountry & ";" & sExchange & ";" & nType

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' ToOTSymbol converts to the tSymbol structure, carrying the four identity fields plus the
        ''' name. Sector, group, subgroup and class are not transferred.
        ''' </summary>
        Public Function ToOTSymbol() As tSymbol
            ' Setting fields on a variable that was never created with New works because tSymbol
            ' is a structure. Fields not set below keep their default values.
            Dim tOTSymbol As tSymbol
            Dim sNativeInfo As String = String.Empty
            Try
                tOTSymbol.sSymbol = sSymbol
                tOTSymbol.sCountry = sCountry
                tOTSymbol.sExchange = sExchange
                ' Under Option Strict this assignment compiles without a cast only if nSymbolType
                ' has the same enum type as nType.
                tOTSymbol.nSymbolType = nType
                tOTSymbol.sName = sName

                Return tOTSymbol
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function

        ''' <summary>
        ''' FromOTSymbol is the inverse of ToOTSymbol over the same five fields. This symbol's
        ''' sector, group, subgroup and class keep whatever they held before.
        ''' </summary>
        Public Sub FromOTSymbol(ByVal tOTSymbol As tSymbol)
            Dim sNativeInfo As String = String.Empty
            Try
                sSymbol = tOTSymbol.sSymbol
                sCountry = tOTSymbol.sCountry
                sExchange = tOTSymbol.sExchange
                nType = tOTSymbol.nSymbolType
                sName = tOTSymbol.sName
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Sub

        ''' <summary>
        ''' Example: symbol IBM, country US, exchange NYSE and type value 3 give [Symbol]='IBM' AND
        ''' [Country]='US' AND [Exchange]='NYSE' AND [Type]=3. Name and the descriptive fields are
        ''' not part of the filter.
        ''' </summary>
        Public Function SQLFilter() As String
            Dim sNativeInfo As String = String.Empty
            Try
                ' Text values go through SQLFixup before quoting. The type is inlined as its
                ' integer value.
                Return String.Format("[Symbol]='{0}' AND [Country]='{1}' AND [Exchange]='{2}' AND [Type]={3}", _
                 SQLFixup(sSymbol), SQLFixup(sCountry), SQLFixup(sExchange), CInt(nType))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Each of the seven letters maps to one type. Example: 'x' upper-cases to 'X' and gives
        ''' enuForex, while 'Z' reaches the Case Else and throws.
        ''' </summary>
        Public Shared Function CharToSymbolType(ByVal cSymbolType As Char) As enuSymbolType
            Dim sNativeInfo As String = String.Empty
            Try
                ' Matching ignores case, and SymbolTypeToChar is its inverse for these seven
                ' types.
                Select Case Char.ToUpper(cSymbolType)
                    Case "S"c
                        Return enuSymbolType.enuStock
                    Case "I"c
                        Return enuSymbolType.enuIndex
                    Case "M"c
                        Return enuSymbolType.enuMutualFund
                    Case "F"c
                        Return enuSymbolType.enuContinuousContract
                    Case "G"c
                        Return enuSymbolType.enuStockGroup
                    Case "O"c
                        Return enuSymbolType.enuCBOTBond
                    Case "X"c
                        Return enuSymbolType.enuForex
                    Case Else
                        ' The throw happens inside the Try. It reaches the caller only if
                        ' FilterNativeException does not accept it; otherwise the function returns
                        ' enuSymbolType value 0.
                        Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid symbol type character")
                End Select

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function

        ''' <summary>
        ''' Only the same seven types have letters here. Custom groups, commodities and any other
        ''' enuSymbolType value reach the Case Else and throw.
        ''' </summary>
        Public Shared Function SymbolTypeToChar(ByVal nSymbolType As enuSymbolType) As Char
            Dim sNativeInfo As String = String.Empty
            Try
                Select Case nSymbolType
                    Case enuSymbolType.enuStock
                        Return "S"c
                    Case enuSymbolType.enuIndex
                        Return "I"c
                    Case enuSymbolType.enuMutualFund
                        Return "M"c
                    Case enuSymbolType.enuContinuousContract
                        Return "F"c
                    Case enuSymbolType.enuStockGroup
                        Return "G"c
                    Case enuSymbolType.enuCBOTBond
                        Return "O"c
                    Case enuSymbolType.enuForex
                        Return "X"c
                    Case Else
                        Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid symbol type enumeration value")
                End Select

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function

        ''' <summary>
        ''' ExchangeCodeToName decodes the two-character codes that ExchangeNameToCode produces for
        ''' DBKey. A Nothing code throws NullReferenceException at ToUpper, before any case is
        ''' tried.
        ''' </summary>
        Public Shared Function ExchangeCodeToName(ByVal sExchangeCode As String) As String
            Dim sNativeInfo As String = String.Empty
            Try
                ' Matching ignores case. Both PB and 2C map back to PHLX.
                Select Case sExchangeCode.ToUpper
                    Case "SC"
                        Return "NYSE"
                    Case "2G"
                        Return "AMEX"
                    Case "PB"
                        Return "PHLX"
                    Case "QZ"
                        Return "NASDAQ"
                    Case "BB"
                        Return "NASDAQ-BB"
                    Case "QV"
                        Return "NASDAQ-OTC"
                    Case "QF"
                        Return "NASDAQ-MF"
                    Case "2E"
                        Return "NASDAQ-MM"
                    Case "UI"
                        Return "NASDAQ-UIT"
                    ' Worked round trip: 2C gives PHLX here, and PHLX gives PB in
                    ' ExchangeNameToCode. A symbol keyed with 2C therefore comes back with PB.
                    Case "2C"
                        Return "PHLX"
                    Case "OC"
                        Return "OPRA"
                    ' ZZ is the code for the INDEX exchange name, and ExchangeNameToCode maps
                    ' INDEX back to ZZ.
                    Case "ZZ"
                        Return "INDEX"
                    Case Else
                        Throw New CNSException(enuNSError.enuInvalidArgument, "Unknown exchange code: " & sExchangeCode)
                End Select

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function

        ''' <summary>
        ''' DBKey calls this for every symbol it keys. Any exchange name stored on a symbol must
        ''' appear in this table, or key building fails. Matching ignores case, and Nothing throws
        ''' at ToUpper.
        ''' </summary>
        Public Shared Function ExchangeNameToCode(ByVal sExchangeName As String) As String
            Dim sNativeInfo As String = String.Empty
            Try
                ' This is not a one-to-one inverse of ExchangeCodeToName: OTCBB and NASDAQ-BB
                ' both give BB, and Select Case takes the first matching case, so PHLX always
                ' gives PB.
                Select Case sExchangeName.ToUpper
                    Case "NYSE"
                        Return "SC"
                    Case "AMEX"
                        Return "2G"
                    Case "PHLX"
                        Return "PB"
                    Case "NASDAQ"
                        Return "QZ"
                    Case "NASDAQ-BB"
                        Return "BB"
                    Case "NASDAQ-OTC"
                        Return "QV"
                    Case "NASDAQ-MF"
                        Return "QF"
                    Case "NASDAQ-MM"
                        Return "2E"
                    Case "NASDAQ-UIT"
                        Return "UI"
                    ' OTCBB is an alias name. Example: OTCBB gives BB, and ExchangeCodeToName
                    ' turns BB into NASDAQ-BB, so the original name does not come back.
                    Case "OTCBB"
                        Return "BB"
                    Case "PHLX"
                        Return "2C"
                    Case "OPRA"
                        Return "OC"
                    Case "INDEX"
                        Return "ZZ"
                    Case Else
                        Throw New CNSException(enuNSError.enuInvalidArgument, "Unknown exchange name: " & sExchangeName)
                End Select

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function

        ''' <summary>
        ''' SymbolClassEnum parses tilde-delimited tokens from class text into enuSymbolClass flags.
        ''' Example: "x~etf~y" upper-cases to "X~ETF~Y" and gives equity Or ETF. A bare "ETF"
        ''' without the surrounding tildes adds nothing.
        ''' </summary>
        Public Shared Function SymbolClassEnum(ByVal sClass As String) As enuSymbolClass
            Dim sNativeInfo As String = String.Empty
            Try
                ' enuStockEquity is the base that every result starts from. Flags are only ever
                ' added to it, never removed.
                Dim nClass As enuSymbolClass = enuSymbolClass.enuStockEquity

                If sClass IsNot Nothing Then
                    sClass = sClass.ToUpper
                    ' Tokens are matched after upper-casing, and each one ORs its flag onto
                    ' the equity base. Nothing or a string with no tokens gives plain equity.
                    If sClass.IndexOf("~GRP~") >= 0 Then nClass = nClass Or enuSymbolClass.enuStockGroup
                    If sClass.IndexOf("~ETF~") >= 0 Then nClass = nClass Or enuSymbolClass.enuETF
                End If

                Return nClass
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim sNativeInfo As String = String.Empty
            Try
                Dim nComp As Integer
                Dim tSym As TypeSymbol

                ' Anything other than a TypeSymbol makes CType throw InvalidCastException. The
                ' wrapper structures below unwrap their tSymbol before calling here.
                tSym = CType(obj, TypeSymbol)

                ' Orders by symbol, country, exchange, then type, using culture-aware string
                ' comparison. All three strings must be non-Nothing on this instance.
                nComp = Me.sSymbol.CompareTo(tSym.sSymbol)
                If nComp <> 0 Then Return nComp
                nComp = Me.sCountry.CompareTo(tSym.sCountry)
                If nComp <> 0 Then Return nComp
                nComp = Me.sExchange.CompareTo(tSym.sExchange)
                If nComp <> 0 Then Return nComp
                ' Enum CompareTo compares the underlying numeric values, so the type order follows
                ' the enum's numbers, not its member names.
                nComp = Me.nType.CompareTo(tSym.nType)
                If nComp <> 0 Then Return nComp

                Return 0

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This structure summarises one symbol's stored history: identity, classification text, file
    ''' name, bar count, date range, last quote and previous close. Array.Sort on these gives
    ''' TypeSymbol order, and Array.BinarySearch can then look one up by a full TypeSymbol or by
    ''' symbol text.
    ''' </summary>
    Public Structure TypeHistoryInfo : Implements IComparable
        Dim tSymbol As TypeSymbol
        Dim sSector As String
        Dim sGroup As String
        Dim sSubGroup As String
        Dim sFile As String
        Dim nNumBars As Integer
        Dim dStartDate As Date
        Dim dEndDate As Date
        ''' <summary>
        ''' tLastBar is a TypeQuote, not a TypeBar, so it holds prices and volume only and carries
        ''' no date.
        ''' </summary>
        Dim tLastBar As TypeQuote
        Dim fPrevClose As Single

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim sNativeInfo As String = String.Empty
            Try
                ' Accepts another record, a bare TypeSymbol, or a string. A string is matched
                ' against the symbol alone, ignoring country, exchange and type.
                If TypeOf obj Is TypeHistoryInfo Then
                    Return tSymbol.CompareTo(CType(obj, TypeHistoryInfo).tSymbol)
                ElseIf TypeOf obj Is TypeSymbol Then
                    Return tSymbol.CompareTo(CType(obj, TypeSymbol))
                Else
                    ' CStr(Nothing) is Nothing, and any string compares greater than Nothing. A
                    ' Nothing argument therefore gives 1, and a number is compared as its text.
                    Return tSymbol.sSymbol.CompareTo(CStr(obj))
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This structure is one dated bar. The date is stored as an OLE Automation double, and the
    ''' quote follows in the layout the price type selects. The IComparable CompareTo sorts and
    ''' searches by date alone. The two-argument overload also compares prices exactly.
    ''' </summary>
    Public Structure TypeBar : Implements IComparable
        Dim dDate As Date
        Dim tQuote As TypeQuote

        ''' <summary>
        ''' The price type is not stored with each bar. The caller must pass the one used when
        ''' writing, or this bar and every bar after it are read at the wrong offsets: 28 bytes per
        ''' OHLC bar against 12 per close-only bar.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal nPriceType As enuPriceType)
            Dim sNativeInfo As String = String.Empty
            Try
                ' FromOADate throws ArgumentException for a double outside its valid range. Unlike
                ' the posted-time readers below, this path does no range check first.
                Me.dDate = Date.FromOADate(oBin.ReadDouble)
                tQuote.FromBinary(oBin, nPriceType)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal nPriceType As enuPriceType)
            Dim sNativeInfo As String = String.Empty
            Try
                ' ToOADate stores days as the whole part of a double and the time of day as its
                ' fractional part.
                oBin.Write(dDate.ToOADate)
                tQuote.ToBinary(oBin, nPriceType)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Shared Function Size(ByVal nPriceType As enuPriceType) As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                ' 8 bytes for the OLE date plus the quote: 28 bytes for OHLC, 12 for
                ' close-only.
                Return CInt(Len(CDbl(0.0))) + TypeQuote.Size(nPriceType)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Formatting a Date through String.Format uses the current culture's general pattern, so
        ''' the text differs between machines with different regional settings.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sNativeInfo As String = String.Empty
            Try
                Return String.Format("{0},{1}", dDate, tQuote.ToString)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Function

        ''' <summary>
        ''' The bar date is compared to the second first. Bars within the same second are then
        ''' ordered by exact open, high, low, close and volume, so only a bar identical in all of
        ''' these returns 0.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal tBar As TypeBar, ByVal bQuotes As Boolean) As Integer
            Dim nRet As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                nRet = CompareDates(Me.dDate, tBar.dDate)
                If nRet <> 0 Then Return nRet

                'Must check if bar needs to be saved or is a duplicate...build bars also call this function so operator
                'must be explicit
                Return Me.tQuote.CompareTo(tBar.tQuote)

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim sNativeInfo As String = String.Empty
            Try
                Dim oDate As TypeBar
                If TypeOf obj Is TypeBar Then
                    oDate = CType(obj, TypeBar)
                    ' Accepting a bare Date here is what lets Array.BinarySearch look bars up
                    ' by date alone.
                    Return CompareDates(Me.dDate, oDate.dDate)
                Else
                    ' Any argument that is neither a TypeBar nor a boxed Date makes CType throw
                    ' InvalidCastException. A Date is compared to the second, just like a bar.
                    Return CompareDates(Me.dDate, CType(obj, Date))
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This structure holds one bar's prices and volume as Singles. Besides serialising itself, it
    ''' checks its own values. CheckPrices runs zero, negative, spike and high/low checks on this
    ''' quote and writes any repairs into a separate corrected copy, leaving this one unchanged.
    ''' </summary>
    Public Structure TypeQuote : Implements IComparable
        Dim fOpen As Single
        Dim fHigh As Single
        Dim fLow As Single
        Dim fClose As Single
        Dim fVolume As Single

        ''' <summary>
        ''' The parameters have the same names as the fields and hide them, so each assignment needs
        ''' Me. to reach the field.
        ''' </summary>
        Public Sub SetQuote(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single)
            Dim sNativeInfo As String = String.Empty
            Try
                Me.fOpen = fOpen
                Me.fHigh = fHigh
                Me.fLow = fLow
                Me.fClose = fClose
                Me.fVolume = fVolume
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' Each check below reads this quote's own fields, never the partly corrected copy.
        ''' Each check also clears bCorrected on entry, so bCorrected reports only the last
        ''' check that ran.
        ''' </summary>
        Public Function CheckPrices(ByRef tCorrectedQuote As TypeQuote, ByRef nPrice As enuPriceMask, ByRef bCorrected As Boolean) As enuPriceError
            Dim sNativeInfo As String = String.Empty
            Try
                bCorrected = False
                nPrice = enuPriceMask.enuNone

                ' The corrected copy starts as an exact copy, so any field that no check
                ' rewrites keeps its original value.
                tCorrectedQuote.SetQuote(fOpen, fHigh, fLow, fClose, fVolume)

                ' Example: O=0 and H=L=C=12.5. Only the open bit is set, the open is corrected to
                ' 12.5, and bCorrected is True, so the result is enuNone. If instead C=0 with
                ' O=H=L, the close is repaired too, but the close bit forces enuZero.
                If Me.CheckForZeroPrices(False, tCorrectedQuote, nPrice, bCorrected) = True Then
                    If (nPrice And enuPriceMask.enuClose) <> 0 OrElse Not bCorrected Then Return enuPriceError.enuZero
                    ' Returning here skips the negative, spike and high/low checks. A bar whose
                    ' zero open was repaired is never spike-checked, and nPrice still carries the
                    ' open bit.
                    Return enuPriceError.enuNone
                End If

                ' This second pass flags negative prices instead of zeros, using the same
                ' field-by-field rules.
                If Me.CheckForZeroPrices(True, tCorrectedQuote, nPrice, bCorrected) = True Then Return enuPriceError.enuNegative
                ' Checks run only while the earlier ones pass. Past the zero and negative
                ' checks, all four prices are positive, so the spike ratios below never divide
                ' by zero here.
                If Me.CheckForPriceSpikes(tCorrectedQuote, nPrice, bCorrected) = False Then Return enuPriceError.enuSpike
                ' The high/low check runs last. When it fails, its repair is already in
                ' tCorrectedQuote, and nPrice names the single field it changed.
                If Me.CheckHighLowPrices(tCorrectedQuote, nPrice, bCorrected) = False Then Return enuPriceError.enuHighLow

                Return enuPriceError.enuNone
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        'Check for null prices
        Public Function CheckForZeroPrices(ByVal bNegative As Boolean, ByRef tNewQuote As TypeQuote, ByRef nPrice As enuPriceMask, ByRef bCorrected As Boolean) As Boolean
            ' With bNegative False this flags zero prices; with True it flags negative ones.
            ' The returned mask has one bit per flagged field, and the result is True when any
            ' bit is set.
            Dim sNativeInfo As String = String.Empty
            Try
                ' tNewQuote must already hold the original values, because only the repaired
                ' fields are written here. CheckPrices guarantees this by copying the quote in
                ' first.
                bCorrected = False
                nPrice = enuPriceMask.enuNone

                'Open null?
                If (Not bNegative And fOpen = 0) OrElse (bNegative And fOpen < 0) Then
                    ' A missing open is filled only when the other three prices agree, meaning
                    ' a flat bar. Example: H=L=C=12.5 with O=0 corrects O to 12.5. Otherwise
                    ' the field is flagged but left uncorrected.
                    If fLow = fHigh And fLow = fClose Then
                        ' Edge case: when all four prices are zero, every field passes its
                        ' agreement test and is rewritten to zero, so bCorrected becomes True.
                        ' CheckPrices still reports enuZero, because the close bit is set.
                        tNewQuote.fOpen = fClose
                        bCorrected = True
                    End If
                    nPrice = nPrice Or enuPriceMask.enuOpen
                End If
                If (Not bNegative And fHigh = 0) OrElse (bNegative And fHigh < 0) Then
                    ' The high uses the same rule as the open. It is filled from the close only
                    ' when open, low and close agree.
                    If fOpen = fLow And fOpen = fClose Then
                        tNewQuote.fHigh = fClose
                        bCorrected = True
                    End If
                    nPrice = nPrice Or enuPriceMask.enuHigh
                End If
                If (Not bNegative And fLow = 0) OrElse (bNegative And fLow < 0) Then
                    ' The low is filled from the close only when open, high and close all agree.
                    If fOpen = fHigh And fOpen = fClose Then
                        tNewQuote.fLow = fClose
                        bCorrected = True
                    End If
                    nPrice = nPrice Or enuPriceMask.enuLow
                End If
                If (Not bNegative And fClose = 0) OrElse (bNegative And fClose < 0) Then
                    ' The close itself is the missing value, so it is filled from the open
                    ' instead, and only when open, low and high agree.
                    If fOpen = fLow And fOpen = fHigh Then
                        tNewQuote.fClose = fOpen
                        bCorrected = True
                    End If
                    nPrice = nPrice Or enuPriceMask.enuClose
                End If
                ' A bar carrying only an open is made flat at that open. The High, Low and
                ' Close bits set above stay in nPrice, so the caller still sees the bar as
                ' flagged.
                If fOpen <> 0 And fHigh = 0 And fLow = 0 And fClose = 0 Then
                    ' Example: O=7 and H=L=C=0. Each of the high, low and close tests fails
                    ' because 7 differs from 0, so those fields stay unrepaired above. This block
                    ' then sets all three to 7, and bCorrected becomes True.
                    tNewQuote.fHigh = fOpen
                    tNewQuote.fLow = fOpen
                    tNewQuote.fClose = fOpen
                    bCorrected = True
                End If

                ' Example: O=0 with H=L=C=12.5 leaves the mask at enuOpen, value 1, so this
                ' returns True.
                Return (nPrice <> enuPriceMask.enuNone)

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Tests each price against the mean of the other three, in the order open, high, low,
        ''' close. It stops at the first outlier, and nPrice then holds that one bit only, not
        ''' an accumulated mask.
        ''' </summary>
        Public Function CheckForPriceSpikes(ByRef tNewQuote As TypeQuote, ByRef nPrice As enuPriceMask, ByRef bCorrected As Boolean) As Boolean
            Dim sNativeInfo As String = String.Empty
            Try
                Dim fSkipPct As Single
                Dim fAvg As Single

                ' nPrice is not reset here, so on a True result it keeps the value the caller
                ' passed. In CheckPrices that value is enuNone, left by the negative pass.
                bCorrected = False

                ' The allowed deviation depends on the largest of the four prices, so cheap
                ' symbols tolerate far larger relative moves.
                fSkipPct = Me.DetermineMaxDiffPct

                ' Because each deviation is divided by the tested price, low outliers are caught
                ' more readily than high ones. Example: H=L=C=10 with O=30 (limit 1.5) passes
                ' every test, since |30-10|/30 = 0.67. Swapping in O=3 gives |3-10|/3 = 2.33 and
                ' is flagged.
                fAvg = (fHigh + fLow + fClose) / 3.0!
                ' The deviation is taken relative to the price being tested. Example: at fMax
                ' 10 or more the limit is 1.5, so O=3 against H=L=C=10 gives |3-10|/3 = 2.33
                ' and is flagged, while O=4 gives exactly 1.5 and passes.
                If Math.Abs((fOpen - fAvg) / fOpen) > fSkipPct Then         'GOOG 2005/04/06 1:1 split
                    ' Single division by zero gives an infinity instead of throwing. Called on its
                    ' own with O=0 and H=L=C=10, the ratio is -10/0, its absolute value exceeds
                    ' any limit, and this branch sets O to 10. With all four prices zero the ratio
                    ' is NaN, the test is False, and the open passes.
                    If fOpen = 0 And fLow = fHigh And fLow = fClose Then
                        tNewQuote.fOpen = fClose
                        bCorrected = True
                    End If
                    ' nPrice is assigned, not ORed, so it names only the first outlier found.
                    nPrice = enuPriceMask.enuOpen
                    Return False
                End If
                fAvg = (fOpen + fLow + fClose) / 3.0!
                ' The high gets the same test, measured against the mean of open, low and close.
                If Math.Abs((fHigh - fAvg) / fHigh) > fSkipPct Then
                    If fHigh = 0 And fOpen = fLow And fOpen = fClose Then
                        tNewQuote.fHigh = fClose
                        bCorrected = True
                    End If
                    nPrice = enuPriceMask.enuHigh
                    Return False
                End If
                fAvg = (fOpen + fHigh + fClose) / 3.0!
                ' The low gets the same test, measured against the mean of open, high and close.
                If Math.Abs((fLow - fAvg) / fLow) > fSkipPct Then
                    If fLow = 0 And fOpen = fHigh And fOpen = fClose Then
                        tNewQuote.fLow = fClose
                        bCorrected = True
                    End If
                    nPrice = enuPriceMask.enuLow
                    Return False
                End If
                fAvg = (fOpen + fHigh + fLow) / 3.0!
                ' Example: O=H=L=200 and C=50 (limit 1.5). The open, high and low each deviate by
                ' 0.25 and pass. The close gives |50-200|/50 = 3 and is flagged with enuClose.
                If Math.Abs((fClose - fAvg) / fClose) > fSkipPct Then       ' GM 2005/01/27 4:1 split
                    If fClose = 0 And fOpen = fLow And fOpen = fHigh Then
                        tNewQuote.fClose = fOpen
                        bCorrected = True
                    End If
                    nPrice = enuPriceMask.enuClose
                    Return False
                End If

                Return True
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Only ordering is checked here. A valid bar has its high at or above, and its low at or
        ''' below, each of the other three prices, so a tie such as H equal to C passes.
        ''' </summary>
        Public Function CheckHighLowPrices(ByRef tNewQuote As TypeQuote, ByRef nPrice As enuPriceMask, ByRef bCorrected As Boolean) As Boolean
            Dim sNativeInfo As String = String.Empty
            Try
                bCorrected = False

                ' The high is checked before the low and returns at once, so one call repairs
                ' at most one field. Example: O=10, H=9, L=8, C=10.5 sets H to 10.5.
                If fHigh < fOpen Or fHigh < fClose Or fHigh < fLow Then
                    tNewQuote.fHigh = System.Math.Max(fOpen, System.Math.Max(fLow, fClose))
                    nPrice = enuPriceMask.enuHigh
                    bCorrected = True
                    Return False
                End If
                ' This test is reached only when the high is already consistent, because any high
                ' fault returned above. Example: O=10, H=12, L=11 and C=10.5 set L to 10, the
                ' smallest of 10, 12 and 10.5.
                If fLow > fOpen Or fLow > fClose Or fLow > fHigh Then
                    ' The replacement low is the smallest of the other three prices, taken
                    ' from the original values rather than any high corrected in an earlier
                    ' call.
                    tNewQuote.fLow = System.Math.Min(fOpen, System.Math.Min(fHigh, fClose))
                    nPrice = enuPriceMask.enuLow
                    bCorrected = True
                    Return False
                End If

                Return True
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The returned values are ratios of the tested price, not percentages: 1.5 allows a
        ''' 150% difference. The bands run from 200 below 0.001 down to 1.5 at 10 and above.
        ''' </summary>
        Private Function DetermineMaxDiffPct() As Single
            Dim fMax As Single

            ' Only the four prices choose the band; volume plays no part.
            fMax = System.Math.Max(fOpen, System.Math.Max(fHigh, System.Math.Max(fLow, fClose)))

            ' Every band boundary uses a strict less-than. Example: a largest price of 0.5 gives
            ' 25, while exactly 1 falls through to the under-5 band and gives 10.
            If fMax < 0.001 Then
                Return 200
            ElseIf fMax < 0.01 Then
                Return 100
            ElseIf fMax < 0.1 Then
                Return 50
            ElseIf fMax < 1.0! Then
                Return 25
            ElseIf fMax < 5.0! Then
                Return 10
            ElseIf fMax < 10.0! Then
                Return 3
            Else
                Return 1.5!
            End If
        End Function

        ''' <summary>
        ''' Volume is included, so a bar with four zero prices but some volume is not null.
        ''' CheckForZeroPrices, by contrast, ignores volume.
        ''' </summary>
        Public Function IsNullQuote() As Boolean
            Dim sNativeInfo As String = String.Empty
            Try
                Return (fOpen = 0 And fHigh = 0 And fLow = 0 And fClose = 0 And fVolume = 0)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal nPriceType As enuPriceType)
            Dim sNativeInfo As String = String.Empty
            Try
                'Open and Close
                Select Case nPriceType
                    ' Close-only records store one Single. Open, high and low are set equal to
                    ' the close so later checks see a flat bar. Volume is not read for this
                    ' type.
                    Case enuPriceType.enuClose
                        fClose = oBin.ReadSingle
                        fOpen = fClose
                        fHigh = fClose
                        fLow = fClose
                    Case enuPriceType.enuOHLC
                        fOpen = oBin.ReadSingle
                        fHigh = oBin.ReadSingle
                        fLow = oBin.ReadSingle
                        fClose = oBin.ReadSingle
                        fVolume = oBin.ReadSingle
                    Case Else
                        ' CType to an enum does not check the value, so an unknown price type read
                        ' from a header first causes an error here.
                        Throw New ApplicationException("Invalid price type value: " & CInt(nPriceType))
                End Select
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' The price type must match the one used later to read the file, because nothing in the
        ''' record says which layout it uses.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal nPriceType As enuPriceType)
            Dim sNativeInfo As String = String.Empty
            Try
                ' The field order here must match FromBinary exactly, because the file carries
                ' no field tags.
                Select Case nPriceType
                    Case enuPriceType.enuClose
                        ' Open, high, low and volume are dropped. Reading the record back rebuilds
                        ' a flat bar at the close.
                        oBin.Write(fClose)
                    Case enuPriceType.enuOHLC
                        oBin.Write(fOpen)
                        oBin.Write(fHigh)
                        oBin.Write(fLow)
                        oBin.Write(fClose)
                        oBin.Write(fVolume)
                    Case Else
                        Throw New ApplicationException("Invalid price type value: " & CInt(nPriceType))
                End Select
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Shared Function Size(ByVal nPriceType As enuPriceType) As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                Select Case nPriceType
                    Case enuPriceType.enuClose
                        ' Size in bytes: 4 for close-only, 20 for OHLC plus volume.
                        Return 1 * VB.Len(CSng(0.0))
                    Case enuPriceType.enuOHLC
                        Return 5 * VB.Len(CSng(0.0))        'open,high,low,close,volume
                    Case Else
                        Throw New ApplicationException("Invalid price type value: " & CInt(nPriceType))
                End Select
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' This overload is a near-equality test. Prices must match to nDecimals places and volume
        ''' to units of nShares, and the first field that differs decides the result. nDecimals must
        ''' lie from 0 to 15, or Math.Round throws ArgumentOutOfRangeException.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal tQuote As TypeQuote, ByVal nDecimals As Integer, ByVal nShares As Integer) As Integer
            Dim nRet As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                ' Math.Round widens each Single to Double and rounds halves to even. Example:
                ' with nDecimals 2, 10.004 and 10.001 both become 10.00 and compare equal.
                nRet = Math.Round(fOpen, nDecimals).CompareTo(Math.Round(tQuote.fOpen, nDecimals))
                If nRet <> 0 Then Return nRet
                nRet = Math.Round(fHigh, nDecimals).CompareTo(Math.Round(tQuote.fHigh, nDecimals))
                If nRet <> 0 Then Return nRet
                nRet = Math.Round(fLow, nDecimals).CompareTo(Math.Round(tQuote.fLow, nDecimals))
                If nRet <> 0 Then Return nRet
                nRet = Math.Round(fClose, nDecimals).CompareTo(Math.Round(tQuote.fClose, nDecimals))
                If nRet <> 0 Then Return nRet
                ' Volume is compared in units of nShares, with CLng rounding halves to even.
                ' Example: with nShares 100, 1210 and 1240 both give 12, while 1230 and 1270
                ' give 12 and 13. nShares must not be zero, because CLng cannot convert the
                ' resulting infinity or NaN.
                nRet = CLng(fVolume / nShares).CompareTo(CLng(tQuote.fVolume / nShares))
                If nRet <> 0 Then Return nRet

                Return 0
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim nRet As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                Dim oQuote As TypeQuote
                ' Any argument that is not a TypeQuote makes CType throw InvalidCastException.
                oQuote = CType(obj, TypeQuote)

                ' This compares exact Single values in the order open, high, low, close,
                ' volume, with no rounding.
                nRet = Me.fOpen.CompareTo(oQuote.fOpen)
                If nRet <> 0 Then Return nRet

                nRet = Me.fHigh.CompareTo(oQuote.fHigh)
                If nRet <> 0 Then Return nRet

                nRet = Me.fLow.CompareTo(oQuote.fLow)
                If nRet <> 0 Then Return nRet

                nRet = Me.fClose.CompareTo(oQuote.fClose)
                If nRet <> 0 Then Return nRet

                nRet = Me.fVolume.CompareTo(oQuote.fVolume)
                If nRet <> 0 Then Return nRet

                Return 0

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The "G" format uses the current culture, so the decimal separator in this text can
        ''' differ between machines.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sNativeInfo As String = String.Empty
            Try
                Return String.Format("O={0},H={1},L={2},C={3},V={4}", Format(fOpen, "G"), Format(fHigh, "G"), Format(fLow, "G"), Format(fClose, "G"), Format(fVolume, "G"))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This class pairs a symbol with one quote and the time it was posted. Instances are
    ''' references, so storing one in a collection shares it. Clone gives an independent copy, and
    ''' CopyTo moves the posted time and quote into another instance. AddToQuotesCollection and
    ''' InQuotesCollection key these by symbol text.
    ''' </summary>
    Public Class CSymbolQuote : Implements IComparable
        Public tSymbol As TypeSymbol
        ''' <summary>
        ''' When timestamps are on, FromBinary sets this to INVALID_DATE if the stored time is out
        ''' of range.
        ''' </summary>
        Public dDatePosted As Date
        Public tQuote As TypeQuote

        Public Function Clone() As CSymbolQuote
            Dim sNativeInfo As String = String.Empty
            Try
                Dim oSymbolQuote As CSymbolQuote

                oSymbolQuote = New CSymbolQuote

                ' Every field is a structure or a Date, so the clone is copied by value, and
                ' changing it leaves this quote untouched.
                oSymbolQuote.tSymbol = Me.tSymbol
                oSymbolQuote.tQuote = Me.tQuote
                oSymbolQuote.dDatePosted = Me.dDatePosted

                Return oSymbolQuote
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' tQuote is a field, so SetQuote changes the stored quote in place rather than a copy.
        ''' </summary>
        Public Sub SetQuote(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single)
            Dim sNativeInfo As String = String.Empty
            Try
                tQuote.SetQuote(fOpen, fHigh, fLow, fClose, fVolume)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' nPriceType and bTimeStamps are not stored per record. They must match the values
        ''' ToBinary used, such as those a TypeQuotesHeader carries.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
            Dim dTime As Double
            Dim sNativeInfo As String = String.Empty

            Try
                ' Only the symbol text is stored per quote. The other symbol fields keep their
                ' prior values.
                tSymbol.sSymbol = StringFromBinary(oBin)
                tQuote.FromBinary(oBin, nPriceType)
                ' Without timestamps no time is read, and dDatePosted keeps whatever the object
                ' held before.
                If bTimeStamps Then
                    dTime = oBin.ReadDouble
                    ' Date.MinValue.ToOADate is 0, so a stored zero, which an unset Date
                    ' writes, is rejected along with out-of-range values. Such values become
                    ' INVALID_DATE instead of letting FromOADate throw.
                    If dTime > Date.MinValue.ToOADate And dTime < Date.MaxValue.ToOADate Then
                        dDatePosted = Date.FromOADate(dTime)
                    Else
                        TraceWarning("CSymbolQuote.FromBinary", "Invalid OLE date value read: {0}.", dTime)
                        dDatePosted = INVALID_DATE
                    End If
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
            Dim sNativeInfo As String = String.Empty
            Try
                StringToBinary(tSymbol.sSymbol, oBin)
                tQuote.ToBinary(oBin, nPriceType)
                If bTimeStamps Then
                    ' Out-of-range dates are only logged here. The value is still written, and
                    ' the reader maps it to INVALID_DATE.
                    If dDatePosted <= Date.MinValue Or dDatePosted >= Date.MaxValue Then
                        LogMsg("CSymbolQuote.ToBinary", "{0}: Invalid date written - {1}.", tSymbol.sSymbol, dDatePosted)
                    End If
                    oBin.Write(dDatePosted.ToOADate)
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' The result must equal the bytes ToBinary writes. Example: symbol IBM, an OHLC quote and
        ''' timestamps give 1 + 3 + 20 + 8 = 32.
        ''' </summary>
        Public Function Size(ByVal bTimeStamps As Boolean, ByVal nPriceType As enuPriceType) As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                Size = VB.Len(CByte(0)) + tSymbol.sSymbol.Length + TypeQuote.Size(nPriceType)
                If bTimeStamps Then Size += VB.Len(CDbl(0.0))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The posted time is formatted by the current culture's default Date pattern, between the
        ''' symbol and the quote text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sNativeInfo As String = String.Empty
            Try
                Return String.Format("{0},{1},{2}", tSymbol.sSymbol, dDatePosted, tQuote.ToString)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Sub CopyTo(ByVal oDst As CSymbolQuote)
            Dim sNativeInfo As String = String.Empty
            Try
                ' Copies the posted time and the quote only. The destination keeps its own
                ' symbol.
                oDst.dDatePosted = Me.dDatePosted
                ' tQuote is a structure, so the destination receives its own copy of the prices.
                oDst.tQuote = Me.tQuote
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim sNativeInfo As String = String.Empty
            Try
                ' Same three-way rule as TypeHistoryInfo: a plain string compares with the
                ' symbol text only.
                If TypeOf obj Is CSymbolQuote Then
                    Return tSymbol.CompareTo(CType(obj, CSymbolQuote).tSymbol)
                ElseIf TypeOf obj Is TypeSymbol Then
                    Return tSymbol.CompareTo(CType(obj, TypeSymbol))
                Else
                    Return tSymbol.sSymbol.CompareTo(CStr(obj))
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' This structure is one replacement bar plus the time the correction was posted. Inside
    ''' CSymbolCorrection these are kept in bar-date order, and the bar date is the only key.
    ''' </summary>
    Public Structure TypeCorrection : Implements IComparable
        Dim tBar As TypeBar
        Dim dDatePosted As Date

        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
            Dim dTime As Double
            Dim sNativeInfo As String = String.Empty

            Try
                tBar.FromBinary(oBin, nPriceType)
                ' Without timestamps no time is read, and dDatePosted keeps its previous value.
                If bTimeStamps Then
                    dTime = oBin.ReadDouble
                    ' Same range rule as the quote reader: zero and out-of-range OLE dates
                    ' become INVALID_DATE.
                    If dTime > Date.MinValue.ToOADate And dTime < Date.MaxValue.ToOADate Then
                        dDatePosted = Date.FromOADate(dTime)
                    Else
                        TraceWarning("TypeCorrection.FromBinary", "Invalid OLE date value read: {0}.", dTime)
                        dDatePosted = INVALID_DATE
                    End If
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' This method only writes. Any logging of out-of-range posted times happens in
        ''' CSymbolCorrection.ToBinary before it calls here.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
            Dim sNativeInfo As String = String.Empty
            Try
                tBar.ToBinary(oBin, nPriceType)
                ' The posted time follows the bar, matching the order FromBinary reads.
                If bTimeStamps Then oBin.Write(dDatePosted.ToOADate)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' Example: OHLC with timestamps gives 28 + 8 = 36 bytes, and close-only without timestamps
        ''' gives 12.
        ''' </summary>
        Public Shared Function Size(ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean) As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                Size = TypeBar.Size(nPriceType)
                If bTimeStamps Then Size += VB.Len(CDbl(0.0))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim nRet As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                Dim oCorrection As TypeCorrection
                oCorrection = CType(obj, TypeCorrection)

                ' Corrections are ordered and matched by bar date only. dDatePosted and the
                ' prices play no part in sorting, searching or removal.
                nRet = CompareDates(Me.tBar.dDate, oCorrection.tBar.dDate)
                If nRet <> 0 Then Return nRet

                Return 0

            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The output is the posted time first, then the bar's date and quote text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sNativeInfo As String = String.Empty
            Try
                Return String.Format("{0},{1}", dDatePosted, tBar.ToString)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This class holds one symbol's corrections in an array that is kept sorted by bar date, is
    ''' exactly nNumCorrections long, and is Nothing when empty. Add and Remove keep all three true.
    ''' Code that sets these fields directly must do the same, because BinarySearch always runs over
    ''' the whole array.
    ''' </summary>
    Public Class CSymbolCorrection : Implements IComparable
        Public tSymbol As TypeSymbol
        Public nNumCorrections As Integer
        Public atCorrections() As TypeCorrection

        ''' <summary>
        ''' The result is True when the list changed: a new date is inserted, or an existing date
        ''' gets different prices. It is False only when date and prices both match. A different
        ''' posted time alone does not count.
        ''' </summary>
        Public Function Add(ByVal tCorrection As TypeCorrection) As Boolean
            Dim nIdx As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                ' On the first Add the array is Nothing, so the search is skipped and the entry is
                ' appended directly.
                If atCorrections IsNot Nothing Then
                    ' The binary search covers the whole array, which relies on the array
                    ' length always equaling nNumCorrections and on the array staying sorted.
                    nIdx = Array.BinarySearch(atCorrections, tCorrection)
                    If nIdx >= 0 Then
                        'Don't add if already exists and are identical
                        If atCorrections(nIdx).tBar.tQuote.CompareTo(tCorrection.tBar.tQuote) = 0 Then Return False

                        'If exists but is different, replace it
                        atCorrections(nIdx) = tCorrection
                        ' A replaced correction keeps the same bar date, so the sort order is
                        ' unchanged and no re-sort is needed.
                        Return True
                    End If
                End If
                ' Grows the array by exactly one slot so its length stays equal to the count.
                ReDim Preserve atCorrections(nNumCorrections)
                ' Example: with corrections on days 3 and 7, adding day 5 first gives [3, 7, 5],
                ' and the sort below turns it into [3, 5, 7].
                atCorrections(nNumCorrections) = tCorrection
                nNumCorrections += 1
                ' The new entry is appended last, so the array is sorted again to keep it in
                ' date order for the next BinarySearch.
                If nNumCorrections > 1 Then Array.Sort(atCorrections, 0, nNumCorrections)

                Return True
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' This overload builds the correction from its parts and passes it to the single-entry
        ''' Add, so the same duplicate and replace rules apply.
        ''' </summary>
        Public Function Add(ByVal dDatePosted As Date, ByVal tBar As TypeBar) As Boolean
            Dim tCorrection As TypeCorrection
            Dim sNativeInfo As String = String.Empty

            Try
                tCorrection.dDatePosted = dDatePosted
                tCorrection.tBar = tBar
                Return Add(tCorrection)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The parameters hide the fields of the same names. Here they mean the passed array and
        ''' count, while the inner Add works on the fields. Only the first nNumCorrections entries
        ''' of the passed array are read.
        ''' </summary>
        Public Function Add(ByVal atCorrections() As TypeCorrection, ByVal nNumCorrections As Integer) As Boolean
            Dim nIdx As Integer
            Dim bAdd As Boolean
            Dim sNativeInfo As String = String.Empty

            Try
                For nIdx = 0 To nNumCorrections - 1
                    ' Or, unlike OrElse, evaluates both sides, so every correction is added
                    ' even after an earlier one returned True.
                    bAdd = bAdd Or Add(atCorrections(nIdx))
                Next

                ' The result is True if at least one entry was added or replaced.
                Return bAdd
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The result is True when an entry with the same bar date was removed. It is False when no
        ''' entry has that date or the list is empty.
        ''' </summary>
        Public Function Remove(ByVal tCorrection As TypeCorrection) As Boolean
            Dim nSkip As Integer
            Dim nIdx As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                If atCorrections IsNot Nothing Then
                    ' Matching is by bar date alone, so this removes whatever correction holds
                    ' that date, whatever its prices.
                    nIdx = Array.BinarySearch(atCorrections, tCorrection)
                    ' Example: with 5 entries and a match at index 1, nSkip is 3, so entries 2 to
                    ' 4 move down to slots 1 to 3.
                    nSkip = nNumCorrections - 1 - nIdx
                    If nIdx >= 0 Then
                        ' Shifts the entries after the match down by one slot. nSkip is the
                        ' count of entries after the match.
                        Array.Copy(atCorrections, nIdx + 1, atCorrections, nIdx, nSkip)
                    Else
                        Return False
                    End If
                Else
                    ' An empty list, held as Nothing, returns here without touching the count.
                    Return False
                End If
                ' After the shift, the last slot holds a duplicate of the final entry. Shrinking
                ' the array by one drops it and keeps the length equal to the count.
                nNumCorrections -= 1
                If nNumCorrections > 0 Then
                    ReDim Preserve atCorrections(nNumCorrections - 1)
                Else
                    ' An empty list is stored as Nothing, which Add checks before searching.
                    atCorrections = Nothing
                End If
                Return True
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Only dQuoteDate decides which correction is removed. The posted date and price
        ''' arguments are carried along but do not take part in matching.
        ''' </summary>
        Public Function Remove(ByVal dDatePosted As Date, ByVal dQuoteDate As Date, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single) As Boolean
            ' A fresh local structure starts with default fields. Only the bar date set below
            ' affects which entry Remove finds.
            Dim tCorrection As TypeCorrection
            Dim sNativeInfo As String = String.Empty

            Try
                tCorrection.dDatePosted = dDatePosted
                tCorrection.tBar.dDate = dQuoteDate
                tCorrection.tBar.tQuote.fOpen = fOpen
                tCorrection.tBar.tQuote.fHigh = fHigh
                tCorrection.tBar.tQuote.fLow = fLow
                tCorrection.tBar.tQuote.fClose = fClose
                tCorrection.tBar.tQuote.fVolume = fVolume
                Return Me.Remove(tCorrection)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The parameters hide the fields here as they do in the array overload of Add. Entries are
        ''' tried from the last listed to the first.
        ''' </summary>
        Public Function Remove(ByVal atCorrections() As TypeCorrection, _
         ByVal nNumCorrections As Integer) As Boolean
            Dim nIdx As Integer
            Dim bDeleted As Boolean
            Dim sNativeInfo As String = String.Empty

            Try
                For nIdx = nNumCorrections - 1 To 0 Step -1
                    ' Or evaluates both sides, so every listed correction is tried even after
                    ' one succeeds.
                    bDeleted = bDeleted Or Me.Remove(atCorrections(nIdx))
                Next

                Return bDeleted
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The per-symbol layout is: symbol text, Int16 count, then that many corrections. The
        ''' array is replaced as a whole, so earlier contents are dropped. Entries keep file order,
        ''' and Add's BinarySearch depends on that order being by date.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader, _
         ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
            Dim nIdx As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                tSymbol.sSymbol = StringFromBinary(oBin)
                ' The count is stored as Int16. A count of zero gives an empty array, not
                ' Nothing.
                nNumCorrections = oBin.ReadInt16
                ReDim atCorrections(nNumCorrections - 1)
                For nIdx = 0 To nNumCorrections - 1
                    atCorrections(nIdx).FromBinary(oBin, nPriceType, bTimeStamps)
                Next
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' This writes the layout FromBinary reads. Like FromBinary, it stores only the symbol
        ''' text, not the rest of the symbol.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter, _
         ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
            Dim nIdx As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                StringToBinary(tSymbol.sSymbol, oBin)
                ' CShort throws OverflowException above 32767 corrections.
                oBin.Write(CShort(nNumCorrections))
                For nIdx = 0 To nNumCorrections - 1
                    If bTimeStamps Then
                        ' Posted times are checked only when timestamps are on, since otherwise
                        ' they are not written at all.
                        If atCorrections(nIdx).dDatePosted <= Date.MinValue OrElse _
                         atCorrections(nIdx).dDatePosted >= Date.MaxValue Then
                            LogMsg("CSymbolCorrection.ToBinary", "{0}: Invalid date written - {1}.", tSymbol.sSymbol, atCorrections(nIdx).dDatePosted)
                        End If
                    End If
                    atCorrections(nIdx).ToBinary(oBin, nPriceType, bTimeStamps)
                Next
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' Example: symbol IBM with two OHLC corrections and timestamps gives 1 + 3 + 2 + 2 × 36 =
        ''' 78 bytes.
        ''' </summary>
        Public Function Size(ByVal bTimeStamps As Boolean, ByVal nPriceType As enuPriceType) As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                Size = VB.Len(CByte(0)) + tSymbol.sSymbol.Length + CInt(VB.Len(CShort(0))) + nNumCorrections * TypeCorrection.Size(nPriceType, bTimeStamps)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Overrides Function ToString() As String
            Dim nIdx As Integer
            Dim sData As String
            Dim sNativeInfo As String = String.Empty

            Try
                ' One line per correction, CRLF-separated with no trailing break. With no
                ' corrections this returns Nothing.
                sData = Nothing
                For nIdx = 0 To nNumCorrections - 1
                    ' Each line is the symbol, then the correction's posted time, bar date and
                    ' prices, all comma-separated.
                    sData &= tSymbol.sSymbol & "," & atCorrections(nIdx).ToString
                    If nIdx < nNumCorrections - 1 Then sData &= ControlChars.CrLf
                Next
                Return sData
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Only the corrections and their count are copied. oDst keeps its own symbol.
        ''' </summary>
        Public Sub CopyTo(ByVal oDst As CSymbolCorrection)
            Dim sNativeInfo As String = String.Empty
            Try
                ' The destination gets its own array. Corrections are structures, so they are
                ' copied by value.
                ReDim oDst.atCorrections(nNumCorrections - 1)
                atCorrections.CopyTo(oDst.atCorrections, 0)
                oDst.nNumCorrections = Me.nNumCorrections
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' This follows the same three-way rule as CSymbolQuote. A sorted array of these can be
        ''' searched with a CSymbolCorrection, a TypeSymbol, or plain symbol text.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim sNativeInfo As String = String.Empty
            Try
                If TypeOf obj Is CSymbolCorrection Then
                    Return tSymbol.CompareTo(CType(obj, CSymbolCorrection).tSymbol)
                ElseIf TypeOf obj Is TypeSymbol Then
                    Return tSymbol.CompareTo(CType(obj, TypeSymbol))
                Else
                    Return tSymbol.sSymbol.CompareTo(CStr(obj))
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' This structure is one split event: the split date, the ratio and the time it was posted.
    ''' Unlike corrections, the posting time takes part in ordering, so several splits can share one
    ''' split date.
    ''' </summary>
    Public Structure TypeSplit : Implements IComparable
        Dim dDate As Date
        Dim fRatio As Single
        Dim dDatePosted As Date

        ''' <summary>
        ''' SetSplit leaves dDatePosted as it was.
        ''' </summary>
        Public Sub SetSplit(ByVal dDate As Date, ByVal fRatio As Single)
            Dim sNativeInfo As String = String.Empty
            Try
                Me.dDate = dDate
                Me.fRatio = fRatio
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' The layout is split date, ratio, then the optional posted time. The split date's stored
        ''' double must be in range, or FromOADate throws.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal bTimeStamps As Boolean)
            Dim dTime As Double
            Dim sNativeInfo As String = String.Empty

            Try
                dTime = oBin.ReadDouble
                Me.dDate = Date.FromOADate(dTime)
                Me.fRatio = oBin.ReadSingle

                If bTimeStamps Then
                    dTime = oBin.ReadDouble
                    ' Same range rule as the other readers. The split date read just above
                    ' gets no such check.
                    If dTime > Date.MinValue.ToOADate And dTime < Date.MaxValue.ToOADate Then
                        dDatePosted = Date.FromOADate(dTime)
                    Else
                        TraceWarning("CSymbolSplit.FromBinary", "Invalid OLE date value read: {0}.", dTime)
                        dDatePosted = INVALID_DATE
                    End If
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal bTimeStamps As Boolean)
            Dim sNativeInfo As String = String.Empty
            Try
                oBin.Write(dDate.ToOADate)
                oBin.Write(fRatio)
                If bTimeStamps Then
                    ' Or evaluates both bounds. A date at either extreme is only logged, and its
                    ' value is still written below.
                    If dDatePosted <= Date.MinValue Or dDatePosted >= Date.MaxValue Then
                        LogMsg("TypeSplit.ToBinary", "Invalid date written: {0}.", dDatePosted)
                    End If
                    oBin.Write(dDatePosted.ToOADate)
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Shared Function Size(ByVal bTimeStamps As Boolean) As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                ' 8-byte date plus 4-byte ratio gives 12 bytes, or 20 with the 8-byte posted
                ' time.
                If bTimeStamps Then Return Len(New Date) + Len(CSng(0.0)) + Len(CDbl(0.0))
                Return Len(New Date) + Len(CSng(0.0))                           'date plus ratio
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The result is negative when this split is earlier, as with CompareDates.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim nRet As Integer
            Dim tSplit As TypeSplit
            Dim sNativeInfo As String = String.Empty

            Try
                If TypeOf obj Is TypeSplit Then
                    tSplit = CType(obj, TypeSplit)

                    nRet = CompareDates(Me.dDate, tSplit.dDate)
                    ' Splits are ordered by split date, then by posting date. Two splits on
                    ' the same day are distinct when posted at different times.
                    If nRet = 0 Then nRet = CompareDates(Me.dDatePosted, tSplit.dDatePosted)

                    Return nRet
                Else
                    ' A bare Date is compared with the split date only, ignoring posting time, so
                    ' Array.BinarySearch by date can land on any split of that day. Any other
                    ' argument type throws InvalidCastException.
                    nRet = CompareDates(Me.dDate, CType(obj, Date))
                End If
                Return nRet
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Overrides Function ToString() As String
            Dim sNativeInfo As String = String.Empty
            Try
                ' Order is posted time, split date in short form, then ratio.
                Return String.Format("{0},{1},{2}", dDatePosted, dDate.ToShortDateString, fRatio)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This class holds one symbol's splits, sorted by split date and then posting date. The array
    ''' is exactly nNumSplits long and is Nothing when empty, under the same rules CSymbolCorrection
    ''' keeps.
    ''' </summary>
    Public Class CSymbolSplit : Implements IComparable
        Public tSymbol As TypeSymbol
        Public nNumSplits As Integer
        Public atSplits() As TypeSplit

        ''' <summary>
        ''' A split with the same date and posting time but a different ratio is appended as a
        ''' second entry. It does not replace the first.
        ''' </summary>
        Public Function Add(ByVal tSplit As TypeSplit) As Boolean
            Dim nIdx As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                If atSplits IsNot Nothing Then
                    ' The search matches on both the split date and the posting date, so only
                    ' an entry identical in both counts as existing.
                    nIdx = Array.BinarySearch(atSplits, tSplit)
                    ' A found entry with the same ratio is a duplicate and changes nothing. A
                    ' different ratio falls through to the append below.
                    If nIdx >= 0 Then
                        'Don't add if already exists and is identical
                        If atSplits(nIdx).fRatio = tSplit.fRatio Then Return False
                    End If
                End If
                ' Grows the array by one slot so its length stays equal to nNumSplits for the
                ' next BinarySearch.
                ReDim Preserve atSplits(nNumSplits)
                atSplits(nNumSplits) = tSplit
                nNumSplits += 1
                ' The new split was appended last, so sorting restores date order for the next
                ' search.
                If nNumSplits > 1 Then Array.Sort(atSplits, 0, nNumSplits)
                Return True
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' This overload builds the split from its parts and passes it to the single-entry Add.
        ''' </summary>
        Public Function Add(ByVal dDatePosted As Date, ByVal dDate As Date, ByVal fRatio As Single) As Boolean
            Dim tSplit As TypeSplit
            Dim sNativeInfo As String = String.Empty

            Try
                tSplit.dDatePosted = dDatePosted
                tSplit.dDate = dDate
                tSplit.fRatio = fRatio
                Return Me.Add(tSplit)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' The parameters hide the fields of the same names. The loop reads the passed array, while
        ''' each inner Add updates the fields.
        ''' </summary>
        Public Function Add(ByVal atSplits() As TypeSplit, ByVal nNumSplits As Integer) As Boolean
            Dim nIdx As Integer
            Dim bAdd As Boolean
            Dim sNativeInfo As String = String.Empty

            Try
                For nIdx = 0 To nNumSplits - 1
                    ' Or evaluates both sides, so every split is added even after one returns
                    ' True.
                    bAdd = bAdd Or Me.Add(atSplits(nIdx))
                Next
                Return bAdd
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Function Remove(ByVal tSplit As TypeSplit) As Boolean
            Dim nIdx As Integer
            Dim nSkip As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                If atSplits IsNot Nothing Then
                    nIdx = Array.BinarySearch(atSplits, tSplit)
                    ' Example: with 4 splits and a match at index 3, nSkip is 0. Nothing is
                    ' shifted, and only the shrink below drops the last entry.
                    nSkip = nNumSplits - 1 - nIdx
                    If nIdx >= 0 Then
                        ' Removal needs the date, the posting date and the ratio all to match.
                        ' A differing ratio leaves the list unchanged.
                        If atSplits(nIdx).fRatio = tSplit.fRatio Then
                            Array.Copy(atSplits, nIdx + 1, atSplits, nIdx, nSkip)
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
                nNumSplits -= 1
                If nNumSplits > 0 Then
                    ReDim Preserve atSplits(nNumSplits - 1)
                Else
                    atSplits = Nothing
                End If
                Return True
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        Public Function Remove(ByVal dDatePosted As Date, ByVal dDate As Date, ByVal fRatio As Single) As Boolean
            Dim tSplit As TypeSplit
            Dim sNativeInfo As String = String.Empty

            Try
                tSplit.dDatePosted = dDatePosted
                tSplit.dDate = dDate
                tSplit.fRatio = fRatio
                Return Me.Remove(tSplit)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Entries are tried from the last listed to the first. The result is True if at least one
        ''' was removed.
        ''' </summary>
        Public Function Remove(ByVal atSplit() As TypeSplit, ByVal nNumSplits As Integer) As Boolean
            Dim nIdx As Integer
            Dim bDeleted As Boolean
            Dim sNativeInfo As String = String.Empty

            Try
                For nIdx = nNumSplits - 1 To 0 Step -1
                    bDeleted = bDeleted Or Me.Remove(atSplit(nIdx))
                Next
                Return bDeleted
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' This uses the same per-symbol layout as CSymbolCorrection: symbol text, Int16 count,
        ''' then the splits. A count of zero gives an empty array, not Nothing.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal bTimeStamps As Boolean)
            Dim nIdx As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                tSymbol.sSymbol = StringFromBinary(oBin)
                nNumSplits = oBin.ReadInt16
                ReDim atSplits(nNumSplits - 1)
                For nIdx = 0 To nNumSplits - 1
                    atSplits(nIdx).FromBinary(oBin, bTimeStamps)
                Next
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal bTimeStamps As Boolean)
            Dim nIdx As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                StringToBinary(tSymbol.sSymbol, oBin)
                ' CShort throws OverflowException above 32767 splits.
                oBin.Write(CShort(nNumSplits))
                For nIdx = 0 To nNumSplits - 1
                    atSplits(nIdx).ToBinary(oBin, bTimeStamps)
                Next
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Dim nIdx As Integer
            Dim sSplits As String
            Dim sNativeInfo As String = String.Empty

            Try
                ' The header already ends in CRLF and each split adds another before itself,
                ' so a blank line separates the header from the first tab-indented split.
                sSplits = "Splits for " & tSymbol.sSymbol & ":" & ControlChars.CrLf
                For nIdx = 0 To nNumSplits - 1
                    sSplits &= ControlChars.CrLf & VB.Chr(9) & atSplits(nIdx).ToString
                Next
                Return sSplits
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function

        ''' <summary>
        ''' Only the splits and their count are copied. oDst keeps its own symbol.
        ''' </summary>
        Public Sub CopyTo(ByVal oDst As CSymbolSplit)
            Dim sNativeInfo As String = String.Empty
            Try
                ReDim oDst.atSplits(nNumSplits - 1)
                atSplits.CopyTo(oDst.atSplits, 0)
                oDst.nNumSplits = Me.nNumSplits
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' This follows the same three-way comparison rule as the other per-symbol classes, so a
        ''' sorted array can be searched by symbol text.
        ''' </summary>
        Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim sNativeInfo As String = String.Empty
            Try
                If TypeOf obj Is CSymbolSplit Then
                    Return tSymbol.CompareTo(CType(obj, CSymbolSplit).tSymbol)
                ElseIf TypeOf obj Is TypeSymbol Then
                    Return tSymbol.CompareTo(CType(obj, TypeSymbol))
                Else
                    Return tSymbol.sSymbol.CompareTo(CStr(obj))
                End If
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' This is a fixed-size quotes file header: version, price type, record count and timestamp
    ''' flag. Its price type and flag are exactly the two values CSymbolQuote.FromBinary and
    ''' ToBinary need for every record.
    ''' </summary>
    Public Structure TypeQuotesHeader
        Dim nVersion As Short
        Dim nPriceType As enuPriceType
        ''' <summary>
        ''' The record count here is Int32, while the per-symbol counts in correction and split
        ''' records are Int16.
        ''' </summary>
        Dim nNumQuotes As Integer
        Dim bTimeStamps As Boolean

        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim sNativeInfo As String = String.Empty
            Try
                nVersion = oBin.ReadInt16
                ' CType does not check the Int16 against the enum's members, so an unknown value
                ' is kept and fails later in TypeQuote.
                nPriceType = CType(oBin.ReadInt16, enuPriceType)
                nNumQuotes = oBin.ReadInt32
                bTimeStamps = (oBin.ReadByte <> 0)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        ''' <summary>
        ''' nVersion is a Short and nNumQuotes an Integer, so these Write calls emit 2 and 4 bytes.
        ''' CShort picks the 2-byte overload for the price type.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim sNativeInfo As String = String.Empty
            Try
                oBin.Write(nVersion)
                oBin.Write(CShort(nPriceType))
                oBin.Write(nNumQuotes)
                ' CByte(True) is 255 in Visual Basic. The reader treats any nonzero byte as
                ' True.
                oBin.Write(CByte(bTimeStamps))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Shared Function Size() As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                ' 2 + 2 + 4 + 1 = 9 bytes, in the order version, price type, count, timestamp
                ' flag.
                Return 2 * Len(CShort(0)) + Len(CInt(0)) + Len(CByte(0))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' This has the same layout and read/write rules as TypeQuotesHeader, with the count naming
    ''' corrections.
    ''' </summary>
    Public Structure TypeCorrectionsHeader
        Dim nVersion As Short
        Dim nPriceType As enuPriceType
        Dim nNumCorrections As Integer
        Dim bTimeStamps As Boolean

        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim sNativeInfo As String = String.Empty
            Try
                nVersion = oBin.ReadInt16
                nPriceType = CType(oBin.ReadInt16, enuPriceType)
                nNumCorrections = oBin.ReadInt32
                bTimeStamps = (oBin.ReadByte <> 0)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim sNativeInfo As String = String.Empty
            Try
                oBin.Write(nVersion)
                oBin.Write(CShort(nPriceType))
                oBin.Write(nNumCorrections)
                oBin.Write(CByte(bTimeStamps))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Shared Function Size() As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                ' The same 9-byte layout as the quotes header.
                Return 2 * VB.Len(CShort(0)) + VB.Len(CInt(0)) + VB.Len(CByte(0))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' There is no price type field, because split records have a fixed layout.
    ''' </summary>
    Public Structure TypeSplitsHeader
        Dim nVersion As Short
        Dim nNumSplits As Integer
        Dim bTimeStamps As Boolean

        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim sNativeInfo As String = String.Empty
            Try
                nVersion = oBin.ReadInt16
                nNumSplits = oBin.ReadInt32
                bTimeStamps = (oBin.ReadByte <> 0)
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim sNativeInfo As String = String.Empty
            Try
                oBin.Write(nVersion)
                oBin.Write(nNumSplits)
                oBin.Write(CByte(bTimeStamps))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub

        Public Shared Function Size() As Integer
            Dim sNativeInfo As String = String.Empty
            Try
                ' 2 + 4 + 1 = 7 bytes. Splits carry no price type.
                Return VB.Len(CShort(0)) + VB.Len(CInt(0)) + VB.Len(CByte(0))
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' Renames are ordered by old symbol, then new symbol, then the date to the second. Only
    ''' records matching on all three compare equal.
    ''' </summary>
    Public Structure TypeRenameRec : Implements IComparable
        Dim tOldSym As TypeSymbol
        Dim tNewSym As TypeSymbol
        Dim dRenameDate As Date

        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Dim nRet As Integer
            Dim sNativeInfo As String = String.Empty

            Try
                Dim tRename As TypeRenameRec
                tRename = CType(obj, TypeRenameRec)

                nRet = tOldSym.CompareTo(tRename.tOldSym)
                If nRet <> 0 Then Return nRet
                nRet = tNewSym.CompareTo(tRename.tNewSym)
                If nRet <> 0 Then Return nRet
                nRet = CompareDates(dRenameDate, tRename.dRenameDate)
                If nRet <> 0 Then Return nRet

                Return 0
            Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
                LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function
    End Structure

    Public Delegate Sub DelegateStatus(ByVal sStatus As String)
    Public Delegate Sub DelegateEnableCancel(ByVal bEnable As Boolean)
    Public Delegate Sub DelegateProgress(ByVal nProgress As Integer)
    Public Delegate Function DelegateIsCancelled() As Boolean

    Public Enum enuSubscriptionType As Short
        enuNone = 0
        enuPatternScans = 1
        enuSqueezeTrigger = 2
    End Enum

    Public Enum enuSubscriptionTerm As Short
        enuNone = 0
        enuAll = 1
        enuLongTerm = 2
        enuShortTerm = 3
    End Enum

    Public Enum enuFileType As Integer
        enuQuote = 1
        enuSplits = 2
        enuCorrections = 3
        enuHistory = 4
        enuSymbolInfo = 5
        enuFundamental = 6
        enuFunCriteria = 7
        enuFunIndustryGroup = 8
        enuFunLists = 9
        enuFunFolders = 10
        enuDatabaseUpdate = 11
        enuSymbolInfoV2 = 12
        enuSQLCommands = 13
        enuFileCommands = 14
        enuCacheCorrections = 15
        enuGroupTrader = 16
        enuSubscriptions = 17
        enuArchive = 18
    End Enum

    ''' <summary>
    ''' The first four nonzero values are single codes that CheckPrices returns one at a time. From
    ''' 8 up the values are powers of two.
    ''' </summary>
    Public Enum enuPriceError
        enuNone = 0
        enuHighLow = 1
        enuSpike = 2
        enuNegative = 3
        enuZero = 4
        enuSplit = 8
        enuDupBar = 16
        enuTimeGap = 32
        enuPrcChange = 64
    End Enum

    Public Enum enuPriceMask
        enuNone = 0
        enuOpen = 1
        enuHigh = 2
        enuLow = 4
        enuClose = 8
        enuVolume = 16
        enuOpenInterest = 32

        ''' <summary>
        ''' 1 + 2 + 4 + 8 = 15, so enuAllPrices covers the four price bits. Adding volume and open
        ''' interest gives 63.
        ''' </summary>
        enuAllPrices = ((enuOpen Or enuHigh) Or (enuLow Or enuClose))
        ''' <summary>
        ''' Bit flags, so a mask can name several fields at once.
        ''' </summary>
        enuAll = (enuAllPrices Or enuVolume Or enuOpenInterest)   '0x3F
    End Enum

    Public Enum enuCorruptedData
        enuNotCorrupted = 0
        enuDownloadedData = 1
        enuHistoricalCDData = 2
        ''' <summary>
        ''' Its value 3 equals enuDownloadedData Or enuHistoricalCDData.
        ''' </summary>
        enuEntireData = 3
    End Enum

    Public Enum enuPriceType As Short
        ''' <summary>
        ''' These values are written to files as Int16 (0 = OHLC, 1 = close only). Reordering
        ''' them would misread every stored file.
        ''' </summary>
        enuOHLC
        ''' <summary>
        ''' With no explicit values, enuOHLC is 0 and enuClose is 1.
        ''' </summary>
        enuClose
    End Enum

    ''' <summary>
    ''' After enuNotInstalled = 0, the remaining members take consecutive values 1 to 4.
    ''' </summary>
    Public Enum enuOmniScanStatus
        enuNotInstalled = 0
        enuJustInstalled
        enuInstallationCorrupted
        enuNotEntitled
        enuOK
    End Enum

    Public Function SymbolTypeToList(ByVal nType As enuSymbolType) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nType
                ' Groups, custom groups and indexes all share the Stocks list, so converting
                ' back through SymbolListToType gives enuStock.
                Case enuSymbolType.enuStock, enuSymbolType.enuStockGroup, enuSymbolType.enuIndex, enuSymbolType.enuCustomGroup
                    Return "Stocks"
                Case enuSymbolType.enuMutualFund
                    Return "Funds"
                Case enuSymbolType.enuContinuousContract
                    Return "Futures"
                Case enuSymbolType.enuForex
                    Return "FOREX"
                ' Commodity and any type not listed above throw here.
                Case Else
                    Throw New Exception("Invalid symbol type.")
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Each type listed has its own list name, and SymbolListToTypeEx maps every name here back to
    ''' the same type.
    ''' </summary>
    Public Function SymbolTypeToListEx(ByVal nType As enuSymbolType) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nType
                Case enuSymbolType.enuStock
                    Return "Stocks"
                Case enuSymbolType.enuIndex
                    Return "Indexes"
                Case enuSymbolType.enuMutualFund
                    Return "Funds"
                Case enuSymbolType.enuContinuousContract
                    Return "Futures"
                Case enuSymbolType.enuStockGroup
                    Return "Groups"
                Case enuSymbolType.enuCustomGroup
                    Return "CustomGroups"
                Case enuSymbolType.enuForex
                    Return "FOREX"
                Case Else
                    Throw New Exception("Invalid symbol type.")
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Matching ignores case, and Nothing throws at ToUpper. CUSTOMGROUPS is not accepted here and
    ''' throws.
    ''' </summary>
    Public Function SymbolListToType(ByVal sList As String) As enuSymbolType
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case sList.ToUpper
                ' Index and group lists both map to plain stocks here. SymbolListToTypeEx
                ' keeps them distinct.
                Case "STOCKS", "INDEXES", "GROUPS"
                    Return enuSymbolType.enuStock
                Case "FUNDS"
                    Return enuSymbolType.enuMutualFund
                Case "FUTURES"
                    Return enuSymbolType.enuContinuousContract
                Case "FOREX"
                    Return enuSymbolType.enuForex
                Case Else
                    Throw New Exception("Invalid symbol type.")
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function SymbolListToTypeEx(ByVal sList As String) As enuSymbolType
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case sList.ToUpper
                Case "STOCKS"
                    Return enuSymbolType.enuStock
                Case "INDEXES"
                    Return enuSymbolType.enuIndex
                Case "FUNDS"
                    Return enuSymbolType.enuMutualFund
                ' Three names map to continuous contracts. SymbolTypeToListEx returns only
                ' "Futures", so "Contracts" comes back as Futures.
                Case "FUTURES", "CONTRACTS", "CONTINUOUS CONTRACTS"
                    Return enuSymbolType.enuContinuousContract
                Case "COMMODITIES"
                    ' Commodities map to a type that SymbolTypeToListEx has no case for, so
                    ' converting back throws.
                    Return enuSymbolType.enuCommodity
                ' "Sectors" and "Groups" both give the stock group, which converts back to
                ' "Groups".
                Case "GROUPS", "SECTORS"
                    Return enuSymbolType.enuStockGroup
                Case "CUSTOMGROUPS"
                    Return enuSymbolType.enuCustomGroup
                Case "FOREX"
                    Return enuSymbolType.enuForex
                Case Else
                    ' Any other name containing "GROUP", in any case, counts as a stock group.
                    ' "CUSTOMGROUPS" is caught above, before this test.
                    If InStr(sList, "GROUP", CompareMethod.Text) > 0 Then Return enuSymbolType.enuStockGroup
                    Throw New Exception("Invalid symbol type.")
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The result is an enuSymbolType, not an enuFileType. Custom groups pass through unchanged,
    ''' unlike in SymbolTypeToList.
    ''' </summary>
    Public Function SymbolTypeToFileType(ByVal nType As enuSymbolType) As enuSymbolType
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nType
                ' Groups and indexes use the same file type as stocks.
                Case enuSymbolType.enuStockGroup, enuSymbolType.enuIndex
                    Return enuSymbolType.enuStock
                Case Else
                    Return nType
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function FileTypeToString(ByVal nFileType As enuFileType) As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' Database update, subscription and archive types have no text form here and
            ' throw.
            Select Case nFileType
                Case enuFileType.enuQuote
                    Return "Quotes"
                Case enuFileType.enuCorrections
                    Return "Corrections"
                Case enuFileType.enuCacheCorrections
                    Return "Cache Corrections"
                Case enuFileType.enuGroupTrader
                    Return "Group Trader"
                Case enuFileType.enuSplits
                    Return "Splits"
                Case enuFileType.enuSymbolInfo
                    Return "Symbol Updates"
                Case enuFileType.enuSymbolInfoV2
                    Return "Symbol Updates (V2)"
                Case enuFileType.enuFundamental
                    Return "Fundamentals"
                Case enuFileType.enuFunCriteria
                    Return "Fundamental Criteria"
                Case enuFileType.enuFunIndustryGroup
                    Return "Fundamental IndustryGroup"
                Case enuFileType.enuFunFolders
                    Return "Fundamental Folders"
                Case enuFileType.enuFunLists
                    Return "Fundamental Lists"
                Case enuFileType.enuHistory
                    Return "History"
                Case enuFileType.enuSQLCommands
                    Return "SQL Commands"
                Case enuFileType.enuFileCommands
                    Return "File Commands"
                Case Else
                    Throw New ApplicationException("Invalid file type: " & CInt(nFileType))
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Matching ignores case, so "quotes" gives enuQuote. Nothing throws at ToUpper.
    ''' </summary>
    Public Function StringToFileType(ByVal sFileType As String) As enuFileType
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case sFileType.ToUpper
                Case "QUOTES"
                    Return enuFileType.enuQuote
                Case "CORRECTIONS"
                    Return enuFileType.enuCorrections
                Case "CACHE CORRECTIONS"
                    Return enuFileType.enuCacheCorrections
                Case "GROUP TRADER"
                    Return enuFileType.enuGroupTrader
                Case "SPLITS"
                    Return enuFileType.enuSplits
                Case "FUNDAMENTALS"
                    Return enuFileType.enuFundamental
                Case "FUNDAMENTAL CRITERIA"
                    Return enuFileType.enuFunCriteria
                Case "FUNDAMENTAL INDUSTRYGROUP"
                    Return enuFileType.enuFunIndustryGroup
                Case "FUNDAMENTAL FOLDERS"
                    Return enuFileType.enuFunFolders
                Case "FUNDAMENTAL LISTS"
                    Return enuFileType.enuFunLists
                Case "SYMBOL UPDATES"
                    Return enuFileType.enuSymbolInfo
                Case "SYMBOL UPDATES V2"
                    Return enuFileType.enuSymbolInfoV2
                Case "HISTORY"
                    Return enuFileType.enuHistory
                Case "SQL COMMANDS"
                    Return enuFileType.enuSQLCommands
                Case "FILE COMMANDS"
                    Return enuFileType.enuFileCommands
                Case Else
                    Throw New ApplicationException("Invalid file type: " & sFileType)
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Example: "IBM" writes the byte 3, then the encoded bytes of I, B and M.
    ''' </summary>
    Public Sub StringToBinary(ByVal sString As String, ByVal oBin As BinaryWriter)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The length prefix is a single byte, so CByte throws OverflowException for
            ' strings over 255 characters, and Nothing throws on .Length. The prefix counts
            ' characters while the chars are written in the writer's encoding, so reader and
            ' writer must use the same encoding.
            oBin.Write(CByte(sString.Length))
            oBin.Write(sString.ToCharArray())
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function StringFromBinary(ByVal oBin As BinaryReader) As String
        Dim sNativeInfo As String = String.Empty
        Try
            ' Reads exactly the character count written by StringToBinary. A zero length gives
            ' an empty string.
            Dim nLength As Byte = oBin.ReadByte
            ' ReadChars returns fewer characters when the stream ends early, so a truncated file
            ' gives a shorter string instead of an exception.
            Return New String(oBin.ReadChars(nLength))
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function SymbolTypeToPriceType(ByVal nType As enuSymbolType) As enuPriceType
        Dim sNativeInfo As String = String.Empty
        Try
            Select Case nType
                ' Mutual funds are stored close-only; every other type uses full OHLC records.
                Case enuSymbolType.enuMutualFund
                    ' Close-only records are 4 bytes per quote, against 20 for OHLC.
                    Return enuPriceType.enuClose
                Case Else
                    Return enuPriceType.enuOHLC
            End Select
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' This splits bars into seven parallel column arrays indexed alike, so adDate(i) and
    ''' afClose(i) describe the same bar.
    ''' </summary>
    Public Sub ConvertBarsToArrays(ByVal atBars() As TypeBar, ByVal nNumBars As Integer, _
     ByRef adDate() As Date, _
     ByRef afOpen() As Single, _
     ByRef afHigh() As Single, _
     ByRef afLow() As Single, _
     ByRef afClose() As Single, _
     ByRef afVolume() As Single, _
     ByRef afOpenInt() As Single)
        Dim nIdx As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Each output array is kept when its length already equals nNumBars, and replaced
            ' otherwise. With zero bars every array becomes empty. atBars must hold at least
            ' nNumBars entries.
            If adDate Is Nothing OrElse adDate.Length <> nNumBars Then ReDim adDate(nNumBars - 1)
            If afOpen Is Nothing OrElse afOpen.Length <> nNumBars Then ReDim afOpen(nNumBars - 1)
            If afHigh Is Nothing OrElse afHigh.Length <> nNumBars Then ReDim afHigh(nNumBars - 1)
            If afLow Is Nothing OrElse afLow.Length <> nNumBars Then ReDim afLow(nNumBars - 1)
            If afClose Is Nothing OrElse afClose.Length <> nNumBars Then ReDim afClose(nNumBars - 1)
            If afVolume Is Nothing OrElse afVolume.Length <> nNumBars Then ReDim afVolume(nNumBars - 1)
            If afOpenInt Is Nothing OrElse afOpenInt.Length <> nNumBars Then ReDim afOpenInt(nNumBars - 1)

            For nIdx = 0 To nNumBars - 1
                adDate(nIdx) = atBars(nIdx).dDate
                afOpen(nIdx) = atBars(nIdx).tQuote.fOpen
                afHigh(nIdx) = atBars(nIdx).tQuote.fHigh
                afLow(nIdx) = atBars(nIdx).tQuote.fLow
                afClose(nIdx) = atBars(nIdx).tQuote.fClose
                afVolume(nIdx) = atBars(nIdx).tQuote.fVolume
                ' Bars carry no open interest, so that column is always zero.
                afOpenInt(nIdx) = 0     'No open interest
            Next
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' This is the inverse of ConvertBarsToArrays for the six columns it reads. Each bar's date and
    ''' five quote fields are overwritten, so a reused atBars keeps nothing from its earlier
    ''' contents.
    ''' </summary>
    Public Sub ConvertArraysToBars(ByRef adDate() As Date, _
     ByRef afOpen() As Single, _
     ByRef afHigh() As Single, _
     ByRef afLow() As Single, _
     ByRef afClose() As Single, _
     ByRef afVolume() As Single, _
     ByRef afOpenInt() As Single, _
     ByVal nNumBars As Integer, _
     ByRef atBars() As TypeBar)
        Dim nIdx As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' The open interest array is accepted but never read.
            If atBars Is Nothing OrElse atBars.Length <> nNumBars Then ReDim atBars(nNumBars - 1)
            For nIdx = 0 To nNumBars - 1
                atBars(nIdx).dDate = adDate(nIdx)
                atBars(nIdx).tQuote.fOpen = afOpen(nIdx)
                atBars(nIdx).tQuote.fHigh = afHigh(nIdx)
                atBars(nIdx).tQuote.fLow = afLow(nIdx)
                atBars(nIdx).tQuote.fClose = afClose(nIdx)
                atBars(nIdx).tQuote.fVolume = afVolume(nIdx)
            Next
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The source and a colon are prefixed to the format text, so placeholders in sFormat still
    ''' number aoArg from {0}. Example: LogMsg("Load", "{0} failed", x) logs "Load: {0} failed" with
    ''' x.
    ''' </summary>
    Public Sub LogMsg(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            Log(sSource & ": " & sFormat, aoArg)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' This passes the exception on to LogException with True as its second argument.
    ''' </summary>
    Public Sub NSLogException(ByVal e As Exception)
        Dim sNativeInfo As String = String.Empty
        Try
            LogException(e, True)
        Catch e2 As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e2, Err.Number, Err.Description, e2.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' This uses the same source prefix as LogMsg, but sends the text to TraceInfo.
    ''' </summary>
    Public Sub NSTraceInfo(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            TraceInfo(sSource & ": " & sFormat, aoArg)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' This uses the same source prefix as LogMsg, but sends the text to TraceWarning.
    ''' </summary>
    Public Sub NSTraceWarning(ByVal sSource As String, ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Dim sNativeInfo As String = String.Empty
        Try
            TraceWarning(sSource & ": " & sFormat, aoArg)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' With bExactMatch True, a miss returns the negative BinarySearch result unchanged, so callers
    ''' must test for a value below zero.
    ''' </summary>
    Public Function FindBar(ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByVal dDate As Date, ByVal bExactMatch As Boolean) As Integer
        Dim nIdx As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' TypeBar.CompareTo accepts a bare Date, so the bars can be searched by date
            ' directly, with dates matched to the whole second. The search runs over the whole
            ' array, not just the first nNumBars, so the entire array must be in date order.
            nIdx = Array.BinarySearch(atBars, dDate)
            If nIdx < 0 AndAlso Not bExactMatch Then
                ' A miss returns the bitwise complement of the insertion point, so Not gives
                ' the index of the first bar later than dDate. Example: for bars on Mon, Tue
                ' and Thu, searching Wed gives -3, and Not -3 gives 2, the Thu bar.
                nIdx = Not nIdx
                ' A date after the last bar is clamped to the last bar. Searching Fri in the
                ' example above gives insertion point 3, which becomes 2. With no bars at all
                ' the result is -1.
                If nIdx >= nNumBars Then nIdx = nNumBars - 1
            End If

            Return nIdx
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function FindBar(ByVal adDate() As Date, ByVal nNumBars As Integer, ByVal dDate As Date, ByVal bExactMatch As Boolean) As Integer
        Dim nIdx As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Date.CompareTo compares full ticks, so unlike the TypeBar overload, this one
            ' does not ignore fractions of a second.
            nIdx = Array.BinarySearch(adDate, dDate)
            ' Same insertion-point handling as the TypeBar overload. Example: dates on days 1, 2
            ' and 4 with day 3 searched give Not -3, which is 2.
            If nIdx < 0 AndAlso Not bExactMatch Then
                nIdx = Not nIdx
                If nIdx >= nNumBars Then nIdx = nNumBars - 1
            End If

            Return nIdx
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function CompareDates(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Rebuilding each Date from its parts down to the second drops milliseconds and
            ' Kind. So 10:00:00.900 and 10:00:00.100 compare equal, and every ordering in this
            ' module built on this sees them as one bar.
            dDate1 = New Date(dDate1.Year, dDate1.Month, dDate1.Day, dDate1.Hour, dDate1.Minute, dDate1.Second)
            dDate2 = New Date(dDate2.Year, dDate2.Month, dDate2.Day, dDate2.Hour, dDate2.Minute, dDate2.Second)
            Return dDate1.CompareTo(dDate2)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function InQuotesCollection(ByVal colSubset As SortedList, ByVal colAll As SortedList) As Boolean
        Dim oSymbolQuote As CSymbolQuote
        Dim oAllQuote As CSymbolQuote
        Dim sNativeInfo As String = String.Empty

        Try
            ' True only when every symbol in the subset exists in the full set with an exactly
            ' equal quote. Posted times are ignored, and an empty subset gives True.
            For Each oSymbolQuote In colSubset.Values
                ' Lookups use the symbol text as the key, the same key AddToQuotesCollection
                ' stores under.
                If Not colAll.Contains(oSymbolQuote.tSymbol.sSymbol) Then Return False

                oAllQuote = CType(colAll.Item(oSymbolQuote.tSymbol.sSymbol), CSymbolQuote)
                If oAllQuote.tQuote.CompareTo(oSymbolQuote.tQuote) <> 0 Then Return False
            Next

            Return True
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Keys are the symbol text alone. Two symbols with the same text but different country or
    ''' exchange overwrite each other.
    ''' </summary>
    Public Sub AddToQuotesCollection(ByVal colToAdd As SortedList, ByVal colAddTo As SortedList)
        Dim oSymbolQuote As CSymbolQuote
        Dim sNativeInfo As String = String.Empty

        Try
            For Each oSymbolQuote In colToAdd.Values
                ' Incoming entries replace any existing entry with the same symbol. The same
                ' objects are stored, not copies.
                If colAddTo.Contains(oSymbolQuote.tSymbol.sSymbol) Then colAddTo.Remove(oSymbolQuote.tSymbol.sSymbol)
                colAddTo.Add(oSymbolQuote.tSymbol.sSymbol, oSymbolQuote)
            Next
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The result is True only when every subset symbol exists in the full set with the same number
    ''' of corrections, equal pair by pair at each index. Both arrays are kept in date order, so
    ''' equal indexes hold matching dates.
    ''' </summary>
    Public Function InCorrectionsCollection(ByVal colSubset As SortedList, ByVal colAll As SortedList) As Boolean
        Dim oSymbolCorrection As CSymbolCorrection
        Dim oAllCorrection As CSymbolCorrection
        Dim nIdx As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            For Each oSymbolCorrection In colSubset.Values
                If Not colAll.Contains(oSymbolCorrection.tSymbol.sSymbol) Then Return False

                oAllCorrection = CType(colAll.Item(oSymbolCorrection.tSymbol.sSymbol), CSymbolCorrection)
                If oAllCorrection.nNumCorrections <> oSymbolCorrection.nNumCorrections Then Return False

                For nIdx = 0 To oAllCorrection.nNumCorrections - 1
                    ' The two-argument CompareTo matches bars on date to the second, then on
                    ' exact prices.
                    If oAllCorrection.atCorrections(nIdx).tBar.CompareTo(oSymbolCorrection.atCorrections(nIdx).tBar, True) <> 0 Then
                        Return False
                    End If
                Next
            Next

            Return True
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' This uses the same symbol-text keying as AddToQuotesCollection, so an incoming entry
    ''' replaces any entry with that text.
    ''' </summary>
    Public Sub AddToCorrectionsCollection(ByVal colToAdd As SortedList, ByVal colAddTo As SortedList)
        Dim oSymbolCorrection As CSymbolCorrection
        Dim sNativeInfo As String = String.Empty

        Try
            For Each oSymbolCorrection In colToAdd.Values
                ' Replaces any existing entry with the same symbol, storing the same object
                ' rather than a copy.
                If colAddTo.Contains(oSymbolCorrection.tSymbol.sSymbol) Then colAddTo.Remove(oSymbolCorrection.tSymbol.sSymbol)
                colAddTo.Add(oSymbolCorrection.tSymbol.sSymbol, oSymbolCorrection)
            Next
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Example: {1, 2, 3, 4} with start 1 and count 2 gives (2 + 3) / 2 = 2.5.
    ''' </summary>
    Public Function AverageArray(ByVal afData() As Single, _
     ByVal nStartRec As Integer, ByVal nNumRecs As Integer) As Single
        Dim nRec As Integer
        Dim fSum As Single
        Dim sNativeInfo As String = String.Empty

        Try
            ' Nothing, a zero count, or a range past the end gives 0 instead of an average.
            If afData Is Nothing OrElse nNumRecs = 0 OrElse nStartRec + nNumRecs > afData.Length Then Return 0

            For nRec = nStartRec To nStartRec + nNumRecs - 1
                fSum += afData(nRec)
            Next

            Return fSum / nNumRecs
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' A weekday comes back unchanged, and at most two steps back are taken.
    ''' </summary>
    Public Function MakeWeekDate(ByVal dDate As Date) As Date
        Dim sNativeInfo As String = String.Empty
        Try
            ' Weekend dates step back to the Friday before, keeping the time of day. Example:
            ' a Sunday becomes the Friday two days earlier.
            Do While dDate.DayOfWeek = DayOfWeek.Saturday OrElse _
              dDate.DayOfWeek = DayOfWeek.Sunday
                dDate = dDate.AddDays(-1.0)
            Loop

            Return dDate
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function IsMGSymbol(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' A symbol under 3 characters has nothing after "MG" to test. Nothing throws here.
            If sSymbol.Length < 3 Then Return False
            ' "MG" in any case followed by text IsNumeric accepts. The sector, group and
            ' subgroup tests differ only in the exact total length: 3, 4 or 5 characters.
            Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Example: "MG1" is a sector symbol, but "MG12" is not, because its length is 4.
    ''' </summary>
    Public Function IsMGSectorSymbol(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If sSymbol.Length <> 3 Then Return False
            ' IsNumeric also accepts a sign or decimal point, so a character other than a
            ' digit can pass.
            Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Example: "mg12" gives True, because the prefix test upper-cases it, while "MG1A" fails
    ''' IsNumeric.
    ''' </summary>
    Public Function IsMGGroupSymbol(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If sSymbol.Length <> 4 Then Return False
            Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Example: "MG123" gives True. Five characters is the only length accepted here.
    ''' </summary>
    Public Function IsMGSubGroupSymbol(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            If sSymbol.Length <> 5 Then Return False
            Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The two sources are merged into one date-ordered array in which bars from oDBUpdates win
    ''' over any overlapping bars from oDBCD. The result is True when the merged array holds at
    ''' least one bar.
    ''' </summary>
    Public Function LoadDBHistory(ByVal oDBCD As CFileDatabase, ByVal oDBUpdates As CFileDatabase, _
     ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, ByVal nMaxNumBars As Integer, _
     ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        Dim atCDBars() As TypeBar
        Dim atDBUpdatesBars() As TypeBar
        Dim nNumCD As Integer
        Dim nNumDBUpdates As Integer
        Dim nIdx As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            ' Update bars are loaded first and take as much of nMaxNumBars as they need. The
            ' other database then gets only the remaining budget, so the merged total stays
            ' within nMaxNumBars.
            oDBUpdates.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, _
             atDBUpdatesBars, nNumDBUpdates)
            ' Array.Sort uses TypeBar's date-only comparison. The search below needs this, because
            ' it takes element 0 as the earliest update.
            If nNumDBUpdates > 0 Then Array.Sort(atDBUpdatesBars)
            ' dEndDate.Date drops the time of day. Example: nMaxNumBars 250 with 40 update bars
            ' leaves 210 for this load.
            oDBCD.LoadHistory(tSymbol, dEndDate.Date, _
             nMaxNumBars - nNumDBUpdates, atCDBars, nNumCD)
            ' When both sources are empty, atBars and nNumBars are left exactly as the caller
            ' passed them.
            If nNumCD = 0 And nNumDBUpdates = 0 Then Return False
            If nNumDBUpdates > 0 And nNumCD > 0 Then
                ' TypeBar's IComparable matches on date only, so this finds where the first
                ' update bar falls among the other bars. An exact match returns that bar's own
                ' index, which drops the overlapping bar so the update wins. This assumes
                ' atCDBars arrives in date order.
                nNumCD = Array.BinarySearch(atCDBars, atDBUpdatesBars(0))
                ' With no exact match, the insertion point keeps only the bars dated before
                ' the first update. Example: other bars on days 1 to 5 and updates starting on
                ' day 4 give 3, so days 1 to 3 are kept and the updates follow.
                If nNumCD < 0 Then nNumCD = Not nNumCD
            End If
            ' The merged count is the older bars kept plus every update bar.
            nNumBars = nNumCD + nNumDBUpdates
            ' The caller's atBars is replaced with a new array of exactly the merged size, older
            ' bars first.
            ReDim atBars(nNumBars - 1)
            For nIdx = 0 To nNumCD - 1
                atBars(nIdx) = atCDBars(nIdx)
            Next
            For nIdx = 0 To nNumDBUpdates - 1
                atBars(nNumCD + nIdx) = atDBUpdatesBars(nIdx)
            Next

            atCDBars = Nothing
            atCDBars = Nothing
            atDBUpdatesBars = Nothing
            atDBUpdatesBars = Nothing

            ' At this point at least one source had bars, so the result is True.
            Return (nNumBars > 0)
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Example: "/ES" and "es.cc" both give True, while "ES" gives False.
    ''' </summary>
    Public Function IsPrimateContinuousContract(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' A leading "/" or a trailing ".CC", in any case, marks a continuous contract.
            Return (sSymbol.StartsWith("/") OrElse sSymbol.ToUpper.EndsWith(".CC"))
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function IsNirvanaContinuousContract(ByVal tSymbol As TypeSymbol) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' The ".." suffix counts only when the type is already continuous contract.
            Return (tSymbol.nType = enuSymbolType.enuContinuousContract AndAlso tSymbol.sSymbol.ToUpper.EndsWith(".."))
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function GetPrimateContinuousContractBase(ByVal sSymbol As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            If sSymbol.StartsWith("/") Then
                ' Example: "/ES" and "ES.CC" both give "ES". Anything else throws.
                Return sSymbol.Substring(1)
            ElseIf sSymbol.ToUpper.EndsWith(".CC") Then
                Return sSymbol.Substring(0, sSymbol.Length - 3)
            Else
                Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid continuous contract")
            End If
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' All three outputs are cleared first, so a False result leaves them empty.
    ''' </summary>
    Public Function ParseFutureContract(ByVal sSymbol As String, _
     ByRef sCommodity As String, ByRef sMonth As String, ByRef sYear As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            sYear = ""
            sMonth = ""
            sCommodity = ""

            ' A continuous contract fills only sCommodity. Month and year stay empty.
            If IsPrimateContinuousContract(sSymbol) Then
                sCommodity = GetPrimateContinuousContractBase(sSymbol)
                Return True
            ElseIf sSymbol.Length >= 4 Then
                ' The last two characters are the year code and the one before is the month.
                ' Example: "XYZK12" gives sYear "12", sMonth "K", sCommodity "XYZ". The length
                ' check leaves at least one character for the commodity.
                sYear = sSymbol.Substring(sSymbol.Length - 2)
                sMonth = sSymbol.Substring(sSymbol.Length - 3, 1)
                sCommodity = sSymbol.Substring(0, sSymbol.Length - sYear.Length - sMonth.Length)
                Return True
            Else
                ' A symbol that is not a continuous contract and has fewer than four characters
                ' returns False.
                Return False
            End If
        Catch e As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Module
