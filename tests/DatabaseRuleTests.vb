Imports System.IO

''' <summary>How a polled reading reaches the station's sensor table (Fill_Sensor_in_Table).</summary>
Public Class DatabaseRuleTests
    Private Function Table(ParamArray TypeAndChannel() As String) As DataTable
        Dim T As New DataTable
        T.Columns.Add("JoinSensorType_LoggerModuleID", GetType(Integer))
        T.Columns.Add("SensorTypeName")
        T.Columns.Add("ChannelName")
        T.Columns.Add("SensorAliasName")
        T.Columns.Add("SensorValue", GetType(Double))
        T.Columns.Add("LastValueUpdatedDateTime", GetType(Date))
        For I = 0 To TypeAndChannel.Length - 1 Step 2
            T.Rows.Add(I, TypeAndChannel(I), TypeAndChannel(I + 1), "NA", 7, New Date(2020, 1, 1))
        Next
        Return T
    End Function

    <Fact>
    Public Sub AReadingGoesToEveryRowOfItsChannelExceptVirtualManualAndPresentWeather()
        ' Disposing the bus's receive timer keeps it from firing while the test fills the table by
        ' hand.
        Using Main As New frmMain
            Main.BUS_Interface.tmrMonoReceive.Dispose()
            ' The table has six rows. Rows 0, 1, 2, 3 and 4 all name the Temperature channel, with
            ' differing case. Only rows 0 and 4 have a plain type, so only they take the reading:
            ' the channel match ignores case, while the Virtual, Manual Input and PRESENTWEATHER
            ' types are passed over. Row 5 is a different channel.
            Dim T = Table("Sensor", "Temperature", "Virtual", "TEMPERATURE", "Manual Input", "temperature", "PRESENTWEATHER", "Temperature", "Sensor", "temperature", "Sensor", "Humidity")
            Dim Time = New Date(2026, 12, 15, 10, 0, 0)
            ' The result asserted here is 4, which is also the index of the last row this call
            ' updates.
            Assert.Equal(4L, Main.Fill_Sensor_in_Table(T, "Temperature", 12.345F, Time))
            ' The Single 12.345 is really about 12.3450003, so rounding to two places gives a
            ' steady 12.35. Untouched rows keep the 7 that Table put in.
            Assert.Equal({12.35, 7, 7, 7, 12.35, 7}, T.Rows.Cast(Of DataRow).Select(Function(R) Math.Round(CDbl(R("SensorValue")), 2)).ToArray())
            ' Only an updated row gets the new timestamp; the other rows keep the fixed one that
            ' Table set.
            Assert.Equal(Time, T.Rows(4)("LastValueUpdatedDateTime"))
            ' A channel that no row names yields -1, and a table with no rows yields -2.
            Assert.Equal(-1L, Main.Fill_Sensor_in_Table(T, "Air Pressure", 1013, Time))
            Assert.Equal(-2L, Main.Fill_Sensor_in_Table(Table(), "Temperature", 1, Time))
        End Using
    End Sub

    <Fact>
    Public Sub ANorthWindIsStoredAs360AndCalmTurnsTheDirectionTo0()
        Using Main As New frmMain
            Main.BUS_Interface.tmrMonoReceive.Dispose()
            ' Row 0 is the wind speed and row 1 the wind direction; Direction fills a direction
            ' and reads row 1 back.
            Dim T = Table("Sensor", "Wind speed", "Sensor", "Wind direction")
            Dim Direction = Function(Value As Single) As Double
                                Main.Fill_Sensor_in_Table(T, "Wind direction", Value, Now)
                                Return CDbl(T.Rows(1)("SensorValue"))
                            End Function
            ' A reading of 0 is stored as 360, while 90 stays 90. Repeating 0 after 90 gives 360
            ' again, so the rule does not depend on the previous value.
            Assert.Equal(360.0, Direction(0))
            Assert.Equal(90.0, Direction(90))
            Assert.Equal(360.0, Direction(0))
            ' After a wind speed of 0, the next direction is stored as 0. The one after that is
            ' stored as given, so the calm affects one direction reading.
            Main.Fill_Sensor_in_Table(T, "Wind speed", 0, Now)
            Assert.Equal(0.0, Direction(45))
            Assert.Equal(45.0, Direction(45))
        End Using
    End Sub
End Class

''' <summary>The station database's connections (the SQL Server stand-in).</summary>
Public Class DatabaseConnectionTests
    <Fact>
    Public Sub ReadingTheSensorsGivesItsConnectionBack()
        StandIn(11)
        ' With Max Pool Size=1 the pool holds a single connection. The second
        ' GetSensors_Of_Station call can only get it if the first call returned it. Both calls
        ' must give 0.
        Dim DB As New clsDataBase(Setting("ICSDBConnectionString") & ";Max Pool Size=1")
        Dim Table As DataTable = Nothing
        Assert.Equal("0 0", DB.GetSensors_Of_Station(Table, "40754", False) & " " & DB.GetSensors_Of_Station(Table, "40754", False))
        ' Table is filled through the ByRef argument, so it must hold rows after the calls.
        Assert.NotEmpty(Table.Rows)
    End Sub
End Class

''' <summary>A poll reaching the station database (the SQL Server stand-in).</summary>
Public Class DatabaseTests
    Inherits UiTest

    <Fact>
    Public Sub EachPollUpdatesTheStationsSensorsAndAddsTheirFrcRows()
        StandIn(11)
        ' The log lives in a folder named yyyyMMdd under the base directory. LogStart records its
        ' current length, or 0 if it is absent, so that only text written during this test is read
        ' later.
        Dim Log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Now.ToString("yyyyMMdd"), "JalbetecLoggerConfigurator" & Now.ToString("yyyy_MM_dd") & ".txt")
        Dim LogStart = If(File.Exists(Log), New FileInfo(Log).Length, 0)
        ' The dump file is read afresh on each call, so WaitFor sees rows as they arrive.
        Dim Tables = Function() File.ReadAllLines("/tmp/welrelix/station-db.txt")
        Using D As New Dialogs
            Dim Main = MainForm()
            ' The test waits until at least four lines of station 40754 exist, which means the
            ' polls have reached the database.
            Assert.True(WaitFor(Function() Tables().Count(Function(L) L.StartsWith("40754 | ")) >= 4, 60))
            ' The sensor section is every line before the "FRCs" line, minus its first line. Each
            ' line is split on " | "; field 4 is the channel, 6 the value and 7 the update time.
            Dim Rows = Tables().TakeWhile(Function(L) Not L.StartsWith("FRCs")).Skip(1).Select(Function(L) L.Split({" | "}, StringSplitOptions.None)).ToArray()
            Dim Grid = Main.DGRD.Rows.Cast(Of DataGridViewRow).ToDictionary(Function(R) CStr(R.Cells("ChannelName").Value), Function(R) CDbl(R.Cells("SensorValue").Value))
            For Each Channel In {"Temperature", "Humidity", "Wind speed"}
                Dim Row = Rows.Single(Function(R) R(4) = Channel)
                ' The stored value must equal the grid's value to two decimals, parsed in the
                ' invariant culture. The update time must fall within the last minute.
                Assert.Equal(Grid(Channel), Double.Parse(Row(6), Globalization.CultureInfo.InvariantCulture), 2)
                Assert.InRange(Date.ParseExact(Row(7), "yyyy/MM/dd HH:mm:ss", Nothing), Now.AddMinutes(-1), Now)
            Next
            ' No reading arrives for Visibility, so its row keeps the value and time it had before
            ' the polls.
            Assert.Equal({"10", "2026/01/01 00:00:00"}, Rows.Single(Function(R) R(4) = "Visibility").Skip(6).ToArray())
            ' The first four rows after the "FRCs" line must carry 1, 2, 3 and 5 in their second
            ' field.
            Assert.Equal({"1", "2", "3", "5"}, Tables().SkipWhile(Function(L) Not L.StartsWith("FRCs")).Skip(1).Take(4).Select(Function(L) L.Split({" | "}, StringSplitOptions.None)(1)).ToArray())
            Dim Written As String
            ' FileShare.ReadWrite lets the test read the log while the program still holds it open
            ' for writing. Seeking to LogStart skips earlier runs' text.
            Using Reader As New FileStream(Log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Reader.Seek(LogStart, SeekOrigin.Begin)
                Written = New StreamReader(Reader).ReadToEnd()
            End Using
            ' Air Pressure has no row in the station table. That is the -1 case of
            ' Fill_Sensor_in_Table, and the program logs it.
            Assert.Contains("There is no matched item with Air Pressure", Written)
            Assert.Contains("Values has been inserted into tblFRcs:0", Written)
            Assert.DoesNotContain("An Error occured", Written)
            Assert.Empty(D.Texts)
        End Using
    End Sub
End Class
