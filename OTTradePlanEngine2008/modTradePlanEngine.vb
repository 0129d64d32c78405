' Defines the INI section and item names for trade plan settings and template display, a
' signal-plan name prefix and the language DLL path, and exposes public wrappers over modOTError's
' shared error routines. Each wrapper makes its call inside a Try whose Catch has a filter that
' calls FilterNativeException. Only when that call returns True is the exception caught. It is
' then logged through LogError, with its managed stack trace and the text held in sNativeStack
' appended under a native-stack heading. Otherwise the exception passes on to the caller.
Imports System.Runtime.InteropServices
Imports OTVBA2008
Imports AlbeTix
Imports OTUtility2008
Imports OTEditor2008
Imports OTBrokerageUI2008
Imports OTBrokerageUtility2008
Imports OTReportingEngine2008
Imports OTCore2008

Public Module modTradePlanEngine
    Friend Const INI_SECTION_TP_SETTINGS As String = "Trade Plan Settings"
    Friend Const INI_ITEM_DEFAULT_QUANTITY As String = "Default Quantity"
    Friend Const INI_ITEM_ALLOCATION As String = "Quantity Allocation"
    Friend Const INI_ITEM_USE_SIGNAL_PLAN As String = "Use Signal Plan"

    Friend Const INI_SECTION_TEMPLATES As String = "Trade Plan Templates"
    Friend Const INI_ITEM_SHOW_TEMPLATES As String = "Show Templates"
    Friend Const INI_ITEM_TEMPLATE_SHOW As String = "TemplateShow_"

    Friend Const SIGNAL_PLAN_PREFIX As String = "Signal:"

    ''' <summary>
    ''' The single entry begins with a backslash, so it can be joined to a folder path with no extra
    ''' separator.
    ''' </summary>
    Friend ReadOnly msLanguageDll() As String = {"\Dlls\OTLanguage2008.dll"}

    '------------------------------------------------------------------------
    ' Forwards and Wrappers for the shared Error Methods.
    '------------------------------------------------------------------------
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        ' Starts empty, so the logged native section is blank if the filter leaves this variable
        ' unchanged.
        Dim sNativeStack$ = String.Empty

        Try

            modOTError.InitError(sPath, sLogFileName)

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            ' Inside a Catch, Visual Basic sets the Err object from the caught exception, so
            ' Err.Number and Err.Description describe ex; the trailing False is passed unchanged
            ' to LogError.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub
    '------------------------------------------------------------------------
    Public Function ErrorOccurred() As Boolean
        Dim sNativeStack$ = String.Empty

        ' If the filter catches an exception, the return variable is never assigned, so the
        ' function returns False, the Boolean default.
        Try : ErrorOccurred = modOTError.ErrorOccurred()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function
    '------------------------------------------------------------------------
    Public Sub ResetError()
        Dim sNativeStack$ = String.Empty

        Try : modOTError.ResetError()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub
    '------------------------------------------------------------------------
    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sNativeStack$ = String.Empty

        ' An error that is caught is only logged, so the caller gets no sign that the registration
        ' failed.
        Try : modOTError.AddFilterException(sExceptionTypeName)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub
    '------------------------------------------------------------------------
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sNativeStack$ = String.Empty

        ' This overload differs only in also forwarding nErrorNr to modOTError alongside the type
        ' name.
        Try : modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub
End Module
