Imports Microsoft.Win32

''' <summary>
''' Shared data and helpers: the tables of the data file, the current user profile, the serial port
''' lists and the measure names.
''' </summary>
Public Class PublicFunction

    Public Enum DB_ConWayShow
        Cable = 1
        V3 = 2
        BLE = 3
    End Enum

    Public Enum ReadWriteTargetRange
        pass
        fail
        NoSupport
    End Enum

    ''' <summary>
    ''' The data file beside the exe. LoadData reads it and SaveUserProfile writes it back.
    ''' </summary>
    Private Shared ReadOnly DataFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(PublicFunction).Assembly.Location), "TeldalorData.xml")
    Private Shared ds As DataSet

    Public Shared dt_AllMeter As DataTable
    Public Shared dt_SoftSetting As DataTable
    Public Shared dr_Now_UserProfile As DataRow

    Public Shared Sub LoadData()
        ds = New DataSet
        ds.ReadXml(DataFile)
        dt_AllMeter = ds.Tables("Meter")
        dt_SoftSetting = ds.Tables("SoftSetting")
        dr_Now_UserProfile = ds.Tables("UserProfile").Rows(0)
    End Sub

    Public Shared Function getMeterInfo_ALL() As DataTable
        Return dt_AllMeter
    End Function

    Public Shared Function getSoftwareSetting(ByVal name As String) As String
        Return dt_SoftSetting.Rows(0).Item(name).ToString
    End Function

    ''' <summary>
    ''' Writes Name/Value rows into the profile that a "UserNo" row names, else into the current
    ''' one, and saves the data file. A value's SQL-style single quotes, as in "'2'", are not part
    ''' of the value. Returns False for an unknown profile or column.
    ''' </summary>
    Public Shared Function SaveUserProfile(ByVal dt As DataTable) As Boolean
        Try
            Dim profile As DataRow = dr_Now_UserProfile
            For Each row As DataRow In dt.Rows
                If row("Name").ToString = "UserNo" Then
                    profile = Nothing
                    For Each p As DataRow In dr_Now_UserProfile.Table.Rows
                        If p("UserNo").ToString = Unquote(row("Value").ToString) Then profile = p
                    Next
                End If
            Next
            If profile Is Nothing Then Return False

            For Each row As DataRow In dt.Rows
                profile(row("Name").ToString) = Unquote(row("Value").ToString)
            Next
            ds.WriteXml(DataFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Shared Function Unquote(ByVal value As String) As String
        If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
            Return value.Substring(1, value.Length - 2)
        End If
        Return value
    End Function

    ''' <summary>
    ''' The profile takes the meter, the way and the port that answered, so the picker preselects
    ''' them next time. The cable keeps its serial port; V3 keeps its COM number and BLE its MAC.
    ''' </summary>
    Public Shared Sub update_Now_UserProfile_MeterConnectInfo(ByVal MCI As UC_Step12.SelectMeterConnectInfo)
        Dim dt As New DataTable
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Value", GetType(String))
        For Each row As DataRow In dt_AllMeter.Rows
            If row("MeterID").ToString = MCI.sMeterID Then dt.Rows.Add("MeterNo", row("AutoNo").ToString)
        Next
        dt.Rows.Add("ConWay", CInt(MCI.conWay).ToString)
        dt.Rows.Add(If(MCI.conWay = DB_ConWayShow.Cable, "MeterComPort", "MeterBLEMAC"), MCI.BLE_MAC_ComPort)
        SaveUserProfile(dt)
    End Sub

    ''' <summary>
    ''' The width of the widest "Display" text, never narrower than the combo.
    ''' </summary>
    Public Shared Function getComboboxDropDownWidth(ByVal dt As DataTable, ByVal cb As ComboBox, ByVal g As Graphics) As Integer
        Return getWidestText(dt.Rows.Cast(Of DataRow).Select(Function(r) r("Display").ToString), cb, g)
    End Function

    ''' <summary>
    ''' The width of the widest item, never narrower than the combo.
    ''' </summary>
    Public Shared Function getComboboxDropDownWidth(ByVal cb As ComboBox, ByVal g As Graphics) As Integer
        Return getWidestText(cb.Items.Cast(Of Object).Select(Function(item) item.ToString), cb, g)
    End Function

    Private Shared Function getWidestText(ByVal texts As IEnumerable(Of String), ByVal cb As ComboBox, ByVal g As Graphics) As Integer
        Dim width As Integer = cb.Width
        For Each text As String In texts
            width = Math.Max(width, CInt(Math.Ceiling(g.MeasureString(text, cb.Font).Width)))
        Next
        Return width
    End Function

    Public Shared Function getBluetooth_COM_Port_List() As List(Of String)
        Return getCOM_Port_List("\Device\BthModem")
    End Function

    ''' <summary>
    ''' The meter cable is a Silicon Labs USB serial port.
    ''' </summary>
    Public Shared Function getTeldalor_COM_Port_List() As List(Of String)
        Return getCOM_Port_List("\Device\Silabser")
    End Function

    ''' <summary>
    ''' "COMn" names of the serial ports whose device name starts with sDevice, from the device map
    ''' Windows keeps in the registry.
    ''' </summary>
    Private Shared Function getCOM_Port_List(ByVal sDevice As String) As List(Of String)
        Dim ports As New List(Of String)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            If key IsNot Nothing Then
                For Each name As String In key.GetValueNames
                    If name.StartsWith(sDevice, StringComparison.OrdinalIgnoreCase) Then ports.Add(key.GetValue(name).ToString)
                Next
            End If
        End Using
        Return ports
    End Function

    ''' <summary>
    ''' The measure of MPShow bit i (0 Glucose to 6 HCT) with its localized name. No measure: an
    ''' empty Name.
    ''' </summary>
    Public Shared Function DB2LocalResource(ByVal sType As String, ByVal i As Integer) As GetDBData.Meter_Measure
        Dim m As New GetDBData.Meter_Measure
        m.Name = String.Empty
        If sType = "MPShow" AndAlso i >= GetDBData.MeasureType.Glucose AndAlso i <= GetDBData.MeasureType.HCT Then
            m.measureType = i
            m.Name = MainForm.rm.GetString(m.measureType.ToString)
        End If
        Return m
    End Function

    ''' <summary>
    ''' Variant j of a measure: 0 no mark (_Gen), 1 before meal (_AC), 2 after meal (_PC). With
    ''' bShowVariant the Name also says which variant.
    ''' </summary>
    Public Shared Function DB2LocalResource_Variant(ByVal type As GetDBData.MeasureType, ByVal j As Integer, ByVal bShowVariant As Boolean) As GetDBData.Meter_Measure
        Dim m As GetDBData.Meter_Measure = DB2LocalResource("MPShow", type)
        If String.IsNullOrEmpty(m.Name) OrElse j < 0 OrElse j > 2 Then Return New GetDBData.Meter_Measure With {.Name = String.Empty}
        m.measureType = GetDBData.MeasureType.Glucose_Gen + 3 * type + j
        If bShowVariant Then m.Name &= " " & MainForm.rm.GetString({"NoMark", "BeforeMeal", "AfterMeal"}(j))
        Return m
    End Function

End Class
