Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Drawing

Imports AlbeTix
Imports AlbeTix.Enums
Imports OTUtility2008

Friend Module modGraphMain
    
    ''' <summary>
    ''' Joined straight onto AppPath, so the leading backslash supplies the separator.
    ''' </summary>
    Public Const BITMAPPATH = "\Textures\AlertGraph.bmp"
    Public Const BITMAPSIZE As Short = 32
    
    ''' <summary>
    ''' module entry point; logs native exceptions.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Main()
        Dim sNativeInfo As String = String.Empty
        ' The When filter runs before the stack unwinds, which is when
        ' Marshal.GetExceptionPointers still describes the exception.
        Try
        Catch ex As Exception When modOTError.FilterNativeException(IntPtr.Zero, sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
    
    ''' <summary>
    ''' returns a graphic texture if the texture handle is not set.
    ''' </summary>
    ''' <param name="oPicture">
    ''' the object that produces the Texture.
    ''' </param>
    ''' <param name="lTexture">
    ''' the texture handle variable
    ''' </param>
    ''' <remarks></remarks>
    Public Sub InitTexture( _
            ByVal oPicture As IOTPicture, _
            ByRef lTexture As Integer)
        
        ' -1 marks an unloaded texture, so callers must start the handle at -1; later calls keep
        ' the loaded handle.
        If lTexture = -1 Then
            ' ToOle gives 0x00FF00FF for magenta; the Or sets the top byte, giving &HFFFF00FF.
            lTexture = oPicture.LoadTexture(modAppUtils.AppPath & BITMAPPATH, BITMAPSIZE, ColorTranslator.ToOle(Color.Magenta) Or &HFF000000)
        End If
        
    End Sub
    
End Module
