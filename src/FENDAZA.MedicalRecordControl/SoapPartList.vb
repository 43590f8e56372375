''' <summary>
''' Holds the five SOAP parts of a remark in fixed slots: 0 Free, 1 Subject, 2 Object, 3 Assessment,
''' 4 Plan. The constructor creates one part per slot. Callers reach a part by enum through the
''' default property or through the named properties. The integer Item is private, so a slot can be
''' read or replaced by number only through IList(Of SoapPart). Clone builds a new list holding a
''' clone of every part in the same order.
''' </summary>
Public Class SoapPartList : Implements IList(Of SoapPart), ICloneable


    ''' <summary>
    ''' Passed to the new list in Clone so the copies belong to the same view.
    ''' </summary>
    Private mMedicalRecordView As MedicalRecordView

    Private mParts As List(Of SoapPart)
    Default Public ReadOnly Property Parts(ByVal part As MedicalRecordViewSoapPart) As SoapPart
        Get
            ' Example: Parts(MedicalRecordViewSoapPart.Assessment), whose value is 4, returns slot
            ' 3. An undefined value such as 0 throws NotImplementedException.
            If (part = MedicalRecordViewSoapPart.Free) Then
                Return mParts(0)
            ElseIf (part = MedicalRecordViewSoapPart.Subject) Then
                Return mParts(1)
            ElseIf (part = MedicalRecordViewSoapPart.Object) Then
                Return mParts(2)
            ElseIf (part = MedicalRecordViewSoapPart.Assessment) Then
                Return mParts(3)
            ElseIf (part = MedicalRecordViewSoapPart.Plan) Then
                Return mParts(4)
            Else
                Throw New NotImplementedException
            End If
        End Get
    End Property

    Public Sub AddRange(ByVal items() As Page)

    End Sub

    Public ReadOnly Property Free() As SoapPart
        Get
            Return mParts(0)
        End Get
    End Property
    Public ReadOnly Property Subject() As SoapPart
        Get
            Return mParts(1)
        End Get
    End Property
    Public ReadOnly Property [Object]() As SoapPart
        Get
            Return mParts(2)
        End Get
    End Property
    Public ReadOnly Property Assessment() As SoapPart
        Get
            Return mParts(3)
        End Get
    End Property
    Public ReadOnly Property Plan() As SoapPart
        Get
            Return mParts(4)
        End Get
    End Property

    ''' <summary>
    ''' Private, so only code holding the list as IList(Of SoapPart) can use it. Replacing a slot
    ''' keeps the count unchanged.
    ''' </summary>
    Private Property Item(ByVal index As Integer) As SoapPart Implements IList(Of SoapPart).Item
        Get
            Return mParts(index)
        End Get
        Set(ByVal value As SoapPart)
            mParts(index) = value
        End Set
    End Property

    ''' <summary>
    ''' Appends after the constructed slots. The enum indexer and the named properties only ever
    ''' reach slots 0–4.
    ''' </summary>
    Public Sub Add(ByVal item As SoapPart) Implements IList(Of SoapPart).Add
        mParts.Add(item)
    End Sub

    Public Sub Clear() Implements IList(Of SoapPart).Clear

    End Sub

    Public Function Remove(ByVal item As SoapPart) As Boolean Implements IList(Of SoapPart).Remove

        Return True

    End Function

    Public Sub RemoveAt(ByVal index As Integer) Implements IList(Of SoapPart).RemoveAt

    End Sub

    Public Function Contains(ByVal item As SoapPart) As Boolean Implements ICollection(Of SoapPart).Contains
        Return mParts.Contains(item)
    End Function
    Public ReadOnly Property Count() As Integer Implements ICollection(Of SoapPart).Count
        Get
            Return mParts.Count
        End Get
    End Property
    Public ReadOnly Property IsReadOnly() As Boolean Implements ICollection(Of SoapPart).IsReadOnly
        Get
            Return False
        End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of SoapPart) Implements IEnumerable(Of SoapPart).GetEnumerator
        Return mParts.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator

        Return mParts.GetEnumerator
    End Function

    Private Sub CopyTo(array() As SoapPart, arrayIndex As Integer) Implements ICollection(Of SoapPart).CopyTo
        mParts.CopyTo(array, arrayIndex)
    End Sub

    Public Function IndexOf(ByVal item As SoapPart) As Integer Implements IList(Of SoapPart).IndexOf

        Return mParts.IndexOf(item)

    End Function

    Public Sub Insert(ByVal index As Integer, ByVal item As SoapPart) Implements IList(Of SoapPart).Insert
    End Sub

    ''' <summary>
    ''' The order of these adds defines the slot mapping that the indexer and the named properties
    ''' rely on.
    ''' </summary>
    Public Sub New(ByVal owner As MedicalRecordView)
        mMedicalRecordView = owner
        mParts = New List(Of SoapPart)

        mParts.Add(New SoapPart(MedicalRecordViewSoapPart.Free, owner))
        mParts.Add(New SoapPart(MedicalRecordViewSoapPart.Subject, owner))
        mParts.Add(New SoapPart(MedicalRecordViewSoapPart.Object, owner))
        mParts.Add(New SoapPart(MedicalRecordViewSoapPart.Assessment, owner))
        mParts.Add(New SoapPart(MedicalRecordViewSoapPart.Plan, owner))
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone

        Dim newList As New SoapPartList(mMedicalRecordView)
        ' The clones take the places of the five fresh parts.
        newList.mParts.Clear()

        ' Cloning in list order puts each clone in the slot its original occupied.
        For Each item As SoapPart In mParts

            newList.Add(CType(item.Clone, SoapPart))

        Next


        Return newList

    End Function

End Class
