Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection

''' <summary>Where the program runs from and what it is called.</summary>
Public Module modAppUtils

    ''' <summary>The program's folder; a Plugins or Dlls subfolder counts as the program's folder.</summary>
    Public Function AppPath() As String
        Dim sPath As String
        If Assembly.GetEntryAssembly() IsNot Nothing Then
            sPath = Assembly.GetEntryAssembly().Location
        Else
            sPath = Assembly.GetExecutingAssembly().Location
        End If
        sPath = Path.GetDirectoryName(sPath)
        If Path.GetFileName(sPath).ToLower = "plugins" Or Path.GetFileName(sPath).ToLower = "dlls" Then
            sPath = Path.GetDirectoryName(sPath)
        End If
        Return sPath
    End Function

    Private Function EntryAssembly() As Assembly
        Return If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
    End Function

    ''' <summary>The executable's name without extension; under the VB6 host the product name.</summary>
    Public Function GetEXEName() As String
        Dim sFile As String = Path.GetFileNameWithoutExtension(EntryAssembly().Location)
        If StrComp(sFile, "VB6") = 0 Then sFile = GetProductName()
        Return sFile
    End Function

    Public Function AppName() As String
        Return GetEXEName()
    End Function

    Public Function AppMinor() As Integer
        Return EntryAssembly().GetName().Version.Minor
    End Function

    Public Function AppRevision() As Integer
        Return EntryAssembly().GetName().Version.Revision
    End Function

    Public Function GetProductName() As String
        Dim oInfo As AssemblyProductAttribute = CType(Attribute.GetCustomAttribute(EntryAssembly(), GetType(AssemblyProductAttribute)), AssemblyProductAttribute)
        If oInfo Is Nothing Then Return Path.GetFileNameWithoutExtension(EntryAssembly().Location)
        Return oInfo.Product
    End Function

    ''' <summary>The running program's version, "major.minor.build.revision".</summary>
    Public Function GetEXEVersion() As String
        Return EntryAssembly().GetName().Version.ToString()
    End Function

    Public Function GetAssemblyVersion() As String
        Return GetEXEVersion()
    End Function

    ''' <summary>The file version of sFile ("" when it has none or does not exist).</summary>
    Public Function GetAssemblyVersion(ByVal sFile As String) As String
        If Not File.Exists(sFile) Then Return ""
        Dim oInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(sFile)
        If oInfo.FileVersion Is Nothing Then Return ""
        Return oInfo.FileVersion
    End Function

    ''' <summary>Height of a form's caption for the border style (0 for none).</summary>
    Public Function GetCaptionHeight(ByVal nBorderStyle As FormBorderStyle) As Integer
        Select Case nBorderStyle
            Case FormBorderStyle.None
                Return 0
            Case FormBorderStyle.FixedToolWindow, FormBorderStyle.SizableToolWindow
                Return SystemInformation.ToolWindowCaptionHeight
            Case Else
                Return SystemInformation.CaptionHeight
        End Select
    End Function

    Public Function DirectoryExists(ByVal sPath As String) As Boolean
        Return Len(sPath) > 0 AndAlso Directory.Exists(sPath)
    End Function

    Public Function FileExists(ByVal sPath As String) As Boolean
        Return Len(sPath) > 0 AndAlso File.Exists(sPath)
    End Function

    ''' <summary>Replaces the characters a file name may not hold with "_".</summary>
    Public Function FileNameFixup(ByVal sFileName As String) As String
        Dim sResult As String = sFileName
        For Each c As Char In Path.GetInvalidFileNameChars()
            sResult = sResult.Replace(c, "_"c)
        Next
        For Each c As Char In "\/:*?""<>|"
            sResult = sResult.Replace(c, "_"c)
        Next
        Return sResult
    End Function

    ''' <summary>The shared application-data folder of the product (created on first use).</summary>
    Public Function GetDirectoryCommonApplicationData() As String
        Dim sRetDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        If sRetDir.Length = 0 Then Return ""
        sRetDir &= "\PriveRel"
        If Not Directory.Exists(sRetDir) Then Directory.CreateDirectory(sRetDir)
        Return sRetDir
    End Function

    ''' <summary>The Windows folder with a trailing backslash.</summary>
    Public Function GetWinDir() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.Windows) & "\"
    End Function

    ''' <summary>
    ''' Makes the form hWnd owned by the window hParent, so it stays over it and closes with it (the
    ''' managed form of user32's SetParent for a top-level form). Returns the previous owner's handle.
    ''' </summary>
    Public Function SetParent(ByVal hWnd As IntPtr, ByVal hParent As IntPtr) As IntPtr
        Dim oForm As Form = TryCast(Control.FromHandle(hWnd), Form)
        If oForm Is Nothing Then Return IntPtr.Zero
        Dim hOld As IntPtr = If(oForm.Owner Is Nothing, IntPtr.Zero, oForm.Owner.Handle)
        Dim oParent As Control = Control.FromHandle(hParent)
        If oParent IsNot Nothing Then oForm.Owner = oParent.FindForm()
        Return hOld
    End Function

    ''' <summary>Centres the window hWnd over the window hParent (over the screen when there is none); bKeepOnScreen keeps it inside the working area.</summary>
    Public Sub CenterWindow(ByVal hWnd As IntPtr, ByVal hParent As IntPtr, ByVal bKeepOnScreen As Boolean)
        Dim oControl As Control = Control.FromHandle(hWnd)
        If oControl Is Nothing Then Exit Sub
        Dim oParent As Control = Control.FromHandle(hParent)
        Dim oArea As Rectangle = If(oParent Is Nothing, Screen.FromControl(oControl).WorkingArea, oParent.RectangleToScreen(oParent.ClientRectangle))
        Dim oLocation As New Point(oArea.Left + (oArea.Width - oControl.Width) \ 2, oArea.Top + (oArea.Height - oControl.Height) \ 2)
        If bKeepOnScreen Then
            Dim oScreen As Rectangle = Screen.FromPoint(oLocation).WorkingArea
            oLocation.X = Math.Max(oScreen.Left, Math.Min(oLocation.X, oScreen.Right - oControl.Width))
            oLocation.Y = Math.Max(oScreen.Top, Math.Min(oLocation.Y, oScreen.Bottom - oControl.Height))
        End If
        If oControl.Parent IsNot Nothing Then oLocation = oControl.Parent.PointToClient(oLocation)
        oControl.Location = oLocation
    End Sub

End Module
