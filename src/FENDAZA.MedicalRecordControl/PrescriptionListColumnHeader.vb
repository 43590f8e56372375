' Describes one column header of a prescription list: its position, caption, width and column
' type, tied to the owning MedicalRecordView. Instances only hold data, set through the
' constructors and properties.
Imports System
Imports System.Drawing



Public Class PrescriptionListColumnHeader
#Region "プロパティ"
    Public Property Index() As Integer
        Get
            Return Me.mIndex
        End Get
        Set(ByVal value As Integer)
            Me.mIndex = value
        End Set
    End Property
    Private mIndex As Integer

    Private mMedicalRecordView As MedicalRecordView

    Public Property Text() As String
        Get
            Return Me.mText
        End Get
        Set(ByVal value As String)
            Me.mText = value
        End Set
    End Property
    Private mText As String

    Public Property Width() As Integer
        Get
            Return Me.mWidth
        End Get
        Set(ByVal value As Integer)
            Me.mWidth = value
        End Set
    End Property
    Private mWidth As Integer

    Public Property ColumType() As PrescriptionListColumnType
        Get
            Return Me.mColumnType
        End Get
        Set(ByVal value As PrescriptionListColumnType)
            Me.mColumnType = value
        End Set
    End Property
    Private mColumnType As PrescriptionListColumnType

    Private mVisible As Boolean

#End Region

#Region "コンストラクタ"
    Public Sub New(ByVal owner As MedicalRecordView, ByVal columnType As PrescriptionListColumnType)
        ' This short form places the column at index 0 with an empty caption.
        Me.New(owner, 0, columnType, "")
    End Sub

    Public Sub New(ByVal owner As MedicalRecordView, _
                   ByVal index As Integer, _
                   ByVal columnType As PrescriptionListColumnType, _
                   ByVal text As String)
        Me.mMedicalRecordView = owner
        Me.mIndex = index
        Me.mColumnType = columnType
        Me.mText = text
        ' Width starts at -1, not 0, until a caller assigns one.
        Me.mWidth = -1
    End Sub
#End Region


    Private owner As PrescriptionListColumnHeaderList
End Class
