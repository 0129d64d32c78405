' Represents a bar timeframe as a periodicity plus a compression count, and converts it to and
' from text. GetDescription renders the pair in six formats: plain, short and extra-short, each
' with a TL variant. GetTimeframe parses the same text back, and the description properties pair
' the two over the instance fields. FieldPrefix and DeductPrefix do the same for field-name
' prefixes such as "m15_". Compare and CompareTo order instances by periodicity value and then
' compression, and Key builds a zero-padded string from the same pair. Most members wrap their
' body in one filtered Try, so an exception accepted by FilterNativeException is logged and the
' member returns its type's default value.
Option Strict Off
Option Explicit On

Imports AlbeTix
Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM through ComClass, so its public instance members form the COM interface. It
''' implements both IComparer and IComparable so the same ordering serves sorting with an explicit
''' comparer and default sorting of CPeriod collections.
''' </summary>
<ComClass("9F49FC4B-52DC-4732-8DED-E612E5B82D38", "47891E2C-810E-4422-8F48-447515CA51A6")> Public Class CPeriod
    Implements System.Collections.IComparer, IComparable

    ''' <summary>
    ''' Periodicity and compression are the state that Compare, Key, FieldPrefix and the description
    ''' getters read. Initialize and the description setters overwrite both together.
    ''' </summary>
    Private mnPeriodicity As enuPeriodicity
    ''' <summary>
    ''' Only MINUTE puts the compression into its text and prefix forms; other periodicities ignore
    ''' it there, though Compare and Key still use it.
    ''' </summary>
    Private mnCompression As Short
    ''' <summary>
    ''' Stored independently; the Analyze property reads both as one OR and writes both at once.
    ''' </summary>
    Private mbAnalyzeStrategies As Boolean
    Private mbAnalyzePatterns As Boolean
    ''' <summary>
    ''' Plain stored values; nothing in this class reads LastBars or MinRecs except their own
    ''' properties.
    ''' </summary>
    Private mnLastBars As Integer
    Private mnMinRecs As Integer

    ''' <summary>
    ''' Public parameterless constructor, which COM creation through ComClass requires. Fields start
    ''' at their defaults: periodicity value zero, compression zero, both flags False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>A period of nPeriodicity with nCompression bars per bar (as Initialize).</summary>
    Public Sub New(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        MyBase.New()
        Initialize(nPeriodicity, nCompression)
    End Sub
    ''' <summary>
    ''' Orders by the numeric value of the periodicity enum first and by compression second,
    ''' returning a difference rather than -1/0/1. For two MINUTE periods of 5 and 15 it returns 5 -
    ''' 15 = -10, so the 5-minute one sorts first; sort routines use only the sign.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim sJunk As String = ""

        Try
            ' Non-CPeriod arguments raise ArgumentException inside the Try. If the filter below
            ' accepts it, the exception is logged and Compare returns 0.
            If (Not (TypeOf x Is CPeriod)) Or (Not (TypeOf y Is CPeriod)) Then
                Throw New ArgumentException("Invalid object type (!=CPeriod).", x.ToString & "; " & y.ToString)
            End If

            Dim oPeriod1 As CPeriod
            Dim oPeriod2 As CPeriod

            ' With Option Strict Off these Object-to-CPeriod assignments are implicit casts; they
            ' succeed here because the type check above has already run.
            oPeriod1 = x
            oPeriod2 = y

            If oPeriod1.Periodicity = oPeriod2.Periodicity Then
                ' Ties on periodicity fall to compression, e.g. two DAILY periods with
                ' compressions 1 and 1 compare as 0.
                Compare = (oPeriod1.Compression - oPeriod2.Compression)
            Else
                Compare = oPeriod1.Periodicity - oPeriod2.Periodicity
            End If
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sJunk As String = ""

        Try
            ' Passes Me as the left operand, so the sign convention is exactly that of Compare.
            CompareTo = Compare(Me, obj)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' Selects which of the text forms GetDescription produces and GetTimeframe parses. Each TL
    ''' variant wraps the corresponding literal in a TL call, and GetTimeframe compares against
    ''' those TL results.
    ''' </summary>
    <Guid("411B7396-FEDA-4DA6-BE97-854AAC6007B4")> Public Enum enuCPeriodDescription
        enuRegular = 0
        enuRegularTL = 1
        enuShort = 2
        enuShortTL = 3
        enuXShort = 4
        enuXShortTL = 5
        ' The names callers use for the full, untranslated description.
        Full = enuRegular
        cpdDefault = enuRegular
    End Enum
    ''' <summary>
    ''' Convenience overload taking a CPeriod. A Nothing argument raises NullReferenceException,
    ''' which then goes through the usual filter.
    ''' </summary>
    Public Shared Function GetDescription(ByVal oPeriod As CPeriod, ByVal nFormat As enuCPeriodDescription) As String
        Dim sJunk As String = ""

        Try
            GetDescription = CPeriod.GetDescription(oPeriod.Periodicity, oPeriod.Compression, nFormat)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    Public Shared Function GetDescription(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        ' Uses the enuRegular format, the same text the Description property returns.
        Return GetDescription(nPeriodicity, nCompression, enuCPeriodDescription.enuRegular)
    End Function

    ''' <summary>
    ''' A two-level switch, format first and periodicity second. Only MINUTE includes the
    ''' compression, so DAILY with compression 3 still renders "DAILY". Unknown periodicities and
    ''' unknown formats both yield "UNKNOWN", which is never passed through TL.
    ''' </summary>
    Public Shared Function GetDescription(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nFormat As enuCPeriodDescription) As String
        Dim sJunk As String = ""

        Try
            Select Case nFormat
                Case enuCPeriodDescription.enuRegular
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodicity_TICK
                            GetDescription = "TICK"
                        Case enuPeriodicity.enuPeriodicity_MINUTE
                            ' Pluralizes unless compression is exactly 1: 1 gives "1 MINUTE", 5
                            ' gives "5 MINUTES" and 0 gives "0 MINUTES".
                            GetDescription = Format(nCompression) & " MINUTE" & CStr(IIf(nCompression <> 1, "S", ""))
                        Case enuPeriodicity.enuPeriodicity_DAILY
                            GetDescription = "DAILY"
                        Case enuPeriodicity.enuPeriodicity_WEEKLY
                            GetDescription = "WEEKLY"
                        Case enuPeriodicity.enuPeriodicity_MONTHLY
                            GetDescription = "MONTHLY"
                        Case enuPeriodicity.enuPeriodicity_QUARTERLY
                            GetDescription = "QUARTERLY"
                        Case enuPeriodicity.enuPeriodicity_YEARLY
                            GetDescription = "YEARLY"
                        ' 255 is matched as a raw value rather than an enum member, and is
                        ' described as "ALL" (or "A" in the extra-short forms) in every format.
                        Case 255
                            GetDescription = "ALL"
                        Case Else
                            GetDescription = "UNKNOWN"
                    End Select

                Case enuCPeriodDescription.enuRegularTL
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodicity_TICK
                            GetDescription = TL("TICK")
                        Case enuPeriodicity.enuPeriodicity_MINUTE
                            If nCompression <> 1 Then
                                ' The singular/plural choice is made here, and the compression
                                ' goes to TL as a separate argument alongside the text containing
                                ' %1.
                                GetDescription = TL("%1 MINUTES", nCompression)
                            Else
                                GetDescription = TL("%1 MINUTE", nCompression)
                            End If
                        Case enuPeriodicity.enuPeriodicity_DAILY
                            GetDescription = TL("DAILY")
                        Case enuPeriodicity.enuPeriodicity_WEEKLY
                            GetDescription = TL("WEEKLY")
                        Case enuPeriodicity.enuPeriodicity_MONTHLY
                            GetDescription = TL("MONTHLY")
                        Case enuPeriodicity.enuPeriodicity_QUARTERLY
                            GetDescription = TL("QUARTERLY")
                        Case enuPeriodicity.enuPeriodicity_YEARLY
                            GetDescription = TL("YEARLY")
                        Case 255
                            GetDescription = TL("ALL")
                        Case Else
                            GetDescription = "UNKNOWN"
                    End Select

                Case enuCPeriodDescription.enuShort
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodicity_TICK
                            GetDescription = "T"
                        Case enuPeriodicity.enuPeriodicity_MINUTE
                            ' The short form keeps a space before M, so 15 gives "15 M"; the
                            ' extra-short form below drops it, giving "15M".
                            GetDescription = Format(nCompression) & " M"
                        Case enuPeriodicity.enuPeriodicity_DAILY
                            GetDescription = "DAY"
                        Case enuPeriodicity.enuPeriodicity_WEEKLY
                            GetDescription = "WK"
                        Case enuPeriodicity.enuPeriodicity_MONTHLY
                            GetDescription = "MN"
                        Case enuPeriodicity.enuPeriodicity_QUARTERLY
                            GetDescription = "QT"
                        Case enuPeriodicity.enuPeriodicity_YEARLY
                            GetDescription = "YR"
                        Case 255
                            GetDescription = "ALL"
                        Case Else
                            GetDescription = "UNKNOWN"
                    End Select

                Case enuCPeriodDescription.enuShortTL
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodicity_TICK
                            GetDescription = TL("T")
                        Case enuPeriodicity.enuPeriodicity_MINUTE
                            GetDescription = TL("%1 M", nCompression)
                        Case enuPeriodicity.enuPeriodicity_DAILY
                            GetDescription = TL("DAY")
                        Case enuPeriodicity.enuPeriodicity_WEEKLY
                            GetDescription = TL("WK")
                        Case enuPeriodicity.enuPeriodicity_MONTHLY
                            GetDescription = TL("MN")
                        Case enuPeriodicity.enuPeriodicity_QUARTERLY
                            GetDescription = TL("QT")
                        Case enuPeriodicity.enuPeriodicity_YEARLY
                            GetDescription = TL("YR")
                        Case 255
                            GetDescription = TL("ALL")
                        Case Else
                            GetDescription = "UNKNOWN"
                    End Select

                Case enuCPeriodDescription.enuXShort
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodicity_TICK
                            GetDescription = "T"
                        Case enuPeriodicity.enuPeriodicity_MINUTE
                            ' Extra-short MINUTE text "15M" differs from MONTHLY's "M" only by the
                            ' leading number, which is how GetTimeframe tells the two apart.
                            GetDescription = Format(nCompression) & "M"
                        Case enuPeriodicity.enuPeriodicity_DAILY
                            GetDescription = "D"
                        Case enuPeriodicity.enuPeriodicity_WEEKLY
                            GetDescription = "W"
                        Case enuPeriodicity.enuPeriodicity_MONTHLY
                            GetDescription = "M"
                        Case enuPeriodicity.enuPeriodicity_QUARTERLY
                            GetDescription = "Q"
                        Case enuPeriodicity.enuPeriodicity_YEARLY
                            GetDescription = "Y"
                        Case 255
                            GetDescription = "A"
                        Case Else
                            GetDescription = "UNKNOWN"
                    End Select

                Case enuCPeriodDescription.enuXShortTL
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodicity_TICK
                            GetDescription = TL("T")
                        Case enuPeriodicity.enuPeriodicity_MINUTE
                            GetDescription = TL("%1M", nCompression)
                        Case enuPeriodicity.enuPeriodicity_DAILY
                            GetDescription = TL("D")
                        Case enuPeriodicity.enuPeriodicity_WEEKLY
                            GetDescription = TL("W")
                        Case enuPeriodicity.enuPeriodicity_MONTHLY
                            GetDescription = TL("M")
                        Case enuPeriodicity.enuPeriodicity_QUARTERLY
                            GetDescription = TL("Q")
                        Case enuPeriodicity.enuPeriodicity_YEARLY
                            GetDescription = TL("Y")
                        Case 255
                            GetDescription = TL("A")
                        Case Else
                            GetDescription = "UNKNOWN"
                    End Select

                Case Else
                    GetDescription = "UNKNOWN"
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' Parses text produced by GetDescription in the same format back into the ByRef outputs.
    ''' Keywords are matched against UCase(sDescription), so "daily" parses like "DAILY". Anything
    ''' that is not a keyword falls through to the MINUTE parsing in each Case Else.
    ''' </summary>
    Public Shared Sub GetTimeframe(ByVal sDescription As String, ByVal nFormat As enuCPeriodDescription, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short)
        Dim sJunk As String = ""

        Try
            ' Reset before parsing. These are the results for text nothing below recognizes, and
            ' for a format value outside the six handled.
            nPeriodicity = -1
            nCompression = 1

            Select Case nFormat
                Case enuCPeriodDescription.enuRegular
                    Select Case UCase(sDescription)
                        Case "TICK"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                        Case "DAILY"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
                        Case "WEEKLY"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
                        Case "MONTHLY"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_MONTHLY
                        Case "QUARTERLY"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_QUARTERLY
                        Case "YEARLY"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_YEARLY
                        Case "ALL"
                            nPeriodicity = 255
                        Case Else
                            ' MINUTES must be removed before MINUTE; in the other order "5
                            ' MINUTES" would become "5 S", which is not numeric. In this order it
                            ' becomes "5", giving MINUTE with compression 5. CompareMethod.Text
                            ' makes both replacements case-insensitive.
                            sDescription = Replace(sDescription, "MINUTES", "", 1, -1, CompareMethod.Text)
                            sDescription = Trim(Replace(sDescription, "MINUTE", "", 1, -1, CompareMethod.Text))
                            If IsNumeric(sDescription) Then
                                nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
                                ' A numeric value outside the Short range, e.g. "40000 MINUTES",
                                ' makes CShort raise OverflowException, which goes to the Catch
                                ' filter. By then nPeriodicity has already been set to MINUTE
                                ' while nCompression still holds 1.
                                nCompression = CShort(sDescription)
                            End If
                    End Select

                Case enuCPeriodDescription.enuRegularTL
                    Select Case UCase(sDescription)
                        ' Each Case compares the upper-cased input with the TL result as returned,
                        ' so a match needs that result to equal the upper-cased text exactly.
                        Case TL("TICK")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                        Case TL("DAILY")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
                        Case TL("WEEKLY")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
                        Case TL("MONTHLY")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_MONTHLY
                        Case TL("QUARTERLY")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_QUARTERLY
                        Case TL("YEARLY")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_YEARLY
                        Case TL("ALL")
                            nPeriodicity = 255
                        Case Else
                            ' Same MINUTES-before-MINUTE order as the plain format, using the TL
                            ' forms of both words; the remaining number is still parsed with
                            ' CShort.
                            sDescription = Replace(sDescription, TL("MINUTES"), "", 1, -1, CompareMethod.Text)
                            sDescription = Trim(Replace(sDescription, TL("MINUTE"), "", 1, -1, CompareMethod.Text))
                            If IsNumeric(sDescription) Then
                                nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
                                nCompression = CShort(sDescription)
                            End If
                    End Select

                Case enuCPeriodDescription.enuShort
                    Select Case UCase(sDescription)
                        Case "T"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                        Case "DAY"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
                        Case "WK"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
                        Case "MN"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_MONTHLY
                        Case "QT"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_QUARTERLY
                        Case "YR"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_YEARLY
                        Case "ALL"
                            nPeriodicity = 255
                        Case Else
                            ' Removes every M in any case, then trims, so "15 M" becomes "15".
                            ' Keywords are tested first, so "MN" is taken as MONTHLY before this
                            ' removal could leave "N".
                            sDescription = Trim(Replace(sDescription, "M", "", 1, -1, CompareMethod.Text))
                            If IsNumeric(sDescription) Then
                                nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
                                nCompression = CShort(sDescription)
                            End If
                    End Select

                Case enuCPeriodDescription.enuShortTL
                    Select Case UCase(sDescription)
                        Case TL("T")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                        Case TL("DAY")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
                        Case TL("WK")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
                        Case TL("MN")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_MONTHLY
                        Case TL("QT")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_QUARTERLY
                        Case TL("YR")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_YEARLY
                        Case TL("ALL")
                            nPeriodicity = 255
                        Case Else
                            sDescription = Trim(Replace(sDescription, TL("M"), "", 1, -1, CompareMethod.Text))
                            If IsNumeric(sDescription) Then
                                nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
                                nCompression = CShort(sDescription)
                            End If
                    End Select

                Case enuCPeriodDescription.enuXShort
                    Select Case UCase(sDescription)
                        Case "T"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                        Case "D"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
                        Case "W"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
                        ' A bare "M" is MONTHLY; only text carrying a number, such as "15M",
                        ' reaches the MINUTE branch below.
                        Case "M"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_MONTHLY
                        Case "Q"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_QUARTERLY
                        Case "Y"
                            nPeriodicity = enuPeriodicity.enuPeriodicity_YEARLY
                        Case "A"
                            nPeriodicity = 255
                        Case Else
                            ' "15M" becomes "15", giving MINUTE with compression 15. Text with no
                            ' number left, such as "X", stays at -1 and 1.
                            sDescription = Trim(Replace(sDescription, "M", "", 1, -1, CompareMethod.Text))
                            If IsNumeric(sDescription) Then
                                nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
                                nCompression = CShort(sDescription)
                            End If
                    End Select

                Case enuCPeriodDescription.enuXShortTL
                    Select Case UCase(sDescription)
                        Case TL("T")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                        Case TL("D")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
                        Case TL("W")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
                        Case TL("M")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_MONTHLY
                        Case TL("Q")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_QUARTERLY
                        Case TL("Y")
                            nPeriodicity = enuPeriodicity.enuPeriodicity_YEARLY
                        Case TL("A")
                            nPeriodicity = 255
                        Case Else
                            sDescription = Trim(Replace(sDescription, TL("M"), "", 1, -1, CompareMethod.Text))
                            If IsNumeric(sDescription) Then
                                nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
                                nCompression = CShort(sDescription)
                            End If
                    End Select
            End Select
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Sub
    ''' <summary>
    ''' True for MINUTE and TICK only; every other value, including 255, gives False.
    ''' </summary>
    Public Shared Function IsIntradayPeriodicity(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Dim sJunk As String = ""

        Try
            IsIntradayPeriodicity = If((nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE) Or (nPeriodicity = enuPeriodicity.enuPeriodicity_TICK), True, False)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' Assigns both fields with no range checking, so a compression of 0 or a negative value is
    ''' stored as given.
    ''' </summary>
    Public Sub Initialize(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sJunk As String = ""

        Try
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Sub
    Public Property AnalyzeStrategies() As Boolean
        Get
            Dim sJunk As String = ""

            Try
                AnalyzeStrategies = mbAnalyzeStrategies
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbAnalyzeStrategies = Value
        End Set
    End Property
    Public Property AnalyzePatterns() As Boolean
        Get
            Dim sJunk As String = ""

            Try
                AnalyzePatterns = mbAnalyzePatterns
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbAnalyzePatterns = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter is True when either flag is set, and the setter writes the same value to both.
    ''' With strategies True and patterns False, Analyze reads True, and assigning False then clears
    ''' both.
    ''' </summary>
    Public Property Analyze() As Boolean
        Get
            Dim sJunk As String = ""

            Try
                Analyze = mbAnalyzeStrategies Or mbAnalyzePatterns
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbAnalyzeStrategies = Value
            mbAnalyzePatterns = Value
        End Set
    End Property
    Public Property LastBars() As Integer
        Get
            Dim sJunk As String = ""

            Try
                LastBars = mnLastBars
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnLastBars = Value
        End Set
    End Property
    Public Property MinRecs() As Integer
        Get
            Dim sJunk As String = ""

            Try
                MinRecs = mnMinRecs
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnMinRecs = Value
        End Set
    End Property
    ''' <summary>
    ''' Periodicity and Compression can be set one at a time, unlike Initialize and the description
    ''' setters, which change both together.
    ''' </summary>
    Public Property Periodicity() As enuPeriodicity
        Get
            Dim sJunk As String = ""

            Try
                Periodicity = mnPeriodicity
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As enuPeriodicity)
            mnPeriodicity = Value
        End Set
    End Property
    Public Property Compression() As Short
        Get
            Dim sJunk As String = ""

            Try
                Compression = mnCompression
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As Short)
            mnCompression = Value
        End Set
    End Property
    ''' <summary>
    ''' Round trip through GetDescription and GetTimeframe in enuRegular format. The setter passes
    ''' both fields ByRef, so text it cannot parse sets periodicity to -1 and compression to 1.
    ''' </summary>
    Public Property Description() As String
        Get
            Dim sJunk As String = ""

            Try
                Description = GetDescription(mnPeriodicity, mnCompression, enuCPeriodDescription.enuRegular)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As String)
            GetTimeframe(Value, enuCPeriodDescription.enuRegular, mnPeriodicity, mnCompression)
        End Set
    End Property
    ''' <summary>
    ''' Same round trip as Description, in enuRegularTL format.
    ''' </summary>
    Public Property DescriptionTL() As String
        Get
            Dim sJunk As String = ""

            Try
                DescriptionTL = GetDescription(mnPeriodicity, mnCompression, enuCPeriodDescription.enuRegularTL)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As String)
            GetTimeframe(Value, enuCPeriodDescription.enuRegularTL, mnPeriodicity, mnCompression)
        End Set
    End Property
    ''' <summary>
    ''' enuShort round trip: a 15-minute period reads "15 M", and assigning "wk" sets WEEKLY with
    ''' compression 1.
    ''' </summary>
    Public Property ShortDescription() As String
        Get
            Dim sJunk As String = ""

            Try
                ShortDescription = GetDescription(mnPeriodicity, mnCompression, enuCPeriodDescription.enuShort)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As String)
            GetTimeframe(Value, enuCPeriodDescription.enuShort, mnPeriodicity, mnCompression)
        End Set
    End Property
    ''' <summary>
    ''' enuShortTL round trip, matching the TL forms of the short keywords.
    ''' </summary>
    Public Property ShortDescriptionTL() As String
        Get
            Dim sJunk As String = ""

            Try
                ShortDescriptionTL = GetDescription(mnPeriodicity, mnCompression, enuCPeriodDescription.enuShortTL)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As String)
            GetTimeframe(Value, enuCPeriodDescription.enuShortTL, mnPeriodicity, mnCompression)
        End Set
    End Property
    ''' <summary>
    ''' enuXShort round trip: a 15-minute period reads "15M", while assigning "M" sets MONTHLY, not
    ''' MINUTE.
    ''' </summary>
    Public Property XShortDescription() As String
        Get
            Dim sJunk As String = ""

            Try
                XShortDescription = GetDescription(mnPeriodicity, mnCompression, enuCPeriodDescription.enuXShort)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As String)
            GetTimeframe(Value, enuCPeriodDescription.enuXShort, mnPeriodicity, mnCompression)
        End Set
    End Property
    ''' <summary>
    ''' enuXShortTL round trip, matching the TL forms of the single-letter keywords.
    ''' </summary>
    Public Property XShortDescriptionTL() As String
        Get
            Dim sJunk As String = ""

            Try
                XShortDescriptionTL = GetDescription(mnPeriodicity, mnCompression, enuCPeriodDescription.enuXShortTL)
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
            End Try
        End Get
        Set(ByVal Value As String)
            GetTimeframe(Value, enuCPeriodDescription.enuXShortTL, mnPeriodicity, mnCompression)
        End Set
    End Property
    ''' <summary>
    ''' Returns the ShortDescriptionTL text, so a 5-minute period shows whatever TL returns for "%1
    ''' M" with 5.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sJunk As String = ""

        Try
            ToString = ShortDescriptionTL
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' Runs SetPCFromFuzzyDescriptionUnSafe, then normalizes its result. MINUTE compression is
    ''' clamped to 1..1000, and DAILY and WEEKLY get compression 1. TICK, MONTHLY, QUARTERLY and
    ''' YEARLY all collapse to TICK with compression 0, and any other periodicity value passes
    ''' through unchanged.
    ''' </summary>
    Public Sub SetPCFromFuzzyDescription(ByVal sDescription As String)
        Dim sJunk As String = ""

        Try
            ' The parse writes the fields directly; they are read back here, adjusted in locals,
            ' and written again at the end.
            SetPCFromFuzzyDescriptionUnSafe(sDescription)

            Dim nPeriodicity As enuPeriodicity
            Dim nCompression As Short

            nPeriodicity = mnPeriodicity
            nCompression = mnCompression

            Select Case nPeriodicity
                Case enuPeriodicity.enuPeriodicity_MINUTE
                    If nCompression <= 0 Then nCompression = 1
                    If nCompression > 1000 Then nCompression = 1000
                Case enuPeriodicity.enuPeriodicity_DAILY
                    nCompression = 1
                Case enuPeriodicity.enuPeriodicity_WEEKLY
                    nCompression = 1
                Case enuPeriodicity.enuPeriodicity_TICK, enuPeriodicity.enuPeriodicity_MONTHLY, enuPeriodicity.enuPeriodicity_QUARTERLY, enuPeriodicity.enuPeriodicity_YEARLY
                    nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                    nCompression = 0
            End Select

            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Sub
    ''' <summary>
    ''' Heuristic parser for loose text. It looks for D within the first 4 characters (DAILY), W
    ''' within the first 4 (WEEKLY) and M within the first 5 (MINUTE), case-insensitively. The
    ''' checks run in that order, so a later match overwrites an earlier one. If no letter
    ''' qualifies, oPeriodicity keeps its zero default value.
    ''' </summary>
    Public Sub SetPCFromFuzzyDescriptionUnSafe(ByVal sDescription As String)
        Dim sJunk As String = ""

        Dim nInStr As Integer
        Dim nCompression As Short
        Dim oPeriodicity As enuPeriodicity

        Try
            nInStr = InStr(sDescription, "D", CompareMethod.Text)
            If nInStr >= 1 And nInStr <= 4 Then
                oPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
            End If

            nInStr = InStr(sDescription, "W", CompareMethod.Text)
            If nInStr >= 1 And nInStr <= 4 Then
                oPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
            End If

            nInStr = InStr(sDescription, "M", CompareMethod.Text)
            If nInStr >= 1 And nInStr <= 5 Then
                oPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
            End If

            ' Tries prefixes of 1, 2 and 3 characters, keeping the last one that is numeric. "15M"
            ' gives 1, then 15, then "15M" fails, so compression is 15. A 4-digit number is cut to
            ' its first three digits, e.g. "1440M" gives 144.
            If IsNumeric(Left(sDescription, 1)) Then
                nCompression = CShort(Left(sDescription, 1))
            End If
            If IsNumeric(Left(sDescription, 2)) Then
                nCompression = CShort(Left(sDescription, 2))
            End If
            If IsNumeric(Left(sDescription, 3)) Then
                nCompression = CShort(Left(sDescription, 3))
            End If

            ' No leading number, or a non-positive one such as "-5M" (its 2-character prefix
            ' "-5"), becomes 1.
            If nCompression <= 0 Then nCompression = 1

            ' DAILY and WEEKLY ignore any parsed number, e.g. "5D" is DAILY with compression 1.
            If oPeriodicity = enuPeriodicity.enuPeriodicity_DAILY Then nCompression = 1
            If oPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY Then nCompression = 1

            ' The fields change only here, after all parsing, so an exception raised earlier
            ' leaves the previous period in place.
            mnPeriodicity = oPeriodicity
            mnCompression = nCompression
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Sub
    ''' <summary>
    ''' Zero-pads both numbers to three digits joined by an underscore, so a compression of 5
    ''' contributes "005". For values from 0 to 999, keys sort as strings in the same order Compare
    ''' gives; larger values produce longer parts.
    ''' </summary>
    Public Function Key() As String
        Dim sJunk As String = ""

        Try
            Key = Format(CInt(mnPeriodicity), "000") & "_" & Format(CInt(mnCompression), "000")
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' COM-visible instance forwarder to the shared FieldPrefix, since shared members are not part
    ''' of a ComClass interface.
    ''' </summary>
    Public Function FieldPrefixVB60(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Dim sJunk As String = ""

        Try
            FieldPrefixVB60 = FieldPrefix(nPeriodicity, nCompression)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' Prefix for this instance's own periodicity and compression.
    ''' </summary>
    Public Function FieldPrefix() As String
        Dim sJunk As String = ""

        Try
            FieldPrefix = FieldPrefix(mnPeriodicity, mnCompression)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' Builds the field-name prefix that DeductPrefix reverses: one letter and an underscore per
    ''' periodicity. MINUTE carries its compression, e.g. 15 gives "m15_", and MONTHLY is "o" since
    ''' DeductPrefix reads a leading m as minutes. Any other value, such as 255, gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function FieldPrefix(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Dim sJunk As String = ""

        Try
            Dim sReturn As String

            sReturn = ""
            Select Case nPeriodicity
                Case enuPeriodicity.enuPeriodicity_YEARLY
                    sReturn = "y_"
                Case enuPeriodicity.enuPeriodicity_QUARTERLY
                    sReturn = "q_"
                Case enuPeriodicity.enuPeriodicity_MONTHLY
                    sReturn = "o_"
                Case enuPeriodicity.enuPeriodicity_WEEKLY
                    sReturn = "w_"
                Case enuPeriodicity.enuPeriodicity_DAILY
                    sReturn = "d_"
                Case enuPeriodicity.enuPeriodicity_MINUTE
                    sReturn = "m" & Format(nCompression) & "_"
                Case enuPeriodicity.enuPeriodicity_TICK
                    sReturn = "t_"
            End Select

            FieldPrefix = sReturn
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' COM-visible instance forwarder to the shared DeductPrefix.
    ''' </summary>
    Public Function DeductPrefixVB60(ByVal sFieldName As String, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef sCleanFieldName As String) As Boolean
        Dim sJunk As String = ""

        Try
            DeductPrefixVB60 = DeductPrefix(sFieldName, nPeriodicity, nCompression, sCleanFieldName)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    ''' <summary>
    ''' Splits a name such as "m15_Close" into periodicity, compression and the remaining name,
    ''' returning True on success. Prefix letters match in any case. Names shorter than 3 characters
    ''' return False at once, with sCleanFieldName set to the input and the other ByRef arguments
    ''' untouched.
    ''' </summary>
    Public Shared Function DeductPrefix(ByVal sFieldName As String, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef sCleanFieldName As String) As Boolean
        Dim sJunk As String = ""

        Try
            '** Exit conditions...
            If Len(sFieldName) < 3 Then
                sCleanFieldName = sFieldName
                DeductPrefix = False
                Exit Function
            End If

            Dim bOK As Boolean
            Dim sString As String

            bOK = False
            sString = LCase(Left(sFieldName, 2))
            ' Default for every non-minute prefix, matching FieldPrefix, which writes no
            ' compression for them.
            nCompression = 1

            Select Case sString
                Case "y_"
                    nPeriodicity = enuPeriodicity.enuPeriodicity_YEARLY
                    bOK = True
                    sCleanFieldName = Right(sFieldName, Len(sFieldName) - 2)
                Case "q_"
                    nPeriodicity = enuPeriodicity.enuPeriodicity_QUARTERLY
                    bOK = True
                    sCleanFieldName = Right(sFieldName, Len(sFieldName) - 2)
                Case "o_"
                    nPeriodicity = enuPeriodicity.enuPeriodicity_MONTHLY
                    bOK = True
                    sCleanFieldName = Right(sFieldName, Len(sFieldName) - 2)
                Case "w_"
                    nPeriodicity = enuPeriodicity.enuPeriodicity_WEEKLY
                    bOK = True
                    sCleanFieldName = Right(sFieldName, Len(sFieldName) - 2)
                Case "d_"
                    nPeriodicity = enuPeriodicity.enuPeriodicity_DAILY
                    bOK = True
                    sCleanFieldName = Right(sFieldName, Len(sFieldName) - 2)
                Case "t_"
                    nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                    bOK = True
                    sCleanFieldName = Right(sFieldName, Len(sFieldName) - 2)
                Case Else
                    If Left(sString, 1) = "m" Then
                        nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE
                        ' Tries the widest digit run first. For "m120_x", Mid(2,3) is "120" with
                        ' the underscore at position 5, giving MINUTE 120 and "x". For "m15_x",
                        ' "15_" is not numeric but "15" is, with the underscore at 4. The cleaned
                        ' name is cut before bOK is known.
                        If IsNumeric(Mid(sFieldName, 2, 3)) Then
                            nCompression = CShort(Mid(sFieldName, 2, 3))
                            sCleanFieldName = Right(sFieldName, Len(sFieldName) - 5)
                            bOK = (Mid(sFieldName, 5, 1) = "_")
                        ElseIf IsNumeric(Mid(sFieldName, 2, 2)) Then
                            nCompression = CShort(Mid(sFieldName, 2, 2))
                            sCleanFieldName = Right(sFieldName, Len(sFieldName) - 4)
                            bOK = (Mid(sFieldName, 4, 1) = "_")
                        ElseIf IsNumeric(Mid(sFieldName, 2, 1)) Then
                            nCompression = CShort(Mid(sFieldName, 2, 1))
                            sCleanFieldName = Right(sFieldName, Len(sFieldName) - 3)
                            bOK = (Mid(sFieldName, 3, 1) = "_")
                        End If
                    End If
            End Select

            ' On any failure, including "m" names with no digits after the m such as "max",
            ' periodicity becomes TICK, compression 0 and the name is restored unchanged.
            If Not bOK Then
                nPeriodicity = enuPeriodicity.enuPeriodicity_TICK
                nCompression = 0
                sCleanFieldName = sFieldName
            End If

            DeductPrefix = bOK
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sJunk)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sJunk, False)
        End Try
    End Function
    Private Shared Sub Test()
        ' Descriptions
        Call TestPC(-1)
        Call TestPC(enuPeriodicity.enuPeriodicity_TICK)
        Call TestPC(enuPeriodicity.enuPeriodicity_MINUTE)
        Call TestPC(enuPeriodicity.enuPeriodicity_DAILY)
        Call TestPC(enuPeriodicity.enuPeriodicity_WEEKLY)
        Call TestPC(enuPeriodicity.enuPeriodicity_MONTHLY)
        Call TestPC(enuPeriodicity.enuPeriodicity_QUARTERLY)
        Call TestPC(enuPeriodicity.enuPeriodicity_YEARLY)
        Call TestPC(255)
    End Sub
    Private Shared Sub TestPC(ByVal nPeriodicity As enuPeriodicity)
        Dim i As Short
        Dim j As Short
        Dim nFormat As enuCPeriodDescription
        Dim sString As String
        Dim sString2 As String
        Dim oPeriodicity As enuPeriodicity
        Dim nCompression As Short

        For nFormat = enuCPeriodDescription.enuRegular To enuCPeriodDescription.enuXShortTL
            For i = 1 To 1
                For j = 1 To 15
                    If nPeriodicity = enuPeriodicity.enuPeriodicity_MINUTE Or j = 1 Then
                        sString = GetDescription(nPeriodicity, j, nFormat)
                        sString2 = LCase(sString)
                        oPeriodicity = -1
                        nCompression = -5
                        GetTimeframe(sString2, nFormat, oPeriodicity, nCompression)
                    End If
                Next j
            Next i
        Next nFormat
    End Sub
End Class
