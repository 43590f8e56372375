''' <summary>
''' Content kind of an item: rich text (RTF) or image.
''' </summary>
Public Enum MedicalRecordViewItemType As Integer
    Rtf = 1
    Image = 2
End Enum
