' Client proxy for a SOAP web service whose endpoint address comes from the "WebserviceURL" app
' setting. Each operation has a blocking call through Invoke and a Begin/End pair through
' BeginInvoke and EndInvoke. Neither operation sends arguments. HelloWorld returns a string, while
' StartService returns nothing. DSUpload builds this proxy, sets a 120000 ms timeout, calls
' StartService once and disposes it.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Imports System.Xml.Serialization

Namespace RDMWebService
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PlanNetDocManagementSoap", [Namespace]:="http://tempuri.org/RDM_WebService/PlanNetDocManagement")>  _
    Public Class PlanNetDocManagement
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Public Sub New()
            MyBase.New
            ' The URL is read only at construction, so a changed setting affects only proxies
            ' created afterwards.
            Me.Url = System.Configuration.ConfigurationSettings.AppSettings("WebserviceURL")
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RDM_WebService/PlanNetDocManagement/HelloWorld",  _
         RequestNamespace:="http://tempuri.org/RDM_WebService/PlanNetDocManagement",  _
         ResponseNamespace:="http://tempuri.org/RDM_WebService/PlanNetDocManagement",  _
         Use:=System.Web.Services.Description.SoapBindingUse.Literal,  _
         ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HelloWorld() As String
            ' New Object(-1) {} is an empty argument array, so the request carries no parameters;
            ' the reply's first element holds the returned string.
            Dim results() As Object = Me.Invoke("HelloWorld", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginHelloWorld(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("HelloWorld", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndHelloWorld(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RDM_WebService/PlanNetDocManagement/StartService",  _
         RequestNamespace:="http://tempuri.org/RDM_WebService/PlanNetDocManagement",  _
         ResponseNamespace:="http://tempuri.org/RDM_WebService/PlanNetDocManagement",  _
         Use:=System.Web.Services.Description.SoapBindingUse.Literal,  _
         ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub StartService()
            ' The call blocks until the server answers or the proxy's Timeout expires. Either a
            ' timeout or a server fault throws, and in DSUpload that exception reaches its error
            ' handler.
            Me.Invoke("StartService", New Object(-1) {})
        End Sub
        
        Public Function BeginStartService(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("StartService", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' The IAsyncResult must be the one returned by BeginStartService, and a server fault is
        ''' thrown here instead of in the Begin call.
        ''' </summary>
        Public Sub EndStartService(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
    End Class
End Namespace
