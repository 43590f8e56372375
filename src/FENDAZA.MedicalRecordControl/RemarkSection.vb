''' <summary>
''' A Section of the Remark kind whose content is five SOAP parts held in a SoapPartList. Clone and
''' Equals both walk slots 0–4 one by one, so they depend on the list holding exactly those five
''' parts in its fixed order.
''' </summary>
Public Class RemarkSection : Inherits Section

    ''' <summary>
    ''' Kept so Clone can build the copy against the same view.
    ''' </summary>
    Dim mOwner As MedicalRecordView

    Public Sub New(ByVal owner As MedicalRecordView)

        MyBase.New(MedicalRecordViewSectionType.Remark, owner)

        mOwner = owner

        mSoapParts = New SoapPartList(owner)

    End Sub

    Private mSoapParts As SoapPartList
    Public ReadOnly Property SoapParts() As SoapPartList
        Get
            Return mSoapParts
        End Get
    End Property

    Public Overrides Function Clone() As Object

        Dim newRemarkSection As New RemarkSection(mOwner)
        ' Typed as IList(Of SoapPart) because SoapPartList implements the integer Item privately,
        ' and only the interface lets the slots below be replaced.
        Dim newParts As IList(Of SoapPart) = newRemarkSection.SoapParts
        Dim parts As IList(Of SoapPart) = mSoapParts

        ' The new section's list already holds five empty parts from its constructor. Each slot is
        ' overwritten with a clone of the matching part. The section's Index and rectangles are
        ' not carried over and start at their defaults.
        newParts(0) = CType(parts(0).Clone, SoapPart)
        newParts(1) = CType(parts(1).Clone, SoapPart)
        newParts(2) = CType(parts(2).Clone, SoapPart)
        newParts(3) = CType(parts(3).Clone, SoapPart)
        newParts(4) = CType(parts(4).Clone, SoapPart)

        Return newRemarkSection

    End Function

#Region "比較"
    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        If (obj Is Nothing) Then Return False
        If (Not (TypeOf obj Is RemarkSection)) Then
            Return False
        End If

        Dim pSection As RemarkSection = CType(obj, RemarkSection)
        Dim otherParts As IList(Of SoapPart) = pSection.SoapParts
        Dim parts As IList(Of SoapPart) = SoapParts

        ' Only the five parts decide equality, compared slot by slot. The sections' Index, kind
        ' and rectangles take no part.
        If (Not (otherParts(0).Equals(parts(0)))) Then Return False
        If (Not (otherParts(1).Equals(parts(1)))) Then Return False
        If (Not (otherParts(2).Equals(parts(2)))) Then Return False
        If (Not (otherParts(3).Equals(parts(3)))) Then Return False
        If (Not (otherParts(4).Equals(parts(4)))) Then Return False

        Return True

    End Function

#End Region


End Class
