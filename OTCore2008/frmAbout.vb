Option Strict Off
Option Explicit On

Imports AlbeTix.modOTError
Imports OTUtility2008.modAppUtils
Imports AlbeTix.modLocalize

<ComClass("A6D7B7A7-91A9-4CC9-A941-8AD1C86CA496", "C6336354-5BBB-44FC-B491-B84DA3462C36")> Public Class frmAbout
    Inherits AlbeTix.frmBase

    Public Overloads Sub Display(ByVal nReleaseType As AlbeTix.enuReleaseType, ByVal sEdition As String, ByVal sPreReleaseLetter As String)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' set product name and release number
            Select Case nReleaseType
                ' ALPHA subtracts 3 from AppMinor, so AppMinor 5 with revision 120 reads "Release
                ' 2 Build 120".
                Case AlbeTix.enuReleaseType.ALPHARelease
                    lblProductName.Text = "OmniTrader 2008 ALPHA"
                    lblReleaseNum.Text = "Release " & CStr(AppMinor - 3) & " Build " & CStr(AppRevision)
                Case AlbeTix.enuReleaseType.BETARelease
                    lblProductName.Text = "OmniTrader 2008 BETA 3A"
                    ' BETA shows the revision twice, so AppMinor 4 with revision 120 reads
                    ' "Release 4.120 Build 120".
                    lblReleaseNum.Text = "Release " & CStr(AppMinor - 0) & "." & AppRevision() & " Build " & CStr(AppRevision())
                Case AlbeTix.enuReleaseType.AutoBuild
                    lblProductName.Text = "OmniTrader 2008"
                    ' The pre-release letter is appended directly to the minor number, so AppMinor
                    ' 5, letter "b" and revision 300 read "AUTOBUILD 5b (300)".
                    lblReleaseNum.Text = "AUTOBUILD " & AppMinor & sPreReleaseLetter & " (" & AppRevision & ")"
                Case AlbeTix.enuReleaseType.PreRelase
                    lblProductName.Text = "OmniTrader 2008"
                    lblReleaseNum.Text = "Pre-Release " & AppMinor & sPreReleaseLetter & " (" & AppRevision & ")"
                Case AlbeTix.enuReleaseType.ProductionRelease
                    lblProductName.Text = "OmniTrader 2008"
                    lblReleaseNum.Text = "Release " & AppMinor & sPreReleaseLetter & " (" & AppRevision & ")"
            End Select

            ' Product Edition
            lblEdition.Text = sEdition

            ' copyright
            lblCopyright.Text = "Copyright" & Chr(169) & " 1996-2008  Sample Trading Software Ltd." & vbCrLf & "All Rights Reserved."

            ' account info
            lblLicensedTo.Text = "This product is licensed to:" & vbCrLf & Trim(goSecurity.UserName) & vbCrLf & Trim(goSecurity.Company)
            ' Only the customer-number heading goes through TL; the other label texts are fixed
            ' English.
            lblCustNum.Text = TL("Customer Number:") & vbCrLf & CStr(goSecurity.CustomerNumber)

            ' display the form
            Me.ShowDialog()

            ' Dispose is reached only after the dialog closes normally; when an exception is
            ' caught, it is skipped.
            Me.Dispose()
        Catch ex As Exception When FilterNativeException(IntPtr.Zero, sNativeErrorInfo)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, False)
        End Try
    End Sub

    Protected Overloads Overrides Sub TranslateForm()
        Me.Text = TL("About OmniTrader")
        cmdOK.Text = TL("&OK")
    End Sub
End Class
