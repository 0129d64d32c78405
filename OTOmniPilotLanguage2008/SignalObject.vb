' Carries one strategy's signal values for a symbol and period as a record that cannot change
' after construction. The constructor stores strategy, profile, periodicity, compression and the
' previous and current signal and adv values, and every property only reads them. Each property
' wraps its read in a filtered Try/Catch, so an exception the filter accepts is logged and the
' property returns its type's default. TimeFrame is the one derived value, turning periodicity and
' compression into a CPeriod description. Periodicity and _Periodicity expose the same field as an
' Integer and as the enum.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports AlbeTix
Imports OTUtility2008

Public Class SignalObject
    <CLSCompliant(False)>
    Public Const _CATEGORY As String = "Signal Object"
    ''' <summary>
    ''' Every Editor.CProperty attribute in this class passes this value as its last argument.
    ''' </summary>
    Private Const _NAMESPACE As String = "oSignal"

    Private msStrategy As String
    Private msProfile As String
    ''' <summary>
    ''' Periodicity and compression are kept apart and combined only when TimeFrame builds a CPeriod
    ''' from them.
    ''' </summary>
    Private mnPeriodicity As enuPeriodicity
    ''' <summary>
    ''' Stored as Integer but narrowed with CShort in TimeFrame, so only values from -32768 to 32767
    ''' convert there.
    ''' </summary>
    Private mnCompression As Integer
    ''' <summary>
    ''' The previous and current values are kept exactly as received; nothing in this class compares
    ''' them or checks their range.
    ''' </summary>
    Private mnPreviousAdv As Integer
    Private mnPreviousSignal As Integer
    Private mnCurrentSignal As Integer
    Private mnCurrentAdv As Integer

    ''' <summary>A vote of one strategy for one symbol and period, as the analyze notification gives it.</summary>
    Public Sub New(ByVal sStrategy As String, ByVal sProfile As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Integer, ByVal nPreviousSignal As Integer, ByVal nPreviousAdv As Integer, ByVal nCurrentSignal As Integer, ByVal nCurrentAdv As Integer)
        ' The parameters take the previous signal before the previous adv, while the fields
        ' declare adv first. Positional calls follow the parameter order: New(s, p, per, 5, 1, 20,
        ' -1, 30) gives PreviousSignal 1, PreviousAdv 20, CurrentSignal -1 and CurrentAdv 30.
        msStrategy = sStrategy
        msProfile = sProfile
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        mnPreviousSignal = nPreviousSignal
        mnPreviousAdv = nPreviousAdv
        mnCurrentSignal = nCurrentSignal
        mnCurrentAdv = nCurrentAdv
    End Sub

    <Editor.COTLanguageFunctions(), Editor.CProperty("Strategy", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Strategy As String
        Get
            ' The Catch runs only if FilterNativeException returns True, otherwise the exception
            ' propagates. When it does run, the getter logs and falls through, returning Nothing
            ' here and 0 in the Integer properties.
            Dim sERROR_PREFIX As String = String.Empty

            Try
                Return msStrategy
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    <Editor.COTLanguageFunctions(), Editor.CProperty("Profile", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Profile As String
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                Return msProfile
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    <Editor.COTLanguageFunctions(), Editor.CProperty("PreviousSignal", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property PreviousSignal As Integer
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                ' Returned as passed to the constructor; no property recomputes it from the
                ' current values.
                Return mnPreviousSignal
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    <Editor.COTLanguageFunctions(), Editor.CProperty("PreviousAdv", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property PreviousAdv As Integer
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                Return mnPreviousAdv
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("CurrentSignal", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property CurrentSignal As Integer
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                ' Paired with CurrentAdv the same way PreviousSignal pairs with PreviousAdv, each
                ' set once by the constructor.
                Return mnCurrentSignal
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    <Editor.COTLanguageFunctions(), Editor.CProperty("CurrentAdv", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property CurrentAdv As Integer
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                Return mnCurrentAdv
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    <Editor.COTLanguageFunctions(), Editor.CProperty("TimeFrame", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property TimeFrame As String
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                ' A new CPeriod is built on every read, with nothing cached. A compression of
                ' 40000 would raise OverflowException in CShort, and if the filter accepts it,
                ' TimeFrame returns Nothing.
                Dim oPeriod As New CPeriod(mnPeriodicity, CShort(mnCompression))
                Return oPeriod.DescriptionTL
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' CLSCompliant(False) is needed because a public name that begins with an underscore is not
    ''' CLS-compliant; unlike Periodicity, this property carries no Editor attributes and returns
    ''' the enum itself.
    ''' </summary>
    <CLSCompliant(False)>
    Public ReadOnly Property _Periodicity As enuPeriodicity
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                Return mnPeriodicity
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    <Editor.COTLanguageFunctions(), Editor.CProperty("Periodicity", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Periodicity As Integer
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                ' Returns the same field as _Periodicity, widened from the enum to its underlying
                ' Integer value.
                Return mnPeriodicity
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property
    <Editor.COTLanguageFunctions(), Editor.CProperty("Compression", "", "Signal Object", "", "", "", Editor.CProperty.enuLongsShorts._SHORT, _NAMESPACE)>
    Public ReadOnly Property Compression As Integer
        Get
            Dim sERROR_PREFIX As String = String.Empty

            Try
                ' Returns the full Integer as stored, even when it lies outside the Short range
                ' that TimeFrame can convert.
                Return mnCompression
            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sERROR_PREFIX)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sERROR_PREFIX, False)
            End Try
        End Get
    End Property

End Class
