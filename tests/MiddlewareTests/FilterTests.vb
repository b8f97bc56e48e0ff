''' <summary>
''' Tests SELRALIO.Filters directly. Each test writes its own SELRALIO.xml through UseConfig,
''' empties the database tables, loads one filter's settings by name, queues reads built by Reads
''' and then checks katagtrn through Sql. One Filters object serves a whole test, so what an earlier
''' process call kept decides what a later call passes. The Delta and alert paths produce output
''' without an explicit process call, so those tests poll their log files with WaitUntil. Every test
''' ends with Shutdown.
''' </summary>
Public Class FilterTests
    ''' <summary>
    ''' Used as the reader column of most reads.
    ''' </summary>
    Private Const Ip As String = "127.0.0.1"

    <Fact>
    Public Sub DuplicateDropsARepeatInsideItsTimeSpan()
        UseConfig("<Filter name=""Duplicate1""><Setting name=""TimeSpan"">2</Setting></Filter>")
        ClearTables()
        Dim f As New SELRALIO.Filters
        f.DuplicateGetSettings("Duplicate1")
        ' Starts five seconds back so that every read, up to t+3, lies in the past.
        Dim t As DateTime = Now.AddSeconds(-5)
        ' With a 2-second span: T1 at t+1 falls inside T1's window from t and is dropped, T2
        ' passes, and T1 at t+3 lies beyond the span.
        f.AddDataEvents(Reads({Ip, "T1", t, "0"}, {Ip, "T1", t.AddSeconds(1), "0"}, {Ip, "T2", t.AddSeconds(1), "0"}, {Ip, "T1", t.AddSeconds(3), "0"}))
        Assert.True(f.DuplicateFilterProcess("dtTempTable", True))
        ' The first pass stores T1 and T2 once each.
        Assert.Equal({"T1", "T2"}, Sql("select TagID from katagtrn order by TagID"))
        ' The read after the span starts a window of its own and passes again.
        Assert.True(f.DuplicateFilterProcess("dtTempTable", True))
        Assert.Equal({"T1", "T1", "T2"}, Sql("select TagID from katagtrn order by TagID"))
        f.Shutdown()
    End Sub

    <Fact>
    Public Sub MaskKeepsOnlyMatchingTagsStoredWithTheirLocation()
        ' A read named by its reader's id is stored with that reader's IP.
        UseConfig("<Reader id=""1""><Setting name=""IP"">127.0.0.1</Setting></Reader><Reader id=""2""><Setting name=""IP"">127.0.0.2</Setting></Reader>" &
                  "<Filter name=""Mask1""><Setting name=""Mask"">E200</Setting></Filter>")
        ClearTables()
        Sql("insert into KaLocMst values (7, 'Dock door 7')", "insert into KaDevMst values ('127.0.0.1', '0,1', 7)")
        Dim f As New SELRALIO.Filters
        f.MaskGetSettings("Mask1")
        ' The first read is named by reader id "1" and starts with E200; the second starts with
        ' 3000 and fails the mask.
        f.AddDataEvents(Reads({"1", "E2001111", Now, "1"}, {Ip, "30001111", Now, "1"}))
        Assert.True(f.MaskFilterProcess("dtTempTable", True))
        ' Tag, the IP taken from reader 1's setting, antenna 1, and location 7 from KaDevMst.
        Assert.Equal({"E2001111 127.0.0.1 1 7"}, Sql("select TagID || ' ' || TagIpaddr || ' ' || Tagantno || ' ' || TagLocid from katagtrn"))
        f.Shutdown()
    End Sub

    <Fact>
    Public Sub DeltaWritesInThenOutAfterItsTimeout()
        Dim dir As String = UseConfig("<Filter name=""Delta1""><Setting name=""TimeOut"">1</Setting></Filter>")
        ClearTables()
        Dim f As New SELRALIO.Filters
        f.DeltaGetSettings("Delta1", 0)
        f.AddDataEvents(Reads({Ip, "D1", Now, "0"}))
        Dim log As String = Path.Combine(dir, "SELRALIO_FilterLog.xml")
        ' After the one-second timeout the filter writes OUT by itself, so the test waits for it
        ' in the filter log.
        Assert.True(WaitUntil(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("OUT")))
        f.Shutdown()
        Dim doc As New System.Xml.XmlDocument
        doc.Load(log)
        ' IN is logged when the tag is first seen, then OUT after the timeout.
        Assert.Equal("IN OUT", String.Join(" ", doc.SelectNodes("//Status").Cast(Of System.Xml.XmlNode).Select(Function(n) n.InnerText)))
        ' Both the IN and the OUT event are stored.
        Assert.Equal({"D1", "D1"}, Sql("select TagID from katagtrn"))
    End Sub

    <Fact>
    Public Sub SmoothenPassesOnlyATagSeenOftenEnough()
        UseConfig("<Filter name=""Smoothen1""><Setting name=""TimeSpan"">1</Setting><Setting name=""ReadCycle"">3</Setting><Setting name=""Occurance"">2</Setting></Filter>")
        ClearTables()
        Dim f As New SELRALIO.Filters
        f.SmoothenGetSettings("Smoothen1")
        Dim t As DateTime = Today.AddHours(1)
        ' S1 in two cycles, S2 twice in one cycle, S3 in two cycles too far apart.
        f.AddDataEvents(Reads({Ip, "S1", t, "0"}, {Ip, "S1", t.AddSeconds(1), "0"}, {Ip, "S2", t, "0"}, {Ip, "S2", t.AddMilliseconds(500), "0"},
                              {Ip, "S3", t, "0"}, {Ip, "S3", t.AddSeconds(5), "0"}))
        ' Of the three tags only S1 is stored.
        Assert.True(f.SmoothenFilterProcess("dtTempTable", "dtSmoothenTable", True))
        Assert.Equal({"S1"}, Sql("select TagID from katagtrn"))
        f.AddDataEvents(Reads({Ip, "S1", t.AddSeconds(1.5), "0"}))
        ' A further S1 read, half a second after its last one, makes the process report False.
        Assert.False(f.SmoothenFilterProcess("dtTempTable", "dtSmoothenTable", True))
        f.Shutdown()
    End Sub

    <Fact>
    Public Sub AlertsForAnExpiredItemAndNotForATagWithoutItem()
        Dim dir As String = UseConfig("")
        ClearTables()
        ' kaipaddr gives the host the alert goes to. X1's item expired a day ago, and X0's item
        ' has no expiry date.
        Sql("insert into kaipaddr (IpAddr) values ('alerthost')", "insert into KaLocMst values (1, 'Dock')",
            "insert into KaDevMst values ('127.0.0.1', '0', 1)", "insert into KaItmMst values (1, 'Crate')",
            "insert into KaItmMap values ('X1', 1, now() - interval '1 day', 1)", "insert into KaItmMap values ('X0', 1, null, 1)")
        Dim f As New SELRALIO.Filters
        ' An item without an expiry date fails its check; the reads after it are still stored.
        f.TCPIpSend(Ip, "X0", Format(Now, "MM/dd/yyyy HH:mm:ss"), "0")
        f.TCPIpSend(Ip, "X1", Format(Now, "MM/dd/yyyy HH:mm:ss"), "0")
        f.TCPIpSend(Ip, "X2", Format(Now, "MM/dd/yyyy HH:mm:ss"), "0")
        ' The alert log is written in the config folder.
        Dim log As String = Path.Combine(dir, "net-send.log")
        Assert.True(WaitUntil(Function() File.Exists(log)))
        ' Waits a further second after the file appears, so a late second alert would make Single
        ' fail.
        Threading.Thread.Sleep(1000)
        ' X2 has no item mapping and X0 fails its check, so only X1's alert is expected.
        Dim alert As String = Assert.Single(File.ReadAllLines(log))
        Assert.StartsWith("alerthost RFID Alert Message Expired Crate ( X1 )", alert)
        Assert.EndsWith("Location Dock", alert)
        ' Alerts do not stop storage: all three reads are in katagtrn.
        Assert.Equal({"X0", "X1", "X2"}, Sql("select TagID from katagtrn order by TagID"))
        f.Shutdown()
    End Sub
End Class
