Imports Microsoft.Win32

' The program's forms share one message loop and Shared state, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Set-up shared by the tests: the simulated meter's state in a temporary file, the data file and
''' the user slot restored afterwards, registered serial ports removed again, and message boxes
''' answered with Answer and their texts kept in Messages.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Private Const SerialMap As String = "HARDWARE\DEVICEMAP\SERIALCOMM"
    Private Shared ReadOnly DataFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(PublicFunction).Assembly.Location), "TeldalorData.xml")
    Private ReadOnly savedData As String = IO.File.ReadAllText(DataFile)
    Private ReadOnly savedUserNo As Integer = Global.Teldalor.My.MySettings.Default.SUserNo
    Private ReadOnly registered As New List(Of String)
    Private WithEvents messageTimer As New Timer With {.Interval = 50}

    Protected ReadOnly MeterFile As String = IO.Path.GetTempFileName
    Protected ReadOnly Messages As New List(Of String)
    Protected Answer As DialogResult = DialogResult.OK
    Protected Program As MainForm

    Protected Sub New()
        IO.File.Delete(MeterFile)
        Environment.SetEnvironmentVariable("TELDALOR_METER", MeterFile)
        messageTimer.Start()
    End Sub

    ''' <summary>
    ''' Attaches the simulated meter: link USB, COM, BTCOM or BLE; port "COMn" or the MAC.
    ''' </summary>
    Protected Sub AttachMeter(Optional link As String = "USB", Optional port As String = "", Optional rate As String = "19200",
                              Optional kind As String = "BG", Optional projectNo As String = "4225", Optional subModel As String = "A",
                              Optional targetCommands As Boolean = True, Optional records As XElement() = Nothing)
        Dim state = <Meter>
                        <Link><%= link %></Link>
                        <Port><%= port %></Port>
                        <DeviceName>Meter <%= port %></DeviceName>
                        <BaudRate><%= rate %></BaudRate>
                        <Kind><%= kind %></Kind>
                        <ProjectNo><%= projectNo %></ProjectNo>
                        <SubModel><%= subModel %></SubModel>
                        <TargetCommands><%= If(targetCommands, "true", "false") %></TargetCommands>
                        <Clock>2026-01-01T00:00:00</Clock>
                        <Records><%= records %></Records>
                        <Targets>
                            <Target Slot="NoMark" Low="60" High="170"/>
                            <Target Slot="BeforeMeal" Low="65" High="125"/>
                            <Target Slot="AfterMeal" Low="85" High="175"/>
                        </Targets>
                    </Meter>
        state.Save(MeterFile)
    End Sub

    Protected Function MeterState() As XElement
        Return XElement.Load(MeterFile)
    End Function

    Protected Shared Function Glucose(time As String, value As Integer, Optional slot As Integer = 0, Optional user As Integer = 0, Optional subType As Integer = 0) As XElement
        Return <Record Type="BloodGlucose" User=<%= user %> MeasureDateTime=<%= time %> Value=<%= value %> BloodPara1=<%= slot %> BloodPara2=<%= subType %> MeasuredStatus="0"/>
    End Function

    ''' <summary>
    ''' Registers a serial port in the registry's serial device map, e.g. "\Device\BthModem90", "COM7".
    ''' </summary>
    Protected Sub RegisterPort(device As String, port As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SerialMap)
            key.SetValue(device, port)
        End Using
        registered.Add(device)
    End Sub

    ''' <summary>
    ''' Starts the program as Main does and shows its window.
    ''' </summary>
    Protected Function StartProgram() As MainForm
        Program = New MainForm
        Program.Show()
        Application.DoEvents()
        Return Program
    End Function

    Protected Shared Function Text(key As String) As String
        Return MainForm.rm.GetString(key)
    End Function

    ''' <summary>
    ''' Answers each open message box and keeps its text.
    ''' </summary>
    Private Sub messageTimer_Tick(sender As Object, e As EventArgs) Handles messageTimer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList
            Messages.Add(box.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box).ToString)
            box.DialogResult = Answer
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        messageTimer.Stop()
        If Program IsNot Nothing Then Program.Close()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(SerialMap)
            For Each device As String In registered
                key.DeleteValue(device, False)
            Next
        End Using
        IO.File.WriteAllText(DataFile, savedData)
        Global.Teldalor.My.MySettings.Default.SUserNo = savedUserNo
        IO.File.Delete(MeterFile)
        Environment.SetEnvironmentVariable("TELDALOR_METER", Nothing)
    End Sub

End Class
