''' <summary>
''' Always starts with one remark section and one prescription section, in that order. Only Add,
''' Clear and the indexer setter change its contents.
''' </summary>
Public Class SectionList : Implements IList(Of Section)

    Dim mMedicalRecordView As MedicalRecordView
    Dim mItems As List(Of Section)

    Dim mIndex As Integer
    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Passes straight to List(Of Section), so an out-of-range index throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Section Implements IList(Of Section).Item
        Get
            Return mItems(index)
        End Get
        Set(ByVal value As Section)
            mItems(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Appends after whatever is already held. It does not check the section's type or look for a
    ''' duplicate, so the same section can appear twice.
    ''' </summary>
    Public Sub Add(ByVal item As Section) Implements ICollection(Of Section).Add
        mItems.Add(item)
    End Sub

    Public Sub AddRange(ByVal items() As Section)
    End Sub

    Public Sub Clear() Implements ICollection(Of Section).Clear
        mItems.Clear()
    End Sub

    Public Function Remove(ByVal item As Section) As Boolean Implements IList(Of Section).Remove

        Return True

    End Function

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of Section).RemoveAt

    End Sub

    ''' <summary>
    ''' Contains and IndexOf search with the inner list's default equality, which calls each
    ''' section's Equals. IndexOf returns the first match, or -1 if there is none.
    ''' </summary>
    Public Function Contains(ByVal item As Section) As Boolean Implements ICollection(Of Section).Contains
        Return mItems.Contains(item)
    End Function

    Public ReadOnly Property Count() As Integer Implements ICollection(Of Section).Count
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of Section).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Section) Implements IEnumerable(Of Section).GetEnumerator
        Return mItems.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator

        Return mItems.GetEnumerator
    End Function

    ''' <summary>
    ''' CopyTo is private, so it can be called only through the ICollection(Of Section) interface.
    ''' It passes straight to the inner list, which checks the array bounds.
    ''' </summary>
    Private Sub CopyTo(ByVal array() As Section, ByVal arrayIndex As Integer) Implements ICollection(Of Section).CopyTo
        mItems.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(ByVal item As Section) As Integer Implements IList(Of Section).IndexOf
        Return mItems.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As Section) Implements IList(Of Section).Insert
    End Sub

    ''' <summary>
    ''' Both starting sections get the same owner as the list. Their Top and Bottom can then read
    ''' that view's ViewOffset without further setup.
    ''' </summary>
    Public Sub New(ByVal owner As MedicalRecordView)
        mMedicalRecordView = owner
        mItems = New List(Of Section)
        ' A new list has Count 2, with the remark section at position 0 and the prescription
        ' section at 1. One Add makes Count 3, and Clear drops it to 0, removing these two
        ' sections as well.
        mItems.Add(New RemarkSection(owner))

        mItems.Add(New PrescriptionSection(owner))

    End Sub

#Region "比較"

    ''' <summary>
    ''' Only the sections are compared. The owner view and Index are ignored, so two lists attached
    ''' to different views can still be equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        Dim value As SectionList

        If (obj Is Nothing) Then Return False
        If (Not (TypeOf obj Is SectionList)) Then
            Return False
        End If

        value = CType(obj, SectionList)

        ' Lists of different length are never equal. Otherwise sections are compared in position
        ' order, each with its own Equals.
        If (Not (value.Count = Count)) Then Return False

        ' 個数が同じ時は
        For i As Integer = 0 To value.Count - 1

            ' The other list's section makes the Equals call, so that section's type decides the
            ' comparison at each position.
            If (Not (value(i).Equals(Me(i)))) Then Return False

        Next

        Return True

    End Function

#End Region


End Class
