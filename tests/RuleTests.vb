''' <summary>
''' The rules the jobs rest on: the profile store, the serial port lists, the measure mapping, the
''' connection fallbacks and setTarget's BG_Type mapping and results.
''' </summary>
Public Class RuleTests
    Inherits ProgramTest

    ''' <summary>
    ''' Arguments are taken in name/value pairs, so the count must be even.
    ''' </summary>
    Private Shared Function NameValue(ParamArray pairs As String()) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Value", GetType(String))
        For i As Integer = 0 To pairs.Length - 1 Step 2
            dt.Rows.Add(pairs(i), pairs(i + 1))
        Next
        Return dt
    End Function

    <Fact>
    Public Sub SaveUserProfile_DropsSqlQuotes_FindsTheNamedProfile_AndPersists()
        PublicFunction.LoadData()
        ' Values wrapped in single quotes are stored without the quotes, so '2' is read back as 2.
        Assert.True(PublicFunction.SaveUserProfile(NameValue("MeterUserNo", "'2'", "MeterBLEMAC", "'000000000000'", "MeterComPort", "0")))
        ' A UserNo row picks the profile to change. User 9 has no profile and an unknown column
        ' fails the save; both return False.
        Assert.True(PublicFunction.SaveUserProfile(NameValue("UserNo", "1", "TargetBG_L", "66")))
        Assert.False(PublicFunction.SaveUserProfile(NameValue("UserNo", "9", "TargetBG_L", "55")))
        Assert.False(PublicFunction.SaveUserProfile(NameValue("NoSuchColumn", "1")))
        PublicFunction.LoadData()
        Assert.Equal({"2", "000000000000", "66"}, {PublicFunction.dr_Now_UserProfile("MeterUserNo"), PublicFunction.dr_Now_UserProfile("MeterBLEMAC"), PublicFunction.dr_Now_UserProfile("TargetBG_L")})
    End Sub

    <Fact>
    Public Sub PortLists_SplitBluetoothAndCablePortsOfTheDeviceMap()
        ' BthModem devices go to the Bluetooth list and Silabser devices to the cable list. The
        ' plain serial port COM1 and the Bluetooth port COM7 are not in the cable list.
        RegisterPort("\Device\BthModem90", "COM7")
        RegisterPort("\Device\Silabser90", "COM3")
        RegisterPort("\Device\Serial90", "COM1")
        Assert.Contains("COM7", PublicFunction.getBluetooth_COM_Port_List)
        Assert.DoesNotContain("COM3", PublicFunction.getBluetooth_COM_Port_List)
        Assert.Contains("COM3", PublicFunction.getTeldalor_COM_Port_List)
        Assert.DoesNotContain("COM1", PublicFunction.getTeldalor_COM_Port_List)
        Assert.DoesNotContain("COM7", PublicFunction.getTeldalor_COM_Port_List)
    End Sub

    <Fact>
    Public Sub Measures_MapMPShowBitsAndVariantsToBGTypeCodes()
        ' MPShow bit 2 maps to cholesterol, and an unmapped bit 7 gives an empty name.
        Dim chol As GetDBData.Meter_Measure = PublicFunction.DB2LocalResource("MPShow", 2)
        Assert.Equal({GetDBData.MeasureType.CHOL, "Cholesterol"}, {chol.measureType, chol.Name})
        Assert.Equal(String.Empty, PublicFunction.DB2LocalResource("MPShow", 7).Name)
        ' A variant turns a base measure into its own code. An unknown variant, such as glucose
        ' variant 3, gives an empty name.
        Assert.Equal(19, PublicFunction.DB2LocalResource_Variant(GetDBData.MeasureType.Ketone, 1, False).measureType)
        Assert.Equal(GetDBData.MeasureType.HCT_PC, PublicFunction.DB2LocalResource_Variant(GetDBData.MeasureType.HCT, 2, False).measureType)
        Assert.Equal(String.Empty, PublicFunction.DB2LocalResource_Variant(GetDBData.MeasureType.Glucose, 3, False).Name)
    End Sub

    <Fact>
    Public Sub Connect_FallsBackFromUsbToTheCableAndBluetoothPortScans()
        StartProgram()
        Dim port As String = "0"
        RegisterPort("\Device\Silabser90", "COM3")
        RegisterPort("\Device\BthModem90", "COM7")
        RegisterPort("\Device\BthModem91", "COM5")
        AttachMeter(link:="COM", port:="COM3", rate:="9600")
        ' The meter answers only on COM3, so with port "0" the USB try fails and the cable port
        ' scan finds COM3; the ByRef port then holds "3".
        Assert.True(MainForm.PCL_Connect.Connect2Meter("0", "TL4225", PublicFunction.DB_ConWayShow.Cable, port))
        Assert.Equal("3", port)
        ' The Bluetooth scan tries COM5, then COM7; the cable's port is not a Bluetooth port.
        Assert.False(MainForm.PCL_Connect.Connect2Meter("0", "TL4225", PublicFunction.DB_ConWayShow.V3, port))
        ' Over BTCOM on COM7 the Bluetooth scan succeeds and port becomes "7". A named port "5"
        ' fails, although the meter answers on COM7.
        AttachMeter(link:="BTCOM", port:="COM7", rate:="9600")
        Assert.True(MainForm.PCL_Connect.Connect2Meter("0", "TL4225", PublicFunction.DB_ConWayShow.V3, port))
        Assert.Equal("7", port)
        Assert.False(MainForm.PCL_Connect.Connect2Meter("5", "TL4225", PublicFunction.DB_ConWayShow.V3, port))
        MainForm.PCL_Connect.DisConnect2Meter()
    End Sub

    <Fact>
    Public Sub Connect_ByBleTakesTheMac_AndTheProjectNumberMustFitTheMeter()
        StartProgram()
        Dim port As String = ""
        AttachMeter(link:="BLE", port:="C0FFEE000001")
        ' The MAC matches whatever its case, and port takes the MAC exactly as it was passed.
        Assert.True(MainForm.PCL_Connect.Connect2Meter("c0ffee000001", "TL4225", PublicFunction.DB_ConWayShow.BLE, port))
        Assert.Equal("c0ffee000001", port)
        Assert.False(MainForm.PCL_Connect.Connect2Meter("C0FFEE000002", "TL4225", PublicFunction.DB_ConWayShow.BLE, port))
        ' A meter reporting project 4238 does not answer a request for TL4225, even on a link that
        ' works.
        AttachMeter(projectNo:="4238")
        Assert.False(MainForm.PCL_Connect.Connect2Meter("0", "TL4225", PublicFunction.DB_ConWayShow.Cable, port))
        MainForm.PCL_Connect.DisConnect2Meter()
    End Sub

    <Fact>
    Public Sub SetTarget_MapsBGTypesToSlots_AndReturnsOkFailOrNoSupport()
        StartProgram()
        Dim targets As New DataTable
        targets.Columns.Add("BG_Type")
        targets.Columns.Add("Lower_Value")
        targets.Columns.Add("Upper_Value")
        ' BG_Type 33, 22 and 26 map to the NoMark, BeforeMeal and AfterMeal slots. A lower value
        ' of 10.9 is stored as 10.
        targets.Rows.Add("33", "10.9", "20")
        targets.Rows.Add("22", "30", "40")
        targets.Rows.Add("26", "50", "60")
        AttachMeter()
        Assert.True(MainForm.PCL_Connect.Connect2Meter("0", "TL4225", PublicFunction.DB_ConWayShow.Cable, ""))
        ' A result of 1 means every row was written. The slots keep their file order because
        ' writing updates existing Target elements in place.
        Assert.Equal(1, MainForm.PCL_Connect.setTarget(targets))
        Assert.Equal({"NoMark 10 20", "BeforeMeal 30 40", "AfterMeal 50 60"}, MeterState.Element("Targets").Elements.Select(Function(t) t.@Slot & " " & t.@Low & " " & t.@High))

        Dim unusable As DataTable = targets.Clone
        unusable.Rows.Add("5", "1", "2")
        ' A table whose only BG_Type, 5, maps to no slot gives 0.
        Assert.Equal(0, MainForm.PCL_Connect.setTarget(unusable))
        ' AttachMeter only rewrites the file and the open connection stays in use; the meter now
        ' lacks target commands, and setTarget gives 2.
        AttachMeter(targetCommands:=False)
        Assert.Equal(2, MainForm.PCL_Connect.setTarget(targets))
        ' A 3261 meter, connected as TL3261, also gives 2 although its file allows target
        ' commands.
        AttachMeter(projectNo:="3261")
        Assert.True(MainForm.PCL_Connect.Connect2Meter("0", "TL3261", PublicFunction.DB_ConWayShow.Cable, ""))
        Assert.Equal(2, MainForm.PCL_Connect.setTarget(targets))
    End Sub

End Class
