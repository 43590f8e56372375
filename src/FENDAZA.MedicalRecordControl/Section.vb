''' <summary>
''' Base for a record section: it holds the section's kind, its owning view, an index and rectangles
''' for the header, the body and the whole. The rectangles are plain settable values with no layout
''' logic here. Top and Bottom shift Bounds by the owner's ViewOffset, so the owner must be set
''' before they are read. RemarkSection builds on this class and replaces Clone.
''' </summary>
Public Class Section : Implements ICloneable, IOffsetControllable

    Private mOwner As MedicalRecordView
    Private mSectionType As MedicalRecordViewSectionType

    Private mIndex As Integer
    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
        End Set
    End Property

    Public ReadOnly Property SectionType() As MedicalRecordViewSectionType
        Get
            Return mSectionType
        End Get
    End Property

    Private mHeaderBounds As Rectangle
    Public Property HeaderBounds() As Rectangle
        Get
            Return mHeaderBounds
        End Get
        Set(ByVal value As Rectangle)
            mHeaderBounds = value
        End Set
    End Property

    Private mBodyBounds As Rectangle
    Public Property BodyBounds() As Rectangle
        Get
            Return mBodyBounds
        End Get
        Set(ByVal value As Rectangle)
            mBodyBounds = value
        End Set
    End Property

    Private mBounds As Rectangle
    Public Property Bounds() As Rectangle
        Get

            Return mBounds
        End Get

        Set(ByVal value As Rectangle)

            mBounds = value

        End Set
    End Property

    ''' <summary>
    ''' Lets a section be attached to a view after construction. Top and Bottom read this owner, so
    ''' it must not be Nothing when they are used.
    ''' </summary>
    Public Property MedicalRecordView() As MedicalRecordView
        Get
            Return mOwner
        End Get
        Set(ByVal value As MedicalRecordView)
            mOwner = value
        End Set
    End Property

    Public Sub New(ByVal sectionType As MedicalRecordViewSectionType, ByVal owner As MedicalRecordView)
        mSectionType = sectionType
        mOwner = owner
    End Sub

    Public ReadOnly Property Top() As Integer Implements IOffsetControllable.Top
        Get
            ' Example: Bounds.Top 500 with ViewOffset 120 gives 380. An offset larger than Top
            ' gives a negative value.
            Return Bounds.Top + mOwner.ViewOffset * -1
        End Get
    End Property

    Public ReadOnly Property Bottom() As Integer Implements IOffsetControllable.Bottom
        Get
            Return Bounds.Bottom + mOwner.ViewOffset * -1
        End Get
    End Property

    ''' <summary>
    ''' RemarkSection overrides this with its own part-by-part copy; a plain section is copied
    ''' field by field.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies the Rectangle structures by value but shares the owner reference
        ' with the original.
        Return MemberwiseClone()

    End Function


End Class
