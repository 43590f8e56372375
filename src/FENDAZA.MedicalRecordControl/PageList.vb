Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
''' <summary>
''' Pages in display order for the owning view. Add stamps each page's Index with its position.
''' </summary>
Public Class PageList
    Implements IList(Of Page)

#Region "プロパティ"

    ''' <summary>
    ''' Reads and writes go straight to the backing list, so an index outside 0 to Count - 1 throws
    ''' ArgumentOutOfRangeException. Assigning a page here does not restamp its Index, so a page put
    ''' into slot 2 keeps whatever Index it already had.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Page Implements System.Collections.Generic.IList(Of Page).Item
        Get
            Return Me.mItems.Item(index)
        End Get
        Set(ByVal value As Page)
            Me.mItems.Item(index) = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the pages in display order. It is created in the constructor and never replaced, so it
    ''' is not Nothing after construction.
    ''' </summary>
    Private mItems As List(Of Page)

#End Region

    ''' <summary>
    ''' A Nothing page throws NullReferenceException when its Index is set, before the list changes.
    ''' Adding a page that is already in the list stores the same object twice and restamps its
    ''' Index with the new position. Both slots then report that later number.
    ''' </summary>
    Public Sub Add(ByVal item As Page) Implements System.Collections.Generic.ICollection(Of Page).Add
        ' Index is set to the count before adding, so the first page gets 0 and the next gets 1.
        item.Index = Me.mItems.Count
        Me.mItems.Add(item)
    End Sub

    Public Sub AddRange(ByVal items As Page())

    End Sub
    Public Sub Clear() Implements System.Collections.Generic.ICollection(Of Page).Clear
        ' The removed pages keep their Index values. The next Add starts again at 0.
        Me.mItems.Clear()
    End Sub
    Public Function Remove(ByVal item As Page) As Boolean Implements System.Collections.Generic.ICollection(Of Page).Remove
        Return True
    End Function
    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.Generic.IList(Of Page).RemoveAt
    End Sub
    Public Function Contains(ByVal item As Page) As Boolean Implements System.Collections.Generic.ICollection(Of Page).Contains
        ' List.Contains compares with Page.Equals, so a different Page object with the same Index,
        ' doctor, date, category, version and sections counts as contained.
        Return Me.mItems.Contains(item)
    End Function

    Public ReadOnly Property Count() As Integer Implements System.Collections.Generic.ICollection(Of Page).Count
        Get
            Return Me.mItems.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.Generic.ICollection(Of Page).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Page) Implements System.Collections.Generic.IEnumerable(Of Page).GetEnumerator
        ' The list enumerator throws InvalidOperationException if the list changes during a For
        ' Each, for example through Add.
        Return Me.mItems.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.mItems.GetEnumerator
    End Function

    ''' <summary>
    ''' Private, so it can only be reached through ICollection.
    ''' </summary>
    Private Sub CopyTo(ByVal array() As Page, ByVal arrayIndex As Integer) Implements System.Collections.Generic.ICollection(Of Page).CopyTo
        Me.mItems.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(ByVal item As Page) As Integer Implements System.Collections.Generic.IList(Of Page).IndexOf
        ' Matching uses Page.Equals, as Contains does. The first equal page's position is
        ' returned, or -1 when none matches.
        Return Me.mItems.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As Page) Implements System.Collections.Generic.IList(Of Page).Insert

    End Sub

    Private mMedicalRecordView As MedicalRecordView

#Region "コンストラクタ"
    Public Sub New(ByVal owner As MedicalRecordView)
        Me.mMedicalRecordView = owner
        ' The list starts empty, so the first Add stamps Index 0.
        Me.mItems = New List(Of Page)
    End Sub
#End Region
   
End Class
