''' <summary>
''' Exercises one shared SELRALIO.Base end to end: each test writes a configuration with UseConfig,
''' calls ClearTables and Initialize, sends reads, and checks the SQL tables and the XML logs in the
''' directory UseConfig returns. The first test feeds a read through a StandIn reader, the second
''' calls ParseTCPData directly, and the third sends notification messages to port 23 from two
''' threads. Each test calls Shutdown, and the next one calls Initialize on the same object.
''' </summary>
Public Class BaseTests
    ' Like Host, the process keeps one middleware: it listens on port 23 from its creation on.
    Private Shared ReadOnly middleware As New SELRALIO.Base

    <Fact>
    Public Sub NotificationIsLoggedAndFilteredBesideASerialAndADisabledReader()
        Using standIn As New StandIn()
            ' A serial reader before the TCP one, and a disabled one of another type after it.
            Dim dir As String = UseConfig(
                "<Reader id=""3"" name=""Bench"" type=""Serial"" enabled=""True""><Setting name=""Port"">COM9</Setting><Setting name=""Output"">Seq</Setting></Reader>" &
                "<Reader id=""2"" name=""Dock"" type=""TCP"" enabled=""True""><Setting name=""IP"">127.0.0.1</Setting><Setting name=""IPPort"">" & standIn.Port & "</Setting>" &
                "<Setting name=""NotifyAddress"">127.0.0.1</Setting><Setting name=""NotifyPort"">23</Setting><Setting name=""AntennaSequence"">0</Setting>" &
                "<Setting name=""Attenuation"">0</Setting><Setting name=""AutoStopTimer"">0</Setting><Setting name=""Output"">Seq</Setting></Reader>" &
                "<Reader id=""1"" name=""Off"" type=""Serial"" enabled=""False""><Setting name=""Port"">COM8</Setting><Setting name=""Output"">Seq</Setting></Reader>" &
                "<Sequence name=""Seq""><Filter>Mask1</Filter></Sequence><Filter name=""Mask1""><Setting name=""Mask"">E2</Setting></Filter>")
            ClearTables()
            Sql("insert into KaLocMst values (3, 'Gate')", "insert into KaDevMst values ('127.0.0.1', '0,1', 3)")
            middleware.Initialize()
            ' The fed line holds spaces, but the assertions below expect EventData E2000042 and
            ' antenna 1. They also expect TagLocid 3, the number in both rows inserted above.
            standIn.Feed("E200 0042 1")
            ' The read reaches the tables on other threads, so the test polls before it asserts.
            Assert.True(WaitUntil(Function() Sql("select TagLocid from katagtrn").Count > 0))
            ' A one-element array means exactly one row, so the serial and disabled readers add
            ' nothing.
            Assert.Equal({"3"}, Sql("select TagLocid from katagtrn"))
            Assert.Equal({"127.0.0.1 E2000042 1"}, Sql("select ReaderID || ' ' || EventData || ' ' || Antenna from rawlog"))
            Assert.Contains("<EventData>E2000042</EventData>", File.ReadAllText(Path.Combine(dir, "SELRALIO_RawLog.xml")))
            middleware.Shutdown()
        End Using
    End Sub

    <Fact>
    Public Sub EveryReadPassesMaskAndDeltaWhileTheirThreadsRun()
        Using standIn As New StandIn()
            UseConfig(
                "<Reader id=""1"" name=""Dock"" type=""TCP"" enabled=""True""><Setting name=""IP"">127.0.0.1</Setting><Setting name=""IPPort"">" & standIn.Port & "</Setting>" &
                "<Setting name=""NotifyAddress"">127.0.0.1</Setting><Setting name=""NotifyPort"">23</Setting><Setting name=""AntennaSequence"">0</Setting>" &
                "<Setting name=""Attenuation"">0</Setting><Setting name=""AutoStopTimer"">0</Setting><Setting name=""Output"">Seq</Setting></Reader>" &
                "<Sequence name=""Seq""><Filter>Mask1</Filter><Filter>Delta1</Filter></Sequence><Filter name=""Mask1""><Setting name=""Mask"">E2</Setting></Filter>" &
                "<Filter name=""Delta1""><Setting name=""TimeOut"">300</Setting></Filter>")
            ClearTables()
            middleware.Initialize()
            ' Reads arrive on this thread, as on a listener's, while the middleware's threads take them on.
            For n As Integer = 1 To 400
                ' ToString("0000") pads to four digits, so n = 7 gives E20007 and all 400 tags
                ' differ.
                middleware.ParseTCPData("E2" & n.ToString("0000"), "127.0.0.1", "0")
            Next
            ' The wait's outcome is not asserted. The distinct count checked after Shutdown
            ' decides the test.
            WaitUntil(Function() Sql("select count(*) from katagtrn")(0) = "400", 30)
            middleware.Shutdown()
            Assert.Equal({"400"}, Sql("select count(distinct TagID) from katagtrn"))
        End Using
    End Sub

    <Fact>
    Public Sub TwoReadersNotifyingAtOnceHaveEachReadStoredOnce()
        ' Neither reader can be reached: each is reported Connected False and still gets its sequence.
        Dim readerXml As String = "<Reader id=""{0}"" name=""Dock{0}"" type=""TCP"" enabled=""True""><Setting name=""IP"">127.0.0.{0}</Setting>" &
            "<Setting name=""IPPort"">" & New FreeLoopbackPort().Port & "</Setting><Setting name=""Output"">Seq</Setting></Reader>"
        Dim dir As String = UseConfig(String.Format(readerXml, 1) & String.Format(readerXml, 2) &
            "<Sequence name=""Seq""><Filter>Mask1</Filter><Filter>Delta1</Filter></Sequence><Filter name=""Mask1""><Setting name=""Mask"">E2</Setting></Filter>" &
            "<Filter name=""Delta1""><Setting name=""TimeOut"">300</Setting></Filter>")
        ClearTables()
        middleware.Initialize()
        Dim tags As New List(Of String)
        Dim bothReady As New Threading.Barrier(2)
        Dim senders As New List(Of Threading.Thread)
        For reader As Integer = 1 To 2
            ' Reader 1 uses tags E21001 to E21030 and reader 2 uses E22001 to E22030, so the two
            ' lists never overlap.
            Dim ip As String = "127.0.0." & reader, first As Integer = reader * 1000
            For t As Integer = 1 To 30
                tags.Add("E2" & (first + t))
            Next
            ' Like a reader at the end of each read cycle: one text notification of five new tags.
            senders.Add(New Threading.Thread(Sub()
                ' Six rounds of five tags cover a reader's 30 tags. Round r, tag t sends first +
                ' r*5 + t, so reader 2's last is 2000 + 25 + 5, giving E22030.
                For round As Integer = 0 To 5
                    Dim msg As String = "#Alien Reader Notification Message" & vbCrLf & "#IPAddress: " & ip & vbCrLf
                    For t As Integer = 1 To 5
                        msg &= "Tag:E2" & (first + round * 5 + t) & ", Ant:0" & vbCrLf
                    Next
                    ' Each thread waits here for the other, so both readers' messages for a round
                    ' go out together.
                    bothReady.SignalAndWait()
                    Using c As New Net.Sockets.TcpClient("127.0.0.1", 23)
                        ' Every message ends with the end line, a CRLF and a NUL character.
                        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(msg & "#End of Notification Message" & vbCrLf & ChrW(0))
                        c.GetStream().Write(bytes, 0, bytes.Length)
                    End Using
                Next
            End Sub))
        Next
        senders.ForEach(Sub(s) s.Start())
        senders.ForEach(Sub(s) s.Join())
        ' The 60 rows are the 30 tags of each of the two readers.
        WaitUntil(Function() Sql("select count(*) from katagtrn")(0) = "60", 30)
        middleware.Shutdown()
        ' Ordinal sorting matches the order Logged returns.
        tags.Sort(StringComparer.Ordinal)
        ' Each of the four stores must hold every tag exactly once, in the raw log, the filter log
        ' and katagtrn alike.
        Assert.Equal(tags, Sql("select EventData from rawlog order by EventData"))
        Assert.Equal(tags, Logged(Path.Combine(dir, "SELRALIO_RawLog.xml"), "//Data/EventData"))
        ' Only filter log entries whose Status is IN are compared.
        Assert.Equal(tags, Logged(Path.Combine(dir, "SELRALIO_FilterLog.xml"), "//Data[Status='IN']/EventData"))
        Assert.Equal(tags, Sql("select TagID from katagtrn order by TagID"))
    End Sub

    ''' <summary>The texts of the log file's nodes that the path selects, in order.</summary>
    Private Shared Function Logged(ByVal file As String, ByVal xpath As String) As List(Of String)
        Dim doc As New Xml.XmlDocument
        doc.Load(file)
        ' Sorting makes the result independent of the order the log file holds its entries in.
        Return doc.SelectNodes(xpath).Cast(Of Xml.XmlNode)().Select(Function(n) n.InnerText).OrderBy(Function(s) s, StringComparer.Ordinal).ToList()
    End Function
End Class
