Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel



''' <summary>
''' Ordered collection of prescription column headers for the owning view, backed by a List.
''' </summary>
Public Class PrescriptionListColumnHeaderList
    Implements IList(Of PrescriptionListColumnHeader)

#Region "プロパティ"

    ''' <summary>
    ''' The list's own stored number, with no link to the positions of its headers. Add and the
    ''' indexer leave it unchanged, and it starts at 0.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return Me.mIndex
        End Get
        Set(ByVal value As Integer)
            Me.mIndex = value
        End Set
    End Property
    Private mIndex As Integer

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of PrescriptionListColumnHeader) Implements System.Collections.Generic.IEnumerable(Of PrescriptionListColumnHeader).GetEnumerator
        ' Headers come back in the order they were added. As with List, adding during a For Each
        ' makes the enumerator throw InvalidOperationException.
        Return Me.mItems.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.mItems.GetEnumerator
    End Function


    Default Public Property Item(ByVal index As Integer) As PrescriptionListColumnHeader Implements System.Collections.Generic.IList(Of PrescriptionListColumnHeader).Item
        Get
            ' An index outside 0 to Count - 1 throws ArgumentOutOfRangeException from the backing
            ' list.
            Return Me.mItems.Item(index)
        End Get
        Set(ByVal value As PrescriptionListColumnHeader)
            ' The new header's Index is not changed to match the slot it is placed in.
            Me.mItems.Item(index) = value
        End Set
    End Property

    ''' <summary>項目数</summary>
    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of PrescriptionListColumnHeader).Count
        Get
            ' This counts the backing list, so it grows by one with each Add.
            Return Me.mItems.Count
        End Get
    End Property

    ''' <summary>
    ''' Holds the headers in the order they were added. It is created in the constructor and never
    ''' replaced, so it is not Nothing after construction.
    ''' </summary>
    Private mItems As List(Of PrescriptionListColumnHeader)

    ''' <summary> 
    ''' IList.IsReadOnly 
    ''' </summary> 
    ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of PrescriptionListColumnHeader).IsReadOnly
        Get
            ' Always False, so callers treat the list as writable.
            Return False
        End Get
    End Property

#End Region

#Region "コンストラクタ"
    Public Sub New(ByVal owner As MedicalRecordView)
        Me.mMedicalRecordView = owner
        ' The list starts empty. Headers appear only through Add or by assigning through the
        ' indexer.
        Me.mItems = New List(Of PrescriptionListColumnHeader)
    End Sub
#End Region

    ''' <summary> 
    ''' IList.Add 
    ''' </summary> 
    Public Sub Add(ByVal item As PrescriptionListColumnHeader) Implements System.Collections.Generic.ICollection(Of PrescriptionListColumnHeader).Add
        ' Add leaves item.Index as given, unlike PageList.Add.
        Me.mItems.Add(item)
    End Sub

    Public Sub AddRange(ByVal items As PrescriptionListColumnHeader())

    End Sub
 
    ''' <summary> 
    ''' IList.Clear 
    ''' </summary> 
    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of PrescriptionListColumnHeader).Clear

    End Sub

    ''' <summary> 
    ''' IList.Remove 
    ''' </summary> 
    Public Function Remove(ByVal item As PrescriptionListColumnHeader) As Boolean Implements System.Collections.Generic.ICollection(Of PrescriptionListColumnHeader).Remove
        Return True
    End Function

    ''' <summary> 
    ''' IList.RemoveAt 
    ''' </summary> 
    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of PrescriptionListColumnHeader).RemoveAt
    End Sub


    ''' <summary> 
    ''' IList.Contains 
    ''' </summary> 
    Public Function Contains(ByVal item As PrescriptionListColumnHeader) As Boolean Implements System.Collections.Generic.ICollection(Of PrescriptionListColumnHeader).Contains
        ' List.Contains uses the default equality of PrescriptionListColumnHeader. That is
        ' reference equality unless the type overrides Equals.
        Return Me.mItems.Contains(item)
    End Function

    ''' <summary> 
    ''' IList.CopyTo 
    ''' </summary> 
    Private Sub CopyTo(ByVal array() As PrescriptionListColumnHeader, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of PrescriptionListColumnHeader).CopyTo
        ' Private, so only a caller holding the ICollection interface reaches it. The headers are
        ' copied in list order from arrayIndex on. An array too short for Count items from that
        ' point throws ArgumentException, and a Nothing array throws ArgumentNullException.
        Me.mItems.CopyTo(array, arrayIndex)
    End Sub

    ''' <summary> 
    ''' IList.IndexOf 
    ''' </summary> 
    Public Function IndexOf(ByVal item As PrescriptionListColumnHeader) As Integer Implements System.Collections.Generic.IList(Of PrescriptionListColumnHeader).IndexOf
        ' The same equality as Contains decides the match. The first match's position is returned,
        ' or -1 when there is none.
        Return Me.mItems.IndexOf(item)
    End Function

    ''' <summary> 
    ''' IList.Insert 
    ''' </summary> 
    Public Sub Insert(ByVal index As Integer, ByVal item As PrescriptionListColumnHeader) Implements System.Collections.Generic.IList(Of PrescriptionListColumnHeader).Insert

    End Sub
    ''' <summary>
    ''' The owning view, stored as given by the constructor.
    ''' </summary>
    Private mMedicalRecordView As MedicalRecordView


End Class
