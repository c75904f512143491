' The simulated meter and its setting are one per process.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class DownLoadPCLinkLibTests
    ' Records as the stand-in's meter file holds them, oldest first: 2012-05-05 09:07 blood pressure
    ' 120/80/72; 2012-05-06 10:08 glucose 123 (bit 7 of byte 3), taken before a meal (AC).
    Const Pressure As String = "A5 18 07 09 78 50 48 00"
    Const Glucose As String = "A6 18 48 8A 7B 00 00 00"

    ''' <summary>
    ''' Points the stand-in of SLABHIDtoUART.dll at a new meter file with these lines.
    ''' </summary>
    Private Shared Sub UseMeter(ParamArray lines As String())
        Dim meterFile As String = Path.Combine(Path.GetTempPath(), "teldalor-meter-" & Guid.NewGuid().ToString() & ".txt")
        File.WriteAllLines(meterFile, lines)
        Environment.SetEnvironmentVariable("TELDALOR_METER_FILE", meterFile)
    End Sub

    Private Shared Function Connected(ByVal name As String) As DownLoadPCLinkLib
        Dim meter As New DownLoadPCLinkLib(name)
        Assert.True(meter.ComWithMeter())
        Return meter
    End Function

    <Fact>
    Public Sub ConnectRequiresTheNamedModel()
        UseMeter("model 4222")
        Connected("TD-4222 blood pressure").disConnect()
        Dim other As New DownLoadPCLinkLib("TD-4225 blood pressure")
        Assert.False(other.ComWithMeter())
        other.disConnect()
        Assert.False(New DownLoadPCLinkLib("").ComWithMeter())

        ' Case Else detects the meter; a 3223 also accepts a 3217.
        UseMeter("model 3217")
        Connected("TD-3223 blood pressure").disConnect()
    End Sub

    <Fact>
    Public Sub Td3018FallsBackToTheMemoryProtocolAndHasNoClock()
        UseMeter("model 3018", Pressure)
        Dim meter As DownLoadPCLinkLib = Connected("TD-3018 blood pressure")
        Assert.False(meter.setTime(DateTime.Now))
        meter.disConnect()
    End Sub

    <Fact>
    Public Sub DownloadFillsTheNewestRecordsIntoTheTable()
        UseMeter("model 4222", Pressure, Pressure, Glucose)
        Dim meter As DownLoadPCLinkLib = Connected("TD-4222 blood pressure")
        Dim table As DataTable = meter.getLastNRecord(2)
        meter.disConnect()

        Assert.Equal(2, table.Rows.Count)
        Assert.Equal({"2012/5/6", "10:8", "1", "123", "0", "0", "1", "AC"}, table.Rows(0).ItemArray)
        Assert.Equal({"2012/5/5", "9:7", "2", "120", "80", "72", "0", ""}, table.Rows(1).ItemArray)

        UseMeter("model 4243", "A5 18 47 09 6F 01 FA 00")
        meter = Connected("TD-4243 thermometer")
        table = meter.getLastNRecord(5, 1)
        meter.disConnect()
        Assert.Equal({"2012/5/5", "9:7", "61", "36.7", "25", "0", "0", ""}, table.Rows.Cast(Of DataRow).Single().ItemArray)
    End Sub

    <Fact>
    Public Sub SetTimeSetsTheMeterClock()
        UseMeter("model 4243")
        Dim meter As DownLoadPCLinkLib = Connected("TD-4243 thermometer")
        Assert.True(meter.setTime(New DateTime(2025, 3, 4, 5, 6, 0)))
        meter.disConnect()

        Dim connection As SiliconLabHIDConnection = ConnectionManager.CreateSiliconLabHIDConnection(&H10C4, &HEA80, BaudRateType.BR19200)
        Assert.Equal(New DateTime(2025, 3, 4, 5, 6, 0), MeterManager.GetConnectedMeter(connection).GetDateTime())
        connection.DisconnectMeter()
    End Sub

    <Fact>
    Public Sub ClearMemoryEmptiesTheMeter()
        UseMeter("model 4225", Pressure)
        Dim meter As DownLoadPCLinkLib = Connected("TD-4225 blood pressure")
        Assert.True(meter.clearMemory(1))
        meter.disConnect()

        Dim connection As SiliconLabHIDConnection = ConnectionManager.CreateSiliconLabHIDConnection(&H10C4, &HEA80, BaudRateType.BR19200)
        Assert.Equal(0, MeterManager.GetConnectedMeter(connection).GetRecordAmount(MeterUserNo.User1))
        connection.DisconnectMeter()
    End Sub

    <Fact>
    Public Sub DisconnectClosesTheMeter()
        UseMeter("model 4222")
        Dim meter As DownLoadPCLinkLib = Connected("TD-4222 blood pressure")
        meter.disConnect()
        Assert.False(meter.setTime(DateTime.Now))
    End Sub
End Class
