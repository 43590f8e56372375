''' <summary>
''' Holds the Dosages of one view. Add keeps each dosage's Index equal to its position and ties it
''' to this list.
''' </summary>
Public Class DosageList

    Private mMedicalRecordView As MedicalRecordView
    Private mItems As List(Of Dosage)

    Default Public ReadOnly Property Item(ByVal index As Integer) As Dosage
        Get
            Return mItems(index)
        End Get
    End Property

    Public Sub Add(ByVal item As Dosage)
        item.Index = mItems.Count
        item.DosageList = Me
        mItems.Add(item)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return mItems.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Dosage)
        Return mItems.GetEnumerator
    End Function

    Public Sub New(ByVal owner As MedicalRecordView)
        mMedicalRecordView = owner
        mItems = New List(Of Dosage)
    End Sub
End Class
