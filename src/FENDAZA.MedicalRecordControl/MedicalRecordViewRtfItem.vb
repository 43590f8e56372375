''' <summary>
''' Holds one piece of rich text in a record view. The RTF string is the stored value, and Text is
''' derived from it through ConvertToText on every read, so IsEmpty is true when the converted plain
''' text has no characters. Clone builds a new item with the same owner and RTF. Equals compares
''' both the converted text and the raw RTF.
''' </summary>
Public Class MedicalRecordViewRtfItem
    Inherits MedicalRecordViewItem

    Private mMedicalRecordView As MedicalRecordView


    Private mText As String
    Private mRtf As String

    Public ReadOnly Property Text() As String
        Get
            Return MedicalRecordViewUtility.ConvertToText(mRtf)
        End Get
    End Property

    Public Property Rtf() As String
        Get
            Return mRtf
        End Get
        Set(ByVal value As String)
            mRtf = value
        End Set
    End Property

    Public Overrides ReadOnly Property IsEmpty As Object
        Get
            Return Text.Length = 0
        End Get
    End Property

    ''' <summary>
    ''' Starts with an empty RTF string.
    ''' </summary>
    Public Sub New(ByVal owner As MedicalRecordView)
        Me.New(owner, String.Empty)
    End Sub

    Public Sub New(ByVal owner As MedicalRecordView, ByVal rtf As String)
        MyBase.New(owner)
        mMedicalRecordView = owner
        Me.mRtf = rtf
        mText = MedicalRecordViewUtility.ConvertToText(rtf)
        ' ItemType Rtf keeps this item out of the image-only resize, delete and double-click paths
        ' in the navigation manager.
        Me.ItemType = MedicalRecordViewItemType.Rtf
    End Sub

    Public Overrides Function Clone() As Object
        Return New MedicalRecordViewRtfItem(mMedicalRecordView, mRtf)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        If Not (TypeOf obj Is MedicalRecordViewRtfItem) Then
            Return False
        End If

        Dim elm As MedicalRecordViewRtfItem = CType(obj, MedicalRecordViewRtfItem)

        If elm.Text <> Me.Text Then
            Return False
        End If

        If elm.Rtf <> Me.Rtf Then
            Return False
        End If

        Return True
    End Function

    Public Overrides Sub SetValue(ByVal value As Object)
        ' The Object value is converted to String as it is assigned to Rtf.
        Rtf = value
    End Sub
End Class
