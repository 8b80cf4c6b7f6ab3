''' <summary>
''' Wizard step 3 of a meter settings tab: the action button raises rtEvent_Button(True), Back raises
''' False, and a label shows the result.
''' </summary>
Public Class UC_StepPanel
    Inherits UserControl

    Friend Event rtEvent_Button(ByVal bAdd As Boolean)
    Friend WithEvents btn_Action As Button
    Friend WithEvents btn_Back As Button
    Friend lb_Message As Label

    Public Sub New(ByVal sActionKey As String)
        btn_Back = New Button With {.Text = MainForm.rm.GetString("Back"), .AutoSize = True, .Location = New Point(20, 20)}
        ' The caption is the resource key each step passes in, such as "Write" for
        ' UC_TargetSetting or "MeterSet_ClearData" for UC_ClearMeterRecord.
        btn_Action = New Button With {.Text = MainForm.rm.GetString(sActionKey), .AutoSize = True, .Location = New Point(140, 20)}
        lb_Message = New Label With {.AutoSize = True, .Location = New Point(20, 60)}
        Controls.AddRange({btn_Back, btn_Action, lb_Message})
    End Sub

    ''' <summary>
    ''' Clears the previous result; UC_TargetSetting's override calls this first and then reads the
    ''' meter.
    ''' </summary>
    Public Overridable Sub reLoadUI()
        lb_Message.Text = String.Empty
    End Sub

    ''' <summary>
    ''' Green marks success and red marks failure; UC_ClearMeterRecord.setMessage reports its result
    ''' through here.
    ''' </summary>
    Public Sub setMSG(ByVal sText As String, ByVal bOK As Boolean)
        lb_Message.Text = sText
        lb_Message.ForeColor = If(bOK, Color.DarkGreen, Color.Red)
    End Sub

    Private Sub btn_Action_Click(sender As Object, e As EventArgs) Handles btn_Action.Click
        RaiseEvent rtEvent_Button(True)
    End Sub

    Private Sub btn_Back_Click(sender As Object, e As EventArgs) Handles btn_Back.Click
        RaiseEvent rtEvent_Button(False)
    End Sub

End Class
