' Defines a packed integer layout for trading signals and the helpers that read, convert and name
' it. The layout has separate fields for the long, short and reset flags, exit codes, X flags,
' pending flags, trading state, order direction and order type. Signals are held either in a dense
' array with one value per record or in paired lean arrays of values and record numbers, and the
' ConvertSignalsToArray and ConvertArrayToSignals overloads move between the two forms. Decoders
' such as SigSign, SignalEnum, MaskSignal and ConvertSignalToSignalEnum test fields in a fixed
' priority order, so the first field that matches decides the result. Short values are widened to
' their 16-bit pattern by SignalShortToLong before bits are tested, and each routine logs failures
' through LogError when FilterNativeException accepts the exception.
Option Strict On
Option Explicit On
Imports AlbeTix
Imports System.Runtime.InteropServices

Public Module modSignals

    '----------------------------------------------------------
    'Exported Constants
    '----------------------------------------------------------
    Public Const SIG_SIG_MASK As Integer = &H7
    ''' <summary>
    ''' The low three bits are independent flags for long, short and reset; SIG_SIG_MASK (&amp;H7)
    ''' covers all three, and the backward searches test it together with SIG_XSIG_MASK.
    ''' </summary>
    Public Const SIG_LONG As Integer = &H1
    Public Const SIG_SHORT As Integer = &H2
    Public Const SIG_RESET As Integer = &H4
    ''' <summary>
    ''' This shares bit &amp;H8 with SIG_ENTER; MaskSignal reads the value as "none triggered" only
    ''' when it equals &amp;H8 exactly, and SigName prints the same bit as ENTER.
    ''' </summary>
    Public Const SIG_NONETRIGGERED As Integer = &H8
    
    ''' <summary>
    ''' SIG_PENDING_MASK (&amp;H3800) is exactly the union of the three pending bits below.
    ''' </summary>
    Public Const SIG_PENDING_MASK As Integer = &H3800
    Public Const SIG_PENDING_EXIT As Integer = &H800
    Public Const SIG_PENDING_LONG As Integer = &H1000
    Public Const SIG_PENDING_SHORT As Integer = &H2000
    
    Public Const SIG_ENTER As Integer = &H8 '---- applied in SigLong() and SigShort() and Signal2Bits(). 20080609
    
    ''' <summary>
    ''' These are Long constants; when a Short signal is And-ed with them it is sign-extended, so a
    ''' negative Short such as &amp;H8000S still matches SIG_TRADING_SHORT.
    ''' </summary>
    Public Const SIG_TRADING_MASK As Long = &HC000&
    Public Const SIG_TRADING_LONG As Long = &H4000&
    Public Const SIG_TRADING_SHORT As Long = &H8000&
    
    ''' <summary>
    ''' The X flags sit in bits &amp;H200 and &amp;H400, which lie outside both the low flags and
    ''' the exit field.
    ''' </summary>
    Public Const SIG_XSIG_MASK As Integer = &H600
    Public Const SIG_XLONG As Integer = &H200
    Public Const SIG_XSHORT As Integer = &H400
    
    ''' <summary>
    ''' The exit field holds a code, not a set of flags: the codes share bits (FIXEDLOSS &amp;H30 is
    ''' REVERSING &amp;H10 plus SYSTEMDEFINED &amp;H20), so callers mask with SIG_EXIT_MASK and
    ''' compare for equality. ENDOFDATA equals the whole mask.
    ''' </summary>
    Public Const SIG_EXIT_MASK As Integer = &H1F0
    Public Const SIG_EXIT_REVERSING As Integer = &H10
    Public Const SIG_EXIT_SYSTEMDEFINED As Integer = &H20
    Public Const SIG_EXIT_FIXEDLOSS As Integer = &H30
    Public Const SIG_EXIT_LOSSPIVOT As Integer = &H40
    Public Const SIG_EXIT_INACTIVITY As Integer = &H50
    Public Const SIG_EXIT_FIXEDPROFIT As Integer = &H60
    Public Const SIG_EXIT_PROFITPIVOT As Integer = &H70
    Public Const SIG_EXIT_PROFITTRAIL As Integer = &H80
    Public Const SIG_EXIT_BREAKEVEN As Integer = &H90
    Public Const SIG_EXIT_TRAILPIVOT As Integer = &HD0
    Public Const SIG_EXIT_NEXTPIVOT As Integer = &HF0
    Public Const SIG_EXIT_MOVAVGXOVER As Integer = &H100
    Public Const SIG_EXIT_2MOVAVGXOVER As Integer = &H110
    Public Const SIG_EXIT_EIGHTS As Integer = &H130
    Public Const SIG_EXIT_USERDEFINED As Integer = &H140
    Public Const SIG_EXIT_NBAR As Integer = &H150
    Public Const SIG_EXIT_TIMEBOUNDARY As Integer = &H160
    Public Const SIG_EXIT_TRADEPLAN As Integer = &H170
    Public Const SIG_EXIT_GENERATED As Integer = &H1E0
    Public Const SIG_EXIT_ENDOFDATA As Integer = &H1F0
    
    ''' <summary>
    ''' The order field has two enter bits and two exit bits; CANCELED, REENTRY and REVERSING lie
    ''' above SIG_ORDER_MASK, so masking with it drops them.
    ''' </summary>
    Public Const SIG_ORDER_MASK As Integer = &HF0000
    Public Const SIG_ORDER_ENTER_MASK As Integer = &H30000
    Public Const SIG_ORDER_ENTER_LONG As Integer = &H10000
    Public Const SIG_ORDER_ENTER_SHORT As Integer = &H20000
    Public Const SIG_ORDER_EXIT_MASK As Integer = &HC0000
    Public Const SIG_ORDER_EXIT_LONG As Integer = &H40000
    Public Const SIG_ORDER_EXIT_SHORT As Integer = &H80000
    Public Const SIG_ORDER_CANCELED As Integer = &H100000
    Public Const SIG_ORDER_REENTRY As Integer = &H200000
    Public Const SIG_ORDER_REVERSING As Integer = &H400000
    
    ''' <summary>
    ''' The order type is a 4-bit code compared by equality after masking; ENDOFDATA fills the whole
    ''' field.
    ''' </summary>
    Public Const SIG_ORDER_TYPE_MASK As Integer = &HF000000
    Public Const SIG_ORDER_STOPMARKET As Integer = &H1000000
    Public Const SIG_ORDER_STOPLIMIT As Integer = &H2000000
    Public Const SIG_ORDER_MARKETONCLOSE As Integer = &H3000000
    Public Const SIG_ORDER_MARKETONOPEN As Integer = &H4000000
    Public Const SIG_ORDER_MARKETRANGE As Integer = &H5000000
    Public Const SIG_ORDER_LIMITRANGE As Integer = &H6000000
    Public Const SIG_ORDER_TRADEPLAN As Integer = &H7000000
    Public Const SIG_ORDER_ENDOFDATA As Integer = &HF000000
    
    ''' <summary>
    ''' Cloaked signals reuse the exit field with codes &amp;HA0 and &amp;HB0, which no SIG_EXIT_
    ''' constant takes, so an equality test on the masked field tells them apart.
    ''' </summary>
    Public Const SIG_CLOAKED_LONG As Integer = &HA0
    Public Const SIG_CLOAKED_SHORT As Integer = &HB0
    
    ''' <summary>
    ''' These are 16-bit patterns, so the S-suffixed literals are negative: &amp;H800A is trading
    ''' short plus bit &amp;H8 plus short, &amp;H8002 is trading short plus short, and &amp;H8400 is
    ''' trading short plus XSHORT.
    ''' </summary>
    Public Const SIG_nSHORTENTERTRADINGSHORT As Short = &H800AS
    Public Const SIG_nTRADINGSHORTSHORT As Short = &H8002S
    Public Const SIG_nTRADINGSHORTXSHORT As Short = &H8400S
    Public Const SIG_nTRADINGSHORT As Short = &H8000S
    
    '----------------------------------------------------------
    'Version 2.0 Only
    '----------------------------------------------------------
    Public Const ID_LONG As Short = -1S
    ''' <summary>
    ''' ID_ codes are negative, so they can never equal a packed flag value; MaskSignal returns one
    ''' of them, and ID_NOSIG when nothing matched.
    ''' </summary>
    Public Const ID_SHORT As Short = -2S
    Public Const ID_XLONG As Short = -3S
    Public Const ID_XSHORT As Short = -4S
    Public Const ID_ENTER_LONG As Short = -5S
    Public Const ID_ENTER_SHORT As Short = -6S
    Public Const ID_EXIT As Short = -7S
    Public Const ID_IN_LONG As Short = -8S
    Public Const ID_IN_SHORT As Short = -9S
    Public Const ID_DASH As Short = -10S
    Public Const ID_NOSIG As Short = -99S
    ''' <summary>
    ''' Direction of a signal: 1 for long, -1 for short, 0 for none. The members after the first
    ''' three add no new values, so each compares equal to its base member.
    ''' </summary>
    <Guid("84038E6E-E661-4FC0-BC53-3194BAA49921")> _
    Public Enum enuSigSign
        enuNone = 0
        enuLong = 1
        enuShort = -1
        ' The names callers use for the same three values.
        [Long] = enuLong
        [Short] = enuShort
        None = enuNone
        Positive = enuLong
        Negative = enuShort
        eLong = enuLong
        eShort = enuShort
        eLongSigSign = enuLong
        eShortSigSign = enuShort
        _nOTLongSig = enuLong
    End Enum
    ''' <summary>
    ''' Expands lean pairs into a dense array of nNumRec entries indexed by record; records with no
    ''' pair stay 0, and each anRec value must lie in 0 to nNumRec-1. Example: anSig {5, &amp;H200},
    ''' anRec {1, 3}, nNumRec 4 gives {0, 5, 0, &amp;H200}.
    ''' </summary>
    Public Function ConvertSignalsToArray(ByVal anSig() As Integer, ByVal anRec() As Short, ByVal nNumSig As Integer, ByVal nNumRec As Integer) As Integer()
        '-------------------------------------------------------------------------------
        'Convert sig/rec arrays (lean & mean) to full array
        '-------------------------------------------------------------------------------
        Dim sNATFilter As String = String.Empty, anSigFull() As Integer
        Dim nRec As Integer, nSig As Integer
        
        ' When FilterNativeException accepts an exception, the error is logged with the sNATFilter
        ' text and execution falls out of the function, so it returns its type's default, here
        ' Nothing.
        Try
            ReDim anSigFull(nNumRec - 1)
            For nSig = 0 To nNumSig - 1
                nRec = anRec(nSig)
                ' If two pairs name the same record, the later pair overwrites the earlier one
                ' instead of being combined.
                anSigFull(nRec) = anSig(nSig)
            Next
            
            Return anSigFull
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Same expansion as the Integer overload, but it takes enuSignals values and Integer record
    ''' numbers and stores each signal as its Integer value.
    ''' </summary>
    Public Function ConvertSignalsToArray(ByVal anSig() As enuSignals, ByVal anRec() As Integer, ByVal nNumSig As Integer, ByVal nNumRec As Integer) As Integer()
        '-------------------------------------------------------------------------------
        'Convert sig/rec arrays (lean & mean) to full array
        '-------------------------------------------------------------------------------
        Dim sNATFilter As String = String.Empty, anSigFull() As Integer
        Dim nRec As Integer, nSig As Integer
        
        Try
            ReDim anSigFull(nNumRec - 1)
            For nSig = 0 To nNumSig - 1
                nRec = anRec(nSig)
                anSigFull(nRec) = CInt(anSig(nSig))
            Next
            
            Return anSigFull
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Compacts lean pairs in place: an entry whose record is greater than the last kept record
    ''' starts a new pair, and any other entry is OR-ed into the last kept pair. This assumes
    ''' anRecSrc ascends. Example: records {3, 3, 5} with signals {1, &amp;H200, 2} give anSig
    ''' {&amp;H201, 2}, anRec {3, 5}, and nNumSig 2.
    ''' </summary>
    Public Sub ConvertSignalsToArray(ByVal anSigSrc() As enuSignals, ByVal anRecSrc() As Integer, ByRef nNumSig As Integer, ByRef anSig() As Integer, ByRef anRec() As Short)
        '-------------------------------------------------------------------------------
        'Convert sig/rec arrays (full) to lean & mean arrays
        '-------------------------------------------------------------------------------
        Dim sNATFilter As String = String.Empty, nSig As Integer, nRec As Integer, nSigSrc As Integer
        
        Try
            ' Both outputs are sized to the input count and are not trimmed afterwards, so only
            ' the first nNumSig entries on return are meaningful.
            ReDim anSig(nNumSig - 1)
            ReDim anRec(nNumSig - 1)
            ' Starting at -1 makes the first entry with a non-negative record open a new pair.
            nRec = -1
            nSig = 0
            For nSigSrc = 0 To nNumSig - 1
                If anRecSrc(nSigSrc) > nRec Then
                    nRec = anRecSrc(nSigSrc)
                    anSig(nSig) = CInt(anSigSrc(nSigSrc))
                    ' CShort raises an OverflowException for record numbers above 32767.
                    anRec(nSig) = CShort(anRecSrc(nSigSrc))
                    nSig += 1
                Else
                    anSig(nSig - 1) = (anSig(nSig - 1) Or CInt(anSigSrc(nSigSrc)))
                End If
            Next
            ' nNumSig is ByRef: on entry it is the input count, and on return it is the number of
            ' compacted pairs.
            nNumSig = nSig
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Sub
    ''' <summary>
    ''' Collects the nonzero entries of a dense array into lean pairs and returns their count.
    ''' Example: {0, 5, 0, &amp;H200} gives anSig {5, &amp;H200}, anRec {1, 3}, and a return value
    ''' of 2.
    ''' </summary>
    Public Function ConvertArrayToSignals(ByVal anSigSrc() As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anRec() As Short) As Integer
        '-------------------------------------------------------------------------------
        'Convert full signals array to lean & mean sig/rec arrays
        '-------------------------------------------------------------------------------
        Dim sNATFilter As String = String.Empty, nRec As Integer, nNumSig As Integer
        
        Try
            ' The arrays start at full size because the number of nonzero entries is unknown until
            ' the loop ends; they are trimmed afterwards.
            ReDim anSig(nNumRec - 1)
            ReDim anRec(nNumRec - 1)
            nNumSig = 0
            For nRec = 0 To nNumRec - 1
                ' CBool treats any nonzero value as a signal, so every field counts, including
                ' exit and order bits.
                If CBool(anSigSrc(nRec)) Then
                    anSig(nNumSig) = anSigSrc(nRec)
                    ' Records above 32767 overflow the Short conversion and raise an exception.
                    anRec(nNumSig) = CShort(nRec)
                    nNumSig += 1
                End If
            Next
            ' ReDim Preserve with an upper bound of -1 would leave empty arrays, so an empty
            ' result is reported as Nothing in both outputs instead.
            If (nNumSig > 0) Then
                ReDim Preserve anSig(nNumSig - 1)
                ReDim Preserve anRec(nNumSig - 1)
            Else
                anSig = Nothing
                anRec = Nothing
            End If
            Return nNumSig
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Direction from the plain, X and pending bits together. Long bits are tested first, so
    ''' &amp;H201 and a value carrying both long and short bits both give enuLong; a value with no
    ''' direction bits gives enuNone.
    ''' </summary>
    Public Function SigSign(ByVal nSig As Integer) As enuSigSign
        Dim sNATFilter As String = String.Empty
        
        Try
            '---- Used to extract X/Enter signal id
            If CBool(nSig And (SIG_LONG Or SIG_XLONG Or SIG_PENDING_LONG)) Then
                Return enuSigSign.enuLong
            ElseIf CBool(nSig And (SIG_SHORT Or SIG_XSHORT Or SIG_PENDING_SHORT)) Then
                Return enuSigSign.enuShort
            Else
                Return enuSigSign.enuNone
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Turns an X flag into the matching plain flag in place and returns True when it did;
    ''' otherwise nSig is unchanged and the default False is returned. Example: &amp;H200 becomes
    ''' &amp;H1. With both X bits set, XLONG wins: &amp;H600 becomes &amp;H401.
    ''' </summary>
    Public Function MakeFullSignal(ByRef nSig As Integer) As Boolean
        Dim sNATFilter As String = String.Empty
        
        Try
            If (nSig <> 0) Then
                If CBool(nSig And SIG_XLONG) Then
                    nSig = (nSig And Not SIG_XLONG) Or SIG_LONG
                    Return True
                ElseIf CBool(nSig And SIG_XSHORT) Then
                    nSig = (nSig And Not SIG_XSHORT) Or SIG_SHORT
                    Return True
                End If
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Like SigSign but ignores the X bits, so &amp;H200 alone gives enuNone here while SigSign
    ''' gives enuLong.
    ''' </summary>
    Public Function PureSigSign(ByVal nSig As Integer) As enuSigSign
        Dim sNATFilter As String = String.Empty
        
        Try
            '---- Used to extract X/Enter signal id
            If CBool(nSig And (SIG_LONG Or SIG_PENDING_LONG)) Then
                Return enuSigSign.enuLong
            ElseIf CBool(nSig And (SIG_SHORT Or SIG_PENDING_SHORT)) Then
                Return enuSigSign.enuShort
            Else
                Return enuSigSign.enuNone
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Direction from the order enter bits only; enter long is tested first, and exit orders give
    ''' enuNone.
    ''' </summary>
    Public Function OrderSign(ByVal nSig As Integer) As enuSigSign
        Dim sNATFilter As String = String.Empty
        
        Try
            '---- Used to extract order enter signal id
            If CBool(nSig And SIG_ORDER_ENTER_LONG) Then
                Return enuSigSign.enuLong
            ElseIf CBool(nSig And SIG_ORDER_ENTER_SHORT) Then
                Return enuSigSign.enuShort
            Else
                Return enuSigSign.enuNone
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Collapses a value to one flag in the priority LONG, XLONG, SHORT, XSHORT, returned as
    ''' enuSignals; for example &amp;H401 gives SIG_LONG. A value with none of these four bits gives
    ''' 0.
    ''' </summary>
    Public Function SignalEnum(ByVal nSig As Integer) As enuSignals
        'Get the signal id
        Dim sNATFilter As String = String.Empty
        
        Try
            '---- Used to extract X/Enter signal id
            If CBool(nSig And SIG_LONG) Then
                SignalEnum = CType(SIG_LONG, enuSignals)
            ElseIf CBool(nSig And SIG_XLONG) Then
                SignalEnum = CType(SIG_XLONG, enuSignals)
            ElseIf CBool(nSig And SIG_SHORT) Then
                SignalEnum = CType(SIG_SHORT, enuSignals)
            ElseIf CBool(nSig And SIG_XSHORT) Then
                SignalEnum = CType(SIG_XSHORT, enuSignals)
            Else
                SignalEnum = CType(0, enuSignals)
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Maps an enter-long order to SIG_LONG and an enter-short order to SIG_SHORT, so order bits
    ''' can be read with the same enuSignals values as plain signals.
    ''' </summary>
    Public Function OrderSignal(ByVal nSig As Integer) As enuSignals
        'Get the signal id
        Dim sNATFilter As String = String.Empty
        
        Try
            '---- Used to extract X/Enter signal id
            If CBool(nSig And SIG_ORDER_ENTER_LONG) Then
                OrderSignal = CType(SIG_LONG, enuSignals)
            ElseIf CBool(nSig And SIG_ORDER_ENTER_SHORT) Then
                OrderSignal = CType(SIG_SHORT, enuSignals)
            Else
                OrderSignal = CType(0, enuSignals)
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Walks backward from nEndRec and returns the record of the nearest plain or X signal, or -1.
    ''' nEndRec must be a valid index into anSig.
    ''' </summary>
    Public Function GetSignalRecord(ByVal nEndRec As Integer, ByVal anSig() As Integer, ByVal nTolerance As Integer, ByVal bStopOnExit As Boolean) As Integer
        'Gets the next open - search record, by default, to the end of the array
        Dim sNATFilter As String = String.Empty, nRec As Integer, nStartRec As Integer
        
        Try
            ' The window covers nTolerance+1 records and is clipped at 0. Example: nEndRec 10 and
            ' nTolerance 3 check records 10, 9, 8 and 7.
            nStartRec = nEndRec - nTolerance
            If nStartRec < 0 Then nStartRec = 0
            For nRec = nEndRec To nStartRec Step -1
                If CBool(anSig(nRec) And (SIG_SIG_MASK Or SIG_XSIG_MASK)) Then
                    Return nRec
                ElseIf bStopOnExit Then
                    If CBool(anSig(nRec) And SIG_EXIT_MASK) Then
                        Exit For
                    End If
                End If
            Next nRec
            Return -1
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Same backward scan as GetSignalRecord, but returns the whole signal value it finds, or 0
    ''' when the window holds none or an exit stops the search.
    ''' </summary>
    Public Function GetSignal(ByVal nRec As Integer, ByVal anSig() As Integer, ByVal nTolerance As Integer, ByVal bStopOnExit As Boolean) As Integer
        '-------------------------------------------------------------------------------
        'Gets the previous open-search signal, if any.  Tolerance limits the number
        'of records to look back. 08/26/2002 (initial)
        '-------------------------------------------------------------------------------
        Dim sNATFilter As String = String.Empty, nRecStop As Integer, nStartRec As Integer
        
        Try
            nStartRec = nRec - nTolerance
            If nStartRec < 0 Then nStartRec = 0
            
            For nRecStop = nRec To nStartRec Step -1
                If CBool(anSig(nRecStop) And (SIG_SIG_MASK Or SIG_XSIG_MASK)) Then
                    Return anSig(nRecStop)
                ElseIf bStopOnExit Then
                    If CBool(anSig(nRecStop) And SIG_EXIT_MASK) Then
                        Exit For
                    End If
                End If
            Next nRecStop
            
            Return 0
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Recursive binary search over anValues(nStart to nEnd), which must be sorted ascending. It
    ''' returns the index of an equal value; a duplicate value may be found at any of its positions.
    ''' </summary>
    Public Function BinarySearchShort(ByVal anValues() As Integer, ByVal nValue As Integer, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal bDefaultHigh As Boolean) As Integer
        'Binary search the array and returns the element equal to or
        'higher/lower than the specified value
        Dim sNATFilter As String = String.Empty, nHalf As Integer
        
        Try
            ' The range is empty, so nStart now points at the first element greater than nValue.
            ' With bDefaultHigh it returns that element, or -1 if it is past the end; otherwise it
            ' returns nStart-1, the last element lower than nValue, which is -1 when every element
            ' is greater.
            If nEnd < nStart Then
                If bDefaultHigh Then
                    If nStart > (anValues.Length - 1) Then Return -1
                    Return nStart
                Else
                    Return nStart - 1
                End If
            End If
            
            ' CInt rounds a half to the even integer, so the midpoint stays within nStart to nEnd.
            ' Example: searching 25 in {10,20,30,40} takes midpoints 2, 0 and 1, ends with nStart
            ' 2, and returns 2 when bDefaultHigh is set and 1 otherwise.
            nHalf = CInt((nEnd + nStart) / 2)
            
            If nValue < anValues(nHalf) Then
                Return BinarySearchShort(anValues, nValue, nStart, nHalf - 1, bDefaultHigh)
            ElseIf nValue > anValues(nHalf) Then
                Return BinarySearchShort(anValues, nValue, nHalf + 1, nEnd, bDefaultHigh)
            End If
            
            Return nHalf
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns the display text for the exit code in lSig, passed through TL; a zero field gives an
    ''' empty string.
    ''' </summary>
    Public Function SigExitName(ByVal lSig As Long) As String
        Dim sNATFilter As String = String.Empty

        Try
            ' The field is compared as a whole code, so cloaked values &HA0 and &HB0 reach Case
            ' Else.
            Select Case (lSig And SIG_EXIT_MASK)
                Case 0: Return ""
                Case SIG_EXIT_REVERSING: Return TL("Reversing Signal")
                Case SIG_EXIT_SYSTEMDEFINED: Return TL("System-Defined")
                Case SIG_EXIT_FIXEDLOSS: Return TL("Fixed Loss")
                Case SIG_EXIT_LOSSPIVOT: Return TL("Pivot Fixed Loss")
                Case SIG_EXIT_INACTIVITY: Return TL("Inactivity")
                Case SIG_EXIT_FIXEDPROFIT: Return TL("Fixed Profit")
                Case SIG_EXIT_PROFITPIVOT: Return TL("Pivot Profit")
                Case SIG_EXIT_PROFITTRAIL: Return TL("Trailing Profit")
                Case SIG_EXIT_BREAKEVEN: Return TL("Breakeven")
                Case SIG_EXIT_TRAILPIVOT: Return TL("Trailing Pivot")
                Case SIG_EXIT_NEXTPIVOT: Return TL("Next Pivot Point")
                Case SIG_EXIT_MOVAVGXOVER: Return TL("MA Crossover")
                Case SIG_EXIT_2MOVAVGXOVER: Return TL("2MA Crossover")
                Case SIG_EXIT_USERDEFINED: Return TL("User Defined")
                Case SIG_EXIT_EIGHTS: Return TL("Rule of Eights")
                Case SIG_EXIT_NBAR: Return TL("N-Bars")
                Case SIG_EXIT_TIMEBOUNDARY: Return TL("Time Boundary")
                Case SIG_EXIT_TRADEPLAN: Return TL("Broker")
                Case SIG_EXIT_GENERATED: Return TL("Generated")
                Case SIG_EXIT_ENDOFDATA: Return TL("In Trade")
                ' The fallback prints the whole signal in decimal, not just the masked field.
                Case Else: Return TL("EXIT-" & lSig)
            End Select
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' The cancelled bit is tested first, so a cancelled order reads "Cancelled" whatever its
    ''' direction bits are.
    ''' </summary>
    Public Function SigOrderName(ByVal lSig As Long) As String
        Dim sNATFilter As String = String.Empty

        Try
            If CBool(lSig And SIG_ORDER_CANCELED) Then Return TL("Cancelled")
            Select Case (lSig And SIG_ORDER_MASK)
                Case 0:                     Return "N/A"
                Case SIG_ORDER_ENTER_LONG:  Return TL("Enter Long")
                Case SIG_ORDER_ENTER_SHORT: Return TL("Enter Short")
                Case SIG_ORDER_EXIT_LONG:   Return TL("Exit Long")
                Case SIG_ORDER_EXIT_SHORT:  Return TL("Exit Short")
                ' Combinations such as enter long plus exit short (&H50000) match no single case
                ' and print as Unknown with the whole value.
                Case Else:                  Return TL("Unknown:" & lSig)
            End Select
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Names the order type code from bits &amp;HF000000; a zero field gives the literal "N/A",
    ''' which does not go through TL.
    ''' </summary>
    Public Function SigOrderTypeName(ByVal lSig As Long) As String
        Dim sNATFilter As String = String.Empty

        Try
            Select Case (lSig And SIG_ORDER_TYPE_MASK)
                Case 0:                         Return "N/A"
                Case SIG_ORDER_STOPMARKET:      Return TL("Stop Market")
                Case SIG_ORDER_STOPLIMIT:       Return TL("Stop Limit")
                Case SIG_ORDER_MARKETONCLOSE:   Return TL("Market Close")
                Case SIG_ORDER_MARKETONOPEN:    Return TL("Market Open")
                Case SIG_ORDER_MARKETRANGE:     Return TL("Market Range")
                Case SIG_ORDER_LIMITRANGE:      Return TL("Limit Range")
                Case SIG_ORDER_TRADEPLAN:       Return TL("Trade Plan")
                Case SIG_ORDER_ENDOFDATA:       Return TL("End-of-data")
                Case Else:                      Return TL("Unknown:" & lSig)
            End Select
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Writes a header line and then one "name=value" line per parameter to
    ''' System.Diagnostics.Trace; nNumParams must not exceed the length of either array.
    ''' </summary>
    Public Sub TraceParams(ByVal sSystem As String, ByVal nNumParams As Integer, ByVal asNames() As String, ByVal afValues() As Single)
        Dim sNATFilter As String = String.Empty
        
        Dim nParamNum As Integer
        Try
            System.Diagnostics.Trace.WriteLine(sSystem & " parameters:")
            For nParamNum = 0 To nNumParams - 1
                System.Diagnostics.Trace.WriteLine(asNames(nParamNum) & "=" & afValues(nParamNum))
            Next nParamNum
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a header with name, symbol, periodicity/compression as integers, and the signal count
    ''' from oSignals.
    ''' </summary>
    Public Sub TraceSignals(ByVal sSymbol As String, ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal adDate() As Date, ByVal oSignals As CSignalsExBase)
        Dim nSigNum As Integer
        
        Dim eArraySignal() As enuSignals
        Dim anArrayRecord() As Integer, sNATFilter As String = String.Empty
        
        Try
            System.Diagnostics.Trace.WriteLine(sName & ";" & sSymbol & " " & CInt(nPeriodicity) & "/" & CInt(nCompression) & "; NumSignals=" & oSignals.NumberOfSignals)
            
            '---- Get relative signals
            eArraySignal = oSignals.ArrSignals
            anArrayRecord = oSignals.ArrRecordNumbers
            For nSigNum = 0 To oSignals.NumberOfSignals - 1
            Next nSigNum
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Sub
    ''' <summary>
    ''' Writes vote-line and per-track signal summaries to Trace. The DirectCast calls require
    ''' oSignals to also be a CVoteLineBase; otherwise they raise InvalidCastException.
    ''' </summary>
    Public Sub TraceSignals(ByVal oSignals As CVotingSignalsBase, ByVal bVote As Boolean, ByVal bTracks As Boolean, ByVal bPassedOnly As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal adDate() As Date)
        Dim sNATFilter As String = String.Empty
        
        '---- Get relative signals
        Dim anRec() As Short = Nothing
        Dim anSig() As Short = Nothing
        Dim anRecVote() As Integer = Nothing
        Dim anSigVote() As Integer = Nothing
        Dim sName As String = Nothing
        Dim bEA As Boolean, bPassed As Boolean
        Dim nSignalVote As Integer, nSignal As Integer, nTrack As Integer
        Dim oStatsVote As TSTATS
        Dim oStatsTrack As TypeSysStats
        
        Try
            ' With neither output requested, no header is written at all.
            If (bVote = False) And (bTracks = False) Then Exit Sub
            System.Diagnostics.Trace.WriteLine("SIGNALS for: " & DirectCast(oSignals, CVoteLineBase).Symbol & " " & CInt(nPeriodicity) & "/" & CInt(nCompression) & _
                                                ", StartRec=" & nStartRec & ", NumRec=" & nNumRec)
            If bVote Then
                ' VotedStatistics fills oStatsVote, whose btnl, btns and btapr fields go into the
                ' vote-line summary.
                Call DirectCast(oSignals, CVoteLineBase).VotedStatistics(nPeriodicity, nCompression, oStatsVote)
                nSignalVote = DirectCast(oSignals, CVoteLineBase).VotedSignals(nPeriodicity, nCompression, anRecVote, anSigVote, anRec, anSig)
                System.Diagnostics.Trace.WriteLine("Vote line - " & nSignalVote & " signals, BTNL=" & oStatsVote.btnl & ", BTNS=" & oStatsVote.btns & ", BTAPR=" & oStatsVote.btapr)
                For nSignal = 0 To nSignalVote - 1
                Next nSignal
            End If
            
            If bTracks Then
                ' Each track is fetched through TrackSignals, which fills sName, bEA and bPassed;
                ' these decide the filter below and supply the line's label.
                For nTrack = 0 To oSignals.NumTracks(nPeriodicity, nCompression) - 1
                    nSignalVote = oSignals.TrackSignals(nPeriodicity, nCompression, nTrack, sName, bEA, bPassed, CType(0, enuPeriodicity), 0S, anRecVote, anSigVote, 0)
                    ' With bPassedOnly set, only tracks that passed or have bEA set are written.
                    If (bPassedOnly = False) Or bPassed Or bEA Then
                        Call oSignals.TrackStatistics(nPeriodicity, nCompression, nTrack, oStatsTrack)
                        System.Diagnostics.Trace.WriteLine(sName & " - " & nSignalVote & " signals, BTNL=" & oStatsTrack.nl & ", BTNS=" & oStatsTrack.ns & ", BTAPR=" & oStatsTrack.fAPR)
                        For nSignal = 0 To nSignalVote - 1
                        Next nSignal
                    End If
                Next nTrack
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the set fields as comma-separated names, keeping a trailing comma. Example: &amp;H201
    ''' gives "LONG,XLONG,". The literal masks equal SIG_LONG, SIG_SHORT, SIG_XLONG, SIG_XSHORT and
    ''' SIG_EXIT_MASK.
    ''' </summary>
    Public Function SigMaskToString(ByVal nSig As Integer) As String
        Dim sNATFilter As String = String.Empty
        Dim sName As String

        Try
            sName = ""
            If CBool(nSig And &H1) Then
                sName = sName & "LONG,"
            End If
            If CBool(nSig And &H2) Then
                sName = sName & "SHORT,"
            End If
            If CBool(nSig And &H200) Then
                sName = sName & "XLONG,"
            End If
            If CBool(nSig And &H400) Then
                sName = sName & "XSHORT,"
            End If
            If CBool(nSig And &H1F0) Then
                sName = sName & "EXIT: " & SigExitName(nSig) & ","
            End If
            ' &HF0F0000 is SIG_ORDER_TYPE_MASK Or SIG_ORDER_MASK, so a value whose only order bit
            ' is the cancelled flag adds no ORDER entry.
            If CBool(nSig And &HF0F0000) Then
                sName = sName & "ORDER: " & SigOrderName(nSig) & ";" & SigOrderTypeName(nSig) & ","
            End If
            ' A value with none of the tested bits set, including zero, gives "N/A".
            If sName.Length = 0 Then sName = "N/A"
            Return sName
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Recovers the unsigned 16-bit pattern of a Short signal; SIG_ORDER_ENTER_LONG is &amp;H10000
    ''' and is used here only as that offset.
    ''' </summary>
    Public Function SignalShortToLong(ByVal nSig As Short) As Integer
        Dim sNATFilter As String = String.Empty, nSignal As Integer
        
        Try
            nSignal = nSig

            ' Example: &H8002S is -32766, and -32766 + 65536 = 32770, which is &H8002 (trading
            ' short plus short).
            If (nSignal < 0) Then
                Return SIG_ORDER_ENTER_LONG + nSignal
            Else
                Return nSignal
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Inverse of SignalShortToLong for 16-bit patterns. Example: 32770 (&amp;H8002) - 65536 =
    ''' -32766.
    ''' </summary>
    Public Function SignalLongToShort(ByVal lSig As Integer) As Short
        Dim sNATFilter As String = String.Empty
        
        Try
            ' Values above &HFFFF stay above 32767 after the subtraction, and values below -32768
            ' are out of range too, so CShort raises an OverflowException for them.
            If (lSig > 32767) Then
                '---- Convert to signed 16 bit signal
                SignalLongToShort = CShort(lSig - SIG_ORDER_ENTER_LONG)
            Else
                SignalLongToShort = CShort(lSig)
            End If
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Builds a space-separated debug name from a 16-bit signal: flag names first, then any cloaked
    ''' marker, then the exit code name.
    ''' </summary>
    Public Function SigName(ByVal nSig As Short) As String
        Dim sNATFilter As String = String.Empty
        Dim sName As String, lSig As Integer
        
        Try
            sName = ""
            ' Widening first keeps bit &H8000 as a positive bit, so the trading-short test below
            ' works on negative Shorts.
            lSig = SignalShortToLong(nSig)
            
            If CBool(lSig And &H1) Then
                sName = sName & "LONG "
            End If
            If CBool(lSig And &H2) Then
                sName = sName & "SHORT "
            End If
            If CBool(lSig And &H4) Then
                sName = sName & "RESET "
            End If
            If CBool(lSig And &H8) Then
                sName = sName & "ENTER "
            End If
            ' TL and TS here are the trading long (&H4000) and trading short (&H8000) bits.
            If CBool(lSig And &H4000) Then
                sName = sName & "TL "
            End If
            If CBool(lSig And &H8000) Then
                sName = sName & "TS "
            End If
            If CBool(lSig And &H200) Then
                sName = sName & "XL "
            End If
            If CBool(lSig And &H400) Then
                sName = sName & "XS "
            End If
            ' A cloaked code also falls to Case Else below, so &HA0 prints as "CLOAKED-LONG
            ' EXIT-160 ".
            If (lSig And SIG_EXIT_MASK) = SIG_CLOAKED_SHORT Then
                sName = sName & "CLOAKED-SHORT "
            ElseIf (lSig And SIG_EXIT_MASK) = SIG_CLOAKED_LONG Then
                sName = sName & "CLOAKED-LONG "
            End If
            ' From here lSig holds only the exit field, so the Select compares whole codes.
            lSig = lSig And &H1F0
            Select Case lSig
            Case 0
            Case SIG_EXIT_REVERSING
                sName = sName & "EXIT-REVERSING "
            Case SIG_EXIT_SYSTEMDEFINED
                sName = sName & "EXIT-SYSTEMDEFINED "
            Case SIG_EXIT_FIXEDLOSS
                sName = sName & "EXIT-FIXEDLOSS "
            Case SIG_EXIT_LOSSPIVOT
                sName = sName & "EXIT-LOSSPIVOT "
            Case SIG_EXIT_INACTIVITY
                sName = sName & "EXIT-INACTIVITY "
            Case SIG_EXIT_FIXEDPROFIT
                sName = sName & "EXIT-FIXEDPROVIT "
            Case SIG_EXIT_PROFITPIVOT
                sName = sName & "EXIT-PROFITPIVOT "
            Case SIG_EXIT_PROFITTRAIL
                sName = sName & "EXIT-PROFTTRAIL "
            Case SIG_EXIT_BREAKEVEN
                sName = sName & "EXIT-BREAKEVEN "
            Case SIG_EXIT_TRAILPIVOT
                sName = sName & "EXIT-TRAILPIVOT "
            Case SIG_EXIT_NEXTPIVOT
                sName = sName & "EXIT-NEXTPIVOT "
            Case SIG_EXIT_MOVAVGXOVER
                sName = sName & "EXIT-MOVAVGXOVER "
            Case SIG_EXIT_2MOVAVGXOVER
                sName = sName & "EXIT-2MOVAVGXOVER "
            Case SIG_EXIT_USERDEFINED
                sName = sName & "EXIT-USERDEFINED "
            Case SIG_EXIT_EIGHTS
                sName = sName & "EXIT-EIGHTS "
            Case SIG_EXIT_ENDOFDATA
                sName = sName & "EXIT-ENDOFDATA "
            ' Codes with no case here print as their decimal field value; for example N-bars
            ' (&H150) gives "EXIT-336 ".
            Case Else
                sName = sName & "EXIT-" & lSig & " "
            End Select
            
            SigName = sName
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Collapses a 16-bit signal to one negative ID_ code. The order of checks sets precedence:
    ''' &amp;H8002S has both the short and trading-short bits and gives ID_SHORT.
    ''' </summary>
    Public Function MaskSignal(ByVal nSig As Short) As Short
        'Masks off combinations to return a high-level signal id
        '====================================================
        Dim sNATFilter As String = String.Empty, nMaskedSignal As Short, bXSigLong As Boolean, bXSigShort As Boolean
        
        Try
            nMaskedSignal = ID_NOSIG
                        
            '---- View original signals
            If nSig = SIG_NONETRIGGERED Then
                nMaskedSignal = ID_DASH
            ElseIf CBool(nSig And SIG_LONG) Then
                nMaskedSignal = ID_LONG
            ElseIf CBool(nSig And SIG_SHORT) Then
                nMaskedSignal = ID_SHORT
            ElseIf CBool(nSig And SIG_TRADING_LONG) Then

                nMaskedSignal = ID_IN_LONG
            ElseIf CBool(nSig And SIG_TRADING_SHORT) Then

                nMaskedSignal = ID_IN_SHORT
            Else
                ' Cloaked exit codes count as X signals, so &HA0 alone gives ID_XLONG.
                bXSigLong = ((nSig And SIG_EXIT_MASK) = SIG_CLOAKED_LONG)
                bXSigShort = ((nSig And SIG_EXIT_MASK) = SIG_CLOAKED_SHORT)
                
                '-----Exit-long is a super set of xlong so check for this (CSbranch)
                If CBool(nSig And SIG_XLONG) Or bXSigLong Then
                    nMaskedSignal = ID_XLONG
                ElseIf CBool(nSig And SIG_XSHORT) Or bXSigShort Then
                    nMaskedSignal = ID_XSHORT
                ElseIf ((nSig And SIG_EXIT_MASK) <> 0) And ((nSig And SIG_EXIT_MASK) <> SIG_EXIT_ENDOFDATA) Then
                    nMaskedSignal = ID_EXIT
                End If
            End If
            
            Return nMaskedSignal
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Integer variant of MaskSignal that also reads pending and order-enter bits. Pending bits are
    ''' tested before the plain entries, and an entry counts only when the exit field is empty.
    ''' </summary>
    Public Function MaskSignal(ByVal nSig As Integer, ByVal nDaysInSig As Integer) As Integer
        'Masks off combinations to return a high-level signal id
        '====================================================
        Dim sNATFilter As String = String.Empty, nMaskedSignal As Integer
        
        Try
            nMaskedSignal = ID_NOSIG
                        
            '---- View original signals
            If nSig = SIG_NONETRIGGERED Then
                nMaskedSignal = ID_DASH
            '---- Pending bar signal (for vsDrawPendingSignals)
            
            ElseIf CBool(nSig And SIG_PENDING_LONG) Then
                nMaskedSignal = ID_ENTER_LONG
            ElseIf CBool(nSig And SIG_PENDING_SHORT) Then
                nMaskedSignal = ID_ENTER_SHORT

            ElseIf (CBool(nSig And SIG_LONG) Or CBool(nSig And SIG_ORDER_ENTER_LONG)) And ((nSig And SIG_EXIT_MASK) = 0) Then
                '-----20070417: Take out "entry on bar exit" clause
                nMaskedSignal = ID_LONG
            
            ElseIf (CBool(nSig And SIG_SHORT) Or CBool(nSig And SIG_ORDER_ENTER_SHORT)) And ((nSig And SIG_EXIT_MASK) = 0) Then
                '-----20070417: Take out "entry on bar exit" clause
                nMaskedSignal = ID_SHORT

            ElseIf CBool(nSig And SIG_TRADING_LONG) Then

                nMaskedSignal = ID_IN_LONG
            ElseIf CBool(nSig And SIG_TRADING_SHORT) Then

                nMaskedSignal = ID_IN_SHORT
            ElseIf CBool(nSig And SIG_XLONG) Then
                nMaskedSignal = ID_XLONG
            ElseIf CBool(nSig And SIG_XSHORT) Then
                nMaskedSignal = ID_XSHORT
            ElseIf ((nSig And SIG_EXIT_MASK) <> 0) And ((nSig And SIG_EXIT_MASK) <> SIG_EXIT_ENDOFDATA) Then
                nMaskedSignal = ID_EXIT
            End If

            Return nMaskedSignal
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Turns a packed value into the enuSignals value used for drawing. Only the last bar with
    ''' order bits gets special handling; every other value goes through SignalEnum.
    ''' </summary>
    Public Function ConvertSignalToSignalEnum(ByVal lSignal As Integer, ByVal bLastbar As Boolean) As enuSignals
        '===========================================================
        'Convert the signal value into a SignalId value
        '===========================================================
        Dim sNATFilter As String = String.Empty, nSigType As Integer, eSignal As enuSignals

        Try
            ' On the last bar, an order field with bits set decides between a pending entry, a
            ' plain entry and a pending exit.
            If bLastbar Then
                '---- Pending bar signal (for vsDrawPendingSignals)
                If CBool(lSignal And SIG_ORDER_MASK) Then
                    '---- The pending bar signal is a pending entry or exit (not current bar)
                    nSigType = GetThePendingSignalType(lSignal)
                    ' Nonzero means a pending bit is set, or a plain direction bit is set without
                    ' the matching enter order. Example: &H11000 (pending long plus enter long)
                    ' gives SIG_PENDING_LONG. If neither enter bit is set alone, eSignal stays 0.
                    If nSigType <> 0 Then
                        '---- Pending Entry signal
                        If (lSignal And SIG_ORDER_ENTER_MASK) = SIG_ORDER_ENTER_LONG Then
                            eSignal = CType(SIG_PENDING_LONG, enuSignals)
                        ElseIf (lSignal And SIG_ORDER_ENTER_MASK) = SIG_ORDER_ENTER_SHORT Then
                            eSignal = CType(SIG_PENDING_SHORT, enuSignals)
                        End If
                    Else '---- Pending Exit signal must be the last bar
                        If (lSignal And SIG_ORDER_ENTER_MASK) = SIG_ORDER_ENTER_LONG Then
                            eSignal = CType(SIG_LONG, enuSignals)
                        ElseIf (lSignal And SIG_ORDER_ENTER_MASK) = SIG_ORDER_ENTER_SHORT Then
                            eSignal = CType(SIG_SHORT, enuSignals)
                        Else
                            ' An end-of-data order type is decoded from the plain and X bits; any
                            ' other order type marks a pending exit.
                            Select Case (lSignal And SIG_ORDER_TYPE_MASK)
                                Case SIG_ORDER_ENDOFDATA: eSignal = SignalEnum(lSignal)
                                Case Else: eSignal = CType(SIG_PENDING_EXIT, enuSignals)
                            End Select
                        End If
                    End If
                Else
                    eSignal = SignalEnum(lSignal)
                End If
            Else
                '---- Historical Signals
                eSignal = SignalEnum(lSignal)
            End If
            Return eSignal
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 for a pending-long or unordered long signal, -1 for the short equivalents, and 0
    ''' otherwise; long is tested first.
    ''' </summary>
    Public Function GetThePendingSignalType(ByVal lSig As Integer) As Integer
        '====================================================
        'This masks off the pending signal from the given (lSignal0)
        'signal.  06/17/2001.
        '====================================================
        Dim sNATFilter As String = String.Empty
        
        Try
            '---- View original signals
            If CBool(lSig And SIG_PENDING_LONG) Or CBool(lSig And SIG_LONG) And ((lSig And SIG_ORDER_ENTER_LONG) = 0) Then
                Return 1
            ElseIf CBool(lSig And SIG_PENDING_SHORT) Or CBool(lSig And SIG_SHORT) And ((lSig And SIG_ORDER_ENTER_SHORT) = 0) Then
                Return -1
            End If
            
            Return 0
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Function
    ''' <summary>
    ''' Writes each of the first nNumRec signals as "index: hex" to sPath, replacing any existing
    ''' file there.
    ''' </summary>
    Public Sub DumpSignals(ByRef anSig() As Short, ByVal nNumRec As Short, ByVal sPath As String)
        Dim oLog As Integer, nRow As Integer
        Dim sNATFilter As String = String.Empty
        
        Try
            ' FreeFile supplies an unused file number for the FileOpen, PrintLine and FileClose
            ' calls that follow.
            oLog = FreeFile()
            FileOpen(oLog, sPath, OpenMode.Output)
            For nRow = 0 To nNumRec - 1
                ' Format pads the row to three digits, and Hex of a negative Short gives its
                ' 16-bit pattern, for example "8002" for &H8002S.
                PrintLine(oLog, Format(nRow, "000") & ": " & Hex(anSig(nRow)))
            Next
            FileClose(oLog)
        Catch Er As Exception When FilterNativeException(IntPtr.Zero, sNATFilter)
            Call LogError(Er, Err.Number, Err.Description, Er.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATFilter, False)
        End Try
    End Sub

End Module
