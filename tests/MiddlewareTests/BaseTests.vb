Public Class BaseTests
    ' Like Host, the process keeps one middleware: it listens on port 23 from its creation on.
    Private Shared ReadOnly middleware As New SELRALIO.Base

    <Fact>
    Public Sub NotificationIsLoggedAndFilteredPastADisabledReader()
        Using standIn As New StandIn()
            Dim dir As String = UseConfig(
                "<Reader id=""1"" name=""Off"" type=""TCP"" enabled=""False""><Setting name=""IP"">127.0.0.2</Setting><Setting name=""Output"">Seq</Setting></Reader>" &
                "<Reader id=""2"" name=""Dock"" type=""TCP"" enabled=""True""><Setting name=""IP"">127.0.0.1</Setting><Setting name=""IPPort"">" & standIn.Port & "</Setting>" &
                "<Setting name=""NotifyAddress"">127.0.0.1</Setting><Setting name=""NotifyPort"">23</Setting><Setting name=""AntennaSequence"">0</Setting>" &
                "<Setting name=""Attenuation"">0</Setting><Setting name=""AutoStopTimer"">0</Setting><Setting name=""Output"">Seq</Setting></Reader>" &
                "<Sequence name=""Seq""><Filter>Mask1</Filter></Sequence><Filter name=""Mask1""><Setting name=""Mask"">E2</Setting></Filter>")
            ClearTables()
            Sql("insert into KaLocMst values (3, 'Gate')", "insert into KaDevMst values ('127.0.0.1', '0,1', 3)")
            middleware.Initialize()
            standIn.Feed("E200 0042 1")
            Assert.True(WaitUntil(Function() Sql("select TagLocid from katagtrn").Count > 0))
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
                middleware.ParseTCPData("E2" & n.ToString("0000"), "127.0.0.1", "0")
            Next
            WaitUntil(Function() Sql("select count(*) from katagtrn")(0) = "400", 30)
            middleware.Shutdown()
            Assert.Equal({"400"}, Sql("select count(distinct TagID) from katagtrn"))
        End Using
    End Sub
End Class
