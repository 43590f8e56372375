' Holds one medical record page for the owning MedicalRecordView: record metadata such as dates,
' doctor, category, version and creator or updater, its header and body rectangles, and an ordered
' SectionList. The Section default property maps the remark section to list slot 0 and the
' prescription section to slot 1. Remark and Prescription cast those slots to their concrete
' types, so any code that fills the list must keep that order. Top and Bottom shift the stored
' body bounds by the view's current ViewOffset. Clone and Equals copy and compare a chosen subset
' of fields plus the sections.
Imports System
Imports System.ComponentModel

Public Class Page
    Implements ICloneable
    Implements IOffsetControllable


#Region "プロパティ"

    ''' <summary>ビュー上でのページインデックス</summary>
    Public Property Index() As Integer
        Get
            Return Me.mIndex
        End Get
        Set(ByVal value As Integer)
            Me.mIndex = value
        End Set
    End Property
    Private mIndex As Integer

    ''' <summary>ページヘッダー領域</summary>
    Public Property HeaderBounds() As Rectangle
        Get
            Return Me.mHeaderBounds
        End Get
        Set(ByVal value As Rectangle)
            Me.mHeaderBounds = value
        End Set
    End Property
    ''' <summary>
    ''' Owning view, passed to the SectionList and to clones and read by Top and Bottom for the
    ''' scroll offset, so those two need it to be set.
    ''' </summary>
    Private mMedicalRecordView As MedicalRecordView

    Private mHeaderBounds As Rectangle

    ''' <summary>ページ本文領域</summary>
    Public Property Bounds() As Rectangle
        Get
            Return Me.mBounds
        End Get
        Set(ByVal value As Rectangle)
            Me.mBounds = value
        End Set
    End Property
    Private mBounds As Rectangle

    ''' <summary>記録日時</summary>
    Public Property ExaminationDate() As DateTime
        Get
            Return Me.mExaminationDate
        End Get
        Set(ByVal value As DateTime)
            Me.mExaminationDate = value
        End Set
    End Property
    Private mExaminationDate As DateTime

    Public Property DoctorID() As Integer
        Get
            Return Me.mDoctorID
        End Get
        Set(ByVal value As Integer)
            Me.mDoctorID = value
        End Set
    End Property
    Private mDoctorID As Integer

    ''' <summary>記録医</summary>
    Public Property Doctor() As String
        Get
            Return Me.mDoctor
        End Get
        Set(ByVal value As String)
            Me.mDoctor = value
        End Set
    End Property
    Private mDoctor As String

    ''' <summary>記録区分</summary>
    Public Property Category() As String
        Get
            Return Me.mCategory
        End Get
        Set(ByVal value As String)
            Me.mCategory = value
        End Set
    End Property
    Private mCategory As String

    ''' <summary>版</summary>
    Public Property Version() As Integer
        Get
            Return Me.mVersion
        End Get
        Set(ByVal value As Integer)
            Me.mVersion = value
        End Set
    End Property
    Private mVersion As Integer

    ''' <summary>イベントの識別番号</summary>
    Public Property RootID() As Integer
        Get
            Return Me.mRootID
        End Get
        Set(ByVal value As Integer)
            Me.mRootID = value
        End Set
    End Property
    Private mRootID As Integer


    Public Property VisitTime() As DateTime
        Get
            Return Me.mVisitTime
        End Get
        Set(ByVal value As DateTime)
            Me.mVisitTime = value
        End Set
    End Property
    Private mVisitTime As DateTime

    Public Property StartTime() As DateTime
        Get
            Return Me.mStartTime
        End Get
        Set(ByVal value As DateTime)
            Me.mStartTime = value
        End Set
    End Property
    Private mStartTime As DateTime

    Public ReadOnly Property Sections() As SectionList
        Get
            Return Me.mSections
        End Get
    End Property
    Private mSections As SectionList

    Public ReadOnly Default Property Section(ByVal sectionType As MedicalRecordViewSectionType) As Section
        Get
            ' Slots are fixed by position in mSections: Remark is index 0 and Prescription is
            ' index 1. Any other section type throws NotImplementedException, and a list too short
            ' for the requested slot fails on the index.
            If sectionType = MedicalRecordViewSectionType.Remark Then
                Return Me.mSections(0)
            ElseIf sectionType = MedicalRecordViewSectionType.Prescription Then
                Return Me.mSections(1)
            Else
                Throw New NotImplementedException
            End If

        End Get
    End Property

    Public ReadOnly Property Remark() As RemarkSection
        Get
            ' DirectCast throws InvalidCastException if slot 0 holds a section that is not a
            ' RemarkSection.
            Return DirectCast(Me(MedicalRecordViewSectionType.Remark), RemarkSection)
        End Get
    End Property

    Public ReadOnly Property Prescription() As PrescriptionSection
        Get
            ' Likewise throws if slot 1 is not a PrescriptionSection.
            Return DirectCast(Me(MedicalRecordViewSectionType.Prescription), PrescriptionSection)
        End Get
    End Property

    Public Property CreateDate() As DateTime
        Get
            Return Me.mCreateDate
        End Get
        Set(ByVal value As DateTime)
            Me.mCreateDate = value
        End Set
    End Property
    Private mCreateDate As DateTime

    ''' <summary>作成者のユーザID</summary>
    Public Property CreateUserID() As Integer
        Get
            Return Me.mCreateUserID
        End Get
        Set(ByVal value As Integer)
            Me.mCreateUserID = value
        End Set
    End Property
    Private mCreateUserID As Integer

    ''' <summary>作成者の氏名</summary>
    Public Property CreateUserName() As String
        Get
            Return Me.mCreateUserName
        End Get
        Set(ByVal value As String)
            Me.mCreateUserName = value
        End Set
    End Property
    Private mCreateUserName As String


    Public Property UpdateDate() As DateTime
        Get
            Return Me.mUpdateDate
        End Get
        Set(ByVal value As DateTime)
            Me.mUpdateDate = value
        End Set
    End Property
    Private mUpdateDate As DateTime

    ''' <summary>更新者のユーザID</summary>
    Public Property UpdateUserID() As Integer
        Get
            Return Me.mUpdateUserID
        End Get
        Set(ByVal value As Integer)
            Me.mUpdateUserID = value
        End Set
    End Property
    Private mUpdateUserID As Integer

    ''' <summary>更新者の氏名</summary>
    Public Property UpdateUserName() As String
        Get
            Return Me.mUpdateUserName
        End Get
        Set(ByVal value As String)
            Me.mUpdateUserName = value
        End Set
    End Property
    Private mUpdateUserName As String


    ''' <summary>72カルテのデータベースレコードID</summary>
    Public Property Medicalrecord72Id() As Integer
        Get
            Return Me.mMedicalrecord72Id
        End Get
        Set(ByVal value As Integer)
            Me.mMedicalrecord72Id = value
        End Set
    End Property
    Private mMedicalrecord72Id As Integer

    Public Property EndTime() As DateTime
        Get
            Return Me.mEndTime
        End Get
        Set(ByVal value As DateTime)
            Me.mEndTime = value
        End Set
    End Property
    Private mEndTime As DateTime


#End Region

#Region "ReadOnlyプロパティ"

    Public ReadOnly Property Top() As Integer Implements IOffsetControllable.Top
        Get
            ' Subtracting ViewOffset turns stored positions into view positions; e.g. Bounds.Top
            ' 500 with ViewOffset 120 gives 380.
            Return Me.Bounds.Top + ((Me.mMedicalRecordView.ViewOffset) * -1)
        End Get
    End Property

    Public ReadOnly Property Bottom() As Integer Implements IOffsetControllable.Bottom
        Get
            ' Same shift as Top, applied to the bottom edge of the body bounds; HeaderBounds plays
            ' no part.
            Return Me.Bounds.Bottom + ((Me.mMedicalRecordView.ViewOffset) * -1)
        End Get
    End Property

#End Region


#Region "コンストラクタ"
    Public Sub New(ByVal owner As MedicalRecordView)
        ' Without a date, the page gets DateTime.MinValue as its examination date.
        Me.New(owner, DateTime.MinValue)
    End Sub
    ''' <summary>
    ''' Category and Doctor start as empty strings rather than Nothing, and the page gets its own
    ''' SectionList tied to the same owner.
    ''' </summary>
    Public Sub New(ByVal owner As MedicalRecordView, ByVal examinationDate As DateTime)
        mMedicalRecordView = owner
        Me.mCategory = ""
        Me.mDoctor = ""
        mExaminationDate = examinationDate
        mSections = New SectionList(owner)
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' オブジェクトの複製を作成する
    ''' </summary>
    ''' <returns>複製されたPage</returns>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' The copy shares the same owner view. Only the fields assigned below are copied, so
        ' DoctorID, the visit, start and end times, the creator and updater fields, and the header
        ' colors stay at their constructor defaults.
        Dim cpy As New Page(Me.mMedicalRecordView)
        cpy.Index = Me.Index
        cpy.HeaderBounds = Me.HeaderBounds
        cpy.Bounds = Me.Bounds
        cpy.Doctor = Me.Doctor
        cpy.ExaminationDate = Me.ExaminationDate
        cpy.Category = Me.Category
        cpy.Version = Me.Version
        cpy.RootID = Me.RootID
        cpy.Medicalrecord72Id = Me.Medicalrecord72Id

        ' Cleared first so the copy holds exactly the cloned sections in the original order, which
        ' keeps the slot 0 and 1 mapping used by Section.
        cpy.Sections.Clear()
        For Each sec As Section In Me.Sections
            ' Each section is added through its own Clone rather than by adding the original
            ' reference.
            cpy.Sections.Add(DirectCast(sec.Clone, Section))
        Next

        Return cpy
    End Function

    ''' <summary>
    ''' 同値比較
    ''' </summary>
    ''' <returns>True:Pageインスタンス内容が一致。False:それ以外</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing = True Then Return False
        If (TypeOf obj Is Page) = False Then Return False

        Dim aPage As Page = DirectCast(obj, Page)
        ' Only Index, Doctor, ExaminationDate, Category, Version and the sections are compared;
        ' bounds, IDs, times and user fields are ignored, so pages that differ there still compare
        ' equal.
        If aPage.Index <> Me.Index Then Return False
        If aPage.Doctor <> Me.Doctor Then Return False
        If aPage.ExaminationDate <> Me.ExaminationDate Then Return False
        If aPage.Category <> Me.Category Then Return False
        If aPage.Version <> Me.Version Then Return False
        If Not aPage.Sections.Equals(Me.Sections) Then Return False

        Return True
    End Function


#End Region

#Region "色設定"
    ''' <summary>
    ''' Colors for the page header; they start as Color.Empty until assigned.
    ''' </summary>
    Public Property HeaderBackColor As Color
    Public Property HeaderForeColor As Color
#End Region


End Class
