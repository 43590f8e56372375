''' <summary>
''' Represents one prescription entry in a MedicalRecordView: an ordered list of DosageItems plus an
''' index, a category, layout bounds and a back-reference to its DosageList. Renderers read Index
''' and Bounds to lay out and shade rows. Clone produces a copy with its own item list, and Equals
''' compares content but ignores layout.
''' </summary>
Public Class Dosage
	Implements ICloneable

	Public Sub New(ByVal owner As MedicalRecordView)
		Me.New(owner, 0, DosageCategory.Undefined)
	End Sub
	''' <summary>
	''' The single-argument overload chains here with index 0 and DosageCategory.Undefined.
	''' </summary>
	Public Sub New(ByVal owner As MedicalRecordView, ByVal index As Integer, ByVal category As DosageCategory)

		mMedicalRecordView = owner
		mIndex = index
		mCategory = category
		' The item list is created with the same owner view, so items and dosage share one view.
		mItems = New DosageItemList(owner)
	End Sub

	Private mMedicalRecordView As MedicalRecordView

	Private mDosageList As DosageList

	Public Property Index() As Integer
		Get
			Return mIndex
		End Get
		Set(ByVal value As Integer)
			mIndex = value
		End Set
	End Property
	Private mIndex As Integer

	Public Property Category() As DosageCategory
		Get
			Return mCategory
		End Get
		Set(ByVal value As DosageCategory)
			mCategory = value
		End Set
	End Property
	Private mCategory As DosageCategory

	Public ReadOnly Property Items() As DosageItemList
		Get
			Return mItems
		End Get
	End Property

	Private mItems As DosageItemList

	Public Property MedicalRecordView() As MedicalRecordView
		Get
			Return mMedicalRecordView
		End Get
		Set(ByVal value As MedicalRecordView)
			mMedicalRecordView = value
		End Set
	End Property

	Public Property Bounds() As Rectangle
		Get
			Return mBounds
		End Get
		Set(ByVal Value As Rectangle)
			mBounds = Value
		End Set
	End Property
	Private mBounds As Rectangle

	Public Property DosageList() As DosageList
		Get
			Return mDosageList
		End Get
		Set(ByVal Value As DosageList)
			mDosageList = Value
		End Set
	End Property

	#Region "ICloneable Members"
	''' <summary>
	''' This is a partial deep copy. The view and the DosageList are shared by reference, while each
	''' DosageItem is cloned into the new list.
	''' </summary>
	Public Function Clone() As Object Implements ICloneable.Clone

		Dim lClone As New Dosage(mMedicalRecordView)

		With lClone
			.Index = mIndex
			If Not Me.DosageList Is Nothing Then
				' When DosageList is Nothing, the clone keeps the Nothing it got from the
				' constructor.
				.DosageList = Me.DosageList
			End If
			.Category = mCategory

			For Each lDosageItem As DosageItem In Items
				' The items are added in their original order, which matters because Equals
				' compares them by position.
				lClone.Items.Add(lDosageItem.Clone)
			Next

			.Bounds = mBounds

		End With
		Clone = lClone
	End Function
	#End Region

	''' <summary>
	''' Equality requires the very same view instance, the same Index and Category, and pairwise
	''' equal items in the same order. Bounds and DosageList are not compared, so a clone that is
	''' moved in the layout still equals its source.
	''' </summary>
	Public Overrides Function Equals(ByVal obj As Object) As Boolean
		If obj Is Nothing Then
			Return False
		End If
		If Not (TypeOf obj Is Dosage) Then
			Return False
		End If
		Dim other As Dosage = DirectCast(obj, Dosage)
		If Not other.MedicalRecordView Is Me.MedicalRecordView Then
			Return False
		End If
		If Not other.Index = Index Then
			Return False
		End If
		If Not other.Category = Category Then
			Return False
		End If
		' The counts are checked first so that the indexed loop below never reads past the end of
		' the other list.
		If Not other.Items.Count = Items.Count Then
			Return False
		End If
		For i As Integer = 0 To Items.Count - 1
			If Not other.Items(i).Equals(Items(i)) Then
				Return False
			End If
		Next
		Return True
	End Function
End Class
