' Formats text for display: TL passes the format through TranslateString, expands \n and \t
' escapes, then replaces %1, %2 and so on with its arguments. Exceptions are caught only when
' FilterNativeException accepts them, and are then logged with the native details it collected.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Public Module modLocalize
	Public Function TL(ByVal sFormat As String, ByVal ParamArray asArguments() As Object) As String
        '   All strings to be translated are passed through this function
        Dim sNativeInfo As String = String.Empty

        Try
            sFormat = TranslateString(sFormat)

            sFormat = Replace(sFormat, "\n", vbCrLf, , , CompareMethod.Text)
            sFormat = Replace(sFormat, "\t", vbTab, , , CompareMethod.Text)

            Dim lIndex As Integer
            ' Runs from the last argument down so that %10 is replaced before %1. Otherwise, with
            ' ten arguments, the %1 pass would turn %10 into the first argument followed by 0.
            For lIndex = UBound(asArguments) To 0 Step -1
                If asArguments(lIndex) Is Nothing Then
                    ' A Nothing argument prints as (nothing) rather than failing on ToString.
                    sFormat = Replace(sFormat, "%" & CStr(lIndex + 1), "(nothing)", , , CompareMethod.Binary)
                Else
                    sFormat = Replace(sFormat, "%" & CStr(lIndex + 1), asArguments(lIndex).ToString(), , , CompareMethod.Binary)
                End If
            Next lIndex

            TL = sFormat

        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
	End Function

    Private Function TranslateString(ByVal sFormat As String) As String
        Return sFormat
    End Function

    Public Sub InitializeLocalization(ByVal sPath As String, ByVal sADOCNS As String)
        Dim sNativeInfo As String = String.Empty

        Try
            'its a no-op!
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Module
