''' <summary>
''' The start: loads the data file, creates the meter links and shows the meter settings screen and
''' the download page.
''' </summary>
Public Class MainForm
    Inherits Form

    Public Shared rm As New Resources.ResourceManager("Teldalor.Strings", GetType(MainForm).Assembly)
    Public Shared APP_Title As String = "Teldalor"
    Public Shared BLE_win As TeldaLor.BLE_PcLink.Connection.BLEConnection
    Public Shared PCL_Connect As PCLinkLib_Connect

    Friend tabControl1 As TabControl
    Friend MeterSet As UC_MeterSet
    Friend WithEvents DownLoadStep As UC_Step12
    Friend nud_Count As NumericUpDown
    Friend dgv_Records As DataGridView

    <STAThread>
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New MainForm)
        My.Settings.Save()
    End Sub

    Public Sub New()
        PublicFunction.LoadData()
        BLE_win = New TeldaLor.BLE_PcLink.Connection.BLEConnection
        PCL_Connect = New PCLinkLib_Connect

        Text = APP_Title
        Size = New Size(1000, 680)
        tabControl1 = New TabControl With {.Dock = DockStyle.Fill}

        Dim pageSet As New TabPage(rm.GetString("MeterSet_Title"))
        MeterSet = New UC_MeterSet(PublicFunction.dr_Now_UserProfile("UserNo").ToString) With {.Dock = DockStyle.Fill}
        pageSet.Controls.Add(MeterSet)

        ' Download page: the meter picker, how many of the last records to read, and the rows read.
        Dim pageDownload As New TabPage(rm.GetString("Download"))
        DownLoadStep = New UC_Step12(UC_Step12.setMode.download) With {.Dock = DockStyle.Left, .Width = 600}
        Dim lb_Count As New Label With {.Text = rm.GetString("DownLoad_Count"), .AutoSize = True, .Dock = DockStyle.Left}
        nud_Count = New NumericUpDown With {.Minimum = 1, .Maximum = 1000, .Value = 10, .Dock = DockStyle.Left}
        Dim pnl_Count As New Panel With {.Dock = DockStyle.Top, .Height = 28}
        pnl_Count.Controls.Add(nud_Count)
        pnl_Count.Controls.Add(lb_Count)
        dgv_Records = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
        pageDownload.Controls.Add(dgv_Records)
        pageDownload.Controls.Add(pnl_Count)
        pageDownload.Controls.Add(DownLoadStep)

        tabControl1.TabPages.Add(pageSet)
        tabControl1.TabPages.Add(pageDownload)
        Controls.Add(tabControl1)
    End Sub

    ''' <summary>
    ''' Next on the download page tests the connection as the wizard's step 2 does, then reads the
    ''' meter's target ranges into the profile and its last records into the grid.
    ''' </summary>
    Private Sub DownLoadStep_rtEvent_Button(ByVal bAdd As Boolean) Handles DownLoadStep.rtEvent_Button
        Dim MCI As UC_Step12.SelectMeterConnectInfo = DownLoadStep.getConnectInfo
        Dim port As String = MCI.BLE_MAC_ComPort
        Cursor = Cursors.WaitCursor
        Dim bFlag As Boolean = PCL_Connect.Connect2Meter(MCI.BLE_MAC_ComPort, MCI.sMeterID, MCI.conWay, port)
        PCL_Connect.DisConnect2Meter()
        If bFlag Then
            MCI.BLE_MAC_ComPort = port
            PublicFunction.update_Now_UserProfile_MeterConnectInfo(MCI)
            Dim dt As DataTable = Nothing
            ' A multi-user meter reads the slot last chosen in the picker.
            PCL_Connect.DownLoad_And_ReadTarget(If(MCI.bMultiUser, My.Settings.SUserNo, 0), nud_Count.Value, dt, MCI.conWay)
            dgv_Records.DataSource = dt
        End If
        Cursor = Cursors.Default
        If Not bFlag Then MessageBox.Show(rm.GetString("Msg_ComError"), APP_Title)
    End Sub

End Class
