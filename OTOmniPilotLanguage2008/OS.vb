' Exposes static date and clock operations as language functions. Each setter builds a new
' DateTime and passes it to CUtility.SetDate. Then, when goWalkForward is set, it calls that
' object's ReloadAllData so it works against the new date. The string overloads parse their text
' with Date.Parse and hand the result to the DateTime overload, so every change goes through the
' same pair of calls. Exceptions that modOTError.FilterNativeException accepts are logged along
' with the sTrace text instead of being rethrown.
Option Strict On
Option Explicit On

Imports System
Imports AlbeTix
Imports OTUtility2008
Imports System.Runtime.InteropServices

Public Class OS

    <CLSCompliant(False)> Public Const _CATEGORY As String = "Operating System"
    Private Const _NAMESPACE As String = "OS"

    ''' <summary>
    ''' Takes only year, month and day from dDate and keeps the current time of day. Sub-second
    ''' parts are dropped because the constructor is given whole seconds. If an exception is caught
    ''' and logged, the function falls through to its end and returns the default, False.
    ''' </summary>
    <Editor.CProperty("SetDate", "", "Operating System", "Date", "", "", _
            Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public Shared Function SetDate(ByVal dDate As System.DateTime) As Boolean
        Dim sTrace As String = String.Empty

        Try
            Dim dTime As DateTime = Now
            Dim dNewDate As DateTime = New DateTime(dDate.Year, dDate.Month, dDate.Day, dTime.Hour, dTime.Minute, dTime.Second)

            CUtility.SetDate(dNewDate)
            If IsNothing(goWalkForward) = False Then
                goWalkForward.ReloadAllData()
            End If
            Return True

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Date.Parse follows the current culture. Text it rejects makes the function return False
    ''' without anything being logged.
    ''' </summary>
    <Editor.CProperty("SetDate", "", "Operating System", "Date", "", "", _
            Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public Shared Function SetDate(ByVal sDate As String) As Boolean
        Dim sTrace As String = String.Empty

        Try
            Dim dDate As Date

            Try
                dDate = Date.Parse(sDate)
            Catch
                Return False
            End Try

            Return SetDate(dDate)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Mirrors SetDate: today's date is kept and only hour, minute and second come from dTime. For
    ''' example, a dTime of 14:05:09 on any date gives today at 14:05:09 with milliseconds zeroed.
    ''' </summary>
    <Editor.CProperty("SetTime", "", "Operating System", "Time", "", "", _
            Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public Shared Function SetTime(ByVal dTime As System.DateTime) As Boolean
        Dim sTrace As String = String.Empty

        Try
            Dim dNow As DateTime = Now
            Dim dNewDate As DateTime = New DateTime(dNow.Year, dNow.Month, dNow.Day, dTime.Hour, dTime.Minute, dTime.Second)

            CUtility.SetDate(dNewDate)
            If IsNothing(goWalkForward) = False Then
                goWalkForward.ReloadAllData()
            End If
            Return True

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Any date part in sTime is discarded, because the DateTime overload uses only its hour,
    ''' minute and second.
    ''' </summary>
    <Editor.CProperty("SetTime", "", "Operating System", "Time", "", "", _
            Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public Shared Function SetTime(ByVal sTime As String) As Boolean
        Dim sTrace As String = String.Empty

        Try
            Dim dTime As Date

            Try
                dTime = Date.Parse(sTime)
            Catch
                Return False
            End Try

            Return SetTime(dTime)

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the setters, this keeps the full current time, milliseconds included. A negative
    ''' nNumDays moves the date back, so -2 gives the same time two days earlier. A result outside
    ''' the DateTime range throws ArgumentOutOfRangeException, which reaches the filter. Being a
    ''' Sub, it returns nothing, so callers cannot tell success from a logged failure.
    ''' </summary>
    <Editor.CProperty("AdvanceDay", "", "Operating System", "NumDays", "", "", _
        Editor.CProperty.enuLongsShorts.SHORT_TYPE, _NAMESPACE), Editor.COTLanguageFunctions()> _
    Public Shared Sub AdvanceDay(ByVal nNumDays As Integer)
        Dim sTrace As String = String.Empty

        Try
            Dim dNewDate As DateTime = Now.AddDays(nNumDays)
            CUtility.SetDate(dNewDate)
            If IsNothing(goWalkForward) = False Then
                goWalkForward.ReloadAllData()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

End Class
