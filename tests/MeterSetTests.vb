''' <summary>
''' The meter settings screen from the program's start: picking the meter, testing and saving the
''' connection, and the clear, set-time and target-range tabs.
''' </summary>
Public Class MeterSetTests
    Inherits ProgramTest

    Private Function Step12(page As TabPage) As UC_Step12
        ' Single throws when the page shows another panel or none, so calling this also confirms
        ' that the page is on its first step.
        Return page.Controls.OfType(Of UC_Step12).Single
    End Function

    <Fact>
    Public Sub Start_ShowsTheMeterSettingsTabsAndTheDownloadPage()
        StartProgram()
        Dim tabs As TabControl = Program.MeterSet.tabControl1
        Assert.Equal({Text("MeterSet_ClearData"), Text("MeterSet_SetTime"), Text("TargetRangeTitle")}, tabs.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
        ' Comparing with a literal pins the resource's actual wording; comparing Text with Text
        ' alone would also pass on a missing resource.
        Assert.Equal("Clear meter records", tabs.TabPages(0).Text)
        Assert.Equal({Text("MeterSet_Title"), Text("Download")}, Program.tabControl1.TabPages.Cast(Of TabPage).Select(Function(p) p.Text))
    End Sub

    <Fact>
    Public Sub Picker_PreselectsTheProfileAndListsTheWaysPorts()
        ' A BLE meter plus one registered Bluetooth port gives both the Bluetooth COM list and the
        ' BLE list something to show.
        AttachMeter(link:="BLE", port:="C0FFEE000001")
        RegisterPort("\Device\BthModem90", "COM7")
        StartProgram()
        Dim meter As UC_Meter = Step12(Program.MeterSet.TabPage1).UC_Meter1
        ' The profile preselects meter 4225 and way 1. A checkUIbySave of 0 means nothing is
        ' missing, and Next is enabled.
        Assert.Equal("Glucose meter 4225", meter.CB_Meter.Text)
        Assert.Equal(1, meter.cb_Conway.SelectedValue)
        Assert.Equal(0, meter.checkUIbySave)
        Assert.True(Step12(Program.MeterSet.TabPage1).btn_Next.Enabled)

        ' Bluetooth COM: auto link first, then the registered Bluetooth ports.
        meter.cb_Conway.SelectedValue = 2
        ' Auto link, with value "0", heads the Bluetooth COM list, followed by each registered
        ' Bluetooth port.
        Assert.Equal({Text("DownLoad_Step2_AutoLink"), "COM7"}, CType(meter.cb_comport.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r("Display").ToString))
        Assert.Equal("0", meter.cb_comport.SelectedValue)
        ' With no port chosen, checkUIbySave gives 2 and Next is disabled.
        meter.cb_comport.SelectedIndex = -1
        Assert.Equal(2, meter.checkUIbySave)
        Assert.False(Step12(Program.MeterSet.TabPage1).btn_Next.Enabled)

        ' BLE: the devices in reach.
        meter.cb_Conway.SelectedValue = 3
        ' Picking BLE selects the MAC of the attached meter.
        Assert.Equal("C0FFEE000001", meter.cb_comport.SelectedValue)
        Assert.Equal(0, meter.checkUIbySave)
        ' With no ways to choose from, checkUIbySave gives 1.
        meter.cb_Conway.DataSource = Nothing
        Assert.Equal(1, meter.checkUIbySave)
    End Sub

    <Fact>
    Public Sub Picker_ShowsTheUserRowForAMultiUserMeterAndTheNoPortMessage()
        StartProgram()
        Program.tabControl1.SelectedIndex = 1
        Application.DoEvents()
        Dim meter As UC_Meter = Program.DownLoadStep.UC_Meter1
        ' Meter row 1 is a multi-user meter, so the user row appears with two users, and the
        ' connection info reports it as multi-user.
        meter.CB_Meter.SelectedIndex = 1
        Assert.True(meter.cb_UserNo.Visible)
        Assert.Equal({"User 1", "User 2"}, CType(meter.cb_UserNo.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r("Display").ToString))
        Assert.True(Program.DownLoadStep.getConnectInfo.bMultiUser)

        ' No Bluetooth port is registered in this test, so picking way 2 shows the no-port label.
        meter.cb_Conway.SelectedValue = 2
        Assert.True(meter.lb_NoComMsg.Visible)
        Assert.Equal(Text("ComPort_Non"), meter.lb_NoComMsg.Text)
    End Sub

    <Fact>
    Public Sub Step2_SavesTheMeterWayAndAnsweringPort_AfterARestartToo()
        ' The meter answers only over BTCOM on COM7 at 9600, so the connection test can pass only
        ' with way 2 and that port.
        AttachMeter(link:="BTCOM", port:="COM7", rate:="9600")
        RegisterPort("\Device\BthModem90", "COM7")
        StartProgram()
        Dim step1 As UC_Step12 = Step12(Program.MeterSet.TabPage1)
        step1.UC_Meter1.cb_Conway.SelectedValue = 2
        ' A passing test shows Msg_ComOK and replaces the picker with the clear-records panel.
        step1.btn_Next.PerformClick()

        Assert.Equal({Text("Msg_ComOK")}, Messages)
        Assert.Single(Program.MeterSet.TabPage1.Controls.OfType(Of UC_ClearMeterRecord))
        ' Closing and clearing Program makes the later StartProgram build a fresh window, which
        ' shows what persisted.
        Program.Close()
        Program = Nothing
        PublicFunction.LoadData()
        ' The profile stores the way as "2" and keeps the port's number, 7 without "COM", in
        ' MeterBLEMAC; after the restart the picker selects that 7.
        Assert.Equal("2", PublicFunction.dr_Now_UserProfile("ConWay"))
        Assert.Equal("7", PublicFunction.dr_Now_UserProfile("MeterBLEMAC"))
        StartProgram()
        Assert.Equal("7", Step12(Program.MeterSet.TabPage1).UC_Meter1.cb_comport.SelectedValue.ToString)
    End Sub

    <Fact>
    Public Sub Step2_OnFailureShowsTheErrorAndThePickerAgain_AndATabChangeRestartsAtStep1()
        StartProgram()
        ' No meter is attached yet, so the test fails with Msg_ComError and the picker stays.
        Step12(Program.MeterSet.TabPage1).btn_Next.PerformClick()
        Assert.Equal({Text("Msg_ComError")}, Messages)
        Assert.Single(Program.MeterSet.TabPage1.Controls.OfType(Of UC_Step12))

        AttachMeter()
        Step12(Program.MeterSet.TabPage1).btn_Next.PerformClick()
        Assert.Single(Program.MeterSet.TabPage1.Controls.OfType(Of UC_ClearMeterRecord))
        ' Leaving the tab and coming back puts the picker back in place of the clear panel.
        Program.MeterSet.tabControl1.SelectedIndex = 1
        Program.MeterSet.tabControl1.SelectedIndex = 0
        Assert.Single(Program.MeterSet.TabPage1.Controls.OfType(Of UC_Step12))
    End Sub

    <Fact>
    Public Sub Clear_YesClearsTheRecords_NoKeepsThem()
        AttachMeter(records:={Glucose("2026-12-01T08:30:00", 112), Glucose("2026-11-30T07:10:00", 96)})
        StartProgram()
        Step12(Program.MeterSet.TabPage1).btn_Next.PerformClick()
        Dim panel As UC_ClearMeterRecord = Program.MeterSet.TabPage1.Controls.OfType(Of UC_ClearMeterRecord).Single

        ' Answer is read by the base class timer, so it must be set before the click that raises
        ' the confirmation.
        Answer = DialogResult.No
        panel.btn_Action.PerformClick()
        ' MeterState reloads the file on each call, so it shows what the meter saved after the
        ' click.
        Assert.Equal(2, MeterState.Element("Records").Elements.Count)

        Answer = DialogResult.Yes
        panel.btn_Action.PerformClick()
        Assert.Empty(MeterState.Element("Records").Elements)
        Assert.Equal(Text("ClearData_Finish_Title"), panel.lb_Message.Text)
    End Sub

    <Fact>
    Public Sub Clear_ATwoUser3261EMeterLosesBothUsersRecords()
        AttachMeter(projectNo:="3261", subModel:="E", records:={Glucose("2026-12-01T08:30:00", 112, user:=1), Glucose("2026-12-01T09:30:00", 120, user:=2)})
        StartProgram()
        Dim step1 As UC_Step12 = Step12(Program.MeterSet.TabPage1)
        ' Meter row 1 is the 3261 E meter; after the clear, both users' records are gone.
        step1.UC_Meter1.CB_Meter.SelectedIndex = 1
        step1.btn_Next.PerformClick()
        Answer = DialogResult.Yes
        Program.MeterSet.TabPage1.Controls.OfType(Of UC_ClearMeterRecord).Single.btn_Action.PerformClick()
        Assert.Empty(MeterState.Element("Records").Elements)
    End Sub

    <Fact>
    Public Sub SetTime_TheChosenTimeBecomesTheMetersClock()
        AttachMeter()
        StartProgram()
        Program.MeterSet.tabControl1.SelectedIndex = 1
        Step12(Program.MeterSet.TabPage2).btn_Next.PerformClick()
        Dim panel As UC_SetMeterTime = Program.MeterSet.TabPage2.Controls.OfType(Of UC_SetMeterTime).Single
        ' The chosen time is written to the meter's Clock in the sortable "s" form.
        panel.dtp_Time.Value = New DateTime(2026, 12, 24, 18, 30, 0)
        panel.btn_Action.PerformClick()
        Assert.Equal("2026-12-24T18:30:00", MeterState.Element("Clock").Value)
        Assert.Equal(Text("UpdateMeterTime_Finish"), panel.lb_Message.Text)
    End Sub

    <Fact>
    Public Sub Targets_ReadFromTheMeterWhenShown_WrittenToMeterAndProfile()
        AttachMeter()
        StartProgram()
        Program.MeterSet.tabControl1.SelectedIndex = 2
        ' Next connects and shows the target panel, which reads the meter's ranges at once:
        ' BeforeMeal's 65 is already in the profile before anything is saved.
        Step12(Program.MeterSet.TabPage3).btn_Next.PerformClick()
        Dim panel As UC_TargetSetting = Program.MeterSet.TabPage3.Controls.OfType(Of UC_TargetSetting).Single
        ' The meter's ranges are in the profile and the grid: glucose with its three variants.
        Assert.Equal("65", PublicFunction.dr_Now_UserProfile("TargetBG_AC_L"))
        Dim grid As DataTable = CType(panel.dgv_Target.DataSource, DataTable)
        ' The grid holds BG_Type 15, 16 and 17. Row 1 is before meal, with upper value 125 from
        ' the meter.
        Assert.Equal({15, 16, 17}, grid.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("BG_Type"))))
        Assert.Equal("Glucose before meal", grid.Rows(1)("Name"))
        Assert.Equal("125", grid.Rows(1)("Upper_Value"))

        ' Row 2, BG_Type 17, maps to the meter's AfterMeal slot and to the profile's TargetBG_PC
        ' columns.
        grid.Rows(2)("Lower_Value") = "95"
        grid.Rows(2)("Upper_Value") = "190"
        panel.btn_Action.PerformClick()
        Assert.Equal(Text("TarRngToM_SaveOK"), panel.lb_Message.Text)
        Dim afterMeal As XElement = MeterState.Element("Targets").Elements.Single(Function(t) t.@Slot = "AfterMeal")
        Assert.Equal({"95", "190"}, {afterMeal.@Low, afterMeal.@High})
        PublicFunction.LoadData()
        Assert.Equal({"95", "190"}, {PublicFunction.dr_Now_UserProfile("TargetBG_PC_L"), PublicFunction.dr_Now_UserProfile("TargetBG_PC_U")})
    End Sub

    <Fact>
    Public Sub Targets_AMeterWithoutTargetCommandsShowsNoSupportAndKeepsTheProfile()
        ' Without target commands, the meter throws NotSupportCommand on any target read or write.
        AttachMeter(targetCommands:=False)
        StartProgram()
        Program.MeterSet.tabControl1.SelectedIndex = 2
        Step12(Program.MeterSet.TabPage3).btn_Next.PerformClick()
        Dim panel As UC_TargetSetting = Program.MeterSet.TabPage3.Controls.OfType(Of UC_TargetSetting).Single
        CType(panel.dgv_Target.DataSource, DataTable).Rows(0)("Lower_Value") = "50"
        panel.btn_Action.PerformClick()
        Assert.Equal(Text("WriteTargRngNoSupport"), panel.lb_Message.Text)
        PublicFunction.LoadData()
        ' The failed write leaves TargetBG_L at its stored 70.
        Assert.Equal("70", PublicFunction.dr_Now_UserProfile("TargetBG_L"))
    End Sub

End Class
