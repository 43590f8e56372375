' Represents the prescription section of a page as an ordered DosageList, registered with the base
' Section as the Prescription type. Clone builds a new section for the same owner and adds a Clone
' of each dosage. Equals matches two sections only when they refer to the same view object and
' hold equal dosages in the same order.
Imports System
Imports System.ComponentModel
Partial Public Class PrescriptionSection
    Inherits Section

#Region "プロパティ"
    Public ReadOnly Property Dosages As DosageList
        Get
            Return Me.mDosages
        End Get
    End Property
    Private mDosages As DosageList

#End Region

#Region "コンストラクタ"
    Public Sub New(ByVal owner As MedicalRecordView)
        MyBase.New(MedicalRecordViewSectionType.Prescription, owner)
        Me.mDosages = New DosageList(owner)
        ' The owner is also kept here so that Clone can pass it to the new section.
        Me.mOwner = owner
    End Sub
#End Region

    Public Overrides Function Clone() As Object
        ' Only the dosages are carried over; everything else is as the constructor leaves it.
        Dim clonedObj As New PrescriptionSection(Me.mOwner)

        'それぞれの用量をコピー
        For Each itm As Dosage In Me.Dosages
            clonedObj.Dosages.Add(DirectCast(itm.Clone, Dosage))
        Next
        Return clonedObj
    End Function


    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing = True Then Return False
        If (TypeOf obj Is PrescriptionSection) = False Then Return False
        Dim aSection As PrescriptionSection = DirectCast(obj, PrescriptionSection)

        '処方オブジェクトが異なる場合は一致しないものとする
        If aSection.MedicalRecordView IsNot Me.MedicalRecordView Then Return False

        If aSection.Dosages Is Nothing = True Then Return False
        If aSection.Dosages.Count <> Me.Dosages.Count Then Return False

        Dim max As Integer = aSection.Dosages.Count - 1
        ' Dosages are compared index by index, so the same dosages in a different order compare
        ' unequal.
        For i As Integer = 0 To max
            If aSection.Dosages(i).Equals(Me.Dosages(i)) = False Then Return False
        Next

        Return True
    End Function

#Region "フィールド"
    Private mOwner As MedicalRecordView
#End Region
End Class
