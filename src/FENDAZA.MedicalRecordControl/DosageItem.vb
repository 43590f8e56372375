' Models one drug line inside a dosage and places it on the medical record view. Each item keeps a
' reference to its owning Dosage and, through it, to the view. The view's scroll offset turns the
' item's stored Bounds into the on-screen Top and Bottom that IOffsetControllable needs. Clone and
' Equals let callers copy an item and compare copies; equality covers content and position but not
' layout.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports FENDAZA.PrintPreview.TextFormatter

''' <summary>
''' One drug line of a dosage: its name, quantity and unit.
''' </summary>
Public Class DosageItem
    Implements ICloneable
    Implements IOffsetControllable

    Private mMedicalRecordView As MedicalRecordView
    Private mDosage As Dosage
    Private mIndex As Integer
    Private mName As String
    Private mQuantity As Decimal
    Private mUnit As String

    Public Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal value As Integer)
            mIndex = value
        End Set
    End Property

    Public Property Dosage() As Dosage
        Get
            Return mDosage
        End Get
        Set(ByVal value As Dosage)
            mDosage = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property Quantity() As Decimal
        Get
            Return mQuantity
        End Get
        Set(ByVal value As Decimal)
            mQuantity = value
        End Set
    End Property

    Public Property Unit() As String
        Get
            Return mUnit
        End Get
        Set(ByVal value As String)
            mUnit = value
        End Set
    End Property


    Private mBounds As Rectangle
    Public Property Bounds() As Rectangle
        Get
            Return mBounds
        End Get
        Set(ByVal value As Rectangle)
            mBounds = value
        End Set
    End Property
    Public Property MedicalRecordView() As MedicalRecordView
        Get
            Return mMedicalRecordView
        End Get
        Set(ByVal value As MedicalRecordView)
            mMedicalRecordView = value
        End Set
    End Property

    ''' <summary>
    ''' Bounds are held in document coordinates, and subtracting the view's ViewOffset gives the
    ''' on-screen edge; for example, Bounds.Top 300 with ViewOffset 120 gives 180. If the view is
    ''' Nothing, this throws.
    ''' </summary>
    Public ReadOnly Property Top() As Integer Implements IOffsetControllable.Top
        Get
            Return Me.Bounds.Top + mMedicalRecordView.ViewOffset * -1
        End Get
    End Property
    ''' <summary>
    ''' Applies the same shift as Top to the bottom edge.
    ''' </summary>
    Public ReadOnly Property Bottom() As Integer Implements IOffsetControllable.Bottom
        Get
            Return Me.Bounds.Bottom + mMedicalRecordView.ViewOffset * -1
        End Get
    End Property
    Public Property Prefix() As String = ""
    Public Property Postfix() As String = ""

    Public Sub New(ByVal owner As Dosage)
        Me.New(owner, 0, String.Empty, 0, String.Empty)
    End Sub

    ''' <summary>
    ''' The owner must not be Nothing because the view is read from it here, so an item starts on
    ''' its dosage's view.
    ''' </summary>
    Public Sub New(ByVal owner As Dosage, ByVal index As Integer, ByVal name As String, ByVal quantity As Decimal, ByVal unit As String, Optional pre As String = "", Optional post As String = "")
        mDosage = owner
        mMedicalRecordView = owner.MedicalRecordView
        mIndex = index
        mName = name
        mQuantity = quantity
        mUnit = unit
        Me.Prefix = pre
        Me.Postfix = post
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' The copy is built from the same Dosage, so its view comes from the dosage and not from
        ' this item's MedicalRecordView property, if the two ever differ.
        Dim cloned As New DosageItem(mDosage)
        With cloned
            .Index = mIndex
            .Name = mName
            .Quantity = mQuantity
            .Unit = mUnit
            .Bounds = mBounds
            .Prefix = Me.Prefix
            .Postfix = Me.Postfix
        End With
        Return cloned
    End Function

    ''' <summary>
    ''' Two items are equal when they share the same view instance, Index, Name, Quantity and Unit.
    ''' Dosage, Bounds, Prefix and Postfix are not compared, so a copy with other bounds still
    ''' counts as equal.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        If Not TypeOf (obj) Is DosageItem Then
            Return False
        End If
        Dim item As DosageItem = DirectCast(obj, DosageItem)

        If item.MedicalRecordView IsNot MedicalRecordView Then
            Return False
        End If

        If item.Index <> Me.Index Then
            Return False
        End If

        ' Nothing is checked on its own because VB's <> treats Nothing like an empty string; with
        ' these branches, a Nothing name and an empty name count as different.
        If item.Name Is Nothing Then
            If Me.Name IsNot Nothing Then
                Return False
            End If
        ElseIf Me.Name Is Nothing Then
            Return False
        ElseIf item.Name <> Me.Name Then
            Return False
        End If

        ' Decimal comparison ignores scale, so 2.0 and 2.00 match.
        If item.Quantity <> Me.Quantity Then
            Return False
        End If

        If item.Unit Is Nothing Then
            If Me.Unit IsNot Nothing Then
                Return False
            End If
        ElseIf Me.Unit Is Nothing Then
            Return False
        ElseIf item.Unit <> Me.Unit Then
            Return False
        End If
        Return True
    End Function
End Class
