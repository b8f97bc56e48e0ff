Public Class BaseTests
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
            Dim middleware As New SELRALIO.Base
            middleware.Initialize()
            standIn.Feed("E200 0042 1")
            Assert.True(WaitUntil(Function() Sql("select TagLocid from katagtrn").Count > 0))
            Assert.Equal({"3"}, Sql("select TagLocid from katagtrn"))
            Assert.Equal({"127.0.0.1 E2000042 1"}, Sql("select ReaderID || ' ' || EventData || ' ' || Antenna from rawlog"))
            Assert.Contains("<EventData>E2000042</EventData>", File.ReadAllText(Path.Combine(dir, "SELRALIO_RawLog.xml")))
            middleware.Shutdown()
        End Using
    End Sub
End Class
