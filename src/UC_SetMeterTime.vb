''' <summary>
''' Step 3 of the time tab: the date and time that become the meter's clock.
''' </summary>
Public Class UC_SetMeterTime
    Inherits UC_StepPanel

    Friend dtp_Time As DateTimePicker

    Public Sub New()
        MyBase.New("MeterSet_SetTime")
        dtp_Time = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy/MM/dd HH:mm", .Location = New Point(20, 100), .Width = 200}
        Controls.Add(dtp_Time)
    End Sub

    ''' <summary>
    ''' Starts from the PC's clock.
    ''' </summary>
    Public Sub reload()
        dtp_Time.Value = DateTime.Now
    End Sub

    Public Function getTime() As DateTime
        Return dtp_Time.Value
    End Function

End Class
