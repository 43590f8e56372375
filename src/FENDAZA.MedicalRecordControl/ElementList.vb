''' <summary>
''' Holds the ordered content elements of the medical record view, such as rich-text and image
''' items, all tied to one view. Add, AddRtf and AddImage each set the new element's Index to its
''' position as it is appended. The other IList members pass straight through to an inner list.
''' Clone builds its copy through Add, so the copies are renumbered; Equals compares the view
''' reference, the count and each element in order.
''' </summary>
Public Class ElementList
    Implements IList(Of MedicalRecordViewItem)
    Implements ICloneable

    Private mMedicalRecordView As MedicalRecordView
    Private mItems As List(Of MedicalRecordViewItem)

    Public Property MedicalRecordView() As MedicalRecordView
        Get
            Return mMedicalRecordView
        End Get
        Set(ByVal value As MedicalRecordView)
            mMedicalRecordView = value
        End Set
    End Property

    Default Public Property Item(ByVal index As Integer) As MedicalRecordViewItem Implements IList(Of MedicalRecordViewItem).Item
        Get
            Return mItems(index)
        End Get
        Set(ByVal value As MedicalRecordViewItem)
            mItems(index) = value
        End Set
    End Property

    Public Sub Add(ByVal item As MedicalRecordViewItem) Implements IList(Of MedicalRecordViewItem).Add
        item.Index = mItems.Count
        mItems.Add(item)
    End Sub

    Public Sub AddRange(ByVal items() As Page)
    End Sub
    ''' <summary>
    ''' Wraps the RTF string in a new rich-text element bound to this list's view and appends it
    ''' with the next Index.
    ''' </summary>
    Public Sub AddRtf(ByVal rtf As String)
        Dim rtfItem As New MedicalRecordViewRtfItem(mMedicalRecordView, rtf)
        rtfItem.Index = mItems.Count
        mItems.Add(rtfItem)
    End Sub

    Public Sub AddImage(ByVal img As Image, ByVal fileId As Integer, ByVal imageId As Integer, ByVal imageSize As System.Drawing.Size, ByVal extraPath As String)
        ' A width or height below 50 is replaced by a default of 500 or 300. For example, 40 x 600
        ' becomes 500 x 600, and 20 x 20 becomes 500 x 300.
        Dim imgItem As New MedicalRecordViewImageItem(Me.mMedicalRecordView, img, fileId, imageId, New Size(If(imageSize.Width < 50, 500, imageSize.Width), If(imageSize.Height < 50, 300, imageSize.Height)), extraPath)
        imgItem.Index = mItems.Count
        mItems.Add(imgItem)
    End Sub

    Public Sub Clear() Implements IList(Of MedicalRecordViewItem).Clear
        mItems.Clear()
    End Sub

    ''' <summary>
    ''' Removing does not renumber the elements that follow. For example, after the first of three
    ''' elements is removed, the others keep Index 1 and 2 while sitting at positions 0 and 1.
    ''' </summary>
    Public Function Remove(ByVal item As MedicalRecordViewItem) As Boolean Implements IList(Of MedicalRecordViewItem).Remove
        Return mItems.Remove(item)
    End Function

    ''' <summary>
    ''' As with Remove, the later elements keep their old Index values.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of MedicalRecordViewItem).RemoveAt
        mItems.RemoveAt(index)
    End Sub

    Public Function Contains(ByVal item As MedicalRecordViewItem) As Boolean Implements IList(Of MedicalRecordViewItem).Contains
        Return mItems.Contains(item)
    End Function

    Public ReadOnly Property Count() As Integer Implements IList(Of MedicalRecordViewItem).Count
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements IList(Of MedicalRecordViewItem).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of MedicalRecordViewItem) Implements IList(Of MedicalRecordViewItem).GetEnumerator
        Return mItems.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mItems.GetEnumerator
    End Function

    Private Sub CopyTo(ByVal array() As MedicalRecordViewItem, ByVal arrayIndex As Integer) Implements IList(Of MedicalRecordViewItem).CopyTo
        mItems.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(ByVal item As MedicalRecordViewItem) As Integer Implements IList(Of MedicalRecordViewItem).IndexOf
        Return mItems.IndexOf(item)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As MedicalRecordViewItem) Implements IList(Of MedicalRecordViewItem).Insert

    End Sub

    Public Sub New(ByVal owner As MedicalRecordView)
        mMedicalRecordView = owner
        mItems = New List(Of MedicalRecordViewItem)
    End Sub

    ''' <summary>
    ''' Rich-text and image elements are cloned by their own Clone and appended through Add, which
    ''' renumbers them by their new position. Elements of any other type are not copied, so the
    ''' clone can be shorter than the source.
    ''' </summary>
    Function Clone() As Object Implements ICloneable.Clone

        Dim cloned As New ElementList(mMedicalRecordView)

        For Each item As MedicalRecordViewItem In mItems
            If TypeOf item Is MedicalRecordViewRtfItem Then
                cloned.Add(item.Clone)
            ElseIf TypeOf item Is MedicalRecordViewImageItem Then
                cloned.Add(item.Clone)
            End If
        Next

        Return cloned
    End Function

    ''' <summary>
    ''' Equality needs the same view instance and count, then element-wise Equals in order. The view
    ''' is compared by identity, so equal content on two different views is unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        If Not TypeOf (obj) Is ElementList Then
            Return False
        End If

        Dim rtfList As ElementList = DirectCast(obj, ElementList)
        If rtfList.MedicalRecordView IsNot Me.MedicalRecordView Then
            Return False
        End If
        If rtfList.Count <> Me.Count Then
            Return False
        End If

        ' Each element's own Equals decides the match, so what counts as equal depends on the
        ' element type.
        For i As Integer = 0 To rtfList.Count - 1
            If Not rtfList(i).Equals(Me(i)) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
