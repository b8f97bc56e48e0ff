Imports System.Data.Odbc
Imports System.Diagnostics

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The middleware reads SELRALIO.xml and aiconfig.xml from the current directory and keeps its
''' data in the PostgreSQL database that aiconfig.xml names (started by scripts/test).
''' </summary>
Public Module TestSupport
    Public ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>A fresh folder holding the given SELRALIO.xml and the shipped aiconfig.xml, made current.</summary>
    Public Function UseConfig(ByVal selralioXml As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "selralio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "SELRALIO.xml"), "<SELRALIOEMS>" & _
            "<Logger type=""RawEvents""><Path>" & dir & "</Path></Logger>" & _
            "<Logger type=""FilteredEvents""><Path>" & dir & "</Path></Logger>" & _
            "<Logger type=""TCP""><Address>127.0.0.1</Address><Port>100</Port></Logger>" & _
            "<Logger type=""Data""><DSN>" & ConnectionString() & "</DSN></Logger>" & selralioXml & "</SELRALIOEMS>")
        File.Copy(Path.Combine(Bin, "aiconfig.xml"), Path.Combine(dir, "aiconfig.xml"))
        Environment.CurrentDirectory = dir
        Return dir
    End Function

    Public Function ConnectionString() As String
        Dim doc As New System.Xml.XmlDocument
        doc.Load(Path.Combine(Bin, "aiconfig.xml"))
        Return doc.DocumentElement.InnerText.Trim()
    End Function

    ''' <summary>Empties the tables, then runs the statements; gives the first column of the last one's rows.</summary>
    Public Function Sql(ByVal ParamArray statements() As String) As List(Of String)
        Dim result As New List(Of String)
        Using conn As New OdbcConnection(ConnectionString())
            conn.Open()
            For Each s As String In statements
                result.Clear()
                Using cmd As New OdbcCommand(s, conn), rdr As OdbcDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        result.Add(CStr(rdr(0)))
                    End While
                End Using
            Next
        End Using
        Return result
    End Function

    Public Sub ClearTables()
        Sql("truncate rawlog, filterlog, kaipaddr, KaDevMst, KaLocMst, katagtrn, KaItmMap, KaItmMst")
    End Sub

    ''' <summary>Reads as the middleware caches them: reader, tag, time, antenna.</summary>
    Public Function Reads(ByVal ParamArray rows()() As Object) As DataRow()
        Dim dt As New DataTable
        dt.Columns.Add("ReaderID")
        dt.Columns.Add("EventData")
        dt.Columns.Add("Timestamp", GetType(DateTime))
        dt.Columns.Add("Antenna")
        For Each r As Object() In rows
            dt.Rows.Add(r)
        Next
        Return dt.Select()
    End Function

    ''' <summary>Polls until the condition holds or the seconds pass.</summary>
    Public Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 15) As Boolean
        Dim until As DateTime = Now.AddSeconds(seconds)
        While Now < until
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        End While
        Return condition()
    End Function
End Module

''' <summary>The reader stand-in as its own process on a free loopback port; reads are fed on its input.</summary>
Public NotInheritable Class StandIn
    Implements IDisposable
    Public ReadOnly Port As Integer
    Private ReadOnly mProcess As Process

    Public Sub New()
        Port = New FreeLoopbackPort().Port
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Bin, "ReaderStandIn.exe") & """ --port " & Port)
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        mProcess = Process.Start(psi)
        mProcess.StandardOutput.ReadLine()
        Dim drain As New Threading.Thread(Sub() mProcess.StandardOutput.ReadToEnd())
        drain.IsBackground = True
        drain.Start()
    End Sub

    Public Sub Feed(ByVal tagAndAntenna As String)
        mProcess.StandardInput.WriteLine(tagAndAntenna)
        mProcess.StandardInput.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.WaitForExit(5000)
    End Sub
End Class

''' <summary>A free port on the loopback address.</summary>
Public Class FreeLoopbackPort
    Public ReadOnly Port As Integer
    Public Sub New()
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Sub
End Class
