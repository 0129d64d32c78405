' Wraps an AlbeTix.IAlert handed in at construction and exposes its fields as read-only
' properties, each tagged with Editor attributes under the "oAlert" namespace and the "Alert
' Object" category. Every getter reads the wrapped alert inside a Try whose Catch runs only when
' FilterNativeException accepts the exception, and logs it along with the native info string. A
' failure that is caught leaves the property at its type's default value. Some properties derive
' their answer rather than copy it: IsRegularAlert combines two sibling properties, TimeFrame
' formats periodicity and compression through CPeriod, and the upper/lower limit pair are opposite
' readings of one flag.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports AlbeTix
Imports OTUtility2008

Public Class AlertObject

    ''' <summary>
    ''' Passed as the last argument of every CProperty attribute in this class, together with
    ''' _CATEGORY.
    ''' </summary>
    Const _NAMESPACE As String = "oAlert"
    <CLSCompliant(False)> Public Const _CATEGORY As String = "Alert Object"

    ''' <summary>
    ''' The wrapped alert, set once by the constructor and read by every property, so it has to be
    ''' assigned before any property is read.
    ''' </summary>
    Private moAlert As AlbeTix.IAlert

    Public Sub New(ByVal oAlert As AlbeTix.IAlert)
        moAlert = oAlert
    End Sub

    <Editor.CProperty("IsTrendLineAlert", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property IsTrendLineAlert() As Boolean
        Get
            ' sNI goes into the exception filter, and its contents are appended to the logged
            ' stack trace under the native-exception header.
            Dim sNI As String = String.Empty

            Try

                IsTrendLineAlert = moAlert.Trendline

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                ' Err.Number and Err.Description come from the VB Err object, which is filled when
                ' a Catch block is entered; the final False is passed to LogError unchanged.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("IsNewSignalAlert", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property IsNewSignalAlert() As Boolean
        Get
            Dim sNI As String = String.Empty

            Try

                ' True when RTField is either the new buy/sell signal type or the
                ' support/resistance type; any other alert type gives False.
                IsNewSignalAlert = (moAlert.RTField = AlbeTix.IAlertManager.enuAlertType.enuNewBuySellSignal) OrElse (moAlert.RTField = AlbeTix.IAlertManager.enuAlertType.enuSupportResistance)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("IsRegularAlert", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property IsRegularAlert() As Boolean
        Get
            Dim sNI As String = String.Empty

            Try

                ' Uses non-short-circuit And, so both sibling getters are always evaluated. Each
                ' sibling traps its own errors and returns False, which here counts as "not that
                ' kind". Example: Trendline False and RTField the support/resistance type gives
                ' (Not False) And (Not True) = False.
                IsRegularAlert = (Not IsTrendLineAlert) And (Not IsNewSignalAlert)

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.COTLanguageFunctions(), Editor.CProperty("TimeFrame", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE)> Public ReadOnly Property TimeFrame() As String
        Get
            Dim sNI As String = String.Empty
            Dim oPeriod As OTUtility2008.CPeriod

            Try

                ' A fresh CPeriod is built on every read from the alert's periodicity and
                ' compression; if building it or reading Description fails and is caught,
                ' TimeFrame returns Nothing.
                oPeriod = New OTUtility2008.CPeriod(moAlert.Periodicity, moAlert.Compression)
                TimeFrame = oPeriod.Description

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("LimitValue", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property LimitValue() As Single
        Get
            Dim sNI As String = String.Empty

            Try

                ' A caught failure returns 0, which cannot be told apart from a real zero limit.
                LimitValue = moAlert.Limit

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("HitValue", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property HitValue() As Single
        Get
            Dim sNI As String = String.Empty

            Try

                HitValue = moAlert.RTValueHit

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("IsUpperLimit", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property IsUpperLimit() As Boolean
        Get
            Dim sNI As String = String.Empty

            Try

                ' IsUpperLimit and IsLowerLimit read the same DirectionBelow flag, so normally
                ' exactly one of them is True; both are False only when the read fails and is
                ' caught.
                IsUpperLimit = Not moAlert.DirectionBelow

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("IsLowerLimit", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property IsLowerLimit() As Boolean
        Get
            Dim sNI As String = String.Empty

            Try

                IsLowerLimit = moAlert.DirectionBelow

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("DateCreated", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property DateCreated() As Date
        Get
            Dim sNI As String = String.Empty

            Try

                ' A caught failure returns Date's default value, midnight of 1 January of year 1;
                ' DateHit behaves the same way.
                DateCreated = moAlert.DateCreated

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

    <Editor.CProperty("DateHit", "", _CATEGORY, "", "", "", Editor.CProperty.enuLongsShorts.enuBoth, _NAMESPACE), Editor.COTLanguageFunctions()> Public ReadOnly Property DateHit() As Date
        Get
            Dim sNI As String = String.Empty

            Try

                DateHit = moAlert.DateHit

            Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNI)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf + vbCrLf & "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNI, False)

            End Try

        End Get
    End Property

End Class
