Partial Public Class PCLinkLib_Connect

    ''' <summary>
    ''' Connects through connectBLE, then opens the BLE meter object for mtype on that link.
    ''' </summary>
    Private Function ConnectByBLE(ByVal mtype As TeldaLor.BLE_PcLink.Meter.MeterType, ByVal sMAC As String) As Boolean
        If Not connectBLE(sMAC) Then Return False
        myMeter_BLE = New TeldaLor.BLE_PcLink.Meter.GenBgmMeter(myConn_BLE, mtype)
        Return myMeter_BLE.Connect()
    End Function

End Class
