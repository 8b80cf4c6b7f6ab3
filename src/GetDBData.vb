''' <summary>
''' The measures and their target-range variants. A variant's value is its BG_Type code: 15 + 3k
''' no mark, 16 + 3k before meal and 17 + 3k after meal, where k is the measure, Glucose 0 to HCT 6.
''' </summary>
Public Class GetDBData

    Public Enum MeasureType
        Glucose
        Ketone
        CHOL
        UA
        Lactate
        Hb
        HCT
        Glucose_Gen = 15
        Glucose_AC
        Glucose_PC
        Ketone_Gen
        Ketone_AC
        Ketone_PC
        CHOL_Gen
        CHOL_AC
        CHOL_PC
        UA_Gen
        UA_AC
        UA_PC
        Lactate_Gen
        Lactate_AC
        Lactate_PC
        Hb_Gen
        Hb_AC
        Hb_PC
        HCT_Gen
        HCT_AC
        HCT_PC
    End Enum

    Public Structure Meter_Measure
        Public Name As String
        Public measureType As MeasureType
    End Structure

End Class
