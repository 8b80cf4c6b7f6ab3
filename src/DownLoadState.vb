''' <summary>
''' Download progress: Label1 says what is read and ProgressBar1 advances one record at a time.
''' </summary>
Public Class DownLoadState
    Inherits Form

    Friend Label1 As Label
    Friend ProgressBar1 As ProgressBar

    Public Sub New()
        Text = MainForm.APP_Title
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 80)
        Label1 = New Label With {.AutoSize = True, .Location = New Point(12, 12)}
        ProgressBar1 = New ProgressBar With {.Location = New Point(12, 40), .Size = New Size(336, 23), .Step = 1}
        Controls.Add(Label1)
        Controls.Add(ProgressBar1)
    End Sub

    Public Sub setContent(ByVal sText As String)
        Label1.Text = sText
        ProgressBar1.PerformStep()
        Refresh()
    End Sub

End Class
