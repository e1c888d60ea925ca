Imports System.IO

''' <summary>The parsers of the other loggers' data: frames, log records and buoy files.</summary>
Public Class ParserRuleTests
    <Fact>
    Public Sub ALogCutOffInItsLastRecordKeepsTheRecordsBeforeIt()
        ' A record is two 255 bytes, the ASCII stamp, 16 fixed bytes whose seventh byte is the
        ' sample count, and then two bytes per sample. With 2 samples that is 2 + 14 + 16 + 4 = 36
        ' bytes.
        Dim Record = Function(Stamp As String, Samples As Integer) As List(Of Byte)
                         Dim B As New List(Of Byte)({255, 255})
                         B.AddRange(Text.Encoding.ASCII.GetBytes(Stamp))
                         B.AddRange({0, 0, 96, 234, 0, 0, CByte(Samples), 0, 0, 0, 0, 0, 0, 0, 0, 0})
                         For I = 1 To Samples : B.AddRange({248, 127}) : Next
                         Return B
                     End Function
        ' New Byte(16) makes 17 zero bytes, which come before the first record.
        Dim Bytes As New List(Of Byte)(New Byte(16) {})
        Bytes.AddRange(Record("20240102030405", 2))
        ' A 20-sample record is 72 bytes long; only its first 40 are kept, so it is cut off
        ' partway through.
        Bytes.AddRange(Record("20240102040405", 20).Take(40))
        Dim Log As New clsLog_Details(Bytes, 0, 100)
        Assert.Equal(2, Log.Get_Logs.Count)
        ' The first line must end with the time in a 25-character column (8 characters plus 17
        ' spaces), followed by 50 in another 25-character column.
        Assert.EndsWith("03:04:05" & Space(17) & "50" & Space(23), Log.Get_Logs(0))
    End Sub

    <Fact>
    Public Sub AFrameCutOffAtTheEndKeepsTheFramesBeforeIt()
        Dim Bus As New clsLoggerInterfacemain
        Bus.tmrMonoReceive.Dispose()
        ' The bytes hold two frames that start with &H54 &HA0. The second frame is cut after three
        ' bytes, so only the first must come back.
        Dim Frames = Bus.TROPOS_Decoder({&H54, &HA0, 1, 2, 3, 4, 5, 9, 9, 0, &H54, &HA0, 1})
        Assert.Single(Frames)
    End Sub

    <Fact>
    Public Sub ASouthernOrWesternPositionKeepsItsMinutesAndSeconds()
        Dim Bus As New clsLoggerInterfacemain
        Bus.tmrMonoReceive.Dispose()
        ' The sign is kept, and the fraction 0.5125 degrees becomes 30.75 minutes, which is 30
        ' minutes 45 seconds, written as -24.3045.
        Assert.Equal("-24.3045", Bus.DD2DMS(-24.5125))
    End Sub

    <Fact>
    Public Sub BuoyFilesGiveOneRowALineWithEachValueUnderItsSensor()
        SetSetting("LAT", "35.1", "LONG", "51.2")
        Dim Folder = Path.Combine(Path.GetTempPath(), "buoy" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "OCEANOR-202401020304.TXT"), String.Join(vbCrLf, Enumerable.Repeat("header", 8)) & vbCrLf &
                          "2024/01/02 03:04:05 " & "        12.5" & vbCrLf)
        Dim Bus As New clsLoggerInterfacemain
        Bus.tmrMonoReceive.Dispose()
        Dim Rows As New List(Of String)
        ' The OCEANOR file has eight header lines and then one data line, so exactly one row must
        ' come back.
        Assert.Equal(1L, Bus.OCEANOR_ReadLastLogFrom(Folder, Rows))
        Assert.Single(Rows)
        ' The bus gets one logger with three sensors, so the HIS line's values can be matched to
        ' sensor names.
        Bus.dataloggers.Add(New clsLoggerInterfacemain.LOGGER)
        For Each Name In {"T_SEA", "WAVE", "OTHER"}
            Bus.dataloggers(0).Sensors.Add(New clsLoggerInterfacemain.SEN With {.Sensor_Name = Name})
        Next
        File.WriteAllText(Path.Combine(Folder, "2024-01.HIS"), "2024-01-02T03:04:05," & String.Join(",", Enumerable.Range(1, 17)) & vbCrLf)
        Rows.Clear()
        Assert.Equal(1L, Bus.ReadLastLogFrom(Folder, "T_SEA", New Date(2000, 1, 1), Rows))
        ' The row must be 50 characters plus one 25-character column for each of the three
        ' sensors, 125 in all.
        Assert.Equal(50 + 3 * 25, Rows(0).Length)
    End Sub
End Class
