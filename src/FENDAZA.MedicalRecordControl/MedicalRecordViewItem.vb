''' <summary>
''' Base for the items placed in a medical record view. It stores an item's index, row, type, focus
''' and bounds in content coordinates, and keeps the owning view so Top and Bottom can subtract its
''' scroll offset. SetValue does nothing here, and Clone makes a shallow member copy. Derived items
''' may override both.
''' </summary>
Public Class MedicalRecordViewItem
    Implements ICloneable
    Implements IOffsetControllable

    Private mIndex As Integer
    Private mBounds As Rectangle
    Private mPadding As Padding
    Private mMargin As Padding
    Private mItemType As MedicalRecordViewItemType
    Private mFocused As Boolean
    Private mMedicalRecordView As MedicalRecordView

    Private mRowIndex As Integer


    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
        End Set
    End Property

    Public Property Bounds() As Rectangle
        Get
            Return mBounds
        End Get
        Set(ByVal value As Rectangle)
            mBounds = value
        End Set
    End Property

    Public Property ItemType As MedicalRecordViewItemType
        Get
            Return mItemType
        End Get
        Set(ByVal value As MedicalRecordViewItemType)
            mItemType = value
        End Set
    End Property

    Public Property Focused As Boolean
        Get
            Return mFocused
        End Get
        Set(ByVal value As Boolean)
            mFocused = value
        End Set
    End Property

    Public ReadOnly Property MedicalRecordView As MedicalRecordView
        Get
            Return mMedicalRecordView
        End Get
    End Property

    Public Overridable ReadOnly Property IsEmpty() As Object
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Converts from content to visible coordinates. For example, Bounds.Top 500 with a ViewOffset
    ''' of 120 gives 380. Bottom works the same way.
    ''' </summary>
    Public ReadOnly Property Top As Integer Implements IOffsetControllable.Top
        Get
            Return Me.Bounds.Top + mMedicalRecordView.ViewOffset * -1
        End Get
    End Property
    Public ReadOnly Property Bottom As Integer Implements IOffsetControllable.Bottom
        Get
            Return Me.Bounds.Bottom + mMedicalRecordView.ViewOffset * -1
        End Get
    End Property

    Public Property RowIndex As Integer
        Get
            Return mRowIndex
        End Get
        Set(ByVal value As Integer)
            mRowIndex = value
        End Set
    End Property

    Public Overridable Sub SetValue(ByVal value As Object)

    End Sub

    ''' <summary>
    ''' The owner is needed later, because Top and Bottom read its ViewOffset.
    ''' </summary>
    Public Sub New(ByVal owner As MedicalRecordView)
        mMedicalRecordView = owner
    End Sub

    ''' <summary>
    ''' Fields are copied as they are, so the copy shares the owner view and any object the item
    ''' refers to.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Class
