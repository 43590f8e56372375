''' <summary>
''' Keeps an ordered list of MedicalRecordVersion objects by passing every IList member straight to
''' a private List, so indexing, inserting and removing behave as List does, including its
''' out-of-range exceptions. Contains, IndexOf and Remove find items through the overridden
''' MedicalRecordVersion.Equals, so they match by field values rather than by reference. Clone
''' copies each entry through its own Clone. Equals compares two lists position by position.
''' </summary>
Public Class MedicalRecordVersionList
    Implements IList(Of MedicalRecordVersion)
    Implements ICloneable
    Private mItems As New List(Of MedicalRecordVersion)

    Default Public Property Item(ByVal index As Integer) As MedicalRecordVersion Implements System.Collections.Generic.IList(Of MedicalRecordVersion).Item
        Get
            Return mItems(index)
        End Get
        Set(ByVal value As MedicalRecordVersion)
            mItems(index) = value
        End Set
    End Property

    Public Sub Add(ByVal item As MedicalRecordVersion) Implements System.Collections.Generic.ICollection(Of MedicalRecordVersion).Add
        mItems.Add(item)
    End Sub

    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of MedicalRecordVersion).Clear
        mItems.Clear()
    End Sub

    Public Function Remove(ByVal item As MedicalRecordVersion) As Boolean Implements System.Collections.Generic.ICollection(Of MedicalRecordVersion).Remove
        Return mItems.Remove(item)
    End Function

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of MedicalRecordVersion).RemoveAt
        mItems.RemoveAt(index)
    End Sub

    Public Function Contains(ByVal item As MedicalRecordVersion) As Boolean Implements System.Collections.Generic.ICollection(Of MedicalRecordVersion).Contains
        Return mItems.Contains(item)
    End Function

    Public ReadOnly Property Count As Integer Implements System.Collections.Generic.ICollection(Of MedicalRecordVersion).Count
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.Generic.ICollection(Of MedicalRecordVersion).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of MedicalRecordVersion) Implements System.Collections.Generic.IEnumerable(Of MedicalRecordVersion).GetEnumerator
        ' This is List's own enumerator, so adding or removing items during a For Each over this
        ' list throws InvalidOperationException.
        Return mItems.GetEnumerator()
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mItems.GetEnumerator()
    End Function

    ''' <summary>
    ''' Because it is Private, CopyTo can only be called through an ICollection(Of
    ''' MedicalRecordVersion) reference, not on the class itself.
    ''' </summary>
    Private Sub CopyTo(ByVal array() As MedicalRecordVersion, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of MedicalRecordVersion).CopyTo
        mItems.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(ByVal item As MedicalRecordVersion) As Integer Implements System.Collections.Generic.IList(Of MedicalRecordVersion).IndexOf
        Return mItems.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As MedicalRecordVersion) Implements System.Collections.Generic.IList(Of MedicalRecordVersion).Insert
        mItems.Insert(index, item)
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim mvl As New MedicalRecordVersionList()
        For Each mv As MedicalRecordVersion In mItems
            ' Each entry is cloned and cast back from Object, so the new list's items can be
            ' changed without touching the source. A Nothing entry makes this line throw
            ' NullReferenceException.
            mvl.Add(CType(mv.Clone(), MedicalRecordVersion))
        Next
        Return mvl
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        If Not TypeOf obj Is MedicalRecordVersionList Then
            Return False
        End If
        ' Checking the counts first rejects lists of different length at once and keeps
        ' Me.Item(s.i) within range in the loop below.
        If CType(obj, MedicalRecordVersionList).Count <> Me.Count Then
            Return False
        End If
        ' The indexed Select pairs each item of the other list with its position. Order therefore
        ' matters: lists [A, B] and [B, A] are unequal even though they hold the same items.
        For Each s In CType(obj, MedicalRecordVersionList).Select(Function(mvl, i) New With {mvl, i})
            ' Equals is called on the other list's item. A Nothing entry on that side throws
            ' NullReferenceException, while a Nothing entry on this side just compares unequal.
            If Not s.mvl.Equals(Me.Item(s.i)) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
