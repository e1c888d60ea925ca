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
        Dim Main As New frmMain
        Dim T = Table("Sensor", "Temperature", "Virtual", "TEMPERATURE", "Manual Input", "temperature", "PRESENTWEATHER", "Temperature", "Sensor", "temperature", "Sensor", "Humidity")
        Dim Time = New Date(2026, 12, 15, 10, 0, 0)
        Assert.Equal(4L, Main.Fill_Sensor_in_Table(T, "Temperature", 12.345F, Time))
        Assert.Equal({12.35, 7, 7, 7, 12.35, 7}, T.Rows.Cast(Of DataRow).Select(Function(R) Math.Round(CDbl(R("SensorValue")), 2)).ToArray())
        Assert.Equal(Time, T.Rows(4)("LastValueUpdatedDateTime"))
        Assert.Equal(-1L, Main.Fill_Sensor_in_Table(T, "Air Pressure", 1013, Time))
        Assert.Equal(-2L, Main.Fill_Sensor_in_Table(Table(), "Temperature", 1, Time))
    End Sub

    <Fact>
    Public Sub ANorthWindIsStoredAs360AndCalmTurnsTheDirectionTo0()
        Dim Main As New frmMain
        Dim T = Table("Sensor", "Wind speed", "Sensor", "Wind direction")
        Dim Direction = Function(Value As Single) As Double
                            Main.Fill_Sensor_in_Table(T, "Wind direction", Value, Now)
                            Return CDbl(T.Rows(1)("SensorValue"))
                        End Function
        Assert.Equal(360.0, Direction(0))
        Assert.Equal(90.0, Direction(90))
        Assert.Equal(360.0, Direction(0))
        Main.Fill_Sensor_in_Table(T, "Wind speed", 0, Now)
        Assert.Equal(0.0, Direction(45))
        Assert.Equal(45.0, Direction(45))
    End Sub
End Class
