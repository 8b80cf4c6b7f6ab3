' A three-tab wizard that clears a meter's records, sets its clock, or writes target ranges to it.
' Each tab starts with a UC_Step12 selector. Child controls raise rtEvent_Button, ButtonEvent
' moves the shared iStep up or down, and Step_function acts on that step for the selected tab. At
' step 2 the chosen connection is tested, the port that answered is saved to the user profile, and
' the selector is swapped for the tab's action control. Step 3 performs the action through
' MainForm.PCL_Connect, and changing tabs restarts at step 1.
Option Explicit On
Public Class UC_MeterSet
    ''' <summary>
    ''' One step counter is shared by all three tabs, so it only has meaning together with
    ''' tabControl1.SelectedIndex.
    ''' </summary>
    Private iStep As Integer = 1
    ''' <summary>
    ''' These three values are set at step 2 of whichever tab last connected and are read by the
    ''' meter calls at step 3.
    ''' </summary>
    Private sMeterID As String = ""
    Private sMeterMAC_ComPort As String = ""
    Private bMultiUser As Boolean
    ''' <summary>
    ''' Each tab owns one selector and one action control, created once in the constructor and
    ''' swapped on and off its page, so the same instances are reused on every visit.
    ''' </summary>
    Dim Tab1_uc_Step12 As UC_Step12
    Dim Tab2_uc_Step12 As UC_Step12
    Dim Tab3_uc_Step12 As UC_Step12
    Dim Tab2_setMeterTime As UC_SetMeterTime
    Dim Tab1_clearMeter As UC_ClearMeterRecord
    Dim Tab3_setTarget As UC_TargetSetting

    ''' <summary>
    ''' Builds all six child controls and wires every one to ButtonEvent; only the selectors are
    ''' placed on pages here, and the action controls are added at step 2.
    ''' </summary>
    Public Sub New(ByVal userID As String)
        InitializeComponent()
        Tab1_uc_Step12 = New UC_Step12(UC_Step12.setMode.clearMeterRecord)
        Tab1_uc_Step12.Dock = DockStyle.Fill
        AddHandler Tab1_uc_Step12.rtEvent_Button, AddressOf ButtonEvent
        Me.TabPage1.Controls.Add(Tab1_uc_Step12)

        Tab2_uc_Step12 = New UC_Step12(UC_Step12.setMode.setMeterTime)
        Tab2_uc_Step12.Dock = DockStyle.Fill
        AddHandler Tab2_uc_Step12.rtEvent_Button, AddressOf ButtonEvent
        Me.TabPage2.Controls.Add(Tab2_uc_Step12)

        ' Not docked yet; Dock is set when it is added to TabPage2 at step 2.
        Tab2_setMeterTime = New UC_SetMeterTime
        AddHandler Tab2_setMeterTime.rtEvent_Button, AddressOf ButtonEvent

        Tab1_clearMeter = New UC_ClearMeterRecord
        AddHandler Tab1_clearMeter.rtEvent_Button, AddressOf ButtonEvent

        Tab3_uc_Step12 = New UC_Step12(UC_Step12.setMode.setTarget)
        Tab3_uc_Step12.Dock = DockStyle.Fill
        AddHandler Tab3_uc_Step12.rtEvent_Button, AddressOf ButtonEvent
        Me.TabPage3.Controls.Add(Tab3_uc_Step12)

        Tab3_setTarget = New UC_TargetSetting
        AddHandler Tab3_setTarget.rtEvent_Button, AddressOf ButtonEvent

        ' Starts at step 1, matching the selectors already on the pages.
        iStep = 1
    End Sub

    Private Sub UC_MeterSet_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Tab captions come from the shared resource manager when the control loads.
        Me.TabPage1.Text = MainForm.rm.GetString("MeterSet_ClearData")
        Me.TabPage2.Text = MainForm.rm.GetString("MeterSet_SetTime")
        Me.TabPage3.Text = MainForm.rm.GetString("TargetRangeTitle")
    End Sub

    ''' <summary>
    ''' True means next and False means back. For example, at step 2 on the time tab, next gives 3
    ''' and writes the clock, while back gives 1 and reloads the selector. A step outside 1 to 3
    ''' matches no Case, so only iStep changes.
    ''' </summary>
    Private Sub ButtonEvent(bAdd As Boolean)
        If bAdd = True Then
            iStep = iStep + 1
        Else
            iStep = iStep - 1
        End If
        Step_function(iStep)
    End Sub

    ''' <summary>
    ''' One handler paints all three pages, filling only the clip rectangle with the gradient. The
    ''' zero-size check comes first because LinearGradientBrush throws on an empty rectangle.
    ''' </summary>
    Private Sub TabPage1_Paint(sender As Object, e As PaintEventArgs) Handles TabPage1.Paint, TabPage2.Paint, TabPage3.Paint
        Dim ClientRectangle As Rectangle = e.ClipRectangle
        If ClientRectangle.Height = 0 OrElse e.ClipRectangle.Width = 0 Then
            Exit Sub
        End If
        Dim lgbrush As New System.Drawing.Drawing2D.LinearGradientBrush(ClientRectangle, System.Drawing.Color.White, System.Drawing.Color.SteelBlue, System.Drawing.Drawing2D.LinearGradientMode.Vertical)
        e.Graphics.FillRectangle(lgbrush, ClientRectangle)
        lgbrush.Dispose()
    End Sub

    Private Sub tabControl1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabControl1.SelectedIndexChanged
        ' Any tab switch restarts the new tab at step 1, which clears its page and shows the
        ' selector again.
        iStep = 1
        Step_function(iStep)
    End Sub

    ''' <summary>
    ''' iStep is set first, so recursive calls such as Step_function(1) and later button events keep
    ''' the counter in step with the page shown.
    ''' </summary>
    Private Sub Step_function([Step] As Integer)
        iStep = [Step]
        If Me.tabControl1.SelectedIndex = 0 Then
            Select Case [Step]
                Case 1
                    ' Clear removes whichever control is present, selector or action control, so
                    ' returning to step 1 from either state leaves exactly one control.
                    Me.TabPage1.Controls.Clear()
                    Me.TabPage1.Controls.Add(Tab1_uc_Step12)
                    Tab1_uc_Step12.reload()
                Case 2
                    Dim MCI As UC_Step12.SelectMeterConnectInfo = Tab1_uc_Step12.getConnectInfo
                    sMeterID = MCI.sMeterID
                    sMeterMAC_ComPort = MCI.BLE_MAC_ComPort

                    bMultiUser = MCI.bMultiUser
                    ' TestConnectMeter reads sMeterID and sMeterMAC_ComPort, so both must be set
                    ' first. It also receives sMeterMAC_ComPort ByRef and overwrites it with the
                    ' port or address that actually answered.
                    If TestConnectMeter(MCI.conWay, sMeterMAC_ComPort) = True Then
                        ' The port that answered is written back before saving, so the profile
                        ' keeps a working address rather than the one selected.
                        MCI.BLE_MAC_ComPort = sMeterMAC_ComPort
                        PublicFunction.update_Now_UserProfile_MeterConnectInfo(MCI)
                        MessageBox.Show(MainForm.rm.GetString("Msg_ComOK"), MainForm.APP_Title)
                        Me.TabPage1.Controls.Remove(Tab1_uc_Step12)
                        Tab1_clearMeter.reLoadUI()
                        Me.TabPage1.Controls.Add(Tab1_clearMeter)
                        Tab1_clearMeter.Dock = DockStyle.Fill
                    Else
                        MessageBox.Show(MainForm.rm.GetString("Msg_ComError"), MainForm.APP_Title)
                        ' A failed test goes back to step 1, which resets iStep and reloads the
                        ' selector.
                        Step_function(1)
                    End If
                Case 3
                    If MessageBox.Show(MainForm.rm.GetString("ClearData_Comfirm"), MainForm.APP_Title, MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        ' The clear uses bMultiUser as captured at step 2.
                        If MeterClear() = True Then
                            Tab1_clearMeter.setMessage(MainForm.rm.GetString("ClearData_Finish_Title"), True)
                        Else
                            Tab1_clearMeter.setMessage(MainForm.rm.GetString("Msg_ClearMeterData"), False)
                        End If
                    Else
                        ' Declining sets the counter back from 3 to 2, so the next press of Next
                        ' reaches 3 and asks again.
                        iStep = 2
                    End If
            End Select
        ElseIf Me.tabControl1.SelectedIndex = 1 Then
            Select Case [Step]
                Case 1
                    Me.TabPage2.Controls.Clear()
                    Me.TabPage2.Controls.Add(Tab2_uc_Step12)
                    Tab2_uc_Step12.reload()
                    ' Unlike the other tabs, step 1 here also reloads the time control before it
                    ' is shown at step 2.
                    Tab2_setMeterTime.reload()
                Case 2
                    Dim MCI As UC_Step12.SelectMeterConnectInfo = Tab2_uc_Step12.getConnectInfo
                    sMeterID = MCI.sMeterID
                    sMeterMAC_ComPort = MCI.BLE_MAC_ComPort

                    bMultiUser = MCI.bMultiUser
                    If TestConnectMeter(MCI.conWay, sMeterMAC_ComPort) = True Then
                        MCI.BLE_MAC_ComPort = sMeterMAC_ComPort


                        PublicFunction.update_Now_UserProfile_MeterConnectInfo(MCI)
                        MessageBox.Show(MainForm.rm.GetString("Msg_ComOK"), MainForm.APP_Title)
                        Me.TabPage2.Controls.Remove(Tab2_uc_Step12)
                        Tab2_setMeterTime.reLoadUI()
                        Me.TabPage2.Controls.Add(Tab2_setMeterTime)
                        Tab2_setMeterTime.Dock = DockStyle.Fill
                    Else
                        MessageBox.Show(MainForm.rm.GetString("Msg_ComError"), MainForm.APP_Title)
                        Step_function(1)
                    End If
                Case 3
                    ' The meter ID passed here is the field captured at step 2 of this tab.
                    If setMeterTime(Tab2_setMeterTime.getTime, sMeterID) = True Then
                        Tab2_setMeterTime.setMSG(MainForm.rm.GetString("UpdateMeterTime_Finish"), True)
                    Else
                        Tab2_setMeterTime.setMSG(MainForm.rm.GetString("Msg_SetMeterDate"), False)
                    End If
            End Select
        Else
            Select Case [Step]
                Case 1
                    Me.TabPage3.Controls.Clear()
                    Me.TabPage3.Controls.Add(Tab3_uc_Step12)
                    Tab3_uc_Step12.reload()
                Case 2
                    Dim MCI As UC_Step12.SelectMeterConnectInfo = Tab3_uc_Step12.getConnectInfo
                    sMeterID = MCI.sMeterID
                    sMeterMAC_ComPort = MCI.BLE_MAC_ComPort

                    bMultiUser = MCI.bMultiUser
                    If TestConnectMeter(MCI.conWay, sMeterMAC_ComPort) = True Then
                        MCI.BLE_MAC_ComPort = sMeterMAC_ComPort

                        PublicFunction.update_Now_UserProfile_MeterConnectInfo(MCI)
                        MessageBox.Show(MainForm.rm.GetString("Msg_ComOK"), MainForm.APP_Title)
                        Me.TabPage3.Controls.Remove(Tab3_uc_Step12)

                        Tab3_setTarget.reLoadUI()
                        Me.TabPage3.Controls.Add(Tab3_setTarget)
                        Tab3_setTarget.Dock = DockStyle.Fill
                    Else
                        MessageBox.Show(MainForm.rm.GetString("Msg_ComError"), MainForm.APP_Title)
                        Step_function(1)
                    End If
                Case 3
                    Dim dt_teldalorClinic As New DataTable
                    Dim dt_other As New DataTable
                    ' This fills both tables. dt_teldalorClinic goes to the user profile and
                    ' dt_other goes to the meter.
                    Tab3_setTarget.getBGTarget(dt_teldalorClinic, dt_other)
                    ' The codes match SetTarget's summary. Only 1 saves the user profile, so a
                    ' failed or unsupported meter write leaves the profile unchanged.
                    Select Case SetTarget(dt_other)
                        Case 1
                            If PublicFunction.SaveUserProfile(dt_teldalorClinic) Then
                                Tab3_setTarget.setMSG(MainForm.rm.GetString("TarRngToM_SaveOK"), True)
                            Else
                                Tab3_setTarget.setMSG(MainForm.rm.GetString("TarRngToM_SaveFail"), False)
                            End If

                        Case 0
                            Tab3_setTarget.setMSG(MainForm.rm.GetString("TarRngToM_SaveFail"), False)
                        Case 2
                            Tab3_setTarget.setMSG(MainForm.rm.GetString("WriteTargRngNoSupport"), False)
                    End Select
                    ' The grid is reinitialised after every outcome, including codes that match no
                    ' Case.
                    Tab3_setTarget.DataGridViewInit(True)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' 0 Fail
    ''' 1 OK
    ''' 2 No Support
    ''' </summary>
    Private Function SetTarget(DT As DataTable) As Integer
        ' The wait cursor covers the blocking call and is restored before returning.
        Me.Cursor = Cursors.WaitCursor
        Dim iFlag As Integer = MainForm.PCL_Connect.setTarget(DT)
        Me.Cursor = Cursors.Default
        Return iFlag
    End Function

    ''' <summary>
    ''' The connection comes from the sMeterMAC_ComPort and sMeterID fields. Callers pass that same
    ''' field as Successful_Port, so it is both the address tried and the place the answering port
    ''' is written. The connection is closed again before returning, so this only tests
    ''' reachability.
    ''' </summary>
    Private Function TestConnectMeter(ByVal conWay As PublicFunction.DB_ConWayShow, ByRef Successful_Port As String) As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim bFlag As Boolean = MainForm.PCL_Connect.Connect2Meter(sMeterMAC_ComPort, sMeterID, conWay, Successful_Port)
        MainForm.PCL_Connect.DisConnect2Meter()
        Me.Cursor = Cursors.Default
        Return bFlag
    End Function

    ''' <summary>
    ''' Uses the multi-user flag from the most recent step 2.
    ''' </summary>
    Private Function MeterClear() As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim bFlag As Boolean = MainForm.PCL_Connect.ClearRecord(bMultiUser)
        Me.Cursor = Cursors.Default
        Return bFlag
    End Function

    ''' <summary>
    ''' The sMeterID parameter shadows the field of the same name; the caller passes the field.
    ''' </summary>
    Private Function setMeterTime(ByVal dateTime As DateTime, ByVal sMeterID As String) As Boolean
        Me.Cursor = Cursors.WaitCursor
        Dim bFlag As Boolean = MainForm.PCL_Connect.setTime(dateTime, sMeterID)
        Me.Cursor = Cursors.Default
        Return bFlag
    End Function

End Class
