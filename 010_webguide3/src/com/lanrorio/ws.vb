Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.lanrorio
    
    ''' <summary>
    ''' SOAP client proxy for a remote web service. Each operation has a blocking call and a
    ''' Begin/End pair for asynchronous use. Every operation returns a single string. The
    ''' document/literal wrapped style sends the arguments as child elements of a request element
    ''' named after the operation.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="wsSoap", [Namespace]:="http://lanrorio.com/")>  _
    Public Class ws
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The endpoint is fixed here. Callers can change Url or Timeout on the instance before
        ''' invoking anything.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "http://lanrorio.com/webguide/ws.asmx"
        End Sub
        
        ''' <summary>
        ''' The first attribute argument is the SOAPAction header value. Request and response
        ''' elements use the given namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://lanrorio.com/GetVersion", RequestNamespace:="http://lanrorio.com/", ResponseNamespace:="http://lanrorio.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVersion() As String
            ' The method takes no parameters, so an empty argument array is passed. Invoke returns
            ' the response parts, and element 0 is the return value.
            Dim results() As Object = Me.Invoke("GetVersion", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the call without blocking. The callback fires on completion, and the returned
        ''' IAsyncResult must be passed to EndGetVersion.
        ''' </summary>
        Public Function BeginGetVersion(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetVersion", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke waits for completion and rethrows any SOAP fault or transport error.
        ''' </summary>
        Public Function EndGetVersion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Arguments are serialized in array order as client_id then data. TopList.sendList passes
        ''' DataSet XML as data.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://lanrorio.com/SetScheduleItems", RequestNamespace:="http://lanrorio.com/", ResponseNamespace:="http://lanrorio.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetScheduleItems(ByVal client_id As String, ByVal data As String) As String
            Dim results() As Object = Me.Invoke("SetScheduleItems", New Object() {client_id, data})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of SetScheduleItems; pair it with EndSetScheduleItems.
        ''' </summary>
        Public Function BeginSetScheduleItems(ByVal client_id As String, ByVal data As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SetScheduleItems", New Object() {client_id, data}, callback, asyncState)
        End Function
        
        Public Function EndSetScheduleItems(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Returns the service's schedule list as one string; TopList.getList passes it straight to
        ''' its caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://lanrorio.com/GetScheduleItems", RequestNamespace:="http://lanrorio.com/", ResponseNamespace:="http://lanrorio.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetScheduleItems() As String
            Dim results() As Object = Me.Invoke("GetScheduleItems", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetScheduleItems(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetScheduleItems", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGetScheduleItems(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The region string is sent unchanged; TopList.getListByRegion forwards its own argument
        ''' here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://lanrorio.com/GetScheduleItemsByRegion", RequestNamespace:="http://lanrorio.com/", ResponseNamespace:="http://lanrorio.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetScheduleItemsByRegion(ByVal region As String) As String
            Dim results() As Object = Me.Invoke("GetScheduleItemsByRegion", New Object() {region})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Asynchronous form of GetScheduleItemsByRegion; the result is collected with
        ''' EndGetScheduleItemsByRegion.
        ''' </summary>
        Public Function BeginGetScheduleItemsByRegion(ByVal region As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetScheduleItemsByRegion", New Object() {region}, callback, asyncState)
        End Function
        
        Public Function EndGetScheduleItemsByRegion(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class
    
End Namespace
