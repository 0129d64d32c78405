' STAND-IN: replaces the FOLIOfn site (outside). It answers OTFOLIOfn2008's CFOLIOfn from a state file of
' tab-separated lines: "U user password" (accounts that may sign in), "F account folio name" (folios) and
' "H account folio symbol name action target yyyy-MM-dd" (holdings). Form posts with field "action":
' login (user, password; answers OK and sets a session cookie), folios (the F and H lines), save (account,
' folio, holdings = lines "symbol name action target date"; replaces that folio's holdings and writes the file).
' Usage: FolioServer.exe [prefix] [state file]; prefix defaults to http://localhost:8765/ (the address
' frmFolioView's [FOLIOfn] SiteURL setting names).

Imports System.IO
Imports System.Net
Imports System.Collections.Specialized

Public Module modFolioServer

    Private ReadOnly mlstLines As New List(Of String)
    Private ReadOnly mlstSessions As New List(Of String)
    Private msStatePath As String
    Private ReadOnly moLock As New Object

    Public Sub Main(ByVal asArgs() As String)
        Dim oListener As HttpListener = Start(If(asArgs.Length > 0, asArgs(0), "http://localhost:8765/"), If(asArgs.Length > 1, asArgs(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FolioServer.txt")))
        Console.WriteLine("FolioServer listening on " & oListener.Prefixes.First())
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Loads the state file and serves requests on a background thread.</summary>
    Public Function Start(ByVal sPrefix As String, ByVal sStatePath As String) As HttpListener
        Dim oListener As New HttpListener
        msStatePath = sStatePath
        mlstLines.Clear()
        If File.Exists(sStatePath) Then mlstLines.AddRange(File.ReadAllLines(sStatePath))
        oListener.Prefixes.Add(sPrefix)
        oListener.Start()
        Dim oThread As New Threading.Thread(Sub()
                                                Do While oListener.IsListening
                                                    Try
                                                        Serve(oListener.GetContext())
                                                    Catch ex As HttpListenerException
                                                        Exit Do
                                                    End Try
                                                Loop
                                            End Sub)
        oThread.IsBackground = True
        oThread.Start()
        Return oListener
    End Function

    Private Sub Serve(ByVal oContext As HttpListenerContext)
        Dim colForm As NameValueCollection
        Dim sReply As String = ""
        Dim oSession As Cookie = oContext.Request.Cookies("FolioSession")

        Using oReader As New StreamReader(oContext.Request.InputStream)
            colForm = Web.HttpUtility.ParseQueryString(oReader.ReadToEnd())
        End Using
        SyncLock moLock
            Select Case colForm("action")
                Case "login"
                    If mlstLines.Contains("U" & vbTab & colForm("user") & vbTab & colForm("password")) Then
                        Dim sSession As String = Guid.NewGuid().ToString("N")
                        mlstSessions.Add(sSession)
                        oContext.Response.Cookies.Add(New Cookie("FolioSession", sSession, "/"))
                        sReply = "OK"
                    Else
                        sReply = "DENIED"
                    End If
                Case "folios", "save"
                    If oSession Is Nothing OrElse Not mlstSessions.Contains(oSession.Value) Then
                        sReply = "DENIED"
                    ElseIf colForm("action") = "folios" Then
                        sReply = String.Join(vbLf, mlstLines.FindAll(Function(s) s.StartsWith("F" & vbTab) OrElse s.StartsWith("H" & vbTab)))
                    Else
                        Dim sPrefix As String = "H" & vbTab & colForm("account") & vbTab & colForm("folio") & vbTab
                        mlstLines.RemoveAll(Function(s) s.StartsWith(sPrefix))
                        For Each sHolding As String In Split(colForm("holdings"), vbLf)
                            If Len(sHolding) > 0 Then mlstLines.Add(sPrefix & sHolding)
                        Next
                        File.WriteAllLines(msStatePath, mlstLines.ToArray())
                        sReply = "OK"
                    End If
            End Select
        End SyncLock
        Dim abyReply() As Byte = Text.Encoding.UTF8.GetBytes(sReply)
        oContext.Response.ContentType = "text/plain; charset=utf-8"
        oContext.Response.OutputStream.Write(abyReply, 0, abyReply.Length)
        oContext.Response.Close()
    End Sub

End Module
