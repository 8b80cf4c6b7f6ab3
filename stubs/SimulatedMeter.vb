' Stand-in for the meter makers' PC-link libraries: the one simulated meter that both stand-in
' libraries talk to. Its state is the XML file named by the environment variable TELDALOR_METER;
' with no variable or no file no link answers. Every change is written back to that file.
Friend NotInheritable Class SimulatedMeter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The meter's state, or Nothing when no meter is attached.
    ''' </summary>
    Friend Shared Function Load() As XElement
        Dim path As String = Environment.GetEnvironmentVariable("TELDALOR_METER")
        If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then Return Nothing
        Return XElement.Load(path)
    End Function

    Private Shared Sub Save(state As XElement)
        state.Save(Environment.GetEnvironmentVariable("TELDALOR_METER"))
    End Sub

    ''' <summary>
    ''' Whether the meter is attached on this link (USB, COM, BTCOM or BLE), at this port or MAC and
    ''' at this rate. Nothing skips the port or rate check.
    ''' </summary>
    Friend Shared Function Answers(link As String, port As String, rate As String) As Boolean
        Dim state As XElement = Load()
        If state Is Nothing OrElse state.Element("Link").Value <> link Then Return False
        If port IsNot Nothing AndAlso Not port.Equals(state.Element("Port").Value, StringComparison.OrdinalIgnoreCase) Then Return False
        If rate IsNot Nothing AndAlso rate <> "BaudRate" & state.Element("BaudRate").Value Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The records of one user, newest first as the file lists them. User 0 is every record.
    ''' </summary>
    Private Shared Function Records(state As XElement, user As Integer) As List(Of XElement)
        Return state.Element("Records").Elements("Record").Where(Function(r) user = 0 OrElse CInt(r.@User) = user).ToList
    End Function

    Friend Shared Function RecordAmount(state As XElement, user As Integer) As Integer
        Return Records(state, user).Count
    End Function

    ''' <summary>
    ''' Record index of a user (0 is the newest) as the record type of that name in namespace ns,
    ''' its attributes set as properties. Nothing when there is no such record.
    ''' </summary>
    Friend Shared Function Record(state As XElement, index As Integer, user As Integer, ns As String) As Object
        Dim list As List(Of XElement) = Records(state, user)
        If index < 0 OrElse index >= list.Count Then Return Nothing
        Dim rec As Object = Activator.CreateInstance(Type.GetType(ns & "." & list(index).@Type))
        For Each a As XAttribute In list(index).Attributes
            If a.Name.LocalName <> "Type" AndAlso a.Name.LocalName <> "User" Then
                CallByName(rec, a.Name.LocalName, CallType.Let, a.Value)
            End If
        Next
        Return rec
    End Function

    Friend Shared Sub ClearRecords(state As XElement, user As Integer)
        For Each r As XElement In Records(state, user)
            r.Remove()
        Next
        Save(state)
    End Sub

    Friend Shared Sub SetClock(state As XElement, value As DateTime)
        state.SetElementValue("Clock", value.ToString("s"))
        Save(state)
    End Sub

    ''' <summary>
    ''' Target commands on a meter without them throw NotSupportCommand.
    ''' </summary>
    Private Shared Function Targets(state As XElement) As XElement
        If state.Element("TargetCommands").Value <> "true" Then Throw New TeldaLor.PcLink.Exceptions.NotSupportCommand
        Return state.Element("Targets")
    End Function

    Friend Shared Function ReadTarget(state As XElement, slot As String, ByRef low As Integer, ByRef high As Integer) As Boolean
        Dim t As XElement = Targets(state).Elements("Target").FirstOrDefault(Function(x) x.@Slot = slot)
        If t Is Nothing Then Return False
        low = CInt(t.@Low)
        high = CInt(t.@High)
        Return True
    End Function

    Friend Shared Function WriteTarget(state As XElement, slot As String, low As Integer, high As Integer) As Boolean
        Dim list As XElement = Targets(state)
        Dim t As XElement = list.Elements("Target").FirstOrDefault(Function(x) x.@Slot = slot)
        If t Is Nothing Then
            t = New XElement("Target", New XAttribute("Slot", slot))
            list.Add(t)
        End If
        t.SetAttributeValue("Low", low)
        t.SetAttributeValue("High", high)
        Save(state)
        Return True
    End Function

End Class
