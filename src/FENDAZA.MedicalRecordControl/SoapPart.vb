' One SOAP part of a remark: its kind, index, label and body rectangles, plus an ElementList of
' rich-text and image elements. The Append methods add content so that a text element comes before
' an image. Clone rebuilds a part of the same kind with each element cloned, and Equals compares
' index, kind and elements. Top and Bottom shift Bounds by ViewOffset the same way Section does.
Partial Public Class SoapPart : Implements ICloneable, IOffsetControllable

    Dim mMedicalRecordView As MedicalRecordView
    Public Property MedicalRecordView() As MedicalRecordView
        Get
            Return mMedicalRecordView
        End Get
        Set(ByVal value As MedicalRecordView)
            mMedicalRecordView = value
        End Set
    End Property
    Private mIndex As Integer
    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
        End Set
    End Property

    Private mSectionType As MedicalRecordViewSoapPart
    Public Property SectionType() As MedicalRecordViewSoapPart
        Get
            Return mSectionType
        End Get
        Set(ByVal value As MedicalRecordViewSoapPart)
            mSectionType = value
        End Set
    End Property

    Private mLabelBounds As Rectangle
    Public Property LabelBounds() As Rectangle
        Get
            Return mLabelBounds
        End Get
        Set(ByVal value As Rectangle)
            mLabelBounds = value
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

    Private mElements As ElementList
    Public ReadOnly Property Elements() As ElementList
        Get
            Return mElements
        End Get
    End Property

    Public ReadOnly Property Top() As Integer Implements IOffsetControllable.Top
        Get
            Return Bounds.Top + mMedicalRecordView.ViewOffset * -1
        End Get
    End Property

    Public ReadOnly Property Bottom() As Integer Implements IOffsetControllable.Bottom
        Get
            Return Bounds.Bottom + mMedicalRecordView.ViewOffset * -1
        End Get
    End Property

    ''' <summary>
    ''' Always adds a new text element, unlike AppendRichText, which may fill an empty one.
    ''' </summary>
    Public Sub AppendRtf(ByVal rtf As String)
        mElements.AddRtf(rtf)
    End Sub

    Public Sub AppendImage(ByVal img As Image, ByVal fileId As Integer, ByVal imageId As Integer,
                           ByVal imageSize As Size, ByVal extraPath As String, Optional isAppendRT As Boolean = False)

        ' An empty part first gets an empty text element, so an image is never first. With
        ' isAppendRT another empty text element follows, so a fresh part ends up as text, image,
        ' text.
        If (mElements.Count = 0) Then mElements.AddRtf("")
        mElements.AddImage(img, fileId, imageId, imageSize, extraPath)
        If isAppendRT Then
            mElements.AddRtf("")
        End If
    End Sub

    Public Sub AppendRichText(ByVal rtf As String)
        If (mElements.Count > 0) Then

            ' Both branches exit on the first pass, so only element 0 is examined. If it is empty
            ' it takes the text; otherwise the text is appended as a new last element. Example:
            ' elements [empty, image] fill slot 0, while ["abc", empty] gain a third element.
            For i As Integer = 0 To mElements.Count - 1
                If (mElements(i).IsEmpty) Then

                    mElements(i).SetValue(rtf)
                    Exit For
                Else
                    mElements.AddRtf(rtf)
                    Exit For
                End If
            Next
        Else
            mElements.AddRtf(rtf)
        End If
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone

        Dim newPart As SoapPart

        ' The kind is matched explicitly. Any value outside the five parts throws
        ' NotImplementedException instead of producing a part.
        If (SectionType = MedicalRecordViewSoapPart.Free) Then
            newPart = New SoapPart(MedicalRecordViewSoapPart.Free, mMedicalRecordView)
        ElseIf (SectionType = MedicalRecordViewSoapPart.Subject) Then
            newPart = New SoapPart(MedicalRecordViewSoapPart.Subject, mMedicalRecordView)
        ElseIf (SectionType = MedicalRecordViewSoapPart.Object) Then
            newPart = New SoapPart(MedicalRecordViewSoapPart.Object, mMedicalRecordView)
        ElseIf (SectionType = MedicalRecordViewSoapPart.Assessment) Then
            newPart = New SoapPart(MedicalRecordViewSoapPart.Assessment, mMedicalRecordView)
        ElseIf (SectionType = MedicalRecordViewSoapPart.Plan) Then
            newPart = New SoapPart(MedicalRecordViewSoapPart.Plan, mMedicalRecordView)
        Else
            Throw New NotImplementedException
        End If


        ' Rectangles are structures, so the copy gets its own values. Index is not carried over.
        newPart.Bounds = Me.mBounds
        newPart.mLabelBounds = Me.mLabelBounds

        For Each item In mElements

            ' Each element is added through its own Clone rather than being shared with the
            ' original.
            newPart.Elements.Add(item.Clone)

        Next


        Return newPart

    End Function

#Region "比較"

    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        If (obj Is Nothing) Then Return False
        If (Not (TypeOf obj Is SoapPart)) Then
            Return False
        End If

        Dim other As SoapPart = CType(obj, SoapPart)

        ' Bounds and label bounds take no part, so parts with different layouts can still compare
        ' equal. The element comparison is left to ElementList.Equals.
        If (Not (other.Index = Me.Index)) Then Return False
        If (Not (other.SectionType = Me.SectionType)) Then Return False
        If (Not (other.Elements.Equals(Me.Elements))) Then Return False

        Return True

    End Function

#End Region


End Class
