' Lets the user pick a meter model, a user slot on that meter and a connection way (cable, a
' Bluetooth COM port for V3, or a BLE device), starting from the current user profile. On Load,
' UI_setup lays out the controls and loadFromProfile fills the meter and connection-way combos.
' Selecting a meter runs CB_Meter_SelectedIndexChanged, which raises rtEvent_MeterID. Choosing a
' way runs cb_Conway_select_Event, which scans for ports or devices, fills cb_comport and raises a
' connect event. The host can then call checkUIbySave and getParameter to read the choices, while
' DT_MeterInfo, BLE_List, myport and the flags carry state between these handlers.
Imports TeldaLor.BLE_PcLink.Connection

Public Class UC_Meter

    ''' <summary>
    ''' Devices from the last BLE scan; reset on every cb_Conway_select_Event and compared by MAC
    ''' against a fresh scan in cb_comport_MouseEnter.
    ''' </summary>
    Private BLE_List As List(Of TeldaLor.BLE_PcLink.Connection.BLEConnection.BLE_devices)
    ''' <summary>
    ''' COM port names from the last V3 listing, kept so cb_comport_MouseEnter can tell whether the
    ''' port set has changed.
    ''' </summary>
    Private myport As List(Of String)

    Private bIsSetDataSource_Comport As Boolean = False
    ''' <summary>
    ''' True only while loadFromProfile binds and presets cb_Conway, so the SelectedIndexChanged
    ''' events raised during binding don't build port lists for intermediate values.
    ''' </summary>
    Private bIsSetDataSource_Conway As Boolean = False

    ''' <summary>
    ''' Set by CB_Meter_SelectedIndexChanged when the meter has more than one user; it decides
    ''' whether getParameter writes MeterUserNo.
    ''' </summary>
    Private bMultiUser As Boolean
    Private ShowPicture As Boolean
    ''' <summary>
    ''' Fixed in the constructor from the mode and only controls whether the user row is visible; it
    ''' does not change bMultiUser.
    ''' </summary>
    Private bShowUserNo As Boolean

    Private DT_MeterInfo As DataTable

#Region "ONE GOLDEN RULE"


    ''' <summary>
    ''' Stores the picture flag for Load, picks user-row visibility from the mode and applies the
    ''' given color to every caption label.
    ''' </summary>
    Public Sub New(ByVal bShowPicture As Boolean, ByVal textColor As Color, ByVal MODE As UC_Step12.setMode)

        ' 此為設計工具所需的呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        ShowPicture = bShowPicture


        ' Only download and softsetting show the user-number row; other modes hide it even for
        ' multi-user meters, though getParameter still writes MeterUserNo then.
        Select Case MODE
            Case UC_Step12.setMode.download, UC_Step12.setMode.softsetting
                bShowUserNo = True
            Case Else
                bShowUserNo = False
        End Select

        'Widnows color schema  
        Me.Label3.ForeColor = textColor
        Me.l_UserNo.ForeColor = textColor
        Me.lbConway.ForeColor = textColor
        Me.lb_comport.ForeColor = textColor
        Me.lb_NoComMsg.ForeColor = textColor
        Me.lb_BLE_MAC.ForeColor = textColor

        Me.lb_BLE_MAC.Text = ""
    End Sub
#End Region

#Region "UI ROUTINE"

    ''' <summary>
    ''' Fills the control with the group box, leaving a 2 px margin, and places Label3 either under
    ''' the picture or at the picture's spot.
    ''' </summary>
    Private Sub UI_setup(ByVal ShowPicture As Boolean)
        GroupBox1.Location = New Point(2, 2)
        GroupBox1.Size = New Size(Me.Size.Width - 4, Me.Size.Height - 4)

        PB_MeterPicture.Location = New Point(5, 12)

        ' The height uses the width, so the picture is square. For a group box 200 wide, the
        ' picture is 190x190 at (5,12) and Label3 goes to y = 12+190+10 = 212.
        PB_MeterPicture.Size = New Size(GroupBox1.Size.Width - 10, GroupBox1.Size.Width - 10)
        PB_MeterPicture.Visible = ShowPicture

        If ShowPicture = False Then
            ' With no picture, the meter row moves up into the picture's place, 10 px below its
            ' top.
            Label3.Location = New Point(PB_MeterPicture.Location.X, PB_MeterPicture.Location.Y + 10)
        Else
            Label3.Location = New Point(PB_MeterPicture.Location.X - 2, PB_MeterPicture.Location.Y + PB_MeterPicture.Size.Height + 10)
        End If


    End Sub

    ''' <summary>
    ''' Stacks the rows 33 px apart below Label3, with each combo 155 px right of its label and 4 px
    ''' higher. Every later row hangs off Label3, so UI_setup must run first.
    ''' </summary>
    Private Sub showUserNo(ByVal p As Boolean)
        l_UserNo.Visible = p
        cb_UserNo.Visible = p
        cb_UserNo.Enabled = p

        CB_Meter.Location = New Point(Label3.Location.X + 155, Label3.Location.Y - 4)

        l_UserNo.Location = New Point(Label3.Location.X, Label3.Location.Y + 33)

        cb_UserNo.Location = New Point(l_UserNo.Location.X + 155, l_UserNo.Location.Y - 4)

        ' Example: with Label3 at (5,22), the user row is at y 55. When it is shown, the
        ' connection row is at 88 and the port row at 121; when hidden, they are at 55 and 88.
        Dim tmp_X As Integer = Label3.Location.X
        Dim tmp_Y As Integer = Label3.Location.Y
        If p = True Then
            tmp_X = l_UserNo.Location.X
            tmp_Y = l_UserNo.Location.Y
        End If

        lbConway.Location = New Point(tmp_X, tmp_Y + 33)

        lb_comport.Location = New Point(lbConway.Location.X, lbConway.Location.Y + 33)

        cb_Conway.Location = New Point(lbConway.Location.X + 155, lbConway.Location.Y - 4)
        cb_comport.Location = New Point(lb_comport.Location.X + 155, lb_comport.Location.Y - 4)

        lb_BLE_MAC.Location = New Point(cb_comport.Location.X, cb_comport.Location.Y + 33)

        ' The group box height follows the port row, so it grows or shrinks by one row with the
        ' user row.
        GroupBox1.Size = New Size(GroupBox1.Size.Width, lb_comport.Location.Y + lb_comport.Size.Height + 32)
        ' The no-port message takes the port label's spot, so it replaces that row when nothing is
        ' found.
        lb_NoComMsg.Location = lb_comport.Location
    End Sub

#End Region

#Region "Form load & item index change"

    Private Sub UC_Meter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Layout must come before loadFromProfile, because selecting a meter there calls
        ' showUserNo, which reads Label3's position.
        UI_setup(ShowPicture)
        loadFromProfile()
    End Sub

    ''' <summary>
    ''' Rebuilds the meter and connection-way lists from the meter table and the current user
    ''' profile; Friend so the host can reload the control.
    ''' </summary>
    Friend Sub loadFromProfile()
        cb_comport.Visible = False
        CB_Meter.Items.Clear()
        Label3.Text = MainForm.rm.GetString("DownLoad_Step2_Meter")
        l_UserNo.Text = MainForm.rm.GetString("UserNo")

        DT_MeterInfo = PublicFunction.getMeterInfo_ALL

        Dim cb_index As Integer = 0
        Dim i As Integer = 0
        ' A parallel array indexed like CB_Meter's items and kept in its Tag, so getParameter can
        ' map SelectedIndex back to AutoNo.
        Dim tmp_MeterAutoNo(DT_MeterInfo.Rows.Count - 1) As String
        For Each row As DataRow In DT_MeterInfo.Rows
            tmp_MeterAutoNo(i) = row.Item("AutoNo").ToString
            CB_Meter.Items.Add(row.Item("MeterName").ToString)

            ' If no row matches the profile's MeterNo, the first meter stays selected; if several
            ' match, the last one wins.
            If row.Item("AutoNo").ToString.Equals(PublicFunction.dr_Now_UserProfile.Item("MeterNo").ToString) Then
                cb_index = i
            End If
            i = i + 1
        Next
        CB_Meter.Tag = tmp_MeterAutoNo
        ' Items.Clear reset the index to -1, so this change fires CB_Meter_SelectedIndexChanged,
        ' which sets bMultiUser, lays out the rows and raises rtEvent_MeterID.
        CB_Meter.SelectedIndex = cb_index

        Dim dt_Combo As DataTable = New DataTable
        dt_Combo.Columns.Add("Display", GetType(String))
        dt_Combo.Columns.Add("Value", GetType(Integer))

        ' The binding is removed first because Items can't be cleared while DataSource is set.
        cb_Conway.DataSource = Nothing
        cb_Conway.Items.Clear()
        lb_NoComMsg.Visible = False
        lb_NoComMsg.Text = MainForm.rm.GetString("ComPort_Non")


        lb_comport.Visible = False
        lb_comport.Text = MainForm.rm.GetString("DownLoad_Step2_Comport")

        lbConway.Text = MainForm.rm.GetString("Conway")

        Dim dr_ConWay As DataRow

        ' Three fixed rows in the order Cable, V3, BLE, each with the enum stored as an Integer in
        ' Value.
        dr_ConWay = dt_Combo.NewRow
        dr_ConWay.Item("Display") = MainForm.rm.GetString("Conway_Wired")
        ' The values are read back as DB_ConWayShow, and getParameter treats Cable as the cable
        ' choice.
        dr_ConWay.Item("Value") = PublicFunction.DB_ConWayShow.Cable
        dt_Combo.Rows.Add(dr_ConWay)

        dr_ConWay = dt_Combo.NewRow
        dr_ConWay.Item("Display") = MainForm.rm.GetString("Conway_Wireless_v3")
        dr_ConWay.Item("Value") = PublicFunction.DB_ConWayShow.V3
        dt_Combo.Rows.Add(dr_ConWay)

        dr_ConWay = dt_Combo.NewRow
        dr_ConWay.Item("Display") = MainForm.rm.GetString("Conway_Wireless")
        dr_ConWay.Item("Value") = PublicFunction.DB_ConWayShow.BLE
        dt_Combo.Rows.Add(dr_ConWay)

        ' DisplayMember and ValueMember are set before DataSource, so the binding uses the right
        ' columns from the start.
        bIsSetDataSource_Conway = True
        cb_Conway.DisplayMember = "Display"
        cb_Conway.ValueMember = "Value"
        cb_Conway.DataSource = dt_Combo

        ' One Graphics object measures item text to widen both drop-downs and is disposed once
        ' both are measured.
        Dim grac As Graphics = Me.CreateGraphics
        cb_Conway.DropDownWidth = PublicFunction.getComboboxDropDownWidth(dt_Combo, cb_Conway, grac)

        CB_Meter.DropDownWidth = PublicFunction.getComboboxDropDownWidth(CB_Meter, grac)
        grac.Dispose()
        PB_MeterPicture.BackgroundImageLayout = ImageLayout.Stretch

        ' The profile's ConWay text becomes an Int32 so it matches the Integer Value column when
        ' the saved way is preselected.
        cb_Conway.SelectedValue = Convert.ToInt32(PublicFunction.dr_Now_UserProfile.Item("ConWay").ToString)

        bIsSetDataSource_Conway = False

        ' Called by hand once the guard is cleared, so the port list is built a single time, for
        ' the restored way.
        cb_Conway_SelectedIndexChanged(Nothing, Nothing)

    End Sub

    Private Sub cb_Conway_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cb_Conway.SelectedIndexChanged
        If bIsSetDataSource_Conway Then Return

        cb_Conway_select_Event()
    End Sub

    ''' <summary>
    ''' Rebuilds cb_comport from a fresh scan for the chosen way, preselects the profile's saved MAC
    ''' or port, then reports the choice. cb_comport_MouseEnter also calls it when a scan result
    ''' changes.
    ''' </summary>
    Private Sub cb_Conway_select_Event()
        If cb_Conway.SelectedValue Is Nothing Then Return
        lb_NoComMsg.Visible = False

        Dim tmpSelectedMAC As String = ""

        Dim grac As Graphics = Me.CreateGraphics
        cb_comport.DataSource = Nothing
        cb_comport.Items.Clear()

        Dim dt_Combo As DataTable = New DataTable
        dt_Combo.Columns.Add("Display", GetType(String))
        dt_Combo.Columns.Add("Value", GetType(String))

        ' Reset here so results from a previously chosen way don't leak into the mouse-enter
        ' comparison.
        BLE_List = New List(Of TeldaLor.BLE_PcLink.Connection.BLEConnection.BLE_devices)
        myport = New List(Of String)
        Dim IsFound As Boolean = False

        Select Case CType(Convert.ToInt32(cb_Conway.SelectedValue.ToString), PublicFunction.DB_ConWayShow)

            Case PublicFunction.DB_ConWayShow.Cable
                showComPort(False)

                IsFound = True

            ' V3 lists Bluetooth COM ports. A first auto-link row valued "0" is the default
            ' choice, and each port follows as COM plus its digits.
            Case PublicFunction.DB_ConWayShow.V3
                myport = PublicFunction.getBluetooth_COM_Port_List()

                If myport.Count > 0 Then
                    IsFound = True

                    Dim dr_ConWay As DataRow = dt_Combo.NewRow
                    dr_ConWay.Item("Display") = MainForm.rm.GetString("DownLoad_Step2_AutoLink")
                    dr_ConWay.Item("Value") = "0"
                    dt_Combo.Rows.Add(dr_ConWay)
                    tmpSelectedMAC = "0"

                    For Each item In myport
                        ' Only digits are kept; for example "COM12" gives display "COM12" and
                        ' value 12.
                        Dim pureNum As String = System.Text.RegularExpressions.Regex.Replace(item, "[^0-9]", "")

                        Dim dr_ConWay2 As DataRow = dt_Combo.NewRow
                        dr_ConWay2.Item("Display") = "COM" & pureNum
                        dr_ConWay2.Item("Value") = Integer.Parse(pureNum)
                        dt_Combo.Rows.Add(dr_ConWay2)
                    Next

                End If

                ' The picker is shown even when no port exists; the IsFound check below then hides
                ' it and shows the message.
                showComPort(True)

            Case PublicFunction.DB_ConWayShow.BLE
                ' Each device row shows its name and uses the upper-case MAC as its value; with no
                ' saved match, the last device listed becomes the default.
                BLE_List = MainForm.BLE_win.Find_BLE_Devices
                For i = 0 To BLE_List.Count - 1
                    IsFound = True
                    Dim b = BLE_List.Item(i)

                    Dim dr_ConWay As DataRow = dt_Combo.NewRow
                    dr_ConWay.Item("Display") = b.deviceName
                    dr_ConWay.Item("Value") = b.MAC.ToUpper
                    dt_Combo.Rows.Add(dr_ConWay)

                    tmpSelectedMAC = b.MAC.ToUpper

                Next
                showComPort(True)

        End Select

        ' The profile's saved MeterBLEMAC, upper-cased, overrides the default when it equals any
        ' row value. In V3 mode a saved "5" matches the COM5 row.
        For iCheck = 0 To dt_Combo.Rows.Count - 1
            If dt_Combo.Rows(iCheck).Item("Value").ToString = PublicFunction.dr_Now_UserProfile.Item("MeterBLEMAC").ToString.ToUpper Then
                tmpSelectedMAC = dt_Combo.Rows(iCheck).Item("Value").ToString.ToUpper
                Exit For
            End If
        Next

        cb_comport.DataSource = dt_Combo
        cb_comport.DisplayMember = "Display"
        cb_comport.ValueMember = "Value"
        cb_comport.DropDownWidth = PublicFunction.getComboboxDropDownWidth(dt_Combo, cb_comport, grac)
        grac.Dispose()

        ' Cable always sets IsFound, so it never shows the message; its tmpSelectedMAC stays "",
        ' leaving the visibility set by showComPort(False).
        If IsFound = False Then
            lb_NoComMsg.Visible = True
            cb_comport.Visible = False
        Else
            If tmpSelectedMAC <> "" Then
                lb_NoComMsg.Visible = False
                cb_comport.Visible = True
                ' Changing the selection here runs cb_comport_SelectedIndexChanged, which sets the
                ' per-mode labels and visibility.
                cb_comport.SelectedValue = tmpSelectedMAC
            End If
        End If

        ' Cable always reports port 0. V3 and BLE report the picker's value as a string, but only
        ' when something is selected.
        Select Case CType(Convert.ToInt32(cb_Conway.SelectedValue.ToString), PublicFunction.DB_ConWayShow)
            Case PublicFunction.DB_ConWayShow.Cable
                RaiseEvent rtEvent_CONNECT(PublicFunction.DB_ConWayShow.Cable, 0)

            Case PublicFunction.DB_ConWayShow.V3
                If cb_comport.SelectedValue IsNot Nothing Then RaiseEvent rtEvent_CONNECT_BLE(PublicFunction.DB_ConWayShow.V3, cb_comport.SelectedValue.ToString)

            Case PublicFunction.DB_ConWayShow.BLE
                If cb_comport.SelectedValue IsNot Nothing Then RaiseEvent rtEvent_CONNECT_BLE(PublicFunction.DB_ConWayShow.BLE, cb_comport.SelectedValue.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Rescans on hover and rebuilds only when the found set differs, so an unchanged list keeps
    ''' the user's current choice.
    ''' </summary>
    Private Sub cb_comport_MouseEnter(sender As Object, e As EventArgs) Handles cb_comport.MouseEnter
        '現場panasonic pc會自動下拉式選單, 要重新整理選項 

        Dim newFoundedBLE_MAC As New List(Of String)
        Dim oldFoundedBLE_MAC As New List(Of String)

        ' In Cable mode both lists stay empty and equal, so no rebuild happens.
        Select Case CType(Convert.ToInt32(cb_Conway.SelectedValue.ToString), PublicFunction.DB_ConWayShow)
            Case PublicFunction.DB_ConWayShow.V3
                ' A copy is taken so the sort below does not reorder myport itself.
                oldFoundedBLE_MAC = New List(Of String)(myport)
                newFoundedBLE_MAC = PublicFunction.getBluetooth_COM_Port_List

            Case PublicFunction.DB_ConWayShow.BLE
                For Each item In MainForm.BLE_win.Find_BLE_Devices
                    newFoundedBLE_MAC.Add(item.MAC.ToUpper)
                Next
                For Each item In BLE_List
                    oldFoundedBLE_MAC.Add(item.MAC.ToUpper)
                Next

        End Select
        ' Sorting makes the comparison ignore order, so {B, A} and {A, B} count as equal.
        oldFoundedBLE_MAC.Sort()
        newFoundedBLE_MAC.Sort()

        If Not oldFoundedBLE_MAC.SequenceEqual(newFoundedBLE_MAC) Then
            cb_Conway_select_Event()
        End If
    End Sub
    ''' <summary>
    ''' Adjusts the port label text and visibility for the current way, then reports a valid
    ''' selection through the matching connect event.
    ''' </summary>
    Private Sub cb_comport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cb_comport.SelectedIndexChanged
        lb_NoComMsg.Visible = False
        Select Case CType(Convert.ToInt32(cb_Conway.SelectedValue.ToString), PublicFunction.DB_ConWayShow)
            Case PublicFunction.DB_ConWayShow.Cable
                RaiseEvent rtEvent_CONNECT(PublicFunction.DB_ConWayShow.Cable, 0)

            Case PublicFunction.DB_ConWayShow.V3
                lb_comport.Text = MainForm.rm.GetString("DownLoad_Step2_Comport_v3")

                ' The port list is queried again here rather than read from myport; if it is
                ' empty, only the message is shown.
                If PublicFunction.getBluetooth_COM_Port_List.Count <= 0 Then
                    lb_NoComMsg.Visible = True
                Else
                    cb_comport.Visible = True
                    lb_comport.Visible = True
                    If cb_comport.SelectedValue IsNot Nothing Then RaiseEvent rtEvent_CONNECT_BLE(PublicFunction.DB_ConWayShow.V3, cb_comport.SelectedValue.ToString)
                End If

                lb_BLE_MAC.Visible = False
                lb_BLE_MAC.Text = ""

            Case PublicFunction.DB_ConWayShow.BLE
                lb_comport.Text = MainForm.rm.GetString("DownLoad_Step2_Comport")

                If cb_comport.SelectedValue Is Nothing Then
                    cb_comport.Visible = False
                    lb_comport.Visible = False
                    lb_BLE_MAC.Visible = False
                    lb_BLE_MAC.Text = ""
                    lb_NoComMsg.Visible = True
                    Exit Sub
                Else
                    Dim sMAC As String = cb_comport.SelectedValue.ToString
                    ' A value longer than 12 characters, or equal to the all-zero value
                    ' getParameter writes for Cable, hides the picker. A 12-character MAC passes.
                    If sMAC.Length > "000000000000".Length OrElse sMAC = "000000000000" Then
                        cb_comport.Visible = False
                        lb_comport.Visible = False
                        lb_BLE_MAC.Visible = False
                        lb_BLE_MAC.Text = ""
                        lb_NoComMsg.Visible = True
                        Exit Sub
                    End If
                End If

                cb_comport.Visible = True
                lb_comport.Visible = True
                lb_BLE_MAC.Visible = True
                lb_NoComMsg.Visible = False
                ' The MAC label repeats the selected value under the picker.
                lb_BLE_MAC.Text = cb_comport.SelectedValue.ToString

                If cb_comport.SelectedValue IsNot Nothing Then RaiseEvent rtEvent_CONNECT_BLE(PublicFunction.DB_ConWayShow.BLE, cb_comport.SelectedValue.ToString)

        End Select


    End Sub
    ''' <summary>
    ''' The picker, its label and the MAC label are always shown or hidden together.
    ''' </summary>
    Private Sub showComPort(ByVal p As Boolean)
        cb_comport.Visible = p
        lb_comport.Visible = p
        lb_BLE_MAC.Visible = p
    End Sub
    ''' <summary>
    ''' Finds the meter row by its display name (first match), sets the user-number choices from its
    ''' UserNo column, loads its picture and reports it.
    ''' </summary>
    Private Sub CB_Meter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CB_Meter.SelectedIndexChanged

        Dim dr_Meter As DataRow = Nothing

        For Each row As DataRow In DT_MeterInfo.Rows
            If row.Item("MeterName").ToString.Equals(CB_Meter.Text) Then
                dr_Meter = row
                Exit For
            End If
        Next

        ' For example, UserNo "2" gives two users and rows "User 1"/"User 2" with values 1 and 2,
        ' while "1" hides the user row.
        Dim Users As Integer = Convert.ToInt16(dr_Meter.Item("UserNo").ToString)

        bMultiUser = False
        If Users > 1 Then
            bMultiUser = True

            If bShowUserNo Then
                showUserNo(True)
            Else
                showUserNo(False)
            End If

            ' The old binding is dropped before binding a table sized for the new meter.
            cb_UserNo.DataSource = Nothing

            Dim dt_Combo As DataTable = New DataTable
            dt_Combo.Columns.Add("Display", GetType(String))
            dt_Combo.Columns.Add("Value", GetType(Integer))
            For fillCombobox = 1 To Users
                Dim dr_Combo As DataRow = dt_Combo.NewRow
                dr_Combo.Item("Display") = MainForm.rm.GetString("User") & " " & fillCombobox
                dr_Combo.Item("Value") = fillCombobox
                dt_Combo.Rows.Add(dr_Combo)
            Next

            cb_UserNo.DisplayMember = "Display"
            cb_UserNo.ValueMember = "Value"
            cb_UserNo.DataSource = dt_Combo
            ' Restores the user number last committed by the user from application settings.
            cb_UserNo.SelectedValue = My.Settings.SUserNo

            Dim grac As Graphics = Me.CreateGraphics
            cb_UserNo.DropDownWidth = PublicFunction.getComboboxDropDownWidth(dt_Combo, cb_UserNo, grac)
            grac.Dispose()
        Else
            showUserNo(False)
        End If


        Try
            ' The previous image is disposed before loading image\<MeterName>.jpg from the working
            ' directory. Any load failure leaves a blank light-steel-blue box instead.
            If PB_MeterPicture.Image IsNot Nothing Then PB_MeterPicture.Image.Dispose()
            PB_MeterPicture.Image = Image.FromFile("image\" & dr_Meter.Item("MeterName").ToString & ".jpg")
        Catch

            PB_MeterPicture.Image = Nothing
            PB_MeterPicture.BackColor = Color.LightSteelBlue

        End Try

        ' Listeners receive the MeterID, the multi-user flag and the AutoNo of the chosen meter.
        RaiseEvent rtEvent_MeterID(dr_Meter.Item("MeterID").ToString, bMultiUser, dr_Meter.Item("AutoNo").ToString)
    End Sub
#End Region

#Region "Check / get parameter result"
    Friend Delegate Sub returnEvent(ByVal sMeterID As String, ByVal bMultiUser As Boolean, ByVal Meter_AutoNo As String)
    Friend Event rtEvent_MeterID As returnEvent
    ''' <summary>
    ''' Raised only for Cable, always with port 0.
    ''' </summary>
    Friend Delegate Sub returnEvent2(ByVal conWay As PublicFunction.DB_ConWayShow, ByVal iCOM As Integer)
    Friend Event rtEvent_CONNECT As returnEvent2
    ''' <summary>
    ''' Raised for V3 and BLE with the picker's value: a port number, "0" for auto link, or an
    ''' upper-case MAC.
    ''' </summary>
    Friend Delegate Sub returnEvent_BLE(ByVal conWay As PublicFunction.DB_ConWayShow, ByVal MAC As String)
    Friend Event rtEvent_CONNECT_BLE As returnEvent_BLE
    ''' <summary>
    ''' Returns 0 when ready, 1 when no connection way is selected, and 2 when the picker is visible
    ''' but empty; a hidden picker passes.
    ''' </summary>
    Friend Function checkUIbySave() As Integer
        If cb_Conway.SelectedIndex = -1 Then
            Return 1
        End If

        If cb_comport.Visible AndAlso (cb_comport.SelectedValue Is Nothing) Then Return 2

        Return 0
    End Function

    ''' <summary>
    ''' Returns Name/Value rows. ConWay, MeterUserNo and MeterBLEMAC are wrapped in single quotes,
    ''' while MeterNo and MeterComPort are not, so consumers must take each value exactly as
    ''' written.
    ''' </summary>
    Friend Function getParameter() As DataTable
        Dim dt_Parameter As DataTable = New DataTable
        dt_Parameter.Columns.Add("Name", GetType(String))
        dt_Parameter.Columns.Add("Value", GetType(String))

        ' Tag holds the AutoNo array built in loadFromProfile, in the same order as CB_Meter's
        ' items.
        Dim meterAutoNo As String() = CB_Meter.Tag

        dt_Parameter.Rows.Add("MeterNo", meterAutoNo(CB_Meter.SelectedIndex))

        If bMultiUser Then
            ' The index plus one equals the row's Value, because rows were added as 1..Users in
            ' order.
            dt_Parameter.Rows.Add("MeterUserNo", "'" & (cb_UserNo.SelectedIndex + 1).ToString & "'")
        End If

        dt_Parameter.Rows.Add("ConWay", "'" & cb_Conway.SelectedValue.ToString & "'")

        ' The string forms of the enum's integer are compared, matching the Integer Value column.
        If cb_Conway.SelectedValue.ToString = CInt(PublicFunction.DB_ConWayShow.Cable).ToString Then
            dt_Parameter.Rows.Add("MeterComPort", "0")
            ' Cable writes port 0 and an all-zero MAC. Other ways write only MeterBLEMAC, taken
            ' from the picker.
            dt_Parameter.Rows.Add("MeterBLEMAC", "'000000000000'")
        Else
            dt_Parameter.Rows.Add("MeterBLEMAC", "'" & cb_comport.SelectedValue & "'")
        End If

        Return dt_Parameter
    End Function

    ''' <summary>
    ''' Only selections the user commits are saved; the preselection made in
    ''' CB_Meter_SelectedIndexChanged doesn't reach this handler.
    ''' </summary>
    Private Sub cb_UserNo_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles cb_UserNo.SelectionChangeCommitted
        My.Settings.SUserNo = Convert.ToInt32(cb_UserNo.SelectedValue.ToString)
    End Sub

#End Region

End Class
