''' <summary>
''' Wizard step 1: the meter picker (UC_Meter) and its Next button. The picker's events keep the
''' chosen meter and connection for getConnectInfo.
''' </summary>
Public Class UC_Step12
    Inherits UserControl

    Public Enum setMode
        download
        softsetting
        clearMeterRecord
        setMeterTime
        setTarget
    End Enum

    Public Structure SelectMeterConnectInfo
        Public sMeterID As String
        Public BLE_MAC_ComPort As String
        Public bMultiUser As Boolean
        Public conWay As PublicFunction.DB_ConWayShow
    End Structure

    Friend Event rtEvent_Button(ByVal bAdd As Boolean)
    Friend WithEvents UC_Meter1 As UC_Meter
    Friend WithEvents btn_Next As Button
    Private MCI As SelectMeterConnectInfo

    Public Sub New(ByVal mode As setMode)
        AutoScroll = True
        UC_Meter1 = New UC_Meter(False, Color.Black, mode)
        btn_Next = New Button With {.Text = MainForm.rm.GetString("Next"), .AutoSize = True, .Enabled = False, .Location = New Point(UC_Meter1.Width + 10, 20)}
        Controls.Add(UC_Meter1)
        Controls.Add(btn_Next)
        ' A port list left without a selection raises no picker event.
        AddHandler UC_Meter1.cb_comport.SelectedIndexChanged, Sub() checkUI()
    End Sub

    ''' <summary>
    ''' Refills the picker from the profile.
    ''' </summary>
    Public Sub reload()
        UC_Meter1.loadFromProfile()
        checkUI()
    End Sub

    Public Function getConnectInfo() As SelectMeterConnectInfo
        Return MCI
    End Function

    Private Sub checkUI()
        btn_Next.Enabled = UC_Meter1.checkUIbySave() = 0
    End Sub

    Private Sub UC_Meter1_rtEvent_MeterID(ByVal sMeterID As String, ByVal bMultiUser As Boolean, ByVal Meter_AutoNo As String) Handles UC_Meter1.rtEvent_MeterID
        MCI.sMeterID = sMeterID
        MCI.bMultiUser = bMultiUser
        checkUI()
    End Sub

    Private Sub UC_Meter1_rtEvent_CONNECT(ByVal conWay As PublicFunction.DB_ConWayShow, ByVal iCOM As Integer) Handles UC_Meter1.rtEvent_CONNECT
        MCI.conWay = conWay
        MCI.BLE_MAC_ComPort = iCOM.ToString
        checkUI()
    End Sub

    Private Sub UC_Meter1_rtEvent_CONNECT_BLE(ByVal conWay As PublicFunction.DB_ConWayShow, ByVal MAC As String) Handles UC_Meter1.rtEvent_CONNECT_BLE
        MCI.conWay = conWay
        MCI.BLE_MAC_ComPort = MAC
        checkUI()
    End Sub

    ''' <summary>
    ''' The picker's choice goes to the profile; the connection test then adds the port that
    ''' answered.
    ''' </summary>
    Private Sub btn_Next_Click(sender As Object, e As EventArgs) Handles btn_Next.Click
        PublicFunction.SaveUserProfile(UC_Meter1.getParameter)
        RaiseEvent rtEvent_Button(True)
    End Sub

End Class
