''' <summary>
''' The download page from the program's start, and the rules of getLastNRecord behind it.
''' </summary>
Public Class DownloadTests
    Inherits ProgramTest

    ''' <summary>
    ''' Picks meter row meterIndex on the download page, asks for the last count records and presses
    ''' Next; returns the grid's rows.
    ''' </summary>
    Private Function Download(count As Integer, Optional meterIndex As Integer = 0) As DataTable
        ' Starts the program only when nothing has started it yet, so a caller that already picked
        ' a connection way on the page keeps that choice.
        If Program Is Nothing Then StartProgram()
        ' Tab 1 is the download page; DoEvents lets the tab change be processed before its
        ' controls are set.
        Program.tabControl1.SelectedIndex = 1
        Application.DoEvents()
        Program.DownLoadStep.UC_Meter1.CB_Meter.SelectedIndex = meterIndex
        Program.nud_Count.Value = count
        ' Message boxes raised by the click are answered by the base class timer and kept in
        ' Messages; the failure tests expect the grid's source to stay Nothing.
        Program.DownLoadStep.btn_Next.PerformClick()
        Return CType(Program.dgv_Records.DataSource, DataTable)
    End Function

    ''' <summary>
    ''' Values come back in grid row order, so assertions on them also check the order of the rows.
    ''' </summary>
    Private Shared Function Column(rows As DataTable, name As String) As String()
        Return rows.Rows.Cast(Of DataRow).Select(Function(r) r(name).ToString).ToArray
    End Function

    ''' <summary>
    ''' The first two records share a time, with slots 1 and 3, and become one row: the slot-3 value
    ''' 8 goes to SValue1 of row 0, so four records give three rows. Row 1 has no partner and keeps
    ''' SValue1 at 0. The download also reads the meter's targets, so the before-meal range 65 to
    ''' 125 ends up in the profile.
    ''' </summary>
    <Fact>
    Public Sub Download_ReadsTheRecordsNewestFirst_MergesASlot3Pair_AndSavesTheTargets()
        AttachMeter(records:={Glucose("2026-12-01T08:30:00", 112, slot:=1), Glucose("2026-12-01T08:30:00", 8, slot:=3, subType:=1),
                              Glucose("2026-11-30T19:45:00", 148, slot:=2), Glucose("2026-11-30T07:10:00", 96)})
        Dim rows As DataTable = Download(10)
        Assert.Equal({"2026/12/01", "2026/11/30", "2026/11/30"}, Column(rows, "MDate"))
        Assert.Equal({"08:30", "19:45", "07:10"}, Column(rows, "MTime"))
        Assert.Equal({"112", "148", "96"}, Column(rows, "PValue1"))
        Assert.Equal({"1", "8", "0"}, {rows.Rows(0)("SMPType"), rows.Rows(0)("SValue1"), rows.Rows(0)("SMeasuredStatus")})
        Assert.Equal("0", rows.Rows(1)("SValue1"))
        ' Reloading from the data file checks what was persisted, not just the row in memory.
        PublicFunction.LoadData()
        Assert.Equal({"65", "125"}, {PublicFunction.dr_Now_UserProfile("TargetBG_AC_L"), PublicFunction.dr_Now_UserProfile("TargetBG_AC_U")})
    End Sub

    ''' <summary>
    ''' Meter row 1 is the two-user 3261 E meter. Records come back in the file's order, user 1's
    ''' first, so 120 from user 2 is last although it is the newest.
    ''' </summary>
    <Fact>
    Public Sub Download_ATwoUser3261EMeterGivesBothUsersRecords()
        AttachMeter(projectNo:="3261", subModel:="E", records:={Glucose("2026-12-01T08:30:00", 112, user:=1), Glucose("2026-12-01T07:30:00", 101, user:=1),
                                                                Glucose("2026-12-01T09:30:00", 120, user:=2)})
        Assert.Equal({"112", "101", "120"}, Column(Download(10, meterIndex:=1), "PValue1"))
    End Sub

    <Fact>
    Public Sub Download_ABloodPressureMeterGivesSystolicDiastolicAndPulse()
        AttachMeter(kind:="BP", projectNo:="3128", records:={<Record Type="BloodPressure" MeasureDateTime="2026-12-01T08:30:00" Systolic="128" Diastolic="84" Pulse="71"/>})
        ' Meter row 2 is the blood pressure meter; its record becomes type 1, with systolic,
        ' diastolic and pulse in PValue1 to PValue3.
        Dim rows As DataTable = Download(10, meterIndex:=2)
        Assert.Equal({"1", "128", "84", "71"}, {rows.Rows(0)("PParasType"), rows.Rows(0)("PValue1"), rows.Rows(0)("PValue2"), rows.Rows(0)("PValue3")})
    End Sub

    <Fact>
    Public Sub Download_OverBleReadsTheRecordsThroughTheBleMeter()
        AttachMeter(link:="BLE", port:="C0FFEE000001", records:={Glucose("2026-12-01T08:30:00", 112), Glucose("2026-12-01T08:30:00", 8, slot:=3)})
        ' Starting here lets BLE, way 3, be picked before Download, which then reuses the running
        ' program. The slot-0 and slot-3 pair merges into one row, and the meter's MAC is saved to
        ' the profile.
        StartProgram()
        Program.tabControl1.SelectedIndex = 1
        Application.DoEvents()
        Program.DownLoadStep.UC_Meter1.cb_Conway.SelectedValue = 3
        Dim rows As DataTable = Download(10)
        Assert.Equal({"112", "8"}, {rows.Rows(0)("PValue1"), rows.Rows(0)("SValue1")})
        Assert.Equal("C0FFEE000001", PublicFunction.dr_Now_UserProfile("MeterBLEMAC"))
    End Sub

    <Fact>
    Public Sub Download_AnEmptyMeterShowsTheNoDataMessageAndNoRows()
        AttachMeter()
        Assert.Null(Download(10))
        Assert.Equal({Text("Msg_NoDataInMeter")}, Messages)
    End Sub

    ''' <summary>
    ''' A Value of HI makes the second record unreadable, and the readable first record is dropped
    ''' as well.
    ''' </summary>
    <Fact>
    Public Sub Download_ARecordThatCannotBeReadShowsTheReadErrorAndNoRows()
        AttachMeter(records:={Glucose("2026-12-01T08:30:00", 112), <Record Type="BloodGlucose" MeasureDateTime="2026-11-30T08:30:00" Value="HI"/>})
        Assert.Null(Download(10))
        Assert.Equal({Text("Msg_ReadMeterData")}, Messages)
    End Sub

    <Fact>
    Public Sub Download_WithoutAMeterShowsTheConnectionError()
        ' The constructor deleted the meter file, so no link answers.
        Assert.Null(Download(10))
        Assert.Equal({Text("Msg_ComError")}, Messages)
        ' A read whose reconnect fails, the meter unplugged after the connection test, reports the failure.
        AttachMeter()
        Assert.True(MainForm.PCL_Connect.Connect2Meter("0", "TL4225", PublicFunction.DB_ConWayShow.Cable, ""))
        ' With the file gone after a successful connect, every later look at the meter finds
        ' nothing, as if it were unplugged.
        IO.File.Delete(MeterFile)
        Assert.False(MainForm.PCL_Connect.DownLoad_And_ReadTarget(0, 10, Nothing, PublicFunction.DB_ConWayShow.Cable))
        Assert.False(MainForm.PCL_Connect.DownLoad(0, 10, Nothing, True))
    End Sub

    <Fact>
    Public Sub LastN_CapsTheRecords_ReadsOneMoreForASinglePairedRecord()
        Dim paired As XElement() = {Glucose("2026-12-01T08:30:00", 112), Glucose("2026-12-01T08:30:00", 8, slot:=3),
                                    Glucose("2026-11-30T19:45:00", 148), Glucose("2026-11-30T07:10:00", 96), Glucose("2026-11-29T07:10:00", 90)}
        ' The remaining 148, 96 and 90 have no partners, so asking for 2 gives the two newest.
        AttachMeter(records:=paired.Skip(2).ToArray)
        Assert.Equal({"148", "96"}, Column(Download(2), "PValue1"))
        ' N = 1 reads one more record; it stays only when merged into the first.
        Assert.Equal({"148"}, Column(Download(1), "PValue1"))
        AttachMeter(records:=paired)
        ' With the full list, the one extra record read for N = 1 is the slot-3 partner, so the
        ' single row carries 112 with 8 in SValue1.
        Dim rows As DataTable = Download(1)
        Assert.Equal({"112"}, Column(rows, "PValue1"))
        Assert.Equal("8", rows.Rows(0)("SValue1"))
        ' A merge raises the limit to twice N, capped at what is stored.
        Assert.Equal({"112", "148", "96"}, Column(Download(2), "PValue1"))
    End Sub

    <Fact>
    Public Sub LastN_MapsTwoInOneAndTemperatureRecords()
        AttachMeter(records:={<Record Type="BloodGlucose2in1" MeasureDateTime="2026-12-01T08:30:00" Glucose="140" BloodPara1="2" BloodPara2="4" MeasuredStatus="1"/>,
                              <Record Type="Temperature" MeasureDateTime="2026-12-01T07:05:00" ObjectType="1" ObjectTemperature="36.5" AmbientTemperature="22.25"/>})
        Dim rows As DataTable = Download(10)
        ' The 2-in-1 record becomes type 3, with subtype 4 from BloodPara2 and slot type 2 from
        ' BloodPara1.
        Assert.Equal({"3", "4", "140", "2", "1"}, {rows.Rows(0)("PParasType"), rows.Rows(0)("PParasSubType"), rows.Rows(0)("PValue1"), rows.Rows(0)("PMeterSlotType"), rows.Rows(0)("PMeasuredStatus")})
        ' The temperature record becomes type 2 with subtype 1 from ObjectType, and its readings
        ' are kept in tenths: 36.5 gives 365 and 22.25 gives 222.
        Assert.Equal({"2", "1", "365", "222", "0"}, {rows.Rows(1)("PParasType"), rows.Rows(1)("PParasSubType"), rows.Rows(1)("PValue1"), rows.Rows(1)("PValue2"), rows.Rows(1)("PMeasuredStatus")})
    End Sub

End Class
