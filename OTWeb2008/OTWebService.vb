Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OTWebService

    ''' <summary>
    ''' SOAP client of the maker's web service: the ten operations CWebComm calls, each as a
    ''' Begin/End pair. Its address is the setting OTWeb2008_OTWebService_OTWebService (the
    ''' application's config file may override it).
    ''' </summary>
    <WebServiceBinding(Name:="OTWebServiceSoap", Namespace:=OTWebService.SERVICE_NAMESPACE)> _
    Public Class OTWebService
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Serves as the prefix of every operation's SOAPAction and as the namespace of every
        ''' request and response element. All ten operations therefore move together if it changes,
        ''' and the server must expect the same value.
        ''' </summary>
        Public Const SERVICE_NAMESPACE As String = "http://tempuri.org/"

        Public Sub New()
            MyBase.New()
            ' Each new client reads the address once, here. Setting Url afterwards points that one
            ' instance elsewhere. Changing the setting does not move clients already made.
            Me.Url = My.MySettings.Default.OTWeb2008_OTWebService_OTWebService
        End Sub

        ''' <summary>
        ''' Document/literal wrapped binding: the request is one element named after the operation,
        ''' and its children are the arguments, named as this method's parameters and sent in their
        ''' order. Invoke and BeginInvoke find this attribute through the method named by their
        ''' first argument. That string must match the method's own name, and renaming a parameter
        ''' renames its element on the wire.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "DoSubscriptionCheck", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function DoSubscriptionCheck(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sCDKey As String, ByVal sSiteKey As String) As Boolean
            ' Invoke blocks until the reply arrives and returns an array whose element 0 is the
            ' operation's result. A SOAP fault from the server comes back as a SoapException and a
            ' transport failure as a WebException; neither is caught here, so callers see them.
            Return CBool(Me.Invoke("DoSubscriptionCheck", New Object() {sDalrizaID, sDalrizaPW, sCDKey, sSiteKey})(0))
        End Function
        ''' <summary>
        ''' Starts the same request without waiting; callback runs when the reply is in, and
        ''' asyncState reaches it through the IAsyncResult. No attribute is needed here because
        ''' BeginInvoke finds the binding of DoSubscriptionCheck by name.
        ''' </summary>
        Public Function BeginDoSubscriptionCheck(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sCDKey As String, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("DoSubscriptionCheck", New Object() {sDalrizaID, sDalrizaPW, sCDKey, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndDoSubscriptionCheck(ByVal asyncResult As IAsyncResult) As Boolean
            ' Needs the IAsyncResult that BeginDoSubscriptionCheck returned. It waits if the reply
            ' is not yet in and throws here any fault the request met, so the error only surfaces
            ' when End is called.
            Return CBool(Me.EndInvoke(asyncResult)(0))
        End Function

        ''' <summary>
        ''' Every operation of this client takes sSiteKey as its last argument; here it follows the
        ''' same two credentials as DoSubscriptionCheck, without the CD key.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "HasBrokerageAgreement", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function HasBrokerageAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String) As Boolean
            Return CBool(Me.Invoke("HasBrokerageAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey})(0))
        End Function
        Public Function BeginHasBrokerageAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("HasBrokerageAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndHasBrokerageAgreement(ByVal asyncResult As IAsyncResult) As Boolean
            Return CBool(Me.EndInvoke(asyncResult)(0))
        End Function

        ''' <summary>
        ''' Sends the same three arguments as HasBrokerageAgreement under another operation name.
        ''' Only the SOAPAction and the wrapper element tell the two requests apart.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "HasOmniPilotAgreement", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function HasOmniPilotAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String) As Boolean
            Return CBool(Me.Invoke("HasOmniPilotAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey})(0))
        End Function
        Public Function BeginHasOmniPilotAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("HasOmniPilotAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndHasOmniPilotAgreement(ByVal asyncResult As IAsyncResult) As Boolean
            Return CBool(Me.EndInvoke(asyncResult)(0))
        End Function

        ''' <summary>
        ''' Identifies the customer by nCustNum, as do SetTradeType, SetOrderExecutionByProductEx,
        ''' SendEmail and NewMessageCount. GetCustInfo is the operation here that hands such a
        ''' number back.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "SetDataFeed", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function SetDataFeed(ByVal nCustNum As Integer, ByVal sData1 As String, ByVal sData2 As String, ByVal sSiteKey As String) As Boolean
            Return CBool(Me.Invoke("SetDataFeed", New Object() {nCustNum, sData1, sData2, sSiteKey})(0))
        End Function
        Public Function BeginSetDataFeed(ByVal nCustNum As Integer, ByVal sData1 As String, ByVal sData2 As String, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("SetDataFeed", New Object() {nCustNum, sData1, sData2, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndSetDataFeed(ByVal asyncResult As IAsyncResult) As Boolean
            Return CBool(Me.EndInvoke(asyncResult)(0))
        End Function

        ''' <summary>
        ''' bAutomatic travels as an XML boolean between the customer number and the site key.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "SetTradeType", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function SetTradeType(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean, ByVal sSiteKey As String) As Boolean
            Return CBool(Me.Invoke("SetTradeType", New Object() {nCustNum, bAutomatic, sSiteKey})(0))
        End Function
        Public Function BeginSetTradeType(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("SetTradeType", New Object() {nCustNum, bAutomatic, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndSetTradeType(ByVal asyncResult As IAsyncResult) As Boolean
            Return CBool(Me.EndInvoke(asyncResult)(0))
        End Function

        ''' <summary>
        ''' dOrderDate goes out as an XML dateTime, so its time part is sent along with the date.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "SetOrderExecutionByProductEx", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function SetOrderExecutionByProductEx(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sAccount As String, ByVal sSiteKey As String) As Boolean
            Return CBool(Me.Invoke("SetOrderExecutionByProductEx", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sAccount, sSiteKey})(0))
        End Function
        Public Function BeginSetOrderExecutionByProductEx(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sAccount As String, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("SetOrderExecutionByProductEx", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sAccount, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndSetOrderExecutionByProductEx(ByVal asyncResult As IAsyncResult) As Boolean
            Return CBool(Me.EndInvoke(asyncResult)(0))
        End Function

        ''' <summary>
        ''' Nine arguments whose order here is their order on the wire; bHighPriority travels as an
        ''' XML boolean between the body and the site key.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "SendEmail", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function SendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean, ByVal sSiteKey As String) As Boolean
            Return CBool(Me.Invoke("SendEmail", New Object() {nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority, sSiteKey})(0))
        End Function
        Public Function BeginSendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("SendEmail", New Object() {nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndSendEmail(ByVal asyncResult As IAsyncResult) As Boolean
            Return CBool(Me.EndInvoke(asyncResult)(0))
        End Function

        ''' <summary>
        ''' nCustNum, sName and asCDKeys are ByRef, so the wrapped binding treats them as in/out:
        ''' their current values are sent and the reply carries new ones.
        ''' </summary>
        <SoapDocumentMethod(SERVICE_NAMESPACE & "GetCustInfo", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function GetCustInfo(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef nCustNum As Integer, ByRef sName As String, ByRef asCDKeys() As String, ByVal sSiteKey As String) As Boolean
            ' The reply array holds the Boolean result at index 0, then the ByRef parameters in
            ' declaration order, which is why the indexes below run 1 to 3. Reordering those
            ' parameters shifts every index. For a reply whose customer number is 42, aoResults(1)
            ' is 42 and nCustNum becomes 42.
            Dim aoResults() As Object = Me.Invoke("GetCustInfo", New Object() {sDalrizaID, sDalrizaPW, nCustNum, sName, asCDKeys, sSiteKey})
            nCustNum = CInt(aoResults(1))
            sName = CStr(aoResults(2))
            ' The key array is taken as the reply gives it, so it is Nothing when the reply holds
            ' no keys.
            asCDKeys = CType(aoResults(3), String())
            Return CBool(aoResults(0))
        End Function
        ''' <summary>
        ''' The in/out values are ByVal here because their new values come back only through
        ''' EndGetCustInfo.
        ''' </summary>
        Public Function BeginGetCustInfo(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nCustNum As Integer, ByVal sName As String, ByVal asCDKeys() As String, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("GetCustInfo", New Object() {sDalrizaID, sDalrizaPW, nCustNum, sName, asCDKeys, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndGetCustInfo(ByVal asyncResult As IAsyncResult, ByRef nCustNum As Integer, ByRef sName As String, ByRef asCDKeys() As String) As Boolean
            Dim aoResults() As Object = Me.EndInvoke(asyncResult)
            nCustNum = CInt(aoResults(1))
            sName = CStr(aoResults(2))
            asCDKeys = CType(aoResults(3), String())
            ' An absent key list becomes an empty array, so callers of the asynchronous form can
            ' take its Length or loop over it without a Nothing check.
            If asCDKeys Is Nothing Then asCDKeys = New String() {}
            Return CBool(aoResults(0))
        End Function

        <SoapDocumentMethod(SERVICE_NAMESPACE & "GetRegList", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function GetRegList(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef anItemCodes() As Integer, ByVal sSiteKey As String) As Integer
            ' The Integer result is at index 0 and anItemCodes, the only ByRef parameter, is at
            ' index 1. The codes sent in are replaced by those in the reply.
            Dim aoResults() As Object = Me.Invoke("GetRegList", New Object() {sDalrizaID, sDalrizaPW, anItemCodes, sSiteKey})
            anItemCodes = CType(aoResults(1), Integer())
            Return CInt(aoResults(0))
        End Function
        Public Function BeginGetRegList(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal anItemCodes() As Integer, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("GetRegList", New Object() {sDalrizaID, sDalrizaPW, anItemCodes, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndGetRegList(ByVal asyncResult As IAsyncResult, ByRef anItemCodes() As Integer) As Integer
            Dim aoResults() As Object = Me.EndInvoke(asyncResult)
            anItemCodes = CType(aoResults(1), Integer())
            ' As in EndGetCustInfo, a missing code list becomes an empty one.
            If anItemCodes Is Nothing Then anItemCodes = New Integer() {}
            Return CInt(aoResults(0))
        End Function

        <SoapDocumentMethod(SERVICE_NAMESPACE & "NewMessageCount", RequestNamespace:=SERVICE_NAMESPACE, ResponseNamespace:=SERVICE_NAMESPACE, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function NewMessageCount(ByVal nCustNum As Integer, ByVal nMessageType As Integer, ByVal sSiteKey As String) As Integer
            ' The count comes back as element 0; nMessageType picks which kind of message the
            ' server counts.
            Return CInt(Me.Invoke("NewMessageCount", New Object() {nCustNum, nMessageType, sSiteKey})(0))
        End Function
        Public Function BeginNewMessageCount(ByVal nCustNum As Integer, ByVal nMessageType As Integer, ByVal sSiteKey As String, ByVal callback As AsyncCallback, ByVal asyncState As Object) As IAsyncResult
            Return Me.BeginInvoke("NewMessageCount", New Object() {nCustNum, nMessageType, sSiteKey}, callback, asyncState)
        End Function
        Public Function EndNewMessageCount(ByVal asyncResult As IAsyncResult) As Integer
            Return CInt(Me.EndInvoke(asyncResult)(0))
        End Function

    End Class

End Namespace
