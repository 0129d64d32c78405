Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>Helpers the parts share: keys and mouse buttons, colours, scales, numbers, files and the results database.</summary>
Public Class CUtility

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Keyboard, mouse and windows"

    ''' <summary>The Shift/Ctrl/Alt keys held now.</summary>
    Public Shared Function GetModifierKeys() As enuKeyMasks
        Dim nKeys As enuKeyMasks = 0
        If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then nKeys = nKeys Or enuKeyMasks.enuShiftMask
        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then nKeys = nKeys Or enuKeyMasks.enuCtrlMask
        If (Control.ModifierKeys And Keys.Alt) = Keys.Alt Then nKeys = nKeys Or enuKeyMasks.enuAltMask
        Return nKeys
    End Function

    Public Shared Function GetMouseButton(ByVal nButton As MouseButtons) As enuMouseButtons
        Dim nResult As enuMouseButtons = 0
        If (nButton And MouseButtons.Left) = MouseButtons.Left Then nResult = nResult Or enuMouseButtons.enuLeftButton
        If (nButton And MouseButtons.Right) = MouseButtons.Right Then nResult = nResult Or enuMouseButtons.enuRightButton
        If (nButton And MouseButtons.Middle) = MouseButtons.Middle Then nResult = nResult Or enuMouseButtons.enuMiddleButton
        Return nResult
    End Function

    Public Shared Sub MakeWindowStayOnTop(ByVal hWnd As IntPtr, ByVal bOnTop As Boolean)
        Dim oForm As Form = TryCast(Control.FromHandle(hWnd), Form)
        If oForm IsNot Nothing Then oForm.TopMost = bOnTop
    End Sub

    Public Shared Function RunningInIDE() As Boolean
        Return Debugger.IsAttached
    End Function

    ''' <summary>Opens sFile (with sParameters) as the shell would; returns a value above 32 on success, as ShellExecute.</summary>
    Public Shared Function ShellExecute(ByVal hWnd As Integer, ByVal sOperation As String, ByVal sFile As String, ByVal sParameters As String, ByVal sDirectory As String, ByVal nShowCmd As Integer) As Integer
        Try
            Dim oInfo As New ProcessStartInfo(sFile, If(sParameters, ""))
            oInfo.UseShellExecute = True
            If Len(sDirectory) > 0 Then oInfo.WorkingDirectory = sDirectory
            If Len(sOperation) > 0 Then oInfo.Verb = sOperation
            Process.Start(oInfo)
            Return 33
        Catch ex As System.ComponentModel.Win32Exception
            Return 2
        End Try
    End Function

    ''' <summary>Opens the web page named by sItem in section sSection of sIniPath, for customer sCustomerNumber.</summary>
    ''' <remarks>
    ''' A "%1" in the address takes the customer number; sParameters is added as the query. The page opens
    ''' with the desktop's opener (xdg-open on Unix, the shell elsewhere). With no address the user is told so.
    ''' </remarks>
    Public Shared Sub JumpToWeb(ByVal sCustomerNumber As String, ByVal sIniPath As String, ByVal sSection As String, ByVal sItem As String, ByVal sParameters As String)
        Dim sURL As String = CIni.LoadStringFromIni(sIniPath, sSection, sItem, "").Trim()

        If sURL.Length = 0 Then
            MsgBox(AlbeTix.TL("No web address is set for %1 ([%2] in %3).", sItem, sSection, sIniPath), MsgBoxStyle.Information)
            Exit Sub
        End If
        sURL = sURL.Replace("%1", If(sCustomerNumber, ""))
        If Len(sParameters) > 0 Then sURL &= If(sURL.Contains("?"), "&", "?") & sParameters.TrimStart("?"c, "&"c)
        If Environment.OSVersion.Platform = PlatformID.Unix Or Environment.OSVersion.Platform = PlatformID.MacOSX Then
            Process.Start(New ProcessStartInfo("xdg-open", Chr(34) & sURL & Chr(34)) With {.UseShellExecute = False})
        Else
            ShellExecute(0, "open", sURL, "", "", 1)
        End If
    End Sub

    ''' <summary>Sets the computer's date (here the stand-in clock, stubs/SystemClock: the machine's clock stays).</summary>
    Public Shared Sub SetDate(ByVal dNewDate As Date)
        SystemClock.CSystemClock.SetDate(dNewDate)
    End Sub

#End Region

#Region "Colours, scales and numbers"

    ''' <summary>Swaps the red and blue bytes (RGB to BGR and back); the top byte stays.</summary>
    Public Shared Function ReverseColor(ByVal nColor As Integer) As Integer
        Return (nColor And &HFF00FF00) Or ((nColor And &HFF) << 16) Or ((nColor >> 16) And &HFF)
    End Function

    ''' <summary>
    ''' Maps the point (fX, fY) of the rectangle tFrom onto the rectangle tTo. A log scale
    ''' (bLogFrom, bLogTo) is logarithmic in y.
    ''' </summary>
    Public Shared Sub ScaleCoordinates(ByRef tFrom As tScale, ByVal bLogFrom As Boolean, ByRef tTo As tScale, ByVal bLogTo As Boolean, ByVal fX As Single, ByVal fY As Single, ByRef fXOut As Single, ByRef fYOut As Single)
        If tFrom.fWidth <> 0 Then
            fXOut = CSng(tTo.fOriginX + (fX - tFrom.fOriginX) * tTo.fWidth / tFrom.fWidth)
        End If
        Dim dFrom0 As Double = ScaleValue(tFrom.fOriginY, bLogFrom)
        Dim dFrom1 As Double = ScaleValue(tFrom.fOriginY + tFrom.fHeight, bLogFrom)
        If dFrom1 = dFrom0 Then Exit Sub
        Dim dPart As Double = (ScaleValue(fY, bLogFrom) - dFrom0) / (dFrom1 - dFrom0)
        Dim dTo0 As Double = ScaleValue(tTo.fOriginY, bLogTo)
        Dim dTo1 As Double = ScaleValue(tTo.fOriginY + tTo.fHeight, bLogTo)
        Dim dY As Double = dTo0 + dPart * (dTo1 - dTo0)
        fYOut = CSng(If(bLogTo, Math.Exp(dY), dY))
    End Sub

    Private Shared Function ScaleValue(ByVal fValue As Double, ByVal bLog As Boolean) As Double
        If Not bLog Then Return fValue
        Return Math.Log(Math.Max(fValue, Single.Epsilon))
    End Function

    Public Shared Function FormatPrice(ByVal dPrice As Double) As String
        Return dPrice.ToString("0.00####")
    End Function

    Public Shared Function FormatVolume(ByVal dVolume As Double) As String
        Return dVolume.ToString("#,##0")
    End Function

    ''' <summary>True when nNumBars bars fit the period; nMaxNumBars receives the most allowed.</summary>
    ''' <remarks>
    ''' The most bars are those from 1/1/1970 (the first date the profiles keep, see CProfile.MakeBTDate) to
    ''' dNow: week days for daily data, weeks, months, quarters, years, and for minute data the week days'
    ''' minutes divided by the compression.
    ''' </remarks>
    Public Shared Function ValidateNumBars(ByVal nNumBars As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dNow As Date, ByRef nMaxNumBars As Integer) As Boolean
        Dim dFirst As Date = #1/1/1970#
        Dim dWeekDays As Double, dMax As Double
        Dim nCompress As Integer = Math.Max(1, CInt(nCompression))

        dWeekDays = Math.Floor((dNow.Date - dFirst).TotalDays / 7) * 5
        Dim dDay As Date = dFirst.AddDays(Math.Floor((dNow.Date - dFirst).TotalDays / 7) * 7)
        While dDay <= dNow.Date
            If dDay.DayOfWeek <> DayOfWeek.Saturday And dDay.DayOfWeek <> DayOfWeek.Sunday Then dWeekDays += 1
            dDay = dDay.AddDays(1)
        End While
        Select Case nPeriodicity
            Case enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodTicks
                dMax = dWeekDays * 24 * 60 / nCompress
            Case enuPeriodicity.enuPeriodWeekly
                dMax = Math.Floor((dNow.Date - dFirst).TotalDays / 7) + 1
            Case enuPeriodicity.enuPeriodMonthly
                dMax = (dNow.Year - dFirst.Year) * 12 + dNow.Month
            Case enuPeriodicity.enuPeriodQuarterly
                dMax = (dNow.Year - dFirst.Year) * 4 + (dNow.Month + 2) \ 3
            Case enuPeriodicity.enuPeriodYearly
                dMax = dNow.Year - dFirst.Year + 1
            Case Else
                dMax = dWeekDays
        End Select
        If nPeriodicity <> enuPeriodicity.enuPeriodMinutes And nPeriodicity <> enuPeriodicity.enuPeriodTicks Then dMax = Math.Floor(dMax / nCompress)
        nMaxNumBars = CInt(Math.Max(1, Math.Min(dMax, Integer.MaxValue)))
        Return nNumBars >= 1 And nNumBars <= nMaxNumBars
    End Function

    ''' <summary>The strategy name with the characters a file name may not hold taken out.</summary>
    Public Shared Function CleanStrategyNameEx(ByVal sStrategy As String) As String
        Dim sResult As String = If(sStrategy, "")
        For Each c As Char In Path.GetInvalidFileNameChars()
            sResult = sResult.Replace(c.ToString(), "")
        Next
        For Each c As Char In "\/:*?""<>|"
            sResult = sResult.Replace(c.ToString(), "")
        Next
        Return sResult
    End Function

#End Region

#Region "Files and the results database"

    Public Function GetDirectoryCommonApplicationData() As String
        Return modAppUtils.GetDirectoryCommonApplicationData()
    End Function

    ''' <summary>Attaches oDB as the results database (goDBResults); Nothing detaches it.</summary>
    Public Sub SetDBResults(ByVal oDB As dao.Database)
        modUtility.SetDBResults(oDB)
    End Sub

    ''' <summary>Deletes the results file of profile sProfileName (AppPath\Results\name.otr).</summary>
    Public Sub DeleteResults(ByVal sProfileName As String)
        Dim sPath As String = AppPath() & "\Results\" & sProfileName & RESULTS_EXT
        If File.Exists(sPath) Then File.Delete(sPath)
    End Sub

    ''' <summary>Creates the results database of profile sProfileName and attaches it as goDBResults.</summary>
    ''' <remarks>AppPath\Results\name.otr, created empty when missing; the callers create the tables they fill.</remarks>
    Public Sub InitializeResults(ByVal sProfileName As String)
        Dim sDir As String = AppPath() & "\Results"
        Dim sPath As String = sDir & "\" & sProfileName & RESULTS_EXT

        VerifyDBEngine()
        If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
        If File.Exists(sPath) Then
            modUtility.SetDBResults(goDBEngine.OpenDatabase(sPath))
        Else
            modUtility.SetDBResults(goDBEngine.CreateDatabase(sPath, ";LANGID=0x0409;CP=1252;COUNTRY=0"))
        End If
    End Sub

    ''' <summary>Replaces installed script files by newer ones when the version key in sDatabase says so, and tells the user which.</summary>
    ''' <remarks>
    ''' The newer files are the sExtension files of the folder sReplacedDir under sStartDir. They
    ''' are copied over sStartDir's once for each program version: the version is kept under
    ''' [VBA] sVersionKey in table sTable of sDatabase. Files that are already the same are left.
    ''' </remarks>
    Public Sub ReplaceFiles(ByVal sStartDir As String, ByVal sReplacedDir As String, ByVal sExtension As String, ByVal sDatabase As String, ByVal sTable As String, ByVal sVersionKey As String, ByVal sMessage As String, ByVal sCaption As String)
        Dim sSource As String = sStartDir & sReplacedDir
        If Not Directory.Exists(sSource) Then Return
        Dim sVersion As String = GetEXEVersion()
        Dim oIni As New CIni(sDatabase, sTable)
        Try
            If oIni.LoadData("VBA", sVersionKey, "") = sVersion Then Return
            Dim colReplaced As New List(Of String)
            For Each sFile As String In Directory.GetFiles(sSource, "*" & sExtension)
                Dim sTarget As String = sStartDir & Path.GetFileName(sFile)
                If File.Exists(sTarget) AndAlso File.ReadAllText(sTarget) = File.ReadAllText(sFile) Then Continue For
                File.Copy(sFile, sTarget, True)
                colReplaced.Add(Path.GetFileNameWithoutExtension(sFile))
            Next
            oIni.SaveData("VBA", sVersionKey, sVersion)
            If colReplaced.Count > 0 Then MsgBox(sMessage & vbCrLf & vbCrLf & String.Join(vbCrLf, colReplaced.ToArray()), MsgBoxStyle.Information, sCaption)
        Finally
            oIni.Dispose()
        End Try
    End Sub

#End Region

End Class
