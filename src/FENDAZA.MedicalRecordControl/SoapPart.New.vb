Partial Public Class SoapPart

    ''' <summary>
    ''' Index is the part's position in SoapPartList, one below the enum value: Free (1) is 0.
    ''' </summary>
    Public Sub New(ByVal sectionType As MedicalRecordViewSoapPart, ByVal owner As MedicalRecordView)
        mSectionType = sectionType
        mMedicalRecordView = owner
        mIndex = sectionType - 1
        mElements = New ElementList(owner)
    End Sub

End Class
