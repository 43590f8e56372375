''' <summary>
''' Five remark parts, kept by SoapPartList in slots 0–4 in this order.
''' </summary>
Public Enum MedicalRecordViewSoapPart As Integer
    Free = 1
    Subject = 2
    [Object] = 3
    Assessment = 4
    Plan = 5
End Enum
