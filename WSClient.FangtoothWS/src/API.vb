' Exposes a remote SOAP service as a client class that offers each remote operation in two forms:
' a blocking method, and a Begin/End pair for asynchronous use. Every method passes its arguments,
' in declared order, to the inherited protocol class. That class serializes them into a
' document-literal request, posts it to the Url set in the constructor and turns the reply back
' into objects. Every operation hands its reply back as a raw XmlNode, so reading fields out of
' the result is left to callers. Credentials travel as ordinary string arguments on every call, so
' the instance holds no login state; its only shared state is the endpoint and the inherited
' protocol settings.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The inherited protocol class reads these attributes, together with the per-method SOAP
''' attributes below, through reflection when it builds each request. The binding name ties the
''' methods to one binding. Removing the attributes or the base class stops every call from working,
''' and DebuggerStepThrough makes the debugger step over these members instead of into them.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="APISoap", [Namespace]:="http://tempuri.org/FangtoothWS/API")>  _
Public Class API
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    '''<remarks/>
    Public Sub New()
        ' The base constructor runs first so the inherited protocol state exists before Url is
        ' assigned on the next line.
        MyBase.New
        ' Sets the default endpoint that every request is posted to. A caller can assign Url after
        ' construction to aim the same instance at another server; the new value applies to calls
        ' made after the change.
        Me.Url = "http://wshost.example/fangtoothws/api.asmx"
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetRawEventLogFilePath", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetRawEventLogFilePath(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Invoke finds this method's SOAP metadata by the name string, so the string must match
        ' the method name exactly. It maps the array elements to the declared parameters by
        ' position, so UserName must stay first and Password second. The call blocks until the
        ' HTTP reply arrives, and a SOAP fault returned by the server surfaces as a SoapException
        ' rather than as a node.
        Dim results() As Object = Me.Invoke("GetRawEventLogFilePath", New Object() {UserName, Password})
        ' Index 0 of results holds the return value, and any out values would follow it; this
        ' operation has none. The reply is taken as a plain XmlNode, so no typed object is built.
        ' If the deserialized value is Nothing, the caller simply receives Nothing.
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetRawEventLogFilePath(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Starts the same request without blocking and returns at once. The callback runs when the
        ' reply has arrived, and asyncState comes back unchanged as the AsyncState of the returned
        ' IAsyncResult. The name string and argument order follow the same rules as in the
        ' blocking method.
        Return Me.BeginInvoke("GetRawEventLogFilePath", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetRawEventLogFilePath(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' EndInvoke waits if the request is still running, then returns the deserialized results
        ' or rethrows the error raised during the call. Pass it the IAsyncResult from
        ' BeginGetRawEventLogFilePath, because the first result is cast to this operation's return
        ' type.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetFilterEventLogFilePath", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetFilterEventLogFilePath(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' A separate remote operation with the same shape as GetRawEventLogFilePath. Both send
        ' only the two credential strings, so the server alone decides which path comes back in
        ' the node.
        Dim results() As Object = Me.Invoke("GetFilterEventLogFilePath", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetFilterEventLogFilePath(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Uses the same operation name string as the blocking call, so both the request element
        ' and the expected reply match GetFilterEventLogFilePath.
        Return Me.BeginInvoke("GetFilterEventLogFilePath", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetFilterEventLogFilePath(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' Only an IAsyncResult produced by BeginGetFilterEventLogFilePath belongs here. A failure
        ' in the request, such as a fault or a transport error, is raised from this call rather
        ' than from the Begin call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetTCPEventLogDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetTCPEventLogDetails(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Returns the TCP settings as one XmlNode, even though SetTCPEventLogDetails sends two
        ' separate values, IPAddress and PortNo. The layout inside the node is defined by the
        ' service, not by this class.
        Dim results() As Object = Me.Invoke("GetTCPEventLogDetails", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetTCPEventLogDetails(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends the same two-element array as the blocking call; callback and asyncState are
        ' passed only to BeginInvoke and are never part of the request.
        Return Me.BeginInvoke("GetTCPEventLogDetails", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetTCPEventLogDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetDataEventLogDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDataEventLogDetails(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Like the other getters, it sends only the credential pair. The matching setter,
        ' SetDataEventLogDetails, takes a single DSN string in addition to the credentials.
        Dim results() As Object = Me.Invoke("GetDataEventLogDetails", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetDataEventLogDetails(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Returns immediately; the IAsyncResult must later be passed to EndGetDataEventLogDetails
        ' to collect the reply or the error.
        Return Me.BeginInvoke("GetDataEventLogDetails", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetDataEventLogDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetReaderDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetReaderDetails(ByVal ReaderName As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' ReaderName goes first in the array, matching its place in the signature. With the
        ' Wrapped parameter style, each value is written under the element named after the
        ' parameter in its slot. Swapping ReaderName and UserName in the array would therefore
        ' send the reader name as UserName, and no error would be raised here.
        Dim results() As Object = Me.Invoke("GetReaderDetails", New Object() {ReaderName, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetReaderDetails(ByVal ReaderName As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The three arguments are passed in the same order as in GetReaderDetails, so both forms
        ' produce identical requests.
        Return Me.BeginInvoke("GetReaderDetails", New Object() {ReaderName, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetReaderDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' The cast to XmlNode applies to whatever the reply contained. An empty reply gives
        ' Nothing rather than an error at this point.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetReaderTypeList", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetReaderTypeList(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Takes only the credential pair; no argument narrows the list, so any filtering of the
        ' reply happens on the server or in the caller.
        Dim results() As Object = Me.Invoke("GetReaderTypeList", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetReaderTypeList(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Begin methods return the IAsyncResult for the call they started; keep it, because it is
        ' the only handle the matching End method accepts.
        Return Me.BeginInvoke("GetReaderTypeList", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetReaderTypeList(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetReaderAccessModes", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetReaderAccessModes(ByVal ReaderType As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' ReaderType comes first, ahead of the credentials. Its value is sent as text and is not
        ' checked here, so an unknown type reaches the server unchanged.
        Dim results() As Object = Me.Invoke("GetReaderAccessModes", New Object() {ReaderType, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetReaderAccessModes(ByVal ReaderType As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The argument order is the same as in GetReaderAccessModes, so ReaderType is index 0 and
        ' Password is index 2.
        Return Me.BeginInvoke("GetReaderAccessModes", New Object() {ReaderType, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetReaderAccessModes(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetCOMPorts", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetCOMPorts(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' GetCOMPorts, GetBaudRates, GetDatasize, GetParity and GetStopbits all send just the
        ' credential pair. SetCreateReaderDetails takes the matching serial settings (COMPort,
        ' BaudRate, DataByte, Parity, StopBits) as strings too, so no numeric conversion happens
        ' anywhere in this class.
        Dim results() As Object = Me.Invoke("GetCOMPorts", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetCOMPorts(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The request carries only UserName and Password; callback is called on completion whether
        ' the request succeeded or failed.
        Return Me.BeginInvoke("GetCOMPorts", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetCOMPorts(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetBaudRates", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetBaudRates(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' The rates come back as text inside XML, not as integers. A rate that a caller reads as
        ' 9600 and passes on to SetCreateReaderDetails is sent as the string 9600.
        Dim results() As Object = Me.Invoke("GetBaudRates", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetBaudRates(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Returns without waiting; EndGetBaudRates must be called with this result to get the node
        ' or to see any error.
        Return Me.BeginInvoke("GetBaudRates", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetBaudRates(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetDatasize", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetDatasize(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' On the setter side, the matching SetCreateReaderDetails parameter is named DataByte, not
        ' Datasize. Element names on the wire follow each method's own parameter names, so the two
        ' spellings stay separate.
        Dim results() As Object = Me.Invoke("GetDatasize", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetDatasize(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetDatasize", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetDatasize(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' Blocks until the Datasize request completes if it has not yet, then casts the first
        ' result to XmlNode.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetParity", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetParity(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Sends the same two strings as the other serial-setting getters; only the operation name
        ' differs, and that name is what selects the remote operation.
        Dim results() As Object = Me.Invoke("GetParity", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetParity(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The name string must match GetParity, since BeginInvoke takes its metadata from the
        ' blocking method of that name.
        Return Me.BeginInvoke("GetParity", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetParity(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetStopbits", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetStopbits(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' The returned node holds the reply XML as received; StopBits on the setter is a plain
        ' string, so the caller decides how a choice from this node is written.
        Dim results() As Object = Me.Invoke("GetStopbits", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetStopbits(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetStopbits", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetStopbits(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' Collects the GetStopbits reply. Calling it with a result from another Begin method would
        ' cast a reply shaped for a different operation.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetFilterList", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetFilterList(ByVal FilterType As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' FilterType is sent ahead of the credentials and is not validated here. Compare
        ' GetAllFilters, which sends no type argument.
        Dim results() As Object = Me.Invoke("GetFilterList", New Object() {FilterType, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetFilterList(ByVal FilterType As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' FilterType stays at index 0, matching the blocking call, so both forms name the elements
        ' the same way.
        Return Me.BeginInvoke("GetFilterList", New Object() {FilterType, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetFilterList(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetFilterSettings", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetFilterSettings(ByVal FilterName As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' FilterName selects one filter on the server. The reply is a raw node, so a name that
        ' matches nothing is reported only in whatever the service returns, or by a fault.
        Dim results() As Object = Me.Invoke("GetFilterSettings", New Object() {FilterName, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetFilterSettings(ByVal FilterName As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Callback and asyncState stay local to the client; only FilterName, UserName and Password
        ' are serialized.
        Return Me.BeginInvoke("GetFilterSettings", New Object() {FilterName, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetFilterSettings(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetAllFilters", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetAllFilters(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Unlike GetFilterList, it takes no FilterType, so the service receives only the
        ' credentials.
        Dim results() As Object = Me.Invoke("GetAllFilters", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetAllFilters(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Same request as GetAllFilters, started asynchronously; the reply or error is collected
        ' with EndGetAllFilters.
        Return Me.BeginInvoke("GetAllFilters", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetAllFilters(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetSequenceList", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetSequenceList(ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Takes only the credential pair, like GetAllFilters; the sequence list comes back as one
        ' XmlNode for the caller to walk.
        Dim results() As Object = Me.Invoke("GetSequenceList", New Object() {UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetSequenceList(ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetSequenceList", New Object() {UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetSequenceList(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/GetSequenceSettings", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetSequenceSettings(ByVal SequenceName As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' SequenceName goes first, in the same slot that ReaderName and FilterName take in the
        ' other single-item getters.
        Dim results() As Object = Me.Invoke("GetSequenceSettings", New Object() {SequenceName, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginGetSequenceSettings(ByVal SequenceName As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The argument order matches GetSequenceSettings, so SequenceName is index 0 and the
        ' credentials follow.
        Return Me.BeginInvoke("GetSequenceSettings", New Object() {SequenceName, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndGetSequenceSettings(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetRawEventLogFilePath", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetRawEventLogFilePath(ByVal FilePath As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' FilePath is sent as text and is not checked here; the server decides whether it is
        ' accepted. The result is a node the caller must inspect to learn the outcome, because a
        ' rejection that is not a SOAP fault raises no exception in this class.
        Dim results() As Object = Me.Invoke("SetRawEventLogFilePath", New Object() {FilePath, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetRawEventLogFilePath(ByVal FilePath As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Changing the parameter order here without the same change in SetRawEventLogFilePath
        ' would make the two forms send values under different element names.
        Return Me.BeginInvoke("SetRawEventLogFilePath", New Object() {FilePath, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetRawEventLogFilePath(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetFilterEventLogFilePath", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetFilterEventLogFilePath(ByVal FilePath As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Same shape as SetRawEventLogFilePath but a separate remote operation. FilePath, UserName
        ' and Password are sent in that order.
        Dim results() As Object = Me.Invoke("SetFilterEventLogFilePath", New Object() {FilePath, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetFilterEventLogFilePath(ByVal FilePath As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("SetFilterEventLogFilePath", New Object() {FilePath, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetFilterEventLogFilePath(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' Any fault raised by the set request appears here as an exception, not at the Begin call
        ' that sent it.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetTCPEventLogDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetTCPEventLogDetails(ByVal IPAddress As String, ByVal PortNo As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' PortNo is a string, so a port such as 8080 travels as the text 8080. Nothing here checks
        ' the port's range or whether IPAddress parses. The four values must stay in the order
        ' IPAddress, PortNo, UserName, Password.
        Dim results() As Object = Me.Invoke("SetTCPEventLogDetails", New Object() {IPAddress, PortNo, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetTCPEventLogDetails(ByVal IPAddress As String, ByVal PortNo As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Four request values are passed, then callback and asyncState, which are not serialized.
        Return Me.BeginInvoke("SetTCPEventLogDetails", New Object() {IPAddress, PortNo, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetTCPEventLogDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetDataEventLogDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetDataEventLogDetails(ByVal DSN As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' DSN is passed through unchanged as one string, ahead of the credentials. Its format is
        ' whatever the service expects.
        Dim results() As Object = Me.Invoke("SetDataEventLogDetails", New Object() {DSN, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetDataEventLogDetails(ByVal DSN As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends DSN, UserName and Password in that order; the reply is collected with
        ' EndSetDataEventLogDetails.
        Return Me.BeginInvoke("SetDataEventLogDetails", New Object() {DSN, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetDataEventLogDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetCreateReaderDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetCreateReaderDetails(ByVal AddEditMode As String, ByVal ReaderName As String, ByVal ReaderAccess As String, ByVal ReaderType As String, ByVal Enabled As Boolean, ByVal COMPort As String, ByVal BaudRate As String, ByVal DataByte As String, ByVal Parity As String, ByVal StopBits As String, ByVal SequenceName As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Thirteen arguments are passed by position, from AddEditMode at index 0 to Password at
        ' index 12. Enabled, at index 4, is the only value that is not a string; the XML
        ' serializer writes it as the text true or false. Adding, removing or reordering a
        ' parameter requires the same change to this array and to the Begin overload, or values
        ' land under the wrong element names.
        Dim results() As Object = Me.Invoke("SetCreateReaderDetails", New Object() {AddEditMode, ReaderName, ReaderAccess, ReaderType, Enabled, COMPort, BaudRate, DataByte, Parity, StopBits, SequenceName, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetCreateReaderDetails(ByVal AddEditMode As String, ByVal ReaderName As String, ByVal ReaderAccess As String, ByVal ReaderType As String, ByVal Enabled As Boolean, ByVal COMPort As String, ByVal BaudRate As String, ByVal DataByte As String, ByVal Parity As String, ByVal StopBits As String, ByVal SequenceName As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Repeats the blocking call's thirteen-element array exactly; callback and asyncState are
        ' handed only to BeginInvoke.
        Return Me.BeginInvoke("SetCreateReaderDetails", New Object() {AddEditMode, ReaderName, ReaderAccess, ReaderType, Enabled, COMPort, BaudRate, DataByte, Parity, StopBits, SequenceName, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetCreateReaderDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' The reply to a create or edit is a node rather than a success flag, so the caller reads
        ' the outcome from the XML.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/RemoveReaderDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RemoveReaderDetails(ByVal ReaderName As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' ReaderName identifies the reader to remove. The call sends just that name and the
        ' credentials, with no mode argument like the one SetCreateReaderDetails takes.
        Dim results() As Object = Me.Invoke("RemoveReaderDetails", New Object() {ReaderName, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginRemoveReaderDetails(ByVal ReaderName As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The order matches RemoveReaderDetails, with ReaderName at index 0.
        Return Me.BeginInvoke("RemoveReaderDetails", New Object() {ReaderName, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRemoveReaderDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetCreateDuplicateFilterSettings", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetCreateDuplicateFilterSettings(ByVal AddEditMode As String, ByVal FilterName As String, ByVal Timespan As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' AddEditMode, FilterName and Timespan are all strings. The service reads AddEditMode to
        ' choose between adding and editing, and this class passes its value through without
        ' checking it.
        Dim results() As Object = Me.Invoke("SetCreateDuplicateFilterSettings", New Object() {AddEditMode, FilterName, Timespan, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetCreateDuplicateFilterSettings(ByVal AddEditMode As String, ByVal FilterName As String, ByVal Timespan As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Keeps the blocking call's five-element order, so Timespan sits at index 2.
        Return Me.BeginInvoke("SetCreateDuplicateFilterSettings", New Object() {AddEditMode, FilterName, Timespan, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetCreateDuplicateFilterSettings(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetCreateDeltaFilterSettings", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetCreateDeltaFilterSettings(ByVal AddEditMode As String, ByVal FilterName As String, ByVal Timeout As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' Has the same layout as the duplicate-filter call, with Timeout in place of Timespan;
        ' each value is written under its own parameter's element name, so the two fields cannot
        ' be swapped by the service.
        Dim results() As Object = Me.Invoke("SetCreateDeltaFilterSettings", New Object() {AddEditMode, FilterName, Timeout, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetCreateDeltaFilterSettings(ByVal AddEditMode As String, ByVal FilterName As String, ByVal Timeout As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends AddEditMode, FilterName, Timeout and the credentials, in that order.
        Return Me.BeginInvoke("SetCreateDeltaFilterSettings", New Object() {AddEditMode, FilterName, Timeout, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetCreateDeltaFilterSettings(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetCreateMaskFilterSettings", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetCreateMaskFilterSettings(ByVal AddEditMode As String, ByVal FilterName As String, ByVal MaskValues As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' MaskValues is a single string; any list inside it is packed and read by the caller and
        ' the service, not split here.
        Dim results() As Object = Me.Invoke("SetCreateMaskFilterSettings", New Object() {AddEditMode, FilterName, MaskValues, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetCreateMaskFilterSettings(ByVal AddEditMode As String, ByVal FilterName As String, ByVal MaskValues As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Five request values, in the same order as SetCreateMaskFilterSettings.
        Return Me.BeginInvoke("SetCreateMaskFilterSettings", New Object() {AddEditMode, FilterName, MaskValues, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetCreateMaskFilterSettings(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/RemoveFilterDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RemoveFilterDetails(ByVal FilterName As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' FilterName is the only value besides the credentials; the same removal call serves every
        ' filter kind created by the three SetCreate filter methods.
        Dim results() As Object = Me.Invoke("RemoveFilterDetails", New Object() {FilterName, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginRemoveFilterDetails(ByVal FilterName As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Starts the removal asynchronously; the reply or error is collected with
        ' EndRemoveFilterDetails.
        Return Me.BeginInvoke("RemoveFilterDetails", New Object() {FilterName, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRemoveFilterDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/SetCreateSequenceSettings", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function SetCreateSequenceSettings(ByVal AddEditMode As String, ByVal SequenceName As String, ByVal FilterNames As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' FilterNames is one string rather than an array, so several filter names have to be
        ' combined into it by the caller, in whatever form the service parses.
        Dim results() As Object = Me.Invoke("SetCreateSequenceSettings", New Object() {AddEditMode, SequenceName, FilterNames, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginSetCreateSequenceSettings(ByVal AddEditMode As String, ByVal SequenceName As String, ByVal FilterNames As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' FilterNames stays at index 2, matching the blocking call.
        Return Me.BeginInvoke("SetCreateSequenceSettings", New Object() {AddEditMode, SequenceName, FilterNames, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndSetCreateSequenceSettings(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/FangtoothWS/API/RemoveSequenceDetails", RequestNamespace:="http://tempuri.org/FangtoothWS/API", ResponseNamespace:="http://tempuri.org/FangtoothWS/API", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RemoveSequenceDetails(ByVal SequenceName As String, ByVal UserName As String, ByVal Password As String) As System.Xml.XmlNode
        ' SequenceName is sent first, then the credentials, the same layout as RemoveReaderDetails
        ' and RemoveFilterDetails.
        Dim results() As Object = Me.Invoke("RemoveSequenceDetails", New Object() {SequenceName, UserName, Password})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginRemoveSequenceDetails(ByVal SequenceName As String, ByVal UserName As String, ByVal Password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Callback and asyncState are not serialized; only SequenceName, UserName and Password
        ' reach the server.
        Return Me.BeginInvoke("RemoveSequenceDetails", New Object() {SequenceName, UserName, Password}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndRemoveSequenceDetails(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        ' Waits for the removal to finish if needed, then returns the results or rethrows the
        ' error from the request.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' The first result is the reply node; with no out parameters, it is the only element the
        ' code reads.
        Return CType(results(0),System.Xml.XmlNode)
    End Function
End Class
