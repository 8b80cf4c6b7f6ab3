''' <summary>
''' Step 3 of the target tab: a grid of the MPShow measures, three variants each, with the target
''' ranges of the profile.
''' </summary>
Public Class UC_TargetSetting
    Inherits UC_StepPanel

    Friend WithEvents dgv_Target As DataGridView
    Private dt_Target As DataTable

    Public Sub New()
        MyBase.New("Write")
        dgv_Target = New DataGridView With {.Location = New Point(20, 100), .Size = New Size(520, 320), .AllowUserToAddRows = False, .AllowUserToDeleteRows = False}
        Controls.Add(dgv_Target)
    End Sub

    ''' <summary>
    ''' Reads the meter's current ranges into the profile, then shows them.
    ''' </summary>
    Public Overrides Sub reLoadUI()
        MyBase.reLoadUI()
        MainForm.PCL_Connect.ReadBGTarget()
        DataGridViewInit(True)
    End Sub

    ''' <summary>
    ''' Name/Value rows keyed as the profile keeps a variant's range: UserNo, then low and high.
    ''' </summary>
    Private Function getProfileKeys(ByVal type As GetDBData.MeasureType) As DataTable
        Return MainForm.PCL_Connect.getUserProfileParameters_TargetRange(type, 0, 0)
    End Function

    Public Sub DataGridViewInit(ByVal b As Boolean)
        dt_Target = New DataTable
        dt_Target.Columns.Add("BG_Type", GetType(Integer))
        dt_Target.Columns.Add("Name", GetType(String))
        dt_Target.Columns.Add("Lower_Value", GetType(String))
        dt_Target.Columns.Add("Upper_Value", GetType(String))

        ' MPShow bit i, from the lowest, shows measure i.
        Dim bitMPShow As String = Convert.ToString(Convert.ToInt32(PublicFunction.getSoftwareSetting("MPShow")), 2)
        For i As Integer = 0 To bitMPShow.Length - 1
            If bitMPShow.Substring(bitMPShow.Length - 1 - i, 1) = "1" Then
                Dim meterMeasure As GetDBData.Meter_Measure = PublicFunction.DB2LocalResource("MPShow", i)
                For j As Integer = 0 To 2
                    Dim m As GetDBData.Meter_Measure = PublicFunction.DB2LocalResource_Variant(meterMeasure.measureType, j, b)
                    If Not String.IsNullOrEmpty(m.Name) Then
                        Dim keys As DataTable = getProfileKeys(m.measureType)
                        dt_Target.Rows.Add(m.measureType, m.Name, PublicFunction.dr_Now_UserProfile(keys.Rows(1)("Name").ToString).ToString, PublicFunction.dr_Now_UserProfile(keys.Rows(2)("Name").ToString).ToString)
                    End If
                Next
            End If
        Next

        dgv_Target.DataSource = dt_Target
    End Sub

    ''' <summary>
    ''' The grid makes its columns again when it is shown, so they are set up after each binding.
    ''' </summary>
    Private Sub dgv_Target_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles dgv_Target.DataBindingComplete
        dgv_Target.Columns("BG_Type").Visible = False
        dgv_Target.Columns("Name").ReadOnly = True
    End Sub

    ''' <summary>
    ''' The grid's ranges: dt_Meter (BG_Type, Lower_Value, Upper_Value) for the meter and dt_Profile
    ''' (Name/Value) for the profile.
    ''' </summary>
    Public Sub getBGTarget(ByRef dt_Profile As DataTable, ByRef dt_Meter As DataTable)
        dt_Meter = New DataTable
        dt_Meter.Columns.Add("BG_Type", GetType(String))
        dt_Meter.Columns.Add("Lower_Value", GetType(String))
        dt_Meter.Columns.Add("Upper_Value", GetType(String))
        dt_Profile = Nothing
        For Each row As DataRow In dt_Target.Rows
            dt_Meter.Rows.Add(row("BG_Type").ToString, row("Lower_Value").ToString, row("Upper_Value").ToString)
            Dim keys As DataTable = getProfileKeys(row("BG_Type"))
            keys.Rows(1)("Value") = row("Lower_Value").ToString
            keys.Rows(2)("Value") = row("Upper_Value").ToString
            If dt_Profile Is Nothing Then
                dt_Profile = keys
            Else
                dt_Profile.ImportRow(keys.Rows(1))
                dt_Profile.ImportRow(keys.Rows(2))
            End If
        Next
    End Sub

End Class
