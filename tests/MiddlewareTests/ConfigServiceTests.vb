Imports System.Diagnostics
Imports System.Web.Services.Protocols
Imports System.Xml

''' <summary>The configuration service client against the service stand-in, which edits SELRALIO.xml.</summary>
Public Class ConfigServiceTests
    Implements IDisposable
    ''' <summary>
    ''' Credentials handed to the service process at start and repeated on each API call; only
    ''' RefusalsAreSoapFaults sends a different password.
    ''' </summary>
    Private Const User As String = "admin", Pwd As String = "secret"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own service process, port
    ''' and config folder.
    ''' </summary>
    Private ReadOnly mService As Process
    Private ReadOnly mDir As String
    Private ReadOnly api As New WSClient.FangtoothWS.API

    Public Sub New()
        ' The folder holds a SELRALIO.xml with only the four Logger nodes, and it becomes the
        ' current directory; the service edits this file, and Nodes reads it back.
        mDir = UseConfig("")
        ' The port comes from a listener that FreeLoopbackPort has already stopped, so the service
        ' binds it afresh.
        Dim port As Integer = New FreeLoopbackPort().Port
        ' Arguments in order: port, quoted config path, user, password. Standard output is
        ' redirected so the constructor can wait on it.
        mService = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Bin, "ConfigService.exe") & """ " & port & " """ &
                                                      Path.Combine(mDir, "SELRALIO.xml") & """ " & User & " " & Pwd) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the service writes its first line, before the client is pointed at it or
        ' used.
        mService.StandardOutput.ReadLine()
        api.Url = "http://127.0.0.1:" & port & "/fangtoothws/api.asmx"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill, then WaitForExit, so this process has ended before the next test starts its own.
        mService.Kill()
        mService.WaitForExit()
    End Sub

    ''' <summary>SELRALIO.xml as the middleware reads it: the nodes of a kind, and each one's first attribute.</summary>
    Private Function Nodes(ByVal kind As String) As XmlNodeList
        Dim doc As New XmlDocument
        ' Reloaded from disk on every call so that it sees the service's latest write.
        doc.Load(Path.Combine(mDir, "SELRALIO.xml"))
        ' Only direct children of the root are matched; an unknown kind gives an empty list.
        Return doc.SelectNodes("/SELRALIOEMS/" & kind)
    End Function

    Private Function Logger(ByVal kind As String) As XmlNode
        ' Matches on the first attribute by position, which is type as UseConfig writes it; First
        ' throws if no Logger matches.
        Return Nodes("Logger").Cast(Of XmlNode).First(Function(n) n.Attributes.Item(0).Value = kind)
    End Function

    <Fact>
    Public Sub LoggersAreReadAndSet()
        ' UseConfig wrote the folder itself as both path loggers' Path, so the raw path starts
        ' equal to mDir.
        Assert.Equal(mDir, api.GetRawEventLogFilePath(User, Pwd).InnerText)
        api.SetRawEventLogFilePath("raw", User, Pwd)
        api.SetFilterEventLogFilePath("filtered", User, Pwd)
        api.SetTCPEventLogDetails("127.0.0.1", "100", User, Pwd)
        api.SetDataEventLogDetails("DSN=selralio", User, Pwd)
        ' Checked in the file rather than through the API, to show the setter persisted; Path is a
        ' path logger's only child.
        Assert.Equal("raw", Logger("RawEvents").ChildNodes.Item(0).InnerText)
        Assert.Equal("filtered", Logger("FilteredEvents").ChildNodes.Item(0).InnerText)
        ' A TCP logger's children are Address then Port, so index 1 is the port.
        Assert.Equal("100", Logger("TCP").ChildNodes.Item(1).InnerText)
        Assert.Equal("DSN=selralio", api.GetDataEventLogDetails(User, Pwd).InnerText)
        Assert.Equal("127.0.0.1", api.GetTCPEventLogDetails(User, Pwd).ChildNodes(0).InnerText)
    End Sub

    <Fact>
    Public Sub ReadersAreAddedEditedAndRemoved()
        api.SetCreateReaderDetails("Add", "Gate", "TCP", "VeldeRel", True, "COM3", "9600", "8", "None", "One", "Seq1", User, Pwd)
        api.SetCreateReaderDetails("Add", "Dock", "Serial", "VeldeRel", True, "COM1", "115200", "8", "None", "One", "Seq1", User, Pwd)
        ' Edit finds Gate by name and rewrites its flag, port and output, while its id and
        ' position stay.
        api.SetCreateReaderDetails("Edit", "Gate", "TCP", "VeldeRel", False, "COM4", "9600", "8", "None", "One", "Seq2", User, Pwd)
        Dim gate As XmlNode = Nodes("Reader")(0)
        ' Attributes in order: id, name, access mode, flag. Ids count from 1 in the order readers
        ' were added.
        Assert.Equal("1 Gate TCP False", String.Join(" ", gate.Attributes.Cast(Of XmlAttribute).Select(Function(a) a.Value)))
        Assert.Equal("Vendor=VeldeRel Port=COM4 BaudRate=9600 DataByte=8 Parity=None StopBits=One Output=Seq2",
                     String.Join(" ", gate.ChildNodes.Cast(Of XmlNode).Select(Function(c) c.Attributes.Item(0).Value & "=" & c.InnerText)))
        ' Dock was added second, so its id is 2.
        Assert.Equal("2", api.GetReaderDetails("Dock", User, Pwd).Attributes("id").Value)
        api.RemoveReaderDetails("Gate", User, Pwd)
        ' Single also asserts that exactly one Reader is left after Gate is removed.
        Assert.Equal("Dock", Nodes("Reader").Cast(Of XmlNode).Single().Attributes.Item(1).Value)
    End Sub

    <Fact>
    Public Sub FiltersAreAddedListedAndRemoved()
        api.SetCreateDuplicateFilterSettings("Add", "Duplicate9", "4", User, Pwd)
        api.SetCreateDeltaFilterSettings("Add", "Delta9", "20", User, Pwd)
        api.SetCreateMaskFilterSettings("Add", "Mask9", "E200,3000", User, Pwd)
        ' Edit replaces Mask9's list. "E2,30" is split at the comma into two child nodes, which
        ' are checked below as "E2 30".
        api.SetCreateMaskFilterSettings("Edit", "Mask9", "E2,30", User, Pwd)
        Assert.Equal("Mask9", api.GetFilterList("Mask", User, Pwd).InnerText)
        ' Three, not four: the Edit above changed Mask9 in place.
        Assert.Equal(3, api.GetAllFilters(User, Pwd).ChildNodes.Count)
        ' A Filter node's first attribute is its name.
        Dim mask As XmlNode = Nodes("Filter").Cast(Of XmlNode).First(Function(n) n.Attributes.Item(0).Value = "Mask9")
        Assert.Equal("E2 30", String.Join(" ", mask.ChildNodes.Cast(Of XmlNode).Select(Function(c) c.InnerText)))
        Assert.Equal("20", api.GetFilterSettings("Delta9", User, Pwd).InnerText)
        api.RemoveFilterDetails("Delta9", User, Pwd)
        Assert.Equal(2, Nodes("Filter").Count)
    End Sub

    <Fact>
    Public Sub SequencesNameExistingFiltersAsSequenceReadsThem()
        api.SetCreateMaskFilterSettings("Add", "MaskA", "E2", User, Pwd)
        api.SetCreateDuplicateFilterSettings("Add", "DuplicateA", "2", User, Pwd)
        ' Filter names are comma-separated. The space after the comma must not reach the stored
        ' name, because the read-back below compares exact strings.
        api.SetCreateSequenceSettings("Add", "SeqX", "MaskA, DuplicateA", User, Pwd)
        Assert.Equal("SeqX", api.GetSequenceList(User, Pwd).InnerText)
        ' Sequence reads SELRALIO.xml from the current directory, which UseConfig set to mDir, so
        ' it sees what the service wrote.
        Dim sequence As New SELRALIO.Sequence
        sequence.GetSettings("SeqX")
        Assert.Equal({"MaskA", "DuplicateA"}, sequence.arrFilters.Cast(Of String))
        sequence.Shutdown()
        api.RemoveSequenceDetails("SeqX", User, Pwd)
        Assert.Equal(0, Nodes("Sequence").Count)
    End Sub

    <Fact>
    Public Sub ListsOfChoices()
        Assert.Equal("VeldeRel", api.GetReaderTypeList(User, Pwd).InnerText)
        Assert.Equal("Serial TCP", String.Join(" ", api.GetReaderAccessModes("VeldeRel", User, Pwd).ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText)))
        Assert.Equal("5678", api.GetDatasize(User, Pwd).InnerText)
        Assert.Contains("9600", api.GetBaudRates(User, Pwd).ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.Contains("Even", api.GetParity(User, Pwd).ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText))
        Assert.Contains("OnePointFive", api.GetStopbits(User, Pwd).ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText))
        ' The service runs on the same host, so its port list must have as many entries as this
        ' machine's serial ports.
        Assert.Equal(IO.Ports.SerialPort.GetPortNames().Length, api.GetCOMPorts(User, Pwd).ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub RefusalsAreSoapFaults()
        Assert.Throws(Of SoapException)(Function() api.GetAllFilters(User, "wrong"))
        ' A sequence naming a filter that does not exist is refused, and the fault message names
        ' that filter.
        Dim fault As SoapException = Assert.Throws(Of SoapException)(Function() api.SetCreateSequenceSettings("Add", "SeqY", "NoSuchFilter", User, Pwd))
        Assert.Contains("NoSuchFilter", fault.Message)
        ' An action other than Add or Edit is refused.
        Assert.Throws(Of SoapException)(Function() api.SetCreateDeltaFilterSettings("Move", "Delta9", "1", User, Pwd))
        ' Nothing from the refused sequence reached the file.
        Assert.Equal(0, Nodes("Sequence").Count)
    End Sub
End Class
