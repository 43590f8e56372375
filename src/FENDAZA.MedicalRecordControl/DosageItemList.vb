''' <summary>
''' Keeps the ordered drug lines of one dosage together with the view they are drawn on. Add stamps
''' each item with its position, and the list exposes the items through IList for indexing, lookup
''' and enumeration. Clone builds a deep copy by cloning the items one by one. Equals compares two
''' lists element by element using DosageItem equality.
''' </summary>
Public Class DosageItemList
    Implements IList(Of DosageItem)
    Implements ICloneable

    Private mMedicalRecordView As MedicalRecordView
    Private mItems As List(Of DosageItem)
    ''' <summary>
    ''' This is the list's own position, separate from the items' indexes; Equals compares it and
    ''' Clone copies it.
    ''' </summary>
    Private mIndex As Integer

    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores the item as given and does not change its Index, so a replaced item keeps
    ''' the Index it already had.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As DosageItem Implements IList(Of DosageItem).Item
        Get
            Return mItems(index)
        End Get
        Set(ByVal value As DosageItem)
            mItems(index) = value
        End Set
    End Property

    ''' <summary>
    ''' The new item's Index is set to its position before it is stored; for example, the third item
    ''' added gets Index 2.
    ''' </summary>
    Public Sub Add(ByVal item As DosageItem) Implements IList(Of DosageItem).Add
        item.Index = mItems.Count
        mItems.Add(item)
    End Sub

    Public Sub AddRange(ByVal items() As DosageItem)
    End Sub

    Public Sub Clear() Implements IList(Of DosageItem).Clear

    End Sub

    Public Function Remove(ByVal item As DosageItem) As Boolean Implements IList(Of DosageItem).Remove
        Return True
    End Function

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of DosageItem).RemoveAt

    End Sub

    Public Function Contains(ByVal item As DosageItem) As Boolean Implements IList(Of DosageItem).Contains
        Return mItems.Contains(item)
    End Function

    Public ReadOnly Property Count() As Integer Implements IList(Of DosageItem).Count
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList(Of DosageItem).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of DosageItem) Implements IList(Of DosageItem).GetEnumerator
        Return mItems.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mItems.GetEnumerator
    End Function

    Private Sub CopyTo(ByVal array() As DosageItem, ByVal arrayIndex As Integer) Implements IList(Of DosageItem).CopyTo
        mItems.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(ByVal item As DosageItem) As Integer Implements IList(Of DosageItem).IndexOf
        Return mItems.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As DosageItem) Implements IList(Of DosageItem).Insert

    End Sub

    Public Property MedicalRecordView() As MedicalRecordView
        Get
            Return mMedicalRecordView
        End Get
        Set(ByVal value As MedicalRecordView)
            mMedicalRecordView = value
        End Set
    End Property

    Public Sub New(ByVal owner As MedicalRecordView)
        mMedicalRecordView = owner
        mItems = New List(Of DosageItem)
    End Sub

    ''' <summary>
    ''' Each item is cloned and passed through Add, so the copies are numbered 0, 1, 2 and so on in
    ''' enumeration order, whatever Index the originals had.
    ''' </summary>
    Function Clone() As Object Implements ICloneable.Clone
        Dim cloned As New DosageItemList(mMedicalRecordView)
        cloned.Index = Me.Index
        For Each item As DosageItem In Me
            cloned.Add(DirectCast(item.Clone, DosageItem))
        Next
        Return cloned
    End Function

    ''' <summary>
    ''' Two lists are equal only when they point at the same view instance, have the same Index and
    ''' count, and hold pairwise-equal items in the same order. Order matters because
    ''' DosageItem.Equals also compares each item's Index.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        If Not TypeOf (obj) Is DosageItemList Then
            Return False
        End If

        Dim dosageList As DosageItemList = DirectCast(obj, DosageItemList)
        If dosageList.MedicalRecordView IsNot Me.MedicalRecordView Then
            Return False
        End If
        If dosageList.Index <> Me.Index Then
            Return False
        End If
        If dosageList.Count <> Me.Count Then
            Return False
        End If

        ' The counts already match, so indexing both lists up to Count - 1 stays in range.
        For i As Integer = 0 To dosageList.Count - 1
            If Not dosageList(i).Equals(Me(i)) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
