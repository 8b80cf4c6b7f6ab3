' Connects to measurement meters through vendor driver libraries over USB HID, serial COM ports
' (cable or Bluetooth serial) or Bluetooth LE, and turns their records and target ranges into
' DataTables. Connect2Meter records the connection way and saves the working port or address. The
' record, clock and target operations each reopen the link through ConnectMeter with those saved
' values, work on myMeter or myMeter_BLE, and then call disConnect. For cable and V2_3, the
' four-digit MeterID picks the driver class and baud rate. The connection objects and the
' discovered baud rate are Shared, so all instances use and close one link.
Imports System.IO.Ports
Imports System.Text
Imports TeldaLor.PcLink.Connection
Imports TeldaLor.PcLink.Exceptions
Imports TeldaLor.PcLink.Meter.Record
Imports TeldaLor.PcLink.Meter

Partial Public Class PCLinkLib_Connect
    ''' <summary>
    ''' Model code used to pick the driver. For cable and V2_3 it is the four characters at
    ''' positions 2 to 5 of the caller's ID, so an ID such as XX4243 gives 4243. It keeps its
    ''' previous value when the ID is shorter than six characters. For BLE it is the whole ID.
    ''' ConnectByHID and ConnectByRS232 compare it, ignoring case, with the project number the meter
    ''' reports.
    ''' </summary>
    Dim MeterID As String
    ''' <summary>
    ''' Holds the port number as text for serial links, or the device address for BLE. clearMemory,
    ''' setTime, DownLoad, ReadBGTarget, DownLoad_And_ReadTarget and setTarget all pass it back to
    ''' ConnectMeter, so Connect2Meter has to run before any of them.
    ''' </summary>
    Dim sMeterMAC_ComPort As String
    ''' <summary>
    ''' Shared BLE link. ConnectMeter clears it before each BLE attempt, and disConnect closes it
    ''' but keeps the reference. The BLE branches of the operations read records and settings
    ''' through the per-instance myMeter_BLE.
    ''' </summary>
    Private Shared myConn_BLE As TeldaLor.BLE_PcLink.Connection.AbstractConnection
    Private myMeter_BLE As TeldaLor.BLE_PcLink.Meter.AbstractMeter

    ''' <summary>
    ''' There is one Shared field per transport: USB HID, serial cable and Bluetooth serial. A
    ''' disConnect on any instance therefore closes a link opened by another. connectRS232 and
    ''' disConnect set the two serial fields back to Nothing, while myConn keeps its last object.
    ''' </summary>
    Private Shared myConn As SiliconLabHIDConnection
    Private Shared myRSConn As RS232Connection
    Private Shared myRSConn_BT As RS232Connection_forBT
    Private myMeter As TeldaLor.PcLink.Meter.AbstractMeter
    ''' <summary>
    ''' The Silicon Labs pair opens every HID model except 4261, which uses the ST pair below in
    ''' both ConnectByHID and ConnectByRS232.
    ''' </summary>
    Private Const MeterVID As UShort = &H10C4US 'VID = 4292
    Private Const MeterPID As UShort = &HEA80US 'Silicon Labs 
    Private Const MeterVID_ST As UShort = &H255AUS 'STMicroelectronics USB VID
    Private Const MeterPID_ST As UShort = &H4FFFUS 'STMicroelectronics USB PID
    ''' <summary>
    ''' Baud rate that last worked in connectRS232, shared by all instances. BaudRateType.None means
    ''' the rate must be searched for. A successful search stores the rate, and a failed connect at
    ''' a stored rate puts it back to None so the next call searches again. ConnectByRS232 also
    ''' passes it to the 4243 drivers and to the auto-detect branch.
    ''' </summary>
    Private Shared connectBaudRateType As BaudRateType
    ''' <summary>
    ''' Set by Connect2Meter and read by the operations to choose between the serial/HID driver in
    ''' myMeter and the BLE driver in myMeter_BLE. Cable and V2_3 share the myMeter branches.
    ''' </summary>
    Dim connectWay As Connectby
    ''' <summary>
    ''' Retry count passed as the last constructor argument to the serial drivers in ConnectByRS232.
    ''' The HID drivers in ConnectByHID get literal values instead.
    ''' </summary>
    Dim iretry As Integer = 3
    ''' <summary>
    ''' Pause in milliseconds around opening a Bluetooth serial connection in V2_3 mode. In a V2_3
    ''' scan with no stored baud rate, each port that fails both rates costs two pauses, 1000 ms at
    ''' this value, before the next port is tried.
    ''' </summary>
    Dim iV2_V3_delay As Integer = 500

    ''' <summary>
    ''' Does no setup. The connection way, model code and port all come from Connect2Meter.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Internal connection way. V2_3 means a Bluetooth serial COM port and takes the same driver
    ''' paths as cable, but through RS232Connection_forBT and myRSConn_BT. BLE goes through the
    ''' separate BLE library.
    ''' </summary>
    Private Enum Connectby
        cable
        BLE
        V2_3 'V2.0/V2.5/V3.0 
    End Enum

    ''' <summary>
    ''' Maps the caller's connection choice onto connectWay. Any other value keeps the previous
    ''' choice, which on a fresh instance is cable, the first member.
    ''' </summary>
    Friend Function Connect2Meter(ByVal sMAC As String, ByVal Meter_ID As String, ByVal conWay As PublicFunction.DB_ConWayShow, ByRef Successful_Port As String) As Boolean

        Select Case conWay
            Case PublicFunction.DB_ConWayShow.Cable
                connectWay = Connectby.cable
            Case PublicFunction.DB_ConWayShow.V3
                connectWay = Connectby.V2_3
            Case PublicFunction.DB_ConWayShow.BLE
                connectWay = Connectby.BLE
        End Select

        ' ConnectMeter fills Successful_Port with the port number found or given, or with the BLE
        ' address.
        Connect2Meter = ConnectMeter(sMAC, Meter_ID, Successful_Port)

        ' For the cable way this is the only place the port is saved. The V2_3 and BLE branches of
        ' ConnectMeter store sMAC themselves before they try to connect.
        If Connect2Meter Then
            sMeterMAC_ComPort = Successful_Port
        End If
    End Function


    ''' <summary>
    ''' Opens a link for the current connectWay. Every operation calls this again, reusing the
    ''' MeterID and port saved by the first call.
    ''' </summary>
    Private Function ConnectMeter(ByVal sMAC As String, ByVal Meter_ID As String, ByRef Successful_Port As String) As Boolean

        If connectWay = Connectby.cable Then
            If Meter_ID.Length >= 6 Then
                MeterID = Meter_ID.Substring(2, 4)
            End If
            ' HID is tried first with the current MeterID. Only when it fails does sMAC choose
            ' between a given serial port and a scan.
            If ConnectByHID() Then
                Return True
            Else
                ' An empty value, or one of twelve or more characters such as a BLE address,
                ' becomes 0, which makes ConnectByRS232 scan the port list. Any other text must be
                ' digits only. Integer.Parse raises an exception for text such as COM3, and
                ' nothing in this method catches it, so it reaches the caller.
                If sMAC = String.Empty Or sMAC.Length >= 12 Then
                    sMAC = "0"
                End If

                ' connectWay is still cable here, so the probe and the driver use RS232Connection
                ' rather than the Bluetooth serial class.
                Return ConnectByRS232(Integer.Parse(sMAC), Successful_Port)
            End If
        ElseIf connectWay = Connectby.V2_3 Then

            ' V2_3 stores the port text before connecting, so a failed attempt still replaces the
            ' saved port. A value of 0 or less scans the Bluetooth serial port list. Integer.Parse
            ' needs digits, as in the cable branch.
            sMeterMAC_ComPort = sMAC
            If Meter_ID.Length >= 6 Then
                MeterID = Meter_ID.Substring(2, 4)
            End If
            connectWay = Connectby.V2_3
            Return ConnectByRS232(Integer.Parse(sMAC), Successful_Port)
        Else
            ' For BLE the whole Meter_ID is kept. The meter type comes from the first dt_AllMeter
            ' row whose MeterID matches it exactly, because the loop exits on the first match.
            ' With no matching row, or a MeterType code other than 0 to 3, the type stays BG.
            myConn_BLE = Nothing

            sMeterMAC_ComPort = sMAC
            MeterID = Meter_ID

            Dim mtype As TeldaLor.BLE_PcLink.Meter.MeterType = TeldaLor.BLE_PcLink.Meter.MeterType.BG
            For Each Row As DataRow In PublicFunction.dt_AllMeter.Rows
                If Row("MeterID").ToString = Meter_ID Then
                    Select Case Row("MeterType").ToString
                        Case "0"
                            mtype = TeldaLor.BLE_PcLink.Meter.MeterType.BG
                        Case "1"
                            mtype = TeldaLor.BLE_PcLink.Meter.MeterType.BP
                        Case "2"
                            mtype = TeldaLor.BLE_PcLink.Meter.MeterType.UA
                        Case "3"
                            mtype = TeldaLor.BLE_PcLink.Meter.MeterType.BPM
                    End Select

                    Exit For
                End If
            Next

            ' The address is returned to the caller before the attempt, so it is filled in even
            ' when ConnectByBLE fails.
            Successful_Port = sMeterMAC_ComPort
            Return ConnectByBLE(mtype, sMeterMAC_ComPort)
        End If

    End Function

    ''' <summary>
    ''' Asks the BLE window on MainForm to connect to the address and, on success, uses that window
    ''' as the shared BLE link. A refusal returns the False set on entry. So does any exception,
    ''' because the empty Catch leaves the result untouched.
    ''' </summary>
    Private Function connectBLE(ByVal sMAC As String) As Boolean
        connectBLE = False
        Try
            myConn_BLE = Nothing



            If MainForm.BLE_win.ConnectMeter(sMAC) = False Then
                Return connectBLE
            End If


            myConn_BLE = MainForm.BLE_win

            Return True

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Builds the HID driver for MeterID, often with a fallback at the other baud rate or with
    ''' another driver class, and reports whether the meter answered. After the Select, drivers
    ''' other than Td3018_527, Td4222 and Td4243 must also report a project number equal to MeterID.
    ''' Any exception ends in the outer Catch, which returns False and closes everything through
    ''' disConnect.
    ''' </summary>
    Private Function ConnectByHID() As Boolean
        ConnectByHID = False

        Try
            Select Case MeterID
                Case "4243" 'BP
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                    myMeter = New TeldaLor.PcLink.Meter.Td4243(myConn, 7, 50, 500, 3)
                    ConnectByHID = myMeter.Connect()
                ' 4231 makes up to three attempts. First the library auto-detects the meter at
                ' 9600 and the connection is checked with a fixed seven-byte command. Next, only
                ' when auto-detect itself failed, it auto-detects again at 19200. Last, when
                ' neither succeeded, it tries Td4243 at 9600. If auto-detect worked but the
                ' command failed, Dev_Connect stays True, so the 19200 step is skipped and the
                ' Td4243 step runs.
                Case "4231" 'BP
                    Dim Dev_Connect As Boolean = False
                    myConn = ConnectionManager.CreateSiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                    Try
                        myMeter = MeterManager.GetConnectedMeter(myConn)
                        Dev_Connect = True
                    Catch ex As Exception
                        ConnectByHID = False
                        myConn.DisconnectMeter()
                    End Try
                    If Dev_Connect Then
                        Try
                            ' The command is sent exactly as built. SendAndReceive is asked for 8
                            ' bytes, but the reply is not examined. Success means only that no
                            ' exception was raised.
                            Dim buf1(0 To 6) As Byte
                            buf1(0) = &H51
                            buf1(1) = &H24
                            buf1(2) = &H0
                            buf1(3) = &H0
                            buf1(4) = &H0
                            buf1(5) = &H0
                            buf1(6) = &HA3
                            myConn.SendAndReceive(buf1, 8)
                            ConnectByHID = True
                            ' Exit Select leaves the whole Case, skipping the fallbacks and going
                            ' on to the project-number check.
                            Exit Select
                        Catch ex As Exception
                            ConnectByHID = False
                            myConn.DisconnectMeter()

                        End Try
                    End If

                    If ConnectByHID = False And Dev_Connect = False Then
                        '舊機 baudrate 19200
                        myConn = ConnectionManager.CreateSiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)
                        Try
                            myMeter = MeterManager.GetConnectedMeter(myConn)
                            ConnectByHID = True
                            Exit Select

                        Catch ex As Exception
                            ConnectByHID = False
                            myConn.DisconnectMeter()
                        End Try

                    End If

                    ' Reached when both auto-detect attempts failed, or when the command failed. A
                    ' Td4243 driver skips the project-number check below.
                    If ConnectByHID = False Then
                        myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                        Try
                            myMeter = New TeldaLor.PcLink.Meter.Td4243(myConn, 7, 50, 500, 3)
                            ConnectByHID = myMeter.Connect()
                        Catch ex As Exception
                            ConnectByHID = False
                            myConn.DisconnectMeter()
                        End Try
                    End If
                Case "4223" 'BP
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                    myMeter = New TeldaLor.PcLink.Meter.Td4243(myConn, 7, 50, 500, 3)
                    ConnectByHID = myMeter.Connect()

                ' 4225 tries GenBgmMeter at 19200, then Td4222 at 9600 when Connect returns False
                ' or throws. When the Td4222 fallback connects, the driver type causes the
                ' project-number check to be skipped.
                Case "4225" 'BG

                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)
                    Try
                        myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myConn)
                        ConnectByHID = myMeter.Connect()
                    Catch ex As Exception
                        myMeter.Disconnect()
                        ConnectByHID = False
                    End Try

                    If ConnectByHID = False Then
                        myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                        myMeter = New TeldaLor.PcLink.Meter.Td4222(myConn, 1, 50, 1000, 1)
                        Try
                            ConnectByHID = myMeter.Connect()
                        Catch ex As Exception
                            ConnectByHID = False
                            myConn.DisconnectMeter()
                        End Try
                    End If

                Case "4227" 'BP
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                    myMeter = New TeldaLor.PcLink.Meter.Td4227(myConn, 7, 50, 500, 3)
                    ConnectByHID = myMeter.Connect()

                ' The connection is built through the ConnectionManager factory instead of New.
                ' With no local Try, an exception from the factory or from Connect goes straight
                ' to the outer Catch.
                Case "4222"
                    myConn = ConnectionManager.CreateSiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)
                    myMeter = New GenBgmMeter(myConn, 1, 50, 500, 3)
                    ConnectByHID = myMeter.Connect()
                ' Td4222 at 9600. Because of this driver type, these models skip the
                ' project-number check.
                Case "4209", "4207"
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                    myMeter = New TeldaLor.PcLink.Meter.Td4222(myConn, 1, 50, 1000, 1)
                    ConnectByHID = myMeter.Connect()
                ' These three models share one driver set-up, GenBgmMeter at 19200, with the same
                ' constructor arguments.
                Case "4238", "4253", "4255"
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)
                    myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myConn, 1, 50, 500, 2)
                    ConnectByHID = myMeter.Connect()
                ' A local variable named myConn is declared here. The Shared myConn field
                ' therefore keeps its previous object, and disConnect reaches this ST HID link
                ' only through myMeter.Disconnect.
                Case "4261" 'VBP
                    Dim myConn As New ST_HIDConnection(MeterVID_ST, MeterPID_ST)
                    myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myConn, 1, 50, 500, 3)
                    ConnectByHID = myMeter.Connect()

                ' Td3213 at 19200 first, then again at 9600. Each failed attempt closes its
                ' connection before the next.
                Case "3213", "3215"

                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)
                    Try
                        myMeter = New TeldaLor.PcLink.Meter.Record.Td3213(myConn, 7, 50, 500, 3)
                        ConnectByHID = myMeter.Connect()
                    Catch ex As Exception
                        ConnectByHID = False
                        myConn.DisconnectMeter()
                    End Try
                    If ConnectByHID = False Then
                        myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)
                        Try
                            myMeter = New TeldaLor.PcLink.Meter.Record.Td3213(myConn, 7, 50, 500, 3)
                            ConnectByHID = myMeter.Connect()
                        Catch ex As Exception
                            ConnectByHID = False
                            myConn.DisconnectMeter()
                        End Try
                    End If
                ' 3128 has a single attempt: GenBpmMeter at 19200 with no fallback.
                Case "3128"
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)
                    myMeter = New TeldaLor.PcLink.Meter.GenBpmMeter(myConn)
                    ConnectByHID = myMeter.Connect()
                ' GenBpmMeter at 19200 first. The Td3018_527 fallback at 9600 counts as connected
                ' when Connect and a GetMemoryData(0, 0) call both finish without an exception.
                ' The value Connect returns is then replaced by True.
                Case "3022", "3018", "3026"
                    myConn = ConnectionManager.CreateSiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)
                    Try
                        myMeter = New TeldaLor.PcLink.Meter.GenBpmMeter(myConn)
                        ConnectByHID = myMeter.Connect()
                    Catch ex As Exception
                        myMeter.Disconnect()
                        ConnectByHID = False
                    End Try
                    If ConnectByHID = False Then
                        myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate9600)

                        myMeter = New TeldaLor.PcLink.Meter.Td3018_527(myConn, 10, 50, 500, 1)
                        Try
                            ConnectByHID = myMeter.Connect()
                            myMeter.GetMemoryData(0, 0)
                            ConnectByHID = True
                        Catch ex As Exception
                            ConnectByHID = False
                            myConn.DisconnectMeter()
                        End Try
                    End If
                ' For unlisted models, the library picks the meter from the 19200 connection.
                ' ConnectByHID becomes True whenever the factory returns an object, and the
                ' project-number check then decides. Any exception from GetConnectedMeter goes to
                ' the outer Catch.
                Case Else
                    myConn = ConnectionManager.CreateSiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BaudRate19200)

                    If myConn IsNot Nothing Then
                        myMeter = MeterManager.GetConnectedMeter(myConn)
                        ConnectByHID = True
                    End If


            End Select
            ' Project-number check. A project number of six or more characters is cut to positions
            ' 2 to 5, and a shorter one to its first four. The result is compared with MeterID
            ' ignoring case, so XX4225 gives 4225, which matches MeterID 4225. A mismatch returns
            ' False and closes the link. A project number shorter than four characters makes
            ' Substring throw, which the outer Catch turns into False.
            If Not TypeOf myMeter Is Td3018_527 AndAlso Not TypeOf myMeter Is Td4222 AndAlso Not TypeOf myMeter Is Td4243 Then
                If ConnectByHID Then
                    Dim tmpMeterInfo As TeldaLor.PcLink.Meter.Record.MeterInfo = myMeter.GetMeterInfo
                    Dim ProjectNo As String = If(tmpMeterInfo.ProjectNo.Length >= 6, tmpMeterInfo.ProjectNo.Substring(2, 4), tmpMeterInfo.ProjectNo.Substring(0, 4))
                    If ProjectNo.ToLower = MeterID.ToLower Then
                        ConnectByHID = True
                    Else
                        ConnectByHID = False
                        disConnect()
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception inside the method lands here, returning False with everything closed.
            ConnectByHID = False
            disConnect()
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Works in two phases. First, connectRS232 finds a port that answers by opening and closing a
    ''' bare connection, either on the given port or by scanning the port list. Second, the driver
    ''' for MeterID is built on that port much as in ConnectByHID, over RS232Connection for cable or
    ''' RS232Connection_forBT otherwise. The same project-number check then applies.
    ''' </summary>
    Private Function ConnectByRS232(ByVal ComPort As Integer, ByRef Successful_Port As String) As Boolean
        ConnectByRS232 = False

        Dim portNumber As Integer = 0
        ' Holds COM followed by the given number. When ComPort is 0 or less, the scan rewrites it
        ' for each port tried and leaves it at the port that answered.
        Dim portName As String = "COM" + ComPort.ToString

        ' Scan. The cable way reads the program's COM port list; any other way reads the Bluetooth
        ' serial list.
        If ComPort <= 0 Then
            Dim tmpList As List(Of String)
            If connectWay = Connectby.cable Then
                tmpList = PublicFunction.getTeldalor_COM_Port_List()
            Else
                tmpList = PublicFunction.getBluetooth_COM_Port_List()
            End If

            ' Port numbers are collected as numbers so that the sort below orders them
            ' numerically.
            Dim intlist As New List(Of Int16)
            For Each str As String In tmpList
                ' Non-digit characters are dropped and the rest is parsed, so COM12 gives 12. A
                ' name with no digits gives an empty string, TryParse sets portNumber to 0, and
                ' the name is skipped.
                Integer.TryParse(System.Text.RegularExpressions.Regex.Replace(str, "[^0-9]", ""), portNumber)
                If portNumber > 0 Then
                    intlist.Add(CShort(portNumber))
                End If
            Next

            ' Sorting numbers rather than names tries COM3 before COM10. The first port that
            ' answers wins, so this order decides which device is used when several answer.
            intlist.Sort()


            If connectWay = Connectby.cable Then
                For i As Integer = 0 To intlist.Count - 1
                    portName = "COM" + intlist(i).ToString
                    If connectRS232(portName, MeterID, Connectby.cable) Then
                        ' Only the number goes back to the caller, for example 5 for COM5. That is
                        ' the form ConnectMeter parses on the next call.
                        Successful_Port = intlist(i).ToString
                        ConnectByRS232 = True
                        Exit For
                    End If
                Next
            Else
                ' For the other ways, each port is probed over the Bluetooth serial connection
                ' with V2_3 passed explicitly.
                For i As Integer = 0 To intlist.Count - 1
                    portName = "COM" + intlist(i).ToString
                    If connectRS232(portName, MeterID, Connectby.V2_3) Then
                        Successful_Port = intlist(i).ToString
                        ConnectByRS232 = True
                        Exit For
                    End If
                Next
            End If
        Else
            ' The port is reported back before the probe, so the caller receives it even when
            ' connectRS232 fails.
            Successful_Port = ComPort.ToString
            ' The field connectWay is passed as is, so a given port in V2_3 mode opens the Bluetooth
            ' serial link.
            ConnectByRS232 = connectRS232(portName, MeterID, connectWay)
        End If
        ' Second phase, reached only when the probe found a port. connectRS232 has already closed
        ' its probe connection, so each case below opens a new one. All cases but 4261 open it on
        ' portName.
        If ConnectByRS232 Then
            Try
                Select Case MeterID
                    Case "4243" 'BP
                        If connectWay = Connectby.cable Then
                            ' Among the listed models, 4243 alone opens at the baud rate the probe
                            ' found; the others fix their rate.
                            myRSConn = New RS232Connection(portName, connectBaudRateType)
                            myMeter = New TeldaLor.PcLink.Meter.Td4243(myRSConn, 7, 50, 500, iretry)
                        Else
                            myRSConn_BT = New RS232Connection_forBT(portName, connectBaudRateType)
                            myMeter = New TeldaLor.PcLink.Meter.Td4243(myRSConn_BT, 7, 50, 500, iretry)
                        End If
                        ConnectByRS232 = myMeter.Connect()
                    ' Same three-step sequence as the 4231 case in ConnectByHID, on the port found
                    ' above. It auto-detects at 9600 and sends the fixed command, auto-detects at
                    ' 19200 only when the first auto-detect failed, and finally tries Td4243 at
                    ' 9600.
                    Case "4231" 'BP
                        Dim Dev_Connect As Boolean = False
                        Try
                            If connectWay = Connectby.cable Then
                                myRSConn = ConnectionManager.CreateRS232Connection(portName, BaudRateType.BaudRate9600)
                                myMeter = MeterManager.GetConnectedMeter(myRSConn)
                            Else
                                myRSConn_BT = ConnectionManager.CreateBTRS232Connection(portName, BaudRateType.BaudRate9600)
                                myMeter = MeterManager.GetConnectedMeter(myRSConn_BT)
                            End If

                            Dev_Connect = True
                        Catch ex As Exception
                            ConnectByRS232 = False
                            If connectWay = Connectby.cable Then
                                myRSConn.DisconnectMeter()
                            Else
                                myRSConn_BT.DisconnectMeter()
                            End If
                        End Try
                        If Dev_Connect Then
                            Try
                                ' Same fixed command and success rule as in ConnectByHID, sent
                                ' over the connection of the active way.
                                Dim buf1(0 To 6) As Byte
                                buf1(0) = &H51
                                buf1(1) = &H24
                                buf1(2) = &H0
                                buf1(3) = &H0
                                buf1(4) = &H0
                                buf1(5) = &H0
                                buf1(6) = &HA3
                                If connectWay = Connectby.cable Then
                                    myRSConn.SendAndReceive(buf1, 8)
                                Else
                                    myRSConn_BT.SendAndReceive(buf1, 8)
                                End If
                                ConnectByRS232 = True
                                Exit Select
                            Catch ex As Exception
                                ConnectByRS232 = False
                                If connectWay = Connectby.cable Then
                                    myRSConn.DisconnectMeter()
                                Else
                                    myRSConn_BT.DisconnectMeter()
                                End If
                            End Try
                        End If

                        ' Auto-detect at 19200 runs only when the 9600 auto-detect threw. A failed
                        ' command at 9600 goes straight to the Td4243 step.
                        If ConnectByRS232 = False And Dev_Connect = False Then
                            '舊機 baudrate 19200
                            Try
                                If connectWay = Connectby.cable Then
                                    myRSConn = ConnectionManager.CreateRS232Connection(portName, BaudRateType.BaudRate19200)
                                    myMeter = MeterManager.GetConnectedMeter(myRSConn)
                                Else
                                    myRSConn_BT = ConnectionManager.CreateBTRS232Connection(portName, BaudRateType.BaudRate19200)
                                    myMeter = MeterManager.GetConnectedMeter(myRSConn_BT)
                                End If

                                ConnectByRS232 = True
                                Exit Select

                            Catch ex As Exception
                                ConnectByRS232 = False
                                If connectWay = Connectby.cable Then
                                    myRSConn.DisconnectMeter()
                                Else
                                    myRSConn_BT.DisconnectMeter()
                                End If
                            End Try
                        End If

                        ' Last resort for 4231: Td4243 at 9600 with the retry count. This driver
                        ' type skips the project-number check.
                        If ConnectByRS232 = False Then
                            Try
                                If connectWay = Connectby.cable Then
                                    myRSConn = New RS232Connection(portName, BaudRateType.BaudRate9600)
                                    myMeter = New TeldaLor.PcLink.Meter.Td4243(myRSConn, 7, 50, 500, iretry)
                                Else
                                    myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate9600)
                                    myMeter = New TeldaLor.PcLink.Meter.Td4243(myRSConn_BT, 7, 50, 500, iretry)
                                End If

                                ConnectByRS232 = myMeter.Connect()
                            Catch ex As Exception
                                ConnectByRS232 = False
                                If connectWay = Connectby.cable Then
                                    myRSConn.DisconnectMeter()
                                Else
                                    myRSConn_BT.DisconnectMeter()
                                End If
                            End Try
                        End If
                    ' 4223 uses the Td4243 driver at 9600, so it skips the project-number check
                    ' too.
                    Case "4223" 'BP
                        If connectWay = Connectby.cable Then
                            myRSConn = New RS232Connection(portName, BaudRateType.BaudRate9600)
                            myMeter = New TeldaLor.PcLink.Meter.Td4243(myRSConn, 7, 50, 500, iretry)
                        Else
                            myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate9600)
                            myMeter = New TeldaLor.PcLink.Meter.Td4243(myRSConn_BT, 7, 50, 500, iretry)
                        End If
                        ConnectByRS232 = myMeter.Connect()

                    ' 4225 uses GenBgmMeter at 19200, then Td4222 at 9600 when that fails. A
                    ' Td4222 success skips the project-number check.
                    Case "4225" 'BG
                        Try
                            If connectWay = Connectby.cable Then
                                myRSConn = New RS232Connection(portName, BaudRateType.BaudRate19200)
                                myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myRSConn)
                            Else
                                myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate19200)
                                myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myRSConn_BT)
                            End If

                            ConnectByRS232 = myMeter.Connect()
                        Catch ex As Exception
                            myMeter.Disconnect()
                            ConnectByRS232 = False
                        End Try

                        If ConnectByRS232 = False Then
                            If connectWay = Connectby.cable Then
                                myRSConn = New RS232Connection(portName, BaudRateType.BaudRate9600)
                                myMeter = New TeldaLor.PcLink.Meter.Td4222(myRSConn, 1, 50, 1000, iretry)
                            Else
                                myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate9600)
                                myMeter = New TeldaLor.PcLink.Meter.Td4222(myRSConn_BT, 1, 50, 1000, iretry)
                            End If

                            Try
                                ConnectByRS232 = myMeter.Connect()
                            Catch ex As Exception
                                ConnectByRS232 = False
                                If connectWay = Connectby.cable Then
                                    myRSConn.DisconnectMeter()
                                Else
                                    myRSConn_BT.DisconnectMeter()
                                End If
                            End Try
                        End If


                    ' 4227 has its own driver, Td4227, at 9600. Unlike Td4243 and Td4222, it goes
                    ' through the project-number check.
                    Case "4227" 'BP
                        If connectWay = Connectby.cable Then
                            myRSConn = New RS232Connection(portName, BaudRateType.BaudRate9600)
                            myMeter = New TeldaLor.PcLink.Meter.Td4227(myRSConn, 7, 50, 500, iretry)
                        Else
                            myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate9600)
                            myMeter = New TeldaLor.PcLink.Meter.Td4227(myRSConn_BT, 7, 50, 500, iretry)
                        End If
                        ConnectByRS232 = myMeter.Connect()
                    ' Here 4222 shares Td4222 at 9600 with 4209 and 4207, while in ConnectByHID it
                    ' uses GenBgmMeter at 19200.
                    Case "4222", "4209", "4207"
                        If connectWay = Connectby.cable Then
                            myRSConn = New RS232Connection(portName, BaudRateType.BaudRate9600)
                            myMeter = New TeldaLor.PcLink.Meter.Td4222(myRSConn, 1, 50, 1000, iretry)
                        Else
                            myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate9600)
                            myMeter = New TeldaLor.PcLink.Meter.Td4222(myRSConn_BT, 1, 50, 1000, iretry)
                        End If
                        ConnectByRS232 = myMeter.Connect()
                    ' GenBgmMeter at 19200, with iretry in place of the literal 2 used on the HID
                    ' path.
                    Case "4238", "4253", "4255"
                        If connectWay = Connectby.cable Then
                            myRSConn = New RS232Connection(portName, BaudRateType.BaudRate19200)
                            myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myRSConn, 1, 50, 500, iretry)
                        Else
                            myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate19200)
                            myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myRSConn_BT, 1, 50, 500, iretry)
                        End If

                        ConnectByRS232 = myMeter.Connect()
                    Case "4261" 'VBP
                        ' 4261 does not use the serial port; it opens the ST HID device through a
                        ' local connection. The port found in the first phase only decides whether
                        ' this case is reached.
                        Dim myConn As New ST_HIDConnection(MeterVID_ST, MeterPID_ST)
                        myMeter = New TeldaLor.PcLink.Meter.GenBgmMeter(myConn, 1, 50, 500, iretry)
                        ConnectByRS232 = myMeter.Connect()
                    ' Td3213 at 19200, then at 9600 after a failure. Both attempts close their
                    ' connection when they throw.
                    Case "3213", "3215"
                        Try
                            If connectWay = Connectby.cable Then
                                myRSConn = New RS232Connection(portName, BaudRateType.BaudRate19200)
                                myMeter = New TeldaLor.PcLink.Meter.Record.Td3213(myRSConn, 7, 50, 500, iretry)
                            Else
                                myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate19200)
                                myMeter = New TeldaLor.PcLink.Meter.Record.Td3213(myRSConn_BT, 7, 50, 500, iretry)
                            End If

                            ConnectByRS232 = myMeter.Connect()
                        Catch ex As Exception
                            ConnectByRS232 = False
                            If connectWay = Connectby.cable Then
                                myRSConn.DisconnectMeter()
                            Else
                                myRSConn_BT.DisconnectMeter()
                            End If
                        End Try
                        If ConnectByRS232 = False Then
                            Try
                                If connectWay = Connectby.cable Then
                                    myRSConn = New RS232Connection(portName, BaudRateType.BaudRate9600)
                                    myMeter = New TeldaLor.PcLink.Meter.Record.Td3213(myRSConn, 7, 50, 500, iretry)
                                Else
                                    myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate9600)
                                    myMeter = New TeldaLor.PcLink.Meter.Record.Td3213(myRSConn_BT, 7, 50, 500, iretry)
                                End If

                                ConnectByRS232 = myMeter.Connect()
                            Catch ex As Exception
                                ConnectByRS232 = False
                                If connectWay = Connectby.cable Then
                                    myRSConn.DisconnectMeter()
                                Else
                                    myRSConn_BT.DisconnectMeter()
                                End If
                            End Try
                        End If
                    ' 3128 uses GenBpmMeter at 19200 with no fallback.
                    Case "3128"
                        If connectWay = Connectby.cable Then
                            myRSConn = New RS232Connection(portName, BaudRateType.BaudRate19200)
                            myMeter = New TeldaLor.PcLink.Meter.GenBpmMeter(myRSConn)
                        Else
                            myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate19200)
                            myMeter = New TeldaLor.PcLink.Meter.GenBpmMeter(myRSConn_BT)
                        End If
                        ConnectByRS232 = myMeter.Connect()
                    ' GenBpmMeter at 19200 is built through the factory, then Td3018_527 at 9600
                    ' is tried if that fails.
                    Case "3022", "3018", "3026"
                        Try
                            If connectWay = Connectby.cable Then
                                myRSConn = ConnectionManager.CreateRS232Connection(portName, BaudRateType.BaudRate19200)
                                myMeter = New TeldaLor.PcLink.Meter.GenBpmMeter(myRSConn)
                            Else
                                myRSConn_BT = ConnectionManager.CreateBTRS232Connection(portName, BaudRateType.BaudRate19200)
                                myMeter = New TeldaLor.PcLink.Meter.GenBpmMeter(myRSConn_BT)
                            End If

                            ConnectByRS232 = myMeter.Connect()
                        Catch ex As Exception
                            myMeter.Disconnect()
                            ConnectByRS232 = False
                        End Try
                        ' Fallback when GenBpmMeter did not connect: Td3018_527 at 9600, which
                        ' skips the project-number check.
                        If ConnectByRS232 = False Then
                            If connectWay = Connectby.cable Then
                                myRSConn = New RS232Connection(portName, BaudRateType.BaudRate9600)
                                myMeter = New TeldaLor.PcLink.Meter.Td3018_527(myRSConn, 10, 50, 500, iretry)
                            Else
                                myRSConn_BT = New RS232Connection_forBT(portName, BaudRateType.BaudRate9600)
                                myMeter = New TeldaLor.PcLink.Meter.Td3018_527(myRSConn_BT, 10, 50, 500, iretry)
                            End If

                            Try
                                ConnectByRS232 = myMeter.Connect()
                                ' Unlike the HID path, the result of Connect is kept here.
                                ' GetMemoryData only has to finish without an exception.
                                myMeter.GetMemoryData(0, 0)
                            Catch ex As Exception
                                ConnectByRS232 = False
                                If connectWay = Connectby.cable Then
                                    myRSConn.DisconnectMeter()
                                Else
                                    myRSConn_BT.DisconnectMeter()
                                End If
                            End Try
                        End If

                    Case Else
                        ' For unlisted models, the library detects the meter at the baud rate the
                        ' probe stored. Cable uses myRSConn. The other ways use the Bluetooth
                        ' serial connection, with a pause before and after creating it in V2_3
                        ' mode.
                        If connectWay = Connectby.cable Then
                            myRSConn = ConnectionManager.CreateRS232Connection(portName, connectBaudRateType)


                            If myRSConn IsNot Nothing Then
                                myMeter = MeterManager.GetConnectedMeter(myRSConn)
                                ConnectByRS232 = True
                            End If
                        Else
                            '2017/11/21 因為 V3.0 的時候，COM有顯示，但是要連線要2秒才有回應，所以我這邊要中斷讓主程式可以送命令到備快取地方去
                            '等2秒，可以判斷出來，需要跳過這個裝置，改用下一個Port去取連線
                            If connectWay = Connectby.V2_3 Then
                                System.Threading.Thread.Sleep(iV2_V3_delay)
                            End If
                            myRSConn_BT = ConnectionManager.CreateBTRS232Connection(portName, connectBaudRateType)

                            If connectWay = Connectby.V2_3 Then
                                System.Threading.Thread.Sleep(iV2_V3_delay)
                            End If

                            If myRSConn_BT IsNot Nothing Then
                                myMeter = MeterManager.GetConnectedMeter(myRSConn_BT)
                                ConnectByRS232 = True
                            End If
                        End If
                End Select
                ' Same project-number check as ConnectByHID. An exception in this phase is handled
                ' by the Catch below, which only sets the result to False.
                If Not TypeOf myMeter Is Td3018_527 AndAlso Not TypeOf myMeter Is Td4222 AndAlso Not TypeOf myMeter Is Td4243 Then
                    If ConnectByRS232 Then
                        Dim tmpMeterInfo As TeldaLor.PcLink.Meter.Record.MeterInfo = myMeter.GetMeterInfo
                        Dim ProjectNo As String = If(tmpMeterInfo.ProjectNo.Length >= 6, tmpMeterInfo.ProjectNo.Substring(2, 4), tmpMeterInfo.ProjectNo.Substring(0, 4))
                        If ProjectNo.ToLower = MeterID.ToLower Then
                            ConnectByRS232 = True
                        Else
                            ConnectByRS232 = False
                            disConnect()
                        End If
                    End If
                End If
            Catch ex As Exception
                ConnectByRS232 = False
            End Try
        End If

    End Function

    ''' <summary>
    ''' Probes one port by opening a bare connection and calling ConnectMeter. It then closes the
    ''' connection and sets the serial field to Nothing, including after success, so it only tests
    ''' the port. The parameter connectWay hides the field of the same name. The working rate is
    ''' saved in the Shared connectBaudRateType for the driver built afterwards.
    ''' </summary>
    Private Function connectRS232(ByVal portName As String, ByVal sMeterID As String, ByVal connectWay As Connectby) As Boolean
        connectRS232 = False

        Try

            If connectBaudRateType = BaudRateType.None Then
                Dim rate As BaudRateType = BaudRateType.None
                sMeterID.ToUpper()

                ' The loop covers i = 0 and 1, so 19200 is tried before 9600, and the first rate
                ' at which ConnectMeter returns True is stored. When no rate is stored, a way
                ' other than cable or V2_3 leaves the loop without trying anything.
                Dim startIndex As Integer = 0
                Dim endIndex As Integer = 1

                Try
                    'Search all connections for this meter
                    For i As Integer = startIndex To endIndex
                        'Loop through all connection types that are valid for this meter
                        If i = 0 Then
                            rate = BaudRateType.BaudRate19200
                        ElseIf i = 1 Then
                            rate = BaudRateType.BaudRate9600
                        ElseIf i = 2 Then
                            rate = BaudRateType.BaudRate115200
                        ElseIf i = 3 Then
                            rate = BaudRateType.BaudRate38400
                        ElseIf i = 4 Then
                            rate = BaudRateType.BaudRate57600
                        ElseIf i = 5 Then
                            rate = BaudRateType.None
                        End If
                        'Create a connection object
                        If connectWay = Connectby.cable Then
                            myRSConn = ConnectionManager.CreateRS232Connection(portName, rate)
                            If myRSConn Is Nothing Then
                                connectRS232 = False
                            Else
                                'Connect to this meter
                                connectRS232 = myRSConn.ConnectMeter()

                                If connectRS232 Then
                                    ' Saving the rate makes later probes, and the 4243 and
                                    ' auto-detect builds in ConnectByRS232, use it directly.
                                    connectBaudRateType = rate
                                    Exit For
                                End If
                            End If
                        ElseIf connectWay = Connectby.V2_3 Then
                            myRSConn_BT = ConnectionManager.CreateBTRS232Connection(portName, rate)
                            ' In V2_3 mode, each rate tried waits here, 500 ms by default, before
                            ' the connection is checked.
                            System.Threading.Thread.Sleep(iV2_V3_delay)
                            If myRSConn_BT Is Nothing Then
                                connectRS232 = False
                            Else
                                'Connect to this meter
                                connectRS232 = myRSConn_BT.ConnectMeter()

                                If connectRS232 Then
                                    connectBaudRateType = rate
                                    Exit For
                                End If
                            End If
                        Else
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ' An exception during the search closes and drops the connection of the active
                    ' way. connectBaudRateType stays None, so the next call searches again.
                    If connectWay = Connectby.cable Then
                        If Not myRSConn Is Nothing Then
                            myRSConn.DisconnectMeter()
                        End If

                        myRSConn = Nothing
                    Else
                        If Not myRSConn_BT Is Nothing Then
                            myRSConn_BT.DisconnectMeter()
                        End If

                        myRSConn_BT = Nothing
                    End If
                End Try
            Else
                ' A rate is already stored, so there is one attempt at that rate. Failure resets
                ' it to None, so the next probe searches both rates again, for example on the next
                ' port of a scan.
                If connectWay = Connectby.cable Then
                    myRSConn = ConnectionManager.CreateRS232Connection(portName, connectBaudRateType)
                    If myRSConn Is Nothing Then
                        connectRS232 = False
                    Else
                        'Connect to this meter
                        connectRS232 = myRSConn.ConnectMeter()
                        If Not connectRS232 Then
                            connectBaudRateType = BaudRateType.None
                        End If
                    End If
                Else
                    ' Any way other than cable, BLE included, reaches the Bluetooth serial class
                    ' in this branch.
                    myRSConn_BT = ConnectionManager.CreateBTRS232Connection(portName, connectBaudRateType)

                    If connectWay = Connectby.V2_3 Then
                        System.Threading.Thread.Sleep(iV2_V3_delay)
                    End If
                    If myRSConn_BT Is Nothing Then
                        connectRS232 = False
                    Else
                        'Connect to this meter
                        connectRS232 = myRSConn_BT.ConnectMeter()
                        If Not connectRS232 Then
                            connectBaudRateType = BaudRateType.None
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            connectRS232 = False
            If connectWay = Connectby.cable Then
                If Not myRSConn Is Nothing Then
                    myRSConn.DisconnectMeter()
                End If

                myRSConn = Nothing
            Else
                If Not myRSConn_BT Is Nothing Then
                    myRSConn_BT.DisconnectMeter()
                End If

                myRSConn_BT = Nothing
            End If

        End Try
        ' Runs after success too. The probe connection is closed and the Shared field emptied,
        ' which is why ConnectByRS232 opens a fresh connection for the driver.
        If connectWay = Connectby.cable Then
            If Not myRSConn Is Nothing Then
                myRSConn.DisconnectMeter()
            End If

            myRSConn = Nothing

        Else

            If Not myRSConn_BT Is Nothing Then
                myRSConn_BT.DisconnectMeter()
            End If

            myRSConn_BT = Nothing
        End If

    End Function


    ''' <summary>
    ''' Public entry point for closing whatever link is open.
    ''' </summary>
    Public Sub DisConnect2Meter()
        disConnect()
    End Sub

    ''' <summary>
    ''' Closes the driver and then each connection that is set. The serial connection fields are set
    ''' to Nothing, while myMeter, myConn and the BLE fields keep their objects. One Try covers all
    ''' the steps, so an exception from one step skips the rest and is swallowed.
    ''' </summary>
    Private Sub disConnect()
        Try
            If Not myMeter Is Nothing Then
                myMeter.Disconnect()
            End If
            If Not myConn Is Nothing Then
                myConn.DisconnectMeter()
            End If
            ' Emptying the serial fields lets the null checks here and in connectRS232 skip them
            ' until a new connection is made.
            If Not myRSConn Is Nothing Then
                myRSConn.DisconnectMeter()
                myRSConn = Nothing
            End If
            If Not myRSConn_BT Is Nothing Then
                myRSConn_BT.DisconnectMeter()
                myRSConn_BT = Nothing
            End If

            If Not myMeter_BLE Is Nothing Then
                myMeter_BLE.Disconnect()
            End If

            If Not myConn_BLE Is Nothing Then
                myConn_BLE.DisconnectMeter()
            End If

        Catch ex As Exception

        End Try
    End Sub
    
    ''' <summary>
    ''' Clears records through clearMemory and then closes the link. With bMultiUser, the saved
    ''' setting SUserNo is set to 1 and saved first, so user 1 is cleared; otherwise user 0 is
    ''' cleared. Both branches replace the True set on entry with clearMemory's result.
    ''' </summary>
    Friend Function ClearRecord(ByVal bMultiUser As Boolean) As Boolean
        ClearRecord = True
        If bMultiUser Then
            My.Settings.SUserNo = 1
            My.Settings.Save()
            ClearRecord = clearMemory(Convert.ToByte(My.Settings.SUserNo))
            disConnect()
        Else
            ClearRecord = clearMemory(0)
            disConnect()
        End If
    End Function

    ''' <summary>
    ''' Reopens the link with the saved port and model code, then clears the records for UserNo. A
    ''' meter reporting project number 3261 with sub-model E has both its User1 and User2 records
    ''' cleared, whatever UserNo is. Returns True after the clear calls finish. A failed connect or
    ''' any exception closes the link and returns False. On success the link stays open for
    ''' ClearRecord to close.
    ''' </summary>
    Private Function clearMemory(ByVal UserNo As Byte) As Boolean
        Try
            Dim port As String = ""
            ' port receives the port or address found, but this method does not store it.
            Dim bSuccessful As Boolean = ConnectMeter(sMeterMAC_ComPort, MeterID, port)

            If bSuccessful Then

                If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                    ' The byte is converted straight to the library's user enum, so the numeric
                    ' value of UserNo selects the member.
                    Dim muUserNo As TeldaLor.PcLink.Meter.Record.MeterUserNo = UserNo
                    ' Clear all history records in the meter.
                    Dim tmpMeterInfo As TeldaLor.PcLink.Meter.Record.MeterInfo = myMeter.GetMeterInfo
                    If tmpMeterInfo.ProjectNo = "3261" AndAlso tmpMeterInfo.SubModel.ToUpper = "E" Then
                        myMeter.ClearAllRecords(TeldaLor.PcLink.Meter.Record.MeterUserNo.User1)
                        myMeter.ClearAllRecords(TeldaLor.PcLink.Meter.Record.MeterUserNo.User2)
                    Else
                        myMeter.ClearAllRecords(muUserNo)
                    End If


                Else
                    Dim muUserNo As TeldaLor.BLE_PcLink.Meter.Record.MeterUserNo = UserNo
                    ' Clear all history records in the meter.
                    Dim tmpMeterInfo As TeldaLor.BLE_PcLink.Meter.Record.MeterInfo = myMeter_BLE.GetMeterInfo
                    If tmpMeterInfo.ProjectNo = "3261" AndAlso tmpMeterInfo.SubModel.ToUpper = "E" Then
                        myMeter_BLE.ClearAllRecords(TeldaLor.BLE_PcLink.Meter.Record.MeterUserNo.User1)
                        myMeter_BLE.ClearAllRecords(TeldaLor.BLE_PcLink.Meter.Record.MeterUserNo.User2)
                    Else
                        myMeter_BLE.ClearAllRecords(muUserNo)
                    End If

                End If
                clearMemory = True
            Else
                ' A failed connect closes whatever was half-opened and returns False.
                disConnect()
                Return bSuccessful
            End If
        Catch ex As Exception
            disConnect()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reopens the link, writes dateTime to the meter clock through the driver of the current way,
    ''' and closes the link whether or not the write worked. Returns False when the connect fails or
    ''' the driver throws.
    ''' </summary>
    Friend Function setTime(ByVal dateTime As DateTime, sMeterID As String) As Boolean
        setTime = False
        Dim port As String = ""
        Dim bSuccessful As Boolean = ConnectMeter(sMeterMAC_ComPort, MeterID, port)
        If bSuccessful Then
            Try
                If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                    myMeter.SetDateTime(dateTime)
                Else
                    myMeter_BLE.SetDateTime(dateTime)
                End If
                setTime = True

            Catch ex As Exception
                setTime = False
            End Try
        End If
        disConnect()
    End Function

    ''' <summary>
    ''' Reopens the link, reads up to DataNum records for UserNo into DT through getLastNRecord, and
    ''' closes the link. A failed connect shows the communication error message. A Nothing table
    ''' from getLastNRecord, which has already shown its own message, makes the result False.
    ''' </summary>
    Friend Function DownLoad(ByVal UserNo As Byte, ByVal DataNum As Integer, ByRef DT As DataTable, isCable As Boolean) As Boolean
        Dim R As Boolean = True
        Dim port As String = ""
        Dim bSuccessful As Boolean = ConnectMeter(sMeterMAC_ComPort, MeterID, port)
        If bSuccessful Then
            DT = getLastNRecord(DataNum, UserNo)
            If DT Is Nothing Then
                R = False
            End If
        Else
            MessageBox.Show(MainForm.rm.GetString("Msg_ComError"), MainForm.APP_Title)
            R = False
        End If
        disConnect()
        Return R
    End Function

    ''' <summary>
    ''' Reads records from the meter link that is already open and returns one row per record. It
    ''' returns Nothing, after showing a message, when the meter has no records, reports a negative
    ''' count, or raises an exception. Indices 0 up to N minus 1 are read per user, capped at the
    ''' stored count. It neither connects nor disconnects on success; only its Catch closes the
    ''' link. A progress window is shown while reading.
    ''' </summary>
    Public Function getLastNRecord(ByVal N As Int16, ByVal userNo As Int16) As DataTable

        Dim readRecordStatus As Boolean = True
        ' Progress window for the read loops. It is shown only after the record count has been
        ' checked.
        Dim DownLoadState As New DownLoadState
        Dim bTwoUsers As Boolean = False

        Dim dt_AllMeter As DataTable = PublicFunction.dt_AllMeter '取出資料庫MeterID-MeterModel資料表
        Dim dt_SoftSetting As DataTable = PublicFunction.dt_SoftSetting '取出Software Setting資料表
        ' All columns are untyped, so the numbers written below are stored as text. P columns hold
        ' the main reading, and S columns a secondary reading merged in from a paired record.
        Dim dt_DownLoadData As DataTable = New DataTable
        dt_DownLoadData.Columns.Add("UserNo")
        dt_DownLoadData.Columns.Add("MDate")
        dt_DownLoadData.Columns.Add("MTime")
        dt_DownLoadData.Columns.Add("PParasType")
        dt_DownLoadData.Columns.Add("PParasSubType")
        dt_DownLoadData.Columns.Add("PValue1")
        dt_DownLoadData.Columns.Add("PValue2")
        dt_DownLoadData.Columns.Add("PValue3")
        dt_DownLoadData.Columns.Add("PMeterSlotType")
        dt_DownLoadData.Columns.Add("PAPSlot")
        dt_DownLoadData.Columns.Add("SMPType")
        dt_DownLoadData.Columns.Add("SValue1")
        dt_DownLoadData.Columns.Add("Note")
        dt_DownLoadData.Columns.Add("MeterNo")
        dt_DownLoadData.Columns.Add("SaveDTime")
        dt_DownLoadData.Columns.Add("PMeasuredStatus")
        dt_DownLoadData.Columns.Add("SMeasuredStatus")
        Dim newRow As DataRow

        Dim projectNo As String = String.Empty
        Dim subModel As String = String.Empty


        Try

            ' Project number and sub-model decide the spec lookup and the two-user handling below.
            If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                Dim tmpMeterInfo As TeldaLor.PcLink.Meter.Record.MeterInfo = myMeter.GetMeterInfo
                projectNo = tmpMeterInfo.ProjectNo
                subModel = tmpMeterInfo.SubModel
            Else
                Dim tmpMeterInfo As TeldaLor.BLE_PcLink.Meter.Record.MeterInfo = myMeter_BLE.GetMeterInfo
                projectNo = tmpMeterInfo.ProjectNo
                subModel = tmpMeterInfo.SubModel
            End If

            ' For GenBgmMeter drivers only, copies spec limits from each dt_AllMeter row whose
            ' MeterID, with non-digits removed, equals the meter's project number. Only
            ' measurements switched on in the MPShow setting are copied, and an empty cell leaves
            ' the driver's own value. A non-numeric cell makes Integer.Parse throw into the Catch
            ' at the end.
            If TypeOf myMeter Is GenBgmMeter Then
                For Each row As DataRow In dt_AllMeter.Rows
                    '比對資料庫MeterID-MeterModel資料表的機型，讀取對應機型的上下限
                    If System.Text.RegularExpressions.Regex.Replace(row.Item("MeterID").ToString, "[^0-9]", "") = projectNo Then
                        ' MPShow is written in binary, padded to eight digits and reversed so that
                        ' index 0 is the lowest bit. For example, MPShow 5 gives 101, then
                        ' 00000101, then reversed 10100000. Bits 0 and 2 are on, so only the
                        ' glucose and CHOL limits are set. Bits 6 and 7 both lead to the HCT
                        ' limits.
                        Dim bitBGMP As Char() = Convert.ToString(Convert.ToInt32(dt_SoftSetting.Rows(0).Item("MPShow").ToString), 2).PadLeft(8, "0").ToCharArray()
                        Array.Reverse(bitBGMP)
                        If bitBGMP(0) = "1" Then
                            'Glucose
                            If row.Item("SpecGlucoseLow").ToString <> String.Empty Then
                                ' The limits are set on the driver before any GetRecord call
                                ' below.
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecGlucoseLow = Integer.Parse(row.Item("SpecGlucoseLow").ToString)
                            End If
                            If row.Item("SpecGlucoseHigh").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecGlucoseHigh = Integer.Parse(row.Item("SpecGlucoseHigh").ToString)
                            End If
                        End If
                        If bitBGMP(1) = "1" Then
                            'Ketone
                            If row.Item("SpecKetoneLow").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecKetoneLow = Integer.Parse(row.Item("SpecKetoneLow").ToString)
                            End If
                            If row.Item("SpecKetoneHigh").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecKetoneHigh = Integer.Parse(row.Item("SpecKetoneHigh").ToString)
                            End If
                        End If
                        If bitBGMP(2) = "1" Then
                            'CHOL
                            If row.Item("SpecCHOLLow").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecCHOLLow = Integer.Parse(row.Item("SpecCHOLLow").ToString)
                            End If
                            If row.Item("SpecCHOLHigh").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecCHOLHigh = Integer.Parse(row.Item("SpecCHOLHigh").ToString)
                            End If
                        End If
                        If bitBGMP(3) = "1" Then
                            'UA
                            If row.Item("SpecUALow").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecUALow = Integer.Parse(row.Item("SpecUALow").ToString)
                            End If
                            If row.Item("SpecUAHigh").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecUAHigh = Integer.Parse(row.Item("SpecUAHigh").ToString)
                            End If
                        End If
                        If bitBGMP(4) = "1" Then
                            'Lactate
                            If row.Item("SpecLACLow").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecLACLow = Integer.Parse(row.Item("SpecLACLow").ToString)
                            End If
                            If row.Item("SpecLACHigh").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecLACHigh = Integer.Parse(row.Item("SpecLACHigh").ToString)
                            End If
                        End If
                        If bitBGMP(5) = "1" Then
                            'Hb
                            If row.Item("SpecHbLow").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecHbLow = Integer.Parse(row.Item("SpecHbLow").ToString)
                            End If
                            If row.Item("SpecHbHigh").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecHbHigh = Integer.Parse(row.Item("SpecHbHigh").ToString)
                            End If
                        End If
                        If bitBGMP(6) = "1" OrElse bitBGMP(7) = "1" Then
                            'HCT
                            If row.Item("SpecHCTLow").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecHCTLow = Integer.Parse(row.Item("SpecHCTLow").ToString)
                            End If
                            If row.Item("SpecHCTHigh").ToString <> String.Empty Then
                                DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).SpecHCTHigh = Integer.Parse(row.Item("SpecHCTHigh").ToString)
                            End If
                        End If
                    End If
                Next
            End If

            Dim UserRecord1 As Integer = 0
            Dim UserRecord2 As Integer = 0
            Dim UserRecord As Integer = 0
            ' Project 3261 with sub-model E is read as two users. Every other meter is read for
            ' the single userNo argument.
            If projectNo = "3261" AndAlso subModel.ToUpper = "E" Then
                bTwoUsers = True
            End If

            If bTwoUsers Then

                If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                    UserRecord1 = myMeter.GetRecordAmount(TeldaLor.PcLink.Meter.Record.MeterUserNo.User1)
                    UserRecord2 = myMeter.GetRecordAmount(TeldaLor.PcLink.Meter.Record.MeterUserNo.User2)
                Else
                    UserRecord1 = myMeter_BLE.GetRecordAmount(TeldaLor.BLE_PcLink.Meter.Record.MeterUserNo.User1)
                    UserRecord2 = myMeter_BLE.GetRecordAmount(TeldaLor.BLE_PcLink.Meter.Record.MeterUserNo.User2)
                End If

                UserRecord = UserRecord1 + UserRecord2
                ' A total of 0, or of &HFFFF (65535), is shown as an empty meter, and a negative
                ' total as a library error. Either case returns Nothing before the progress window
                ' is shown.
                If UserRecord = 0 OrElse UserRecord = &HFFFF Then
                    MessageBox.Show(MainForm.rm.GetString("Msg_NoDataInMeter"), MainForm.APP_Title)
                    Return Nothing
                ElseIf UserRecord < 0 Then
                    MessageBox.Show(MainForm.rm.GetString("Msg_DllError"), MainForm.APP_Title)
                    Return Nothing
                End If

                ' Each user is capped separately, so up to 2 × N rows come back. For example, N =
                ' 10 with 25 and 4 stored records reads 10 for user 1 and 4 for user 2. The
                ' progress maximum stays at the uncapped 29.
                UserRecord1 = Math.Min(UserRecord1, N)
                UserRecord2 = Math.Min(UserRecord2, N)

                ' The progress window is owned by whichever form is active when the read starts.
                DownLoadState.Owner = Form.ActiveForm
                DownLoadState.Label1.Text = "abc"
                DownLoadState.ProgressBar1.Maximum = UserRecord
                '紀錄目前開始下載 幾筆記錄
                DownLoadState.Show()
                ' recordIndex starts at 0. Before the second pass it is reset, and UserRecord1
                ' takes user 2's capped count, so one loop serves both users with i passed as the
                ' user number.
                Dim recordIndex As Integer
                For i = 1 To 2
                    If i = 2 Then
                        recordIndex = 0
                        UserRecord1 = UserRecord2
                    End If
                    While recordIndex < UserRecord1
                        DownLoadState.setContent(MainForm.rm.GetString("Download") & "...")

                        ' Fields that the record types below do not set get fixed defaults: 0 for
                        ' the user, meter number and secondary reading, 3 for both measured
                        ' statuses, and a single space for SaveDTime.
                        newRow = dt_DownLoadData.NewRow
                        newRow.Item("UserNo") = 0
                        newRow.Item("SMPType") = 0
                        newRow.Item("SValue1") = 0
                        newRow.Item("PAPSlot") = 0
                        newRow.Item("Note") = String.Empty
                        newRow.Item("MeterNo") = 0
                        newRow.Item("SaveDTime") = " "
                        newRow.Item("PMeasuredStatus") = 3
                        newRow.Item("SMeasuredStatus") = 3

                        Dim abr As Object
                        ' Cable and V2_3 read through myMeter, and BLE through myMeter_BLE. The
                        ' result is typed as Object so that both libraries' records fit.
                        If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                            abr = myMeter.GetRecord(recordIndex, i)
                        Else
                            abr = myMeter_BLE.GetRecord(recordIndex, i)
                        End If


                        Dim mdate As DateTime
                        ' A Nothing record shows a read error and ends only the current user's
                        ' loop. After the first pass, the second user is still read.
                        If Not abr Is Nothing Then
                            ' Records are told apart by their runtime type name. BloodGlucose2in1
                            ' must be tested before BloodGlucose, because the shorter name is
                            ' contained in the longer one.
                            If abr.GetType.ToString.Contains("BloodGlucose2in1") Then
                                Dim bg As BloodGlucose2in1 = abr
                                mdate = bg.MeasureDateTime
                                ' Dates are stored as text: the year, then the two-digit month and
                                ' day joined with slashes. The time is two-digit hours and
                                ' minutes, and seconds are dropped. The merge step compares these
                                ' strings, so two records within the same minute look
                                ' simultaneous.
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                ' PParasType codes written by this method are 3 for 2in1 glucose,
                                ' 0 for glucose, 1 for blood pressure and 2 for temperature.
                                newRow.Item("PParasType") = 3
                                newRow.Item("PParasSubType") = CInt(bg.BloodPara2).ToString
                                newRow.Item("PMeasuredStatus") = CInt(bg.MeasuredStatus)
                                newRow.Item("PValue1") = bg.Glucose.ToString
                                newRow.Item("PValue2") = "0"
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = CInt(bg.BloodPara1).ToString

                            ElseIf abr.GetType.ToString.Contains("BloodGlucose") Then
                                Dim bg As BloodGlucose = abr
                                mdate = bg.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 0
                                newRow.Item("PParasSubType") = CInt(bg.BloodPara2).ToString
                                newRow.Item("PMeasuredStatus") = CInt(bg.MeasuredStatus)
                                newRow.Item("PValue1") = bg.Value.ToString
                                newRow.Item("PValue2") = "0"
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = CInt(bg.BloodPara1).ToString
                            ElseIf abr.GetType.ToString.Contains("BloodPressure") Then
                                Dim bp As BloodPressure = abr
                                mdate = bp.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 1
                                newRow.Item("PParasSubType") = "0"
                                newRow.Item("PValue1") = bp.Systolic.ToString
                                newRow.Item("PValue2") = bp.Diastolic.ToString
                                newRow.Item("PValue3") = bp.Pulse.ToString
                                newRow.Item("PMeterSlotType") = "0"
                            ElseIf abr.GetType.ToString.Contains("Temperature") Then
                                Dim temp As Temperature = abr
                                mdate = temp.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 2
                                newRow.Item("PParasSubType") = CInt(temp.ObjectType).ToString
                                ' Temperatures are stored as whole tenths, so 36.7 becomes 367.
                                ' Convert.ToInt32 rounds halves to even, so 36.25 gives 362.
                                newRow.Item("PValue1") = Convert.ToInt32(temp.ObjectTemperature * 10).ToString
                                newRow.Item("PValue2") = Convert.ToInt32(temp.AmbientTemperature * 10).ToString
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = "0"
                            Else
                                ' readRecordStatus is never set back to True. After one record of
                                ' an unrecognised type the loop stops with a message, and rows
                                ' already added are kept.
                                readRecordStatus = False
                            End If
                        Else
                            MessageBox.Show(MainForm.rm.GetString("Msg_ReadMeterData"), MainForm.APP_Title)
                            Exit While
                        End If

                        If readRecordStatus Then
                            dt_DownLoadData.Rows.Add(newRow)
                        Else
                            MessageBox.Show(MainForm.rm.GetString("Msg_ReadMeterData"), MainForm.APP_Title)
                            Exit While
                        End If
                        recordIndex += 1
                    End While
                Next

            Else
                ' Single user: the count for userNo alone.
                If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                    UserRecord = myMeter.GetRecordAmount(userNo)
                Else
                    UserRecord = myMeter_BLE.GetRecordAmount(userNo)
                End If

                Dim storedRecords As Integer = UserRecord
                ' Same rules for a single user. storedRecords keeps the uncapped count for the merge
                ' logic below.
                If UserRecord = 0 OrElse UserRecord = &HFFFF Then
                    MessageBox.Show(MainForm.rm.GetString("Msg_NoDataInMeter"), MainForm.APP_Title)
                    Return Nothing
                ElseIf UserRecord < 0 Then
                    MessageBox.Show(MainForm.rm.GetString("Msg_DllError"), MainForm.APP_Title)
                    Return Nothing
                End If

                ' N caps the count. An N of 0 or less gives an empty table, because the read loop
                ' never runs.
                UserRecord = Math.Min(UserRecord, N)

                DownLoadState.Owner = Form.ActiveForm
                DownLoadState.Label1.Text = "abc"

                ' is_extra_record_read marks the added read for N = 1. is_BP_Record_add_temp_data
                ' records whether any merge happened, which decides whether that extra row is
                ' dropped at the end.
                Dim is_extra_record_read As Boolean = False
                Dim is_BP_Record_add_temp_data As Boolean = False

                ' When N is 1 and the meter holds more than one record, a second record is read so
                ' the merge step below has a neighbour to compare with. If no merge happens, the
                ' extra row is removed at the end. For example, N = 1 with 40 stored gives
                ' UserRecord 2.
                If Not storedRecords = UserRecord AndAlso UserRecord = 1 Then
                    is_extra_record_read = True
                    UserRecord += 1
                End If


                DownLoadState.ProgressBar1.Maximum = UserRecord
                '紀錄目前開始下載 幾筆記錄
                DownLoadState.Show()

                Dim i As Integer = 0
                ' A merge can raise UserRecord inside the loop, so the bound is read again on each
                ' pass.
                While i < UserRecord
                    ' The progress maximum is set again on each pass for the same reason.
                    DownLoadState.ProgressBar1.Maximum = UserRecord
                    DownLoadState.setContent(MainForm.rm.GetString("Download") & "...")

                    newRow = dt_DownLoadData.NewRow
                    newRow.Item("UserNo") = 0
                    newRow.Item("SMPType") = 0
                    newRow.Item("SValue1") = 0
                    newRow.Item("PAPSlot") = 0
                    newRow.Item("Note") = String.Empty
                    newRow.Item("MeterNo") = 0
                    newRow.Item("SaveDTime") = " "
                    newRow.Item("PMeasuredStatus") = 3
                    newRow.Item("SMeasuredStatus") = 3

                    If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then

                        ' Reads by index through the cable/V2_3 driver. The BLE branch further
                        ' down repeats the same mapping, stop rules and merge with the BLE
                        ' library's record types.
                        Dim abr As AbstractRecord = myMeter.GetRecord(i, userNo)
                        Dim mdate As DateTime
                        If Not abr Is Nothing Then
                            If abr.GetType.ToString.Contains("BloodGlucose2in1") Then
                                Dim bg As BloodGlucose2in1 = abr
                                mdate = bg.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 3
                                newRow.Item("PParasSubType") = CInt(bg.BloodPara2).ToString
                                newRow.Item("PMeasuredStatus") = CInt(bg.MeasuredStatus)
                                newRow.Item("PValue1") = bg.Glucose.ToString
                                newRow.Item("PValue2") = "0"
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = CInt(bg.BloodPara1).ToString

                            ElseIf abr.GetType.ToString.Contains("BloodGlucose") Then
                                Dim bg As BloodGlucose = abr
                                mdate = bg.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 0
                                newRow.Item("PParasSubType") = CInt(bg.BloodPara2).ToString
                                newRow.Item("PMeasuredStatus") = CInt(bg.MeasuredStatus)
                                newRow.Item("PValue1") = bg.Value.ToString
                                newRow.Item("PValue2") = "0"
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = CInt(bg.BloodPara1).ToString
                            ElseIf abr.GetType.ToString.Contains("BloodPressure") Then
                                Dim bp As BloodPressure = abr
                                mdate = bp.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 1
                                newRow.Item("PParasSubType") = "0"
                                newRow.Item("PValue1") = bp.Systolic.ToString
                                newRow.Item("PValue2") = bp.Diastolic.ToString
                                newRow.Item("PValue3") = bp.Pulse.ToString
                                newRow.Item("PMeterSlotType") = "0"
                            ElseIf abr.GetType.ToString.Contains("Temperature") Then
                                Dim temp As Temperature = abr
                                mdate = temp.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 2
                                newRow.Item("PParasSubType") = CInt(temp.ObjectType).ToString
                                ' Temperature rows get measured status 0 here, while the two-user
                                ' path leaves the default 3.
                                newRow.Item("PMeasuredStatus") = 0
                                newRow.Item("PValue1") = Convert.ToInt32(temp.ObjectTemperature * 10).ToString
                                newRow.Item("PValue2") = Convert.ToInt32(temp.AmbientTemperature * 10).ToString
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = "0"
                            Else
                                readRecordStatus = False
                            End If
                        Else
                            MessageBox.Show(MainForm.rm.GetString("Msg_ReadMeterData"), MainForm.APP_Title)
                            Exit While
                        End If

                        If readRecordStatus Then
                            dt_DownLoadData.Rows.Add(newRow)
                        Else
                            MessageBox.Show(MainForm.rm.GetString("Msg_ReadMeterData"), MainForm.APP_Title)
                            Exit While
                        End If

                        ' Merge step. When the newest row has the same MDate and MTime strings as
                        ' the row before it, and its PMeterSlotType is 3, its sub-type, first
                        ' value and measured status move into that row's SMPType, SValue1 and
                        ' SMeasuredStatus, and the newest row is removed. Only the glucose
                        ' branches write a slot type other than 0, taken from BloodPara1. A
                        ' removed row still used one read.
                        If dt_DownLoadData.Rows.Count >= 2 Then
                            If dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("MDate").ToString = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("MDate").ToString Then
                                If dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("MTime").ToString = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("MTime").ToString Then
                                    If dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PMeterSlotType").ToString = "3" Then
                                        is_BP_Record_add_temp_data = True

                                        dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("SMPType") = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PParasSubType").ToString
                                        dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("SValue1") = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PValue1").ToString
                                        dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("SMeasuredStatus") = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PMeasuredStatus").ToString

                                        ' With the newer row removed, the next record read is
                                        ' compared with the merged row.
                                        dt_DownLoadData.Rows.RemoveAt(dt_DownLoadData.Rows.Count - 1)

                                        ' While UserRecord still differs from the stored count, a
                                        ' merge raises it to twice the capped count, or to the
                                        ' stored count when that is smaller. For example, 150
                                        ' stored with N = 100 gives a capped count of 100; 200 >
                                        ' 150, so 150 are read. With 300 stored it gives 200. Once
                                        ' UserRecord equals the stored count, further merges leave
                                        ' it unchanged.
                                        If Not storedRecords = UserRecord Then
                                            If Math.Min(storedRecords, N) * 2 > storedRecords Then '保存比筆數多（因為溫度跟血壓一起的關係，比如要100筆人數會變50筆的錯誤）
                                                UserRecord = storedRecords
                                            Else
                                                UserRecord = Math.Min(storedRecords, N) * 2
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' BLE path: the same row mapping, stop rules and merge as the branch
                        ' above, with records from myMeter_BLE.
                        Dim abr As TeldaLor.BLE_PcLink.Meter.Record.AbstractRecord = myMeter_BLE.GetRecord(i, userNo)

                        Dim mdate As DateTime
                        If Not abr Is Nothing Then

                            If abr.GetType.ToString.Contains("BloodGlucose2in1") Then
                                Dim bg As TeldaLor.BLE_PcLink.Meter.Record.BloodGlucose2in1 = abr
                                mdate = bg.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 3
                                newRow.Item("PParasSubType") = CInt(bg.BloodPara2).ToString
                                newRow.Item("PMeasuredStatus") = CInt(bg.MeasuredStatus)
                                newRow.Item("PValue1") = bg.Glucose.ToString
                                newRow.Item("PValue2") = "0"
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = CInt(bg.BloodPara1).ToString

                            ElseIf abr.GetType.ToString.Contains("BloodGlucose") Then
                                Dim bg As TeldaLor.BLE_PcLink.Meter.Record.BloodGlucose = abr
                                mdate = bg.MeasureDateTime()
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 0
                                newRow.Item("PParasSubType") = CInt(bg.BloodPara2).ToString
                                newRow.Item("PMeasuredStatus") = CInt(bg.MeasuredStatus)
                                newRow.Item("PValue1") = bg.Value.ToString
                                newRow.Item("PValue2") = "0"
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = CInt(bg.BloodPara1).ToString
                            ElseIf abr.GetType.ToString.Contains("BloodPressure") Then
                                Dim bp As TeldaLor.BLE_PcLink.Meter.Record.BloodPressure = abr
                                mdate = bp.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 1
                                newRow.Item("PParasSubType") = "0"
                                newRow.Item("PValue1") = bp.Systolic.ToString
                                newRow.Item("PValue2") = bp.Diastolic.ToString
                                newRow.Item("PValue3") = bp.Pulse.ToString
                                newRow.Item("PMeterSlotType") = "0"
                            ElseIf abr.GetType.ToString.Contains("Temperature") Then
                                Dim temp As TeldaLor.BLE_PcLink.Meter.Record.Temperature = abr
                                mdate = temp.MeasureDateTime
                                newRow.Item("MDate") = mdate.Year & "/" & mdate.Month.ToString("00") & "/" & mdate.Day.ToString("00")
                                newRow.Item("MTime") = mdate.Hour.ToString("00") & ":" & mdate.Minute.ToString("00")
                                newRow.Item("PParasType") = 2
                                newRow.Item("PParasSubType") = CInt(temp.ObjectType).ToString
                                newRow.Item("PMeasuredStatus") = 0
                                newRow.Item("PValue1") = Convert.ToInt32(temp.ObjectTemperature * 10).ToString
                                newRow.Item("PValue2") = Convert.ToInt32(temp.AmbientTemperature * 10).ToString
                                newRow.Item("PValue3") = "0"
                                newRow.Item("PMeterSlotType") = "0"
                            Else
                                readRecordStatus = False
                            End If
                        Else
                            MessageBox.Show(MainForm.rm.GetString("Msg_ReadMeterData"), MainForm.APP_Title)
                            Exit While
                        End If

                        If readRecordStatus Then
                            dt_DownLoadData.Rows.Add(newRow)
                        Else
                            MessageBox.Show(MainForm.rm.GetString("Msg_ReadMeterData"), MainForm.APP_Title)
                            Exit While
                        End If

                        If dt_DownLoadData.Rows.Count >= 2 Then
                            If dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("MDate").ToString = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("MDate").ToString Then
                                If dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("MTime").ToString = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("MTime").ToString Then
                                    If dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PMeterSlotType").ToString = "3" Then
                                        is_BP_Record_add_temp_data = True

                                        dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("SMPType") = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PParasSubType").ToString
                                        dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("SValue1") = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PValue1").ToString
                                        dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 2)("SMeasuredStatus") = dt_DownLoadData.Rows(dt_DownLoadData.Rows.Count - 1)("PMeasuredStatus").ToString

                                        dt_DownLoadData.Rows.RemoveAt(dt_DownLoadData.Rows.Count - 1)

                                        If Not storedRecords = UserRecord Then
                                            If Math.Min(storedRecords, N) * 2 > storedRecords Then '保存比筆數多（因為溫度跟血壓一起的關係，比如要100筆人數會變50筆的錯誤）
                                                UserRecord = storedRecords
                                            Else
                                                UserRecord = Math.Min(storedRecords, N) * 2
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If

                    i += 1
                End While
                ' Drops the extra record read for N = 1, unless a merge has already folded it into
                ' the row before.
                If is_extra_record_read Then
                    If Not is_BP_Record_add_temp_data Then
                        dt_DownLoadData.Rows.RemoveAt(dt_DownLoadData.Rows.Count - 1)
                    End If
                End If
            End If
            ' On success the progress window is closed, and the link is left open for the caller.
            DownLoadState.Close()
            Return dt_DownLoadData
        Catch ex As Exception
            ' Any exception from the drivers or the spec parsing shows a read error, closes the
            ' link and returns Nothing.
            MessageBox.Show(MainForm.rm.GetString("Msg_ReadMeterData"), MainForm.APP_Title)
            disConnect()
            DownLoadState.Close()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Like DownLoad, but the meter's target ranges are first read into the user profile on the
    ''' same connection, and then the records are read.
    ''' </summary>
    Friend Function DownLoad_And_ReadTarget(ByVal UserNo As Byte, ByVal DataNum As Integer, ByRef DT As DataTable, ByVal conWay As PublicFunction.DB_ConWayShow) As Boolean
        Dim R As Boolean = True
        Dim port As String = ""
        Dim bSuccessful As Boolean = ConnectMeter(sMeterMAC_ComPort, MeterID, port)
        If bSuccessful Then
            Call ReadBGTarget_no_Connect()

            DT = getLastNRecord(DataNum, UserNo)
            If DT Is Nothing Then
                R = False
            End If
        Else
            MessageBox.Show(MainForm.rm.GetString("Msg_ComError"), MainForm.APP_Title)
            R = False
        End If
        disConnect()
        Return R
    End Function

    ''' <summary>
    ''' Reads the target ranges of each measurement switched on in MPShow from the open link, and
    ''' saves those that read back with a pass to the current user profile. MPShow is walked from
    ''' its lowest binary digit up, with i as the digit's index. Each enabled measurement of the
    ''' listed types is read in variants 2, 1 and 0 through DB2LocalResource_Variant. For example,
    ''' MPShow 6 is 110, so digits 1 and 2 are handled and digit 0 is skipped.
    ''' </summary>
    Friend Sub ReadBGTarget_no_Connect()
        Dim i As Integer = 0
        ' An MPShow of 0 gives the single digit 0, so nothing is read.
        Dim bitMPShow As String = Convert.ToString(Convert.ToInt32(PublicFunction.dt_SoftSetting.Rows(0).Item("MPShow").ToString), 2)
        While bitMPShow.Length > 0
            ' Tests the lowest remaining digit. The string loses that digit at the end of each
            ' pass.
            If bitMPShow.Substring(bitMPShow.Length - 1, 1) = "1" Then
                ' Digit index i selects the measurement from the MPShow resource, and an empty
                ' Name skips it.
                Dim meterMeasure As GetDBData.Meter_Measure = PublicFunction.DB2LocalResource("MPShow", i)
                If Not meterMeasure.Name Is Nothing AndAlso Not meterMeasure.Name = String.Empty Then
                    Select Case meterMeasure.measureType
                        Case GetDBData.MeasureType.Glucose
                        Case GetDBData.MeasureType.Ketone
                        Case GetDBData.MeasureType.CHOL
                        Case GetDBData.MeasureType.UA
                        Case GetDBData.MeasureType.Lactate
                        Case GetDBData.MeasureType.Hb
                        Case GetDBData.MeasureType.HCT
                        Case Else
                            ' Types outside the list skip the reads. The digit is trimmed and i
                            ' advanced here because Continue While jumps past the same two steps
                            ' at the bottom; without them, the loop would test the same digit
                            ' again and again.
                            bitMPShow = bitMPShow.Substring(0, bitMPShow.Length - 1)
                            i += 1
                            Continue While
                    End Select

                    For j As Integer = 2 To 0 Step -1
                        ' low and high start at 0 each time and are written only when the read
                        ' passes.
                        Dim low As Integer = 0
                        Dim high As Integer = 0

                        ' Variant j of the measure type. An empty Name means the variant has no
                        ' entry and is skipped.
                        Dim m As GetDBData.Meter_Measure = PublicFunction.DB2LocalResource_Variant(meterMeasure.measureType, j, False)
                        If Not m.Name Is Nothing AndAlso Not m.Name = String.Empty Then
                            ' Only a pass is saved. NoSupport and fail leave the profile
                            ' unchanged.
                            If Me.ReadBGTargetRange(m.measureType, low, high) = PublicFunction.ReadWriteTargetRange.pass Then
                                PublicFunction.SaveUserProfile(Me.getUserProfileParameters_TargetRange(m.measureType, low, high))

                            End If
                        End If
                    Next
                End If
            End If

            bitMPShow = bitMPShow.Substring(0, bitMPShow.Length - 1)
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' Reopens the link, reads the target ranges into the user profile, and closes the link. The
    ''' result reports only whether the connect worked, not whether any range was read.
    ''' </summary>
    Friend Function ReadBGTarget() As Boolean
        Dim port As String = ""
        Dim bSuccessful As Boolean = ConnectMeter(sMeterMAC_ComPort, MeterID, port)
        If bSuccessful Then
            Call ReadBGTarget_no_Connect()
        Else
            MessageBox.Show(MainForm.rm.GetString("Msg_ComError"), MainForm.APP_Title)
        End If
        disConnect()
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Builds the Name/Value table that SaveUserProfile receives. It holds a UserNo row, then a
    ''' lower and an upper row named after the measurement and its Gen, AC or PC variant. For
    ''' example, Glucose_AC with 70 and 130 gives TargetBG_AC_L = 70 and TargetBG_AC_U = 130. An
    ''' unlisted type returns Nothing. ReadBGTarget_no_Connect calls this only after a pass, which
    ''' ReadBGTargetRange returns only for types listed here.
    ''' </summary>
    Friend Function getUserProfileParameters_TargetRange(ByVal measureType As GetDBData.MeasureType, ByVal lowRange As Integer, ByVal highRange As Integer) As DataTable
        Dim data As New DataTable

        data.Columns.Add("Name", GetType(String))
        data.Columns.Add("Value", GetType(String))

        ' The UserNo row comes from dr_Now_UserProfile, the current user profile row.
        data.Rows.Add("UserNo", PublicFunction.dr_Now_UserProfile("UserNo").ToString)
        Select Case measureType
            Case GetDBData.MeasureType.Glucose_Gen
                data.Rows.Add("TargetBG_L", lowRange.ToString)
                data.Rows.Add("TargetBG_U", highRange.ToString)
            Case GetDBData.MeasureType.Ketone_Gen
                data.Rows.Add("TargetKetone_L", lowRange.ToString)
                data.Rows.Add("TargetKetone_U", highRange.ToString)
            Case GetDBData.MeasureType.CHOL_Gen
                data.Rows.Add("TargetCHOL_L", lowRange.ToString)
                data.Rows.Add("TargetCHOL_U", highRange.ToString)
            Case GetDBData.MeasureType.UA_Gen
                data.Rows.Add("TargetUA_L", lowRange.ToString)
                data.Rows.Add("TargetUA_U", highRange.ToString)
            Case GetDBData.MeasureType.Lactate_Gen
                data.Rows.Add("TargetLAC_L", lowRange.ToString)
                data.Rows.Add("TargetLAC_U", highRange.ToString)
            Case GetDBData.MeasureType.Hb_Gen
                data.Rows.Add("TargetHb_L", lowRange.ToString)
                data.Rows.Add("TargetHb_U", highRange.ToString)
            Case GetDBData.MeasureType.HCT_Gen
                data.Rows.Add("TargetHCT_L", lowRange.ToString)
                data.Rows.Add("TargetHCT_U", highRange.ToString)

            Case GetDBData.MeasureType.Glucose_AC
                data.Rows.Add("TargetBG_AC_L", lowRange.ToString)
                data.Rows.Add("TargetBG_AC_U", highRange.ToString)
            Case GetDBData.MeasureType.Ketone_AC
                data.Rows.Add("TargetKetone_AC_L", lowRange.ToString)
                data.Rows.Add("TargetKetone_AC_U", highRange.ToString)
            Case GetDBData.MeasureType.CHOL_AC
                data.Rows.Add("TargetCHOL_AC_L", lowRange.ToString)
                data.Rows.Add("TargetCHOL_AC_U", highRange.ToString)
            Case GetDBData.MeasureType.UA_AC
                data.Rows.Add("TargetUA_AC_L", lowRange.ToString)
                data.Rows.Add("TargetUA_AC_U", highRange.ToString)
            Case GetDBData.MeasureType.Lactate_AC
                data.Rows.Add("TargetLAC_AC_L", lowRange.ToString)
                data.Rows.Add("TargetLAC_AC_U", highRange.ToString)
            Case GetDBData.MeasureType.Hb_AC
                data.Rows.Add("TargetHb_AC_L", lowRange.ToString)
                data.Rows.Add("TargetHb_AC_U", highRange.ToString)
            Case GetDBData.MeasureType.HCT_AC
                data.Rows.Add("TargetHCT_AC_L", lowRange.ToString)
                data.Rows.Add("TargetHCT_AC_U", highRange.ToString)

            Case GetDBData.MeasureType.Glucose_PC
                data.Rows.Add("TargetBG_PC_L", lowRange.ToString)
                data.Rows.Add("TargetBG_PC_U", highRange.ToString)
            Case GetDBData.MeasureType.Ketone_PC
                data.Rows.Add("TargetKetone_PC_L", lowRange.ToString)
                data.Rows.Add("TargetKetone_PC_U", highRange.ToString)
            Case GetDBData.MeasureType.CHOL_PC
                data.Rows.Add("TargetCHOL_PC_L", lowRange.ToString)
                data.Rows.Add("TargetCHOL_PC_U", highRange.ToString)
            Case GetDBData.MeasureType.UA_PC
                data.Rows.Add("TargetUA_PC_L", lowRange.ToString)
                data.Rows.Add("TargetUA_PC_U", highRange.ToString)
            Case GetDBData.MeasureType.Lactate_PC
                data.Rows.Add("TargetLAC_PC_L", lowRange.ToString)
                data.Rows.Add("TargetLAC_PC_U", highRange.ToString)
            Case GetDBData.MeasureType.Hb_PC
                data.Rows.Add("TargetHb_PC_L", lowRange.ToString)
                data.Rows.Add("TargetHb_PC_U", highRange.ToString)
            Case GetDBData.MeasureType.HCT_PC
                data.Rows.Add("TargetHCT_PC_L", lowRange.ToString)
                data.Rows.Add("TargetHCT_PC_U", highRange.ToString)
            Case Else
                Return Nothing
        End Select

        Return data
    End Function

    ''' <summary>
    ''' Reads one target range from the meter. Only meters whose project number starts with 4 are
    ''' supported, and 4261 is excluded; the others give NoSupport. The measure type's Gen, AC or PC
    ''' suffix picks NoMark, BeforeMeal or AfterMeal, and the driver is cast to GenBgmMeter to read
    ''' the range. On a pass, the ByRef values receive the range; otherwise they keep what the
    ''' caller passed in.
    ''' </summary>
    Private Function ReadBGTargetRange(ByVal measureType As GetDBData.MeasureType, ByRef lowValue As Integer, ByRef HighValue As Integer) As PublicFunction.ReadWriteTargetRange
        Dim bSupport As Boolean = True
        If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
            Dim tmpMeterInfo As TeldaLor.PcLink.Meter.Record.MeterInfo = myMeter.GetMeterInfo
            If Not tmpMeterInfo.ProjectNo.StartsWith("4") Then
                bSupport = False
            End If

            If tmpMeterInfo.ProjectNo = "4261" Then
                bSupport = False
            End If
        Else
            Dim tmpMeterInfo As TeldaLor.BLE_PcLink.Meter.Record.MeterInfo = myMeter_BLE.GetMeterInfo
            If Not tmpMeterInfo.ProjectNo.StartsWith("4") Then
                bSupport = False
            End If

            If tmpMeterInfo.ProjectNo = "4261" Then
                bSupport = False
            End If
        End If


        If bSupport = False Then Return PublicFunction.ReadWriteTargetRange.NoSupport

        Dim bp1 As TeldaLor.PcLink.Meter.Record.BloodParameter1
        Dim bp1_BLE As TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1
        Select Case measureType
            Case GetDBData.MeasureType.Glucose_Gen
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark
            Case GetDBData.MeasureType.Ketone_Gen
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark
            Case GetDBData.MeasureType.CHOL_Gen
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark
            Case GetDBData.MeasureType.UA_Gen
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark
            Case GetDBData.MeasureType.Lactate_Gen
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark
            Case GetDBData.MeasureType.Hb_Gen
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark
            Case GetDBData.MeasureType.HCT_Gen
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark

            Case GetDBData.MeasureType.Glucose_AC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal
            Case GetDBData.MeasureType.Ketone_AC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal
            Case GetDBData.MeasureType.CHOL_AC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal
            Case GetDBData.MeasureType.UA_AC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal
            Case GetDBData.MeasureType.Lactate_AC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal
            Case GetDBData.MeasureType.Hb_AC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal
            Case GetDBData.MeasureType.HCT_AC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal

            Case GetDBData.MeasureType.Glucose_PC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
            Case GetDBData.MeasureType.Ketone_PC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
            Case GetDBData.MeasureType.CHOL_PC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
            Case GetDBData.MeasureType.UA_PC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
            Case GetDBData.MeasureType.Lactate_PC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
            Case GetDBData.MeasureType.Hb_PC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
            Case GetDBData.MeasureType.HCT_PC
                bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
            Case Else
                Return PublicFunction.ReadWriteTargetRange.NoSupport
        End Select
        Dim low As Integer = 0
        Dim high As Integer = 0
        Dim bStatus As Boolean = False
        ' An exception whose type name equals NotSupportCommand's gives NoSupport. Any other
        ' exception leaves bStatus False and gives fail, including an invalid cast when the driver
        ' is not a GenBgmMeter.
        Try
            If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                bStatus = DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).ReadBGTargetRange(bp1, low, high)
            Else
                bStatus = DirectCast(myMeter_BLE, TeldaLor.BLE_PcLink.Meter.GenBgmMeter).ReadBGTargetRange(bp1_BLE, low, high)
            End If
        Catch ex As Exception
            If ex.GetType.ToString = GetType(NotSupportCommand).ToString Then
                Return PublicFunction.ReadWriteTargetRange.NoSupport
            End If
        End Try


        If bStatus Then
            lowValue = low
            HighValue = high
        End If

        If bStatus Then
            Return PublicFunction.ReadWriteTargetRange.pass
        Else
            Return PublicFunction.ReadWriteTargetRange.fail
        End If


    End Function

    ''' <summary>
    ''' Writes target ranges from DT to the meter. Returns 1 when every write succeeded, 0 when any
    ''' write failed or no row was written, and 2 when the meter cannot take them. A failed connect
    ''' shows the communication error and also returns 2, as does a project number not starting with
    ''' 4. Unlike ReadBGTargetRange, 4261 is not excluded. The link is closed on each return path.
    ''' </summary>
    Friend Function setTarget(ByVal DT As DataTable) As Integer
        Try


            Dim port As String = ""
            ' Reconnects with the saved port and model code before anything is written.
            Dim bSuccessful As Boolean = ConnectMeter(sMeterMAC_ComPort, MeterID, port)
            If Not bSuccessful Then
                MessageBox.Show(MainForm.rm.GetString("Msg_ComError"), MainForm.APP_Title)
            ElseIf connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                Dim tmpMeterInfo = myMeter.GetMeterInfo
                If Not tmpMeterInfo.ProjectNo.StartsWith("4") Then
                    bSuccessful = False
                End If
            Else
                Dim tmpMeterInfo = myMeter_BLE.GetMeterInfo
                If Not tmpMeterInfo.ProjectNo.StartsWith("4") Then
                    bSuccessful = False
                End If
            End If

            If Not bSuccessful Then
                disConnect()
                Return 2
            End If

            If bSuccessful Then
                Dim writeResults As New List(Of Boolean)
                ' Each row needs BG_Type, Lower_Value and Upper_Value. Values are floored, so 5.9
                ' becomes 5 and -0.5 becomes -1. A row whose type is not a Gen, AC or PC measure
                ' is skipped and does not count as a write.
                For i As Integer = 0 To DT.Rows.Count - 1
                    Dim dr As DataRow = DT.Rows(i)
                    Dim bp1 As TeldaLor.PcLink.Meter.Record.BloodParameter1
                    Dim bp1_BLE As TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1
                    Dim BG_Type As Integer = Convert.ToInt32(dr("BG_Type").ToString)
                    Dim low As Integer = Convert.ToInt32(Math.Floor(Convert.ToDouble(dr("Lower_Value").ToString)))
                    Dim high As Integer = Convert.ToInt32(Math.Floor(Convert.ToDouble(dr("Upper_Value").ToString)))
                    Select Case BG_Type
                        Case GetDBData.MeasureType.Glucose_Gen, GetDBData.MeasureType.Ketone_Gen, GetDBData.MeasureType.CHOL_Gen, GetDBData.MeasureType.UA_Gen,
                             GetDBData.MeasureType.Lactate_Gen, GetDBData.MeasureType.Hb_Gen, GetDBData.MeasureType.HCT_Gen
                            bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.NoMark
                            bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.NoMark
                        Case GetDBData.MeasureType.Glucose_AC, GetDBData.MeasureType.Ketone_AC, GetDBData.MeasureType.CHOL_AC, GetDBData.MeasureType.UA_AC,
                             GetDBData.MeasureType.Lactate_AC, GetDBData.MeasureType.Hb_AC, GetDBData.MeasureType.HCT_AC
                            bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.BeforeMeal
                            bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.BeforeMeal
                        Case GetDBData.MeasureType.Glucose_PC, GetDBData.MeasureType.Ketone_PC, GetDBData.MeasureType.CHOL_PC, GetDBData.MeasureType.UA_PC,
                             GetDBData.MeasureType.Lactate_PC, GetDBData.MeasureType.Hb_PC, GetDBData.MeasureType.HCT_PC
                            bp1 = TeldaLor.PcLink.Meter.Record.BloodParameter1.AfterMeal
                            bp1_BLE = TeldaLor.BLE_PcLink.Meter.Record.BloodParameter1.AfterMeal
                        Case Else
                            Continue For
                    End Select

                    ' Every listed row is written even after a failure, and the results are
                    ' combined after the loop.
                    If connectWay = Connectby.cable OrElse connectWay = Connectby.V2_3 Then
                        writeResults.Add(DirectCast(myMeter, TeldaLor.PcLink.Meter.GenBgmMeter).WriteBGTargetRange(bp1, low, high))
                    Else
                        writeResults.Add(DirectCast(myMeter_BLE, TeldaLor.BLE_PcLink.Meter.GenBgmMeter).WriteBGTargetRange(bp1_BLE, low, high))
                    End If

                Next

                ' AND over all the write results, so one False makes the whole call return 0.
                For j = 0 To writeResults.Count - 1
                    bSuccessful = bSuccessful AndAlso writeResults(j)
                Next
                ' A table with no writable rows counts as failure.
                If writeResults.Count = 0 Then
                    bSuccessful = False
                End If
            End If
            disConnect()
            If bSuccessful Then
                Return 1
            Else
                Return 0
            End If

        Catch ex As Exception
            disConnect()
            ' Here the type name only has to contain NotSupportCommand, while ReadBGTargetRange
            ' needs an exact match. Other exceptions return 0.
            If ex.GetType().ToString.Contains("NotSupportCommand") Then
                Return 2
            Else
                Return 0
            End If
            
        End Try
    End Function

End Class
