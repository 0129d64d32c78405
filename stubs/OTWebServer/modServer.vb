' STAND-IN: replaces the maker's SOAP web service (OTWebService), which is outside code. It answers
' the ten operations OTWeb2008's client calls, from its own state: customers, registrations,
' agreements and messages read from a state file, and the records the client writes (data feed,
' trade type, order executions, e-mails) kept in memory and written back to that file.
' The subscription check always refuses, as a licence stand-in must. No e-mail is sent.
' Usage: OTWebServer.exe [prefix] [state file]; prefix defaults to http://localhost:8731/
' (the address OTWeb2008's setting OTWeb2008_OTWebService_OTWebService names).

Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.Linq

Public Module modServer

    Private Const SOAP_NS As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const SERVICE_NS As String = "http://tempuri.org/"

    Private moState As XElement
    Private msStatePath As String
    Private ReadOnly moLock As New Object

    Public Sub Main(ByVal asArgs() As String)
        Dim sPrefix As String = If(asArgs.Length > 0, asArgs(0), "http://localhost:8731/")
        msStatePath = If(asArgs.Length > 1, asArgs(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OTWebServer.xml"))
        Dim oListener As New HttpListener

        moState = If(File.Exists(msStatePath), XElement.Load(msStatePath), New XElement("OTWebServer"))
        oListener.Prefixes.Add(sPrefix)
        oListener.Start()
        Console.WriteLine("OTWebServer listening on " & sPrefix)
        Do
            Dim oContext As HttpListenerContext = oListener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Serve, oContext)
        Loop
    End Sub

    Private Sub Serve(ByVal oState As Object)
        Dim oContext As HttpListenerContext = DirectCast(oState, HttpListenerContext)
        Dim sReply As String
        Dim nStatus As Integer = 200

        Try
            Dim oRequest As XDocument
            Using oReader As New StreamReader(oContext.Request.InputStream)
                oRequest = XDocument.Parse(oReader.ReadToEnd())
            End Using
            Dim oCall As XElement = oRequest.Root.Element(XName.Get("Body", SOAP_NS)).Elements().First()
            Dim oAnswer As XElement
            SyncLock moLock
                oAnswer = Answer(oCall.Name.LocalName, oCall)
            End SyncLock
            sReply = Envelope(oAnswer)
        Catch ex As Exception
            nStatus = 500
            sReply = Envelope(New XElement(XName.Get("Fault", SOAP_NS), New XElement("faultcode", "soap:Server"), New XElement("faultstring", ex.Message)))
        End Try
        Dim abyReply() As Byte = Text.Encoding.UTF8.GetBytes(sReply)
        oContext.Response.StatusCode = nStatus
        oContext.Response.ContentType = "text/xml; charset=utf-8"
        oContext.Response.ContentLength64 = abyReply.Length
        oContext.Response.OutputStream.Write(abyReply, 0, abyReply.Length)
        oContext.Response.Close()
    End Sub

    Private Function Envelope(ByVal oContent As XElement) As String
        Dim oDoc As New XElement(XName.Get("Envelope", SOAP_NS), New XAttribute(XNamespace.Xmlns + "soap", SOAP_NS), New XElement(XName.Get("Body", SOAP_NS), oContent))
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & oDoc.ToString(SaveOptions.DisableFormatting)
    End Function

    Private Function Arg(ByVal oCall As XElement, ByVal sName As String) As String
        Dim oElement As XElement = oCall.Element(XName.Get(sName, SERVICE_NS))
        Return If(oElement Is Nothing, "", oElement.Value)
    End Function

    Private Function Customer(ByVal sID As String, ByVal sPassword As String) As XElement
        Return moState.Elements("Customer").FirstOrDefault(Function(c) CStr(c.Attribute("ID")) = sID AndAlso CStr(c.Attribute("Password")) = sPassword)
    End Function

    Private Function Customer(ByVal nCustNum As Integer) As XElement
        Return moState.Elements("Customer").FirstOrDefault(Function(c) CStr(c.Attribute("Number")) = nCustNum.ToString)
    End Function

    Private Function Response(ByVal sOperation As String, ByVal oResult As Object, ByVal ParamArray aoOut() As XElement) As XElement
        Dim oResponse As New XElement(XName.Get(sOperation & "Response", SERVICE_NS))
        oResponse.Add(New XElement(XName.Get(sOperation & "Result", SERVICE_NS), If(TypeOf oResult Is Boolean, XmlConvert.ToString(CBool(oResult)), oResult)))
        oResponse.Add(aoOut)
        Return oResponse
    End Function

    Private Function Answer(ByVal sOperation As String, ByVal oCall As XElement) As XElement
        Dim oCustomer As XElement

        Select Case sOperation
            Case "DoSubscriptionCheck"
                Return Response(sOperation, False)

            Case "HasBrokerageAgreement", "HasOmniPilotAgreement"
                oCustomer = Customer(Arg(oCall, "sDalrizaID"), Arg(oCall, "sDalrizaPW"))
                Dim sFlag As String = If(sOperation = "HasBrokerageAgreement", "BrokerageAgreement", "OmniPilotAgreement")
                Return Response(sOperation, oCustomer IsNot Nothing AndAlso CStr(oCustomer.Attribute(sFlag)) = "true")

            Case "SetDataFeed"
                oCustomer = Customer(CInt(Arg(oCall, "nCustNum")))
                If oCustomer Is Nothing Then Return Response(sOperation, False)
                oCustomer.SetAttributeValue("DataFeed1", Arg(oCall, "sData1"))
                oCustomer.SetAttributeValue("DataFeed2", Arg(oCall, "sData2"))
                SaveState()
                Return Response(sOperation, True)

            Case "SetTradeType"
                oCustomer = Customer(CInt(Arg(oCall, "nCustNum")))
                If oCustomer Is Nothing Then Return Response(sOperation, False)
                oCustomer.SetAttributeValue("AutomaticTrading", Arg(oCall, "bAutomatic"))
                SaveState()
                Return Response(sOperation, True)

            Case "SetOrderExecutionByProductEx"
                If Customer(CInt(Arg(oCall, "nCustNum"))) Is Nothing Then Return Response(sOperation, False)
                moState.Add(New XElement("OrderExecution", New XAttribute("Date", Arg(oCall, "dOrderDate")), New XAttribute("Customer", Arg(oCall, "nCustNum")), _
                    New XAttribute("Broker", Arg(oCall, "sBroker")), New XAttribute("Product", Arg(oCall, "sProduct")), New XAttribute("Account", Arg(oCall, "sAccount"))))
                SaveState()
                Return Response(sOperation, True)

            Case "SendEmail"
                If Customer(CInt(Arg(oCall, "nCustNum"))) Is Nothing Then Return Response(sOperation, False)
                moState.Add(New XElement("Email", New XAttribute("Customer", Arg(oCall, "nCustNum")), New XAttribute("From", Arg(oCall, "sFrom")), _
                    New XAttribute("To", Arg(oCall, "sTo")), New XAttribute("Subject", Arg(oCall, "sSubject")), Arg(oCall, "sBody")))
                SaveState()
                Return Response(sOperation, True)

            Case "GetCustInfo"
                oCustomer = Customer(Arg(oCall, "sDalrizaID"), Arg(oCall, "sDalrizaPW"))
                If oCustomer Is Nothing Then
                    Return Response(sOperation, False, New XElement(XName.Get("nCustNum", SERVICE_NS), 0), New XElement(XName.Get("sName", SERVICE_NS), ""), New XElement(XName.Get("asCDKeys", SERVICE_NS)))
                End If
                Return Response(sOperation, True, New XElement(XName.Get("nCustNum", SERVICE_NS), CStr(oCustomer.Attribute("Number"))), _
                    New XElement(XName.Get("sName", SERVICE_NS), CStr(oCustomer.Attribute("Name"))), _
                    New XElement(XName.Get("asCDKeys", SERVICE_NS), oCustomer.Elements("CDKey").Select(Function(k) New XElement(XName.Get("string", SERVICE_NS), k.Value))))

            Case "GetRegList"
                oCustomer = Customer(Arg(oCall, "sDalrizaID"), Arg(oCall, "sDalrizaPW"))
                Dim aoCodes As IEnumerable(Of XElement) = If(oCustomer Is Nothing, Enumerable.Empty(Of XElement)(), oCustomer.Elements("RegItem"))
                Return Response(sOperation, aoCodes.Count, New XElement(XName.Get("anItemCodes", SERVICE_NS), aoCodes.Select(Function(r) New XElement(XName.Get("int", SERVICE_NS), r.Value))))

            Case "NewMessageCount"
                oCustomer = Customer(CInt(Arg(oCall, "nCustNum")))
                Dim sType As String = Arg(oCall, "nMessageType")
                Return Response(sOperation, If(oCustomer Is Nothing, 0, oCustomer.Elements("Message").Count(Function(m) CStr(m.Attribute("Type")) = sType AndAlso CStr(m.Attribute("Read")) <> "true")))

            Case Else
                Throw New InvalidOperationException("Unknown operation " & sOperation)
        End Select
    End Function

    Private Sub SaveState()
        moState.Save(msStatePath)
    End Sub

End Module
