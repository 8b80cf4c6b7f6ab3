' Stand-in for the meter maker's BLE PC-link library TeldaLor.BLE_PcLink (BLE link, meter classes,
' record types). A device library: it finds and talks to the simulated meter of SimulatedMeter when
' that meter is attached over BLE.
Namespace TeldaLor.BLE_PcLink.Connection

    Public MustInherit Class AbstractConnection
        Friend MustOverride Function Answers() As Boolean

        Public Sub DisconnectMeter()
        End Sub
    End Class

    Public Class BLEConnection
        Inherits AbstractConnection
        Private connectedMAC As String = ""

        Public Class BLE_devices
            Public Property deviceName As String
            Public Property MAC As String
        End Class

        ''' <summary>
        ''' The BLE meters in reach: the simulated meter when it is attached over BLE.
        ''' </summary>
        Public Function Find_BLE_Devices() As List(Of BLE_devices)
            Dim found As New List(Of BLE_devices)
            Dim state As XElement = SimulatedMeter.Load()
            If state IsNot Nothing AndAlso state.Element("Link").Value = "BLE" Then
                found.Add(New BLE_devices With {.deviceName = state.Element("DeviceName").Value, .MAC = state.Element("Port").Value})
            End If
            Return found
        End Function

        Public Function ConnectMeter(mac As String) As Boolean
            connectedMAC = mac
            Return Answers()
        End Function

        Friend Overrides Function Answers() As Boolean
            Return SimulatedMeter.Answers("BLE", connectedMAC, Nothing)
        End Function
    End Class

End Namespace

Namespace TeldaLor.BLE_PcLink.Meter

    Public Enum MeterType
        BG
        BP
        UA
        BPM
    End Enum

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
            Return conn.Answers()
        End Function

        Public Sub Disconnect()
        End Sub

        Public Function GetMeterInfo() As Record.MeterInfo
            Dim s As XElement = State()
            Return New Record.MeterInfo With {.ProjectNo = s.Element("ProjectNo").Value, .SubModel = s.Element("SubModel").Value}
        End Function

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
            Return SimulatedMeter.Record(State(), index, user, "TeldaLor.BLE_PcLink.Meter.Record")
        End Function
    End Class

    Public Class GenBgmMeter
        Inherits AbstractMeter

        Public Sub New(conn As Connection.AbstractConnection, type As MeterType)
            MyBase.New(conn)
        End Sub

        Public Function ReadBGTargetRange(slot As Record.BloodParameter1, ByRef low As Integer, ByRef high As Integer) As Boolean
            Return SimulatedMeter.ReadTarget(State(), slot.ToString, low, high)
        End Function

        Public Function WriteBGTargetRange(slot As Record.BloodParameter1, low As Integer, high As Integer) As Boolean
            Return SimulatedMeter.WriteTarget(State(), slot.ToString, low, high)
        End Function
    End Class

End Namespace

Namespace TeldaLor.BLE_PcLink.Meter.Record

    ' The records and meter information carry the same fields as those of TeldaLor.PcLink.

    Public Class MeterInfo
        Inherits TeldaLor.PcLink.Meter.Record.MeterInfo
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

    Public Interface AbstractRecord
    End Interface

    Public Class BloodGlucose
        Inherits TeldaLor.PcLink.Meter.Record.BloodGlucose
        Implements AbstractRecord
    End Class

    Public Class BloodGlucose2in1
        Inherits TeldaLor.PcLink.Meter.Record.BloodGlucose2in1
        Implements AbstractRecord
    End Class

    Public Class BloodPressure
        Inherits TeldaLor.PcLink.Meter.Record.BloodPressure
        Implements AbstractRecord
    End Class

    Public Class Temperature
        Inherits TeldaLor.PcLink.Meter.Record.Temperature
        Implements AbstractRecord
    End Class

End Namespace
