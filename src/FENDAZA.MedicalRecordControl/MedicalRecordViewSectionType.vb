''' <summary>
''' Section kinds; RemarkSection passes Remark to its base constructor.
''' </summary>
Public Enum MedicalRecordViewSectionType As Integer
    Remark = 1
    Prescription = 2
End Enum
