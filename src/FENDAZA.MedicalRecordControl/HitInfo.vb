''' <summary>
''' Describes a place inside the record's nested structure as a chain of indexes, from page down
''' through section, SOAP part, element, dosage and dosage item, plus the element reached. A level
''' that was not reached is stored as -1. The page, section and SOAP part indexes are fixed once the
''' object is built. The deeper indexes and the element can be filled in later by callers.
''' </summary>
Public Class HitInfo
    Private mPageIndex As Integer
    ''' <summary>
    ''' The setter is private, so only the constructors decide the page.
    ''' </summary>
    Public Property PageIndex() As Integer
        Get
            Return mPageIndex
        End Get
        Private Set(ByVal value As Integer)
            mPageIndex = value
        End Set
    End Property
    Private mSectionIndex As Integer
    Public Property SectionIndex() As Integer
        Get
            Return mSectionIndex
        End Get
        Private Set(ByVal value As Integer)
            mSectionIndex = value
        End Set
    End Property
    Private mSectionType As MedicalRecordViewSectionType
    Public ReadOnly Property SectionType() As MedicalRecordViewSectionType
        Get
            Return mSectionType
        End Get
    End Property

    Private mSoapPartIndex As Integer
    Public Property SoapPartIndex() As Integer
        Get
            Return mSoapPartIndex
        End Get
        Private Set(ByVal value As Integer)
            mSoapPartIndex = value
        End Set
    End Property
    Private mSoapPartType As MedicalRecordViewSoapPart
    Public ReadOnly Property SoapPartType() As MedicalRecordViewSoapPart
        Get
            Return mSoapPartType
        End Get
    End Property
    ''' <summary>
    ''' Unlike the indexes above, this one and the two dosage indexes have public setters, so
    ''' callers can fill in deeper levels after construction.
    ''' </summary>
    Private mSoapElementIndex As Integer
    Public Property SoapElementIndex() As Integer
        Get
            Return mSoapElementIndex
        End Get
        Set(ByVal value As Integer)
            mSoapElementIndex = value
        End Set
    End Property

    Private mDosageIndex As Integer
    Public Property DosageIndex() As Integer
        Get
            Return mDosageIndex
        End Get
        Set(ByVal value As Integer)
            mDosageIndex = value
        End Set
    End Property

    Private mDosageItemIndex As Integer
    Public Property DosageItemIndex() As Integer
        Get
            Return mDosageItemIndex
        End Get
        Set(ByVal value As Integer)
            mDosageItemIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing until a caller assigns it, because no constructor sets it.
    ''' </summary>
    Private mElement As MedicalRecordViewItem
    Public Property Element() As MedicalRecordViewItem
        Get
            Return mElement
        End Get
        Set(ByVal value As MedicalRecordViewItem)
            mElement = value
        End Set
    End Property

    ''' <summary>
    ''' Every level is given explicitly here; the Friend constructors call this one with -1 for each
    ''' level they leave out.
    ''' </summary>
    Private Sub New(ByVal pageIndex As Integer, ByVal sectionIndex As Integer, ByVal soapPartIndex As Integer, ByVal elementIndex As Integer, ByVal dosageIndex As Integer, ByVal dosageItemIndex As Integer)
        mPageIndex = pageIndex
        mSectionIndex = sectionIndex
        mSoapPartIndex = soapPartIndex
        mSoapElementIndex = elementIndex
        mDosageIndex = dosageIndex
        mDosageItemIndex = dosageItemIndex
    End Sub
    ''' <summary>
    ''' Takes the page and section only; for example, New(2, 0) sets SoapPartIndex,
    ''' SoapElementIndex, DosageIndex and DosageItemIndex to -1.
    ''' </summary>
    Friend Sub New(ByVal pageIndex As Integer, ByVal sectionIndex As Integer)
        Me.New(pageIndex, sectionIndex, -1, -1, -1, -1)
    End Sub
    ''' <summary>
    ''' Takes the page only, so the section and every deeper index become -1.
    ''' </summary>
    Friend Sub New(ByVal pageIndex As Integer)
        Me.New(pageIndex, -1)
    End Sub
End Class
