''' <summary>
''' An ordered collection of MedicalRecordViewItem objects for one Page, tied to a
''' MedicalRecordView. Add numbers each item from 1. When a view is attached, Add also calls the
''' view's Refresh and then its renderer's SuspendPaint. AddRange calls SuspendPaint before its loop
''' of Add calls, and Refresh plus SuspendPaint again after it. Reading, counting, searching and
''' enumerating go straight to an inner List.
''' </summary>
Public Class SoapSection : Implements IList(Of MedicalRecordViewItem)


#Region "Constructor"

    Private mMedicalRecordView As MedicalRecordView

    Private mMedicalRecord As Page

    Private mItems As List(Of MedicalRecordViewItem)


    ''' <summary>
    ''' Replaces an item in place without renumbering it, unlike Add.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As MedicalRecordViewItem Implements IList(Of MedicalRecordViewItem).Item
        Get
            Return mItems(index)
        End Get
        Set(ByVal value As MedicalRecordViewItem)
            mItems(index) = value
        End Set
    End Property

    Public Sub Add(ByVal item As MedicalRecordViewItem) Implements IList(Of MedicalRecordViewItem).Add
        mItems.Add(item)

        ' Set after the add, so the index is 1-based: the first item gets 1 and the third gets 3.
        item.Index = mItems.Count

        ' With no view attached, items are stored without any view calls.
        If (Not (mMedicalRecordView Is Nothing)) Then

            ' 画面更新するフラグを立てる
            mMedicalRecordView.Refresh()

            mMedicalRecordView.Renderer.SuspendPaint()
        End If

    End Sub

    Public Sub AddRange(ByVal items() As MedicalRecordViewItem)

        If (Not (mMedicalRecordView Is Nothing)) Then

            ' ユーザに対しては、
            ' まとめて追加されていることが視覚的にも把握できたほうがよいため
            ' 画面再描画を保留する
            mMedicalRecordView.Renderer.SuspendPaint()

        End If

        For Each item As MedicalRecordViewItem In items
            ' Each Add also calls Refresh and SuspendPaint itself, so n items with a view attached
            ' lead to n + 1 Refresh calls.
            Add(item)
        Next


        If (Not (mMedicalRecordView Is Nothing)) Then

            ' 画面更新するフラグを立てる
            mMedicalRecordView.Refresh()

            mMedicalRecordView.Renderer.SuspendPaint()
        End If

    End Sub

    Public Sub Clear() Implements IList(Of MedicalRecordViewItem).Clear

    End Sub

    Public Function Remove(ByVal item As MedicalRecordViewItem) As Boolean Implements IList(Of MedicalRecordViewItem).Remove

        Return True

    End Function

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of MedicalRecordViewItem).RemoveAt
    End Sub

    Public Function Contains(ByVal item As MedicalRecordViewItem) As Boolean Implements ICollection(Of MedicalRecordViewItem).Contains
        Return mItems.Contains(item)
    End Function

    Public ReadOnly Property Count() As Integer Implements ICollection(Of MedicalRecordViewItem).Count
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of MedicalRecordViewItem).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of MedicalRecordViewItem) Implements IEnumerable(Of MedicalRecordViewItem).GetEnumerator
        Return mItems.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mItems.GetEnumerator
    End Function

    Private Sub CopyTo(ByVal array() As MedicalRecordViewItem, ByVal arrayIndex As Integer) Implements ICollection(Of MedicalRecordViewItem).CopyTo
        mItems.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(ByVal item As MedicalRecordViewItem) As Integer Implements IList(Of MedicalRecordViewItem).IndexOf

        Return mItems.IndexOf(item)

    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As MedicalRecordViewItem) Implements IList(Of MedicalRecordViewItem).Insert

    End Sub

    ''' <summary>
    ''' Lets the collection be attached to a view later. Until then, Add and AddRange skip every
    ''' view call.
    ''' </summary>
    Public Overloads Property MedicalRecordView() As MedicalRecordView
        Get
            Return mMedicalRecordView
        End Get
        Set(ByVal value As MedicalRecordView)
            mMedicalRecordView = value
        End Set
    End Property
    ''' <summary>
    ''' The view may be Nothing; the item list starts empty.
    ''' </summary>
    Public Sub New(ByVal medicalRecord As Page, ByVal medicalRecordView As MedicalRecordView)


        mMedicalRecord = medicalRecord
        mMedicalRecordView = medicalRecordView

        mItems = New List(Of MedicalRecordViewItem)

    End Sub


#End Region



End Class
