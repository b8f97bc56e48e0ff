' Stand-in for the configuration web service that WSClient.FangtoothWS.API calls, which is not in
' the project. A SOAP 1.1 (document/literal, wrapped) endpoint on 127.0.0.1 at
' /fangtoothws/api.asmx that reads and edits SELRALIO.xml in the layout Base, Sequence and
' Filters read, saving each change at once.
'   mono ConfigService.exe PORT PATH\TO\SELRALIO.xml USER PASSWORD
Imports System.Net

''' <summary>
''' Serves SOAP calls over HttpListener one at a time: Main passes each request to Answer, which
''' reads the operation name and its parameters from the Body, checks the user name and password,
''' and hands them to Operate. Operate loads SELRALIO.xml afresh for every call. Get operations
''' return a copy of a node or a built list without saving, while Set and Remove operations edit the
''' loaded document and then save it. Any exception becomes a status 500 fault, with faultcode
''' Client for a ClientFault and Server for anything else.
''' </summary>
Public Module Service
    Private Const Ns As String = "http://tempuri.org/FangtoothWS/API"
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ConfigPath, User, Password As String

    ''' <summary>A request the service refuses; it answers as a SOAP fault from the client.</summary>
    Private Class ClientFault
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Sub Main(ByVal args() As String)
        If args.Length < 4 Then
            Console.WriteLine("usage: ConfigService PORT SELRALIO.xml USER PASSWORD")
            Environment.Exit(1)
        End If
        ConfigPath = args(1)
        User = args(2)
        Password = args(3)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/fangtoothws/")
        listener.Start()
        Console.WriteLine("configuration service ready on http://127.0.0.1:" & args(0) & "/fangtoothws/api.asmx")
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine("request failed: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim reply As New XmlDocument
        Dim status As Integer = 200
        Dim op As String = ""
        Try
            Dim request As New XmlDocument
            request.XmlResolver = Nothing
            request.Load(context.Request.InputStream)
            Dim body As XmlNode = request.DocumentElement.Item("Body", SoapNs)
            Dim call_ As XmlElement = CType(body.FirstChild, XmlElement)
            op = call_.LocalName
            Dim params As New Dictionary(Of String, String)
            For Each p As XmlNode In call_.ChildNodes
                params(p.LocalName) = p.InnerText
            Next
            If Arg(params, "UserName") <> User OrElse Arg(params, "Password") <> Password Then
                Throw New ClientFault("Wrong user name or password")
            End If
            Dim result As XmlNode = Operate(op, params)
            reply.LoadXml("<soap:Envelope xmlns:soap=""" & SoapNs & """><soap:Body><" & op & "Response xmlns=""" & Ns & """><" & op & "Result/></" & op & "Response></soap:Body></soap:Envelope>")
            reply.GetElementsByTagName(op & "Result")(0).AppendChild(reply.ImportNode(result, True))
        Catch ex As Exception
            status = 500
            reply.LoadXml("<soap:Envelope xmlns:soap=""" & SoapNs & """><soap:Body><soap:Fault><faultcode>soap:" & _
                          If(TypeOf ex Is ClientFault, "Client", "Server") & "</faultcode><faultstring/><detail/></soap:Fault></soap:Body></soap:Envelope>")
            reply.GetElementsByTagName("faultstring")(0).InnerText = ex.Message
        End Try
        Console.WriteLine(op & ": " & status)
        context.Response.StatusCode = status
        context.Response.ContentType = "text/xml; charset=utf-8"
        Using writer As New XmlTextWriter(context.Response.OutputStream, New Text.UTF8Encoding(False))
            reply.WriteTo(writer)
        End Using
    End Sub

    ''' <summary>A parameter left out of the request is Nothing.</summary>
    Private Function Arg(ByVal params As Dictionary(Of String, String), ByVal name As String) As String
        If params.ContainsKey(name) Then Return params(name)
        Return Nothing
    End Function

    Private Function Operate(ByVal op As String, ByVal p As Dictionary(Of String, String)) As XmlNode
        Dim doc As New XmlDocument
        doc.Load(ConfigPath)
        Dim root As XmlElement = doc.DocumentElement
        Dim answer As XmlNode
        Select Case op
            Case "GetRawEventLogFilePath" : Return Logger(doc, "RawEvents", "Path").Clone()
            Case "GetFilterEventLogFilePath" : Return Logger(doc, "FilteredEvents", "Path").Clone()
            Case "GetTCPEventLogDetails" : Return Logger(doc, "TCP", "Address", "Port").Clone()
            Case "GetDataEventLogDetails" : Return Logger(doc, "Data", "DSN").Clone()
            Case "SetRawEventLogFilePath" : answer = SetLogger(doc, "RawEvents", {"Path", "FilePath"}, p)
            Case "SetFilterEventLogFilePath" : answer = SetLogger(doc, "FilteredEvents", {"Path", "FilePath"}, p)
            Case "SetTCPEventLogDetails" : answer = SetLogger(doc, "TCP", {"Address", "IPAddress", "Port", "PortNo"}, p)
            Case "SetDataEventLogDetails" : answer = SetLogger(doc, "Data", {"DSN", "DSN"}, p)
            Case "GetReaderDetails" : Return Named(doc, "Reader", Arg(p, "ReaderName")).Clone()
            Case "SetCreateReaderDetails" : answer = SetReader(doc, p)
            Case "RemoveReaderDetails" : answer = Remove(Named(doc, "Reader", Arg(p, "ReaderName")))
            Case "GetFilterList" : Return List(doc, "Filters", "Filter", Names(doc, "Filter").FindAll(Function(n) n.Contains(Arg(p, "FilterType"))))
            Case "GetAllFilters" : Return List(doc, "Filters", "Filter", Names(doc, "Filter"))
            Case "GetFilterSettings" : Return Named(doc, "Filter", Arg(p, "FilterName")).Clone()
            Case "SetCreateDuplicateFilterSettings" : answer = SetFilter(doc, p, "TimeSpan", {Arg(p, "Timespan")})
            Case "SetCreateDeltaFilterSettings" : answer = SetFilter(doc, p, "TimeOut", {Arg(p, "Timeout")})
            Case "SetCreateMaskFilterSettings" : answer = SetFilter(doc, p, "Mask", Split(Arg(p, "MaskValues"), ","))
            Case "RemoveFilterDetails" : answer = Remove(Named(doc, "Filter", Arg(p, "FilterName")))
            Case "GetSequenceList" : Return List(doc, "Sequences", "Sequence", Names(doc, "Sequence"))
            Case "GetSequenceSettings" : Return Named(doc, "Sequence", Arg(p, "SequenceName")).Clone()
            Case "SetCreateSequenceSettings" : answer = SetSequence(doc, p)
            Case "RemoveSequenceDetails" : answer = Remove(Named(doc, "Sequence", Arg(p, "SequenceName")))
            Case "GetReaderTypeList" : Return List(doc, "ReaderTypes", "ReaderType", New List(Of String)({"VeldeRel"}))
            Case "GetReaderAccessModes"
                If Arg(p, "ReaderType") <> "VeldeRel" Then Throw New ClientFault("Unknown reader type " & Arg(p, "ReaderType"))
                Return List(doc, "AccessModes", "AccessMode", New List(Of String)({"Serial", "TCP"}))
            Case "GetCOMPorts" : Return List(doc, "COMPorts", "COMPort", New List(Of String)(IO.Ports.SerialPort.GetPortNames()))
            Case "GetBaudRates" : Return List(doc, "BaudRates", "BaudRate", New List(Of String)({"300", "600", "1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"}))
            Case "GetDatasize" : Return List(doc, "DataSizes", "DataSize", New List(Of String)({"5", "6", "7", "8"}))
            Case "GetParity" : Return List(doc, "ParityList", "Parity", New List(Of String)([Enum].GetNames(GetType(IO.Ports.Parity))))
            Case "GetStopbits" : Return List(doc, "StopBitsList", "StopBits", New List(Of String)([Enum].GetNames(GetType(IO.Ports.StopBits))))
            Case Else : Throw New ClientFault("Unknown operation " & op)
        End Select
        doc.Save(ConfigPath)
        Return answer
    End Function

    ''' <summary>The Logger node whose first attribute names the kind, made with its children when missing.</summary>
    Private Function Logger(ByVal doc As XmlDocument, ByVal kind As String, ByVal ParamArray children() As String) As XmlElement
        For Each node As XmlElement In doc.SelectNodes("/SELRALIOEMS/Logger")
            If node.Attributes(0).Value = kind Then Return node
        Next
        Dim made As XmlElement = doc.CreateElement("Logger")
        made.SetAttribute("type", kind)
        For Each child As String In children
            made.AppendChild(doc.CreateElement(child))
        Next
        Return CType(doc.DocumentElement.PrependChild(made), XmlElement)
    End Function

    ''' <summary>pairs holds, for each child of the logger in order, its element name and its parameter.</summary>
    Private Function SetLogger(ByVal doc As XmlDocument, ByVal kind As String, ByVal pairs() As String, ByVal p As Dictionary(Of String, String)) As XmlNode
        Dim names As New List(Of String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            names.Add(pairs(i))
        Next
        Dim node As XmlElement = Logger(doc, kind, names.ToArray())
        For i As Integer = 0 To pairs.Length - 1 Step 2
            node.ChildNodes(i \ 2).InnerText = Arg(p, pairs(i + 1))
        Next
        Return node
    End Function

    ''' <summary>The node of that kind whose first attribute is the name; an unknown name is a fault.</summary>
    Private Function Named(ByVal doc As XmlDocument, ByVal kind As String, ByVal name As String) As XmlElement
        Dim found As XmlElement = Find(doc, kind, name)
        If found Is Nothing Then Throw New ClientFault("Unknown " & kind & " " & name)
        Return found
    End Function

    ''' <summary>A Reader's name is its second attribute (after id); any other node's, its first.</summary>
    Private Function NodeName(ByVal node As XmlElement) As String
        Return node.Attributes(If(node.Name = "Reader", 1, 0)).Value
    End Function

    Private Function Find(ByVal doc As XmlDocument, ByVal kind As String, ByVal name As String) As XmlElement
        For Each node As XmlElement In doc.SelectNodes("/SELRALIOEMS/" & kind)
            If NodeName(node) = name Then Return node
        Next
        Return Nothing
    End Function

    Private Function Names(ByVal doc As XmlDocument, ByVal kind As String) As List(Of String)
        Dim result As New List(Of String)
        For Each node As XmlElement In doc.SelectNodes("/SELRALIOEMS/" & kind)
            result.Add(NodeName(node))
        Next
        Return result
    End Function

    Private Function List(ByVal doc As XmlDocument, ByVal outer As String, ByVal inner As String, ByVal values As List(Of String)) As XmlNode
        Dim result As XmlElement = doc.CreateElement(outer)
        For Each v As String In values
            result.AppendChild(doc.CreateElement(inner)).InnerText = v
        Next
        Return result
    End Function

    Private Function Remove(ByVal node As XmlElement) As XmlNode
        node.ParentNode.RemoveChild(node)
        Return node
    End Function

    ''' <summary>Add makes a new node with that name (a name in use is a fault); Edit takes the existing one.</summary>
    Private Function AddOrEdit(ByVal doc As XmlDocument, ByVal kind As String, ByVal mode As String, ByVal name As String) As XmlElement
        If mode = "Edit" Then Return Named(doc, kind, name)
        If mode <> "Add" Then Throw New ClientFault("AddEditMode must be Add or Edit, not " & mode)
        If Find(doc, kind, name) IsNot Nothing Then Throw New ClientFault(kind & " " & name & " exists")
        Return CType(doc.DocumentElement.AppendChild(doc.CreateElement(kind)), XmlElement)
    End Function

    ''' <summary>Sets the child whose first attribute names the setting, adding it when missing.</summary>
    Private Sub Setting(ByVal node As XmlElement, ByVal name As String, ByVal value As String)
        For Each child As XmlElement In node.ChildNodes
            If child.Attributes(0).Value = name Then
                child.InnerText = value
                Return
            End If
        Next
        Dim made As XmlElement = node.OwnerDocument.CreateElement("Setting")
        made.SetAttribute("name", name)
        made.InnerText = value
        node.AppendChild(made)
    End Sub

    Private Function SetReader(ByVal doc As XmlDocument, ByVal p As Dictionary(Of String, String)) As XmlNode
        Dim mode As String = Arg(p, "AddEditMode")
        Dim node As XmlElement = AddOrEdit(doc, "Reader", mode, Arg(p, "ReaderName"))
        If mode = "Add" Then
            Dim id As Long = 0
            For Each reader As XmlElement In doc.SelectNodes("/SELRALIOEMS/Reader")
                If IsNumeric(reader.GetAttribute("id")) Then id = Math.Max(id, CLng(reader.GetAttribute("id")))
            Next
            node.SetAttribute("id", CStr(id + 1))
            node.SetAttribute("name", Arg(p, "ReaderName"))
        End If
        node.SetAttribute("type", Arg(p, "ReaderAccess"))
        node.SetAttribute("enabled", If(Arg(p, "Enabled") = "true", "True", "False"))
        For Each pair As String() In {New String() {"Vendor", "ReaderType"}, New String() {"Port", "COMPort"}, New String() {"BaudRate", "BaudRate"},
                                      New String() {"DataByte", "DataByte"}, New String() {"Parity", "Parity"}, New String() {"StopBits", "StopBits"},
                                      New String() {"Output", "SequenceName"}}
            Setting(node, pair(0), Arg(p, pair(1)))
        Next
        Return node
    End Function

    Private Function SetFilter(ByVal doc As XmlDocument, ByVal p As Dictionary(Of String, String), ByVal setting As String, ByVal values() As String) As XmlNode
        Dim node As XmlElement = AddOrEdit(doc, "Filter", Arg(p, "AddEditMode"), Arg(p, "FilterName"))
        node.RemoveAll()
        node.SetAttribute("name", Arg(p, "FilterName"))
        For Each v As String In values
            Dim made As XmlElement = doc.CreateElement("Setting")
            made.SetAttribute("name", setting)
            made.InnerText = v.Trim()
            node.AppendChild(made)
        Next
        Return node
    End Function

    Private Function SetSequence(ByVal doc As XmlDocument, ByVal p As Dictionary(Of String, String)) As XmlNode
        Dim filters() As String = Split(Arg(p, "FilterNames"), ",")
        For Each f As String In filters
            Named(doc, "Filter", f.Trim())
        Next
        Dim node As XmlElement = AddOrEdit(doc, "Sequence", Arg(p, "AddEditMode"), Arg(p, "SequenceName"))
        node.RemoveAll()
        node.SetAttribute("name", Arg(p, "SequenceName"))
        For Each f As String In filters
            node.AppendChild(doc.CreateElement("Filter")).InnerText = f.Trim()
        Next
        Return node
    End Function
End Module
