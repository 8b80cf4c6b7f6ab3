''' <summary>
''' Step 3 of the clear tab: clears the meter's records.
''' </summary>
Public Class UC_ClearMeterRecord
    Inherits UC_StepPanel

    Public Sub New()
        MyBase.New("MeterSet_ClearData")
    End Sub

    Public Sub setMessage(ByVal sText As String, ByVal bOK As Boolean)
        setMSG(sText, bOK)
    End Sub

End Class
