' Stand-in for the meter maker's PC-link library TeldaLor.PcLink (USB HID and serial links, meter
' classes, record types). A device library: its links and meters work on the simulated meter of
' SimulatedMeter, and a link answers only where that meter is attached and at its rate.
Namespace TeldaLor.PcLink.Connection

    Public Enum BaudRateType
        None = 0
        BaudRate9600
        BaudRate19200
        BaudRate38400
        BaudRate57600
        BaudRate115200
    End Enum

    Public MustInherit Class AbstractConnection
        Friend MustOverride Function Answers() As Boolean

        Public Function ConnectMeter() As Boolean
            Return Answers()
        End Function

        Public Sub DisconnectMeter()
        End Sub

        ''' <summary>
        ''' Sends a command frame; throws when the meter does not answer.
        ''' </summary>
        Public Sub SendAndReceive(buf As Byte(), length As Integer)
            If Not Answers() Then Throw New IO.IOException("The meter does not answer.")
        End Sub
    End Class

    Public Class SiliconLabHIDConnection
        Inherits AbstractConnection
        Private ReadOnly rate As BaudRateType

        Public Sub New(vid As UShort, pid As UShort, rate As BaudRateType)
            Me.rate = rate
        End Sub

        Friend Overrides Function Answers() As Boolean
            Return SimulatedMeter.Answers("USB", Nothing, rate.ToString)
        End Function
    End Class

    Public Class ST_HIDConnection
        Inherits AbstractConnection

        Public Sub New(vid As UShort, pid As UShort)
        End Sub

        Friend Overrides Function Answers() As Boolean
            Return SimulatedMeter.Answers("USB", Nothing, Nothing)
        End Function
    End Class

    Public Class RS232Connection
        Inherits AbstractConnection
        Private ReadOnly port As String
        Private ReadOnly rate As BaudRateType

        Public Sub New(port As String, rate As BaudRateType)
            Me.port = port
            Me.rate = rate
        End Sub

        Friend Overridable ReadOnly Property Link As String
            Get
                Return "COM"
            End Get
        End Property

        Friend Overrides Function Answers() As Boolean
            Return SimulatedMeter.Answers(Link, port, rate.ToString)
        End Function
    End Class

    ''' <summary>
    ''' A Bluetooth serial port.
    ''' </summary>
    Public Class RS232Connection_forBT
        Inherits RS232Connection

        Public Sub New(port As String, rate As BaudRateType)
            MyBase.New(port, rate)
        End Sub

        Friend Overrides ReadOnly Property Link As String
            Get
                Return "BTCOM"
            End Get
        End Property
    End Class

    Public NotInheritable Class ConnectionManager
        Private Sub New()
        End Sub

        Public Shared Function CreateSiliconLabHIDConnection(vid As UShort, pid As UShort, rate As BaudRateType) As SiliconLabHIDConnection
            Return New SiliconLabHIDConnection(vid, pid, rate)
        End Function

        Public Shared Function CreateRS232Connection(port As String, rate As BaudRateType) As RS232Connection
            Return New RS232Connection(port, rate)
        End Function

        Public Shared Function CreateBTRS232Connection(port As String, rate As BaudRateType) As RS232Connection_forBT
            Return New RS232Connection_forBT(port, rate)
        End Function
    End Class

End Namespace

Namespace TeldaLor.PcLink.Exceptions

    Public Class NotSupportCommand
        Inherits Exception
    End Class

End Namespace

Namespace TeldaLor.PcLink.Meter

    Public MustInherit Class AbstractMeter
        Private ReadOnly conn As Connection.AbstractConnection

        Protected Sub New(conn As Connection.AbstractConnection)
            Me.conn = conn
        End Sub

        ''' <summary>
        ''' The meter's state; throws when the meter does not answer on this link.
        ''' </summary>
        Friend Function State() As XElement
            If Not conn.Answers() Then Throw New IO.IOException("The meter does not answer.")
            Return SimulatedMeter.Load()
        End Function

        Public Function Connect() As Boolean
            State()
            Return True
        End Function

        Public Sub Disconnect()
        End Sub

        Public Function GetMeterInfo() As Record.MeterInfo
            Dim s As XElement = State()
            Return New Record.MeterInfo With {.ProjectNo = s.Element("ProjectNo").Value, .SubModel = s.Element("SubModel").Value}
        End Function

        Public Sub GetMemoryData(first As Integer, count As Integer)
            State()
        End Sub

        Public Sub ClearAllRecords(user As Record.MeterUserNo)
            SimulatedMeter.ClearRecords(State(), user)
        End Sub

        Public Sub SetDateTime(value As DateTime)
            SimulatedMeter.SetClock(State(), value)
        End Sub

        Public Function GetRecordAmount(user As Record.MeterUserNo) As Integer
            Return SimulatedMeter.RecordAmount(State(), user)
        End Function

        Public Function GetRecord(index As Integer, user As Record.MeterUserNo) As Record.AbstractRecord
            Return SimulatedMeter.Record(State(), index, user, "TeldaLor.PcLink.Meter.Record")
        End Function
    End Class

    Public Class GenBgmMeter
        Inherits AbstractMeter

        Public Property SpecGlucoseLow As Integer
        Public Property SpecGlucoseHigh As Integer
        Public Property SpecKetoneLow As Integer
        Public Property SpecKetoneHigh As Integer
        Public Property SpecCHOLLow As Integer
        Public Property SpecCHOLHigh As Integer
        Public Property SpecUALow As Integer
        Public Property SpecUAHigh As Integer
        Public Property SpecLACLow As Integer
        Public Property SpecLACHigh As Integer
        Public Property SpecHbLow As Integer
        Public Property SpecHbHigh As Integer
        Public Property SpecHCTLow As Integer
        Public Property SpecHCTHigh As Integer

        Public Sub New(conn As Connection.AbstractConnection)
            MyBase.New(conn)
        End Sub

        Public Sub New(conn As Connection.AbstractConnection, delay As Integer, interval As Integer, timeout As Integer, retry As Integer)
            MyBase.New(conn)
        End Sub

        Public Function ReadBGTargetRange(slot As Record.BloodParameter1, ByRef low As Integer, ByRef high As Integer) As Boolean
            Return SimulatedMeter.ReadTarget(State(), slot.ToString, low, high)
        End Function

        Public Function WriteBGTargetRange(slot As Record.BloodParameter1, low As Integer, high As Integer) As Boolean
            Return SimulatedMeter.WriteTarget(State(), slot.ToString, low, high)
        End Function
    End Class

    Public Class GenBpmMeter
        Inherits AbstractMeter

        Public Sub New(conn As Connection.AbstractConnection)
            MyBase.New(conn)
        End Sub
    End Class

    Public Class Td4243
        Inherits AbstractMeter

        Public Sub New(conn As Connection.AbstractConnection, delay As Integer, interval As Integer, timeout As Integer, retry As Integer)
            MyBase.New(conn)
        End Sub
    End Class

    Public Class Td4227
        Inherits AbstractMeter

        Public Sub New(conn As Connection.AbstractConnection, delay As Integer, interval As Integer, timeout As Integer, retry As Integer)
            MyBase.New(conn)
        End Sub
    End Class

    Public Class Td4222
        Inherits AbstractMeter

        Public Sub New(conn As Connection.AbstractConnection, delay As Integer, interval As Integer, timeout As Integer, retry As Integer)
            MyBase.New(conn)
        End Sub
    End Class

    Public Class Td3018_527
        Inherits AbstractMeter

        Public Sub New(conn As Connection.AbstractConnection, delay As Integer, interval As Integer, timeout As Integer, retry As Integer)
            MyBase.New(conn)
        End Sub
    End Class

    Public NotInheritable Class MeterManager
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The meter class that fits the attached meter; throws when nothing answers.
        ''' </summary>
        Public Shared Function GetConnectedMeter(conn As Connection.AbstractConnection) As AbstractMeter
            If Not conn.Answers() Then Throw New IO.IOException("No meter answers.")
            If SimulatedMeter.Load().Element("Kind").Value = "BP" Then Return New GenBpmMeter(conn)
            Return New GenBgmMeter(conn)
        End Function
    End Class

End Namespace

Namespace TeldaLor.PcLink.Meter.Record

    Public Class Td3213
        Inherits AbstractMeter

        Public Sub New(conn As Connection.AbstractConnection, delay As Integer, interval As Integer, timeout As Integer, retry As Integer)
            MyBase.New(conn)
        End Sub
    End Class

    Public Class MeterInfo
        Public Property ProjectNo As String
        Public Property SubModel As String
    End Class

    Public Enum MeterUserNo
        User1 = 1
        User2 = 2
    End Enum

    Public Enum BloodParameter1
        NoMark
        BeforeMeal
        AfterMeal
    End Enum

    Public MustInherit Class AbstractRecord
        Public Property MeasureDateTime As DateTime
    End Class

    Public Class BloodGlucose
        Inherits AbstractRecord
        Public Property Value As Integer
        Public Property BloodPara1 As BloodParameter1
        Public Property BloodPara2 As Integer
        Public Property MeasuredStatus As Integer
    End Class

    Public Class BloodGlucose2in1
        Inherits AbstractRecord
        Public Property Glucose As Integer
        Public Property BloodPara1 As BloodParameter1
        Public Property BloodPara2 As Integer
        Public Property MeasuredStatus As Integer
    End Class

    Public Class BloodPressure
        Inherits AbstractRecord
        Public Property Systolic As Integer
        Public Property Diastolic As Integer
        Public Property Pulse As Integer
    End Class

    Public Class Temperature
        Inherits AbstractRecord
        Public Property ObjectType As Integer
        Public Property ObjectTemperature As Double
        Public Property AmbientTemperature As Double
    End Class

End Namespace
