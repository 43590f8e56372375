''' <summary>
''' Holds one picture shown in a medical record view, along with its file and image numbers and an
''' extra path, and owns that picture: SetImage and Dispose both dispose the picture held before.
''' The display size lives in the inherited Bounds and comes from the size passed in. Clone gives
''' each copy its own picture, and Equals compares only size and the two ids.
''' </summary>
Public Class MedicalRecordViewImageItem
    Inherits MedicalRecordViewItem
    Implements IDisposable


    Private mImage As Drawing.Image
    Private mFileId As Integer
    Private mImageId As Integer
    Public Property ExtraPath As String = ""

    Public Property Image As Drawing.Image
        Get
            Return mImage
        End Get
        Set(ByVal value As Drawing.Image)
            mImage = value
        End Set
    End Property

    Public Property FileId As Integer
        Get
            Return mFileId
        End Get
        Set(ByVal value As Integer)
            mFileId = value
        End Set
    End Property

    Public Property ImageId As Integer
        Get
            Return mImageId
        End Get
        Set(ByVal value As Integer)
            mImageId = value
        End Set
    End Property


    Public Sub New(ByVal owner As MedicalRecordView)
        Me.New(owner, Nothing, 0, 0, Size.Empty, "")
    End Sub


    ''' <summary>
    ''' Bounds is read before it is set, so X and Y stay as the base constructor leaves them, 0 and
    ''' 0. Only width and height come from imageSize.
    ''' </summary>
    Public Sub New(ByVal owner As MedicalRecordView, ByVal image As Drawing.Image, ByVal fileId As Integer, ByVal imageId As Integer, ByVal imageSize As Drawing.Size, ByVal exPath As String)
        MyBase.New(owner)
        Me.ItemType = MedicalRecordViewItemType.Image
        mImage = image
        mFileId = fileId
        mImageId = imageId
        Me.ExtraPath = exPath
        Me.Bounds = New Rectangle(Me.Bounds.X, Me.Bounds.Y, imageSize.Width, imageSize.Height)
    End Sub

    ''' <summary>
    ''' The old picture is disposed before the new one is stored, so callers must not keep using it.
    ''' The position stays and the size becomes displaySize.
    ''' </summary>
    Public Sub SetImage(ByVal image As Drawing.Image, ByVal displaySize As Drawing.Size)
        If mImage IsNot Nothing Then
            mImage.Dispose()
        End If
        mImage = image
        Me.Bounds = New Rectangle(Me.Bounds.X, Me.Bounds.Y, displaySize.Width, displaySize.Height)
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        If mImage IsNot Nothing Then
            mImage.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Image.Clone gives the copy a separate picture, so disposing one item leaves the other's
    ''' picture usable. Only the size is passed on, so the copy starts at 0,0.
    ''' </summary>
    Public Overrides Function Clone() As Object
        Return New MedicalRecordViewImageItem(Me.MedicalRecordView, If(mImage Is Nothing, Nothing, mImage.Clone), mFileId, mImageId, Me.Bounds.Size, Me.ExtraPath)
    End Function

    ''' <summary>
    ''' Location, ExtraPath and pixels are ignored. Two 100 by 80 items with the same ImageId and
    ''' FileId are equal even when placed apart.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        If TypeOf obj Is MedicalRecordViewImageItem = False Then
            Return False
        End If
        Dim target As MedicalRecordViewImageItem = DirectCast(obj, MedicalRecordViewImageItem)
        If target.Bounds.Width <> Bounds.Width Then
            Return False
        End If
        If target.Bounds.Height <> Bounds.Height Then
            Return False
        End If
        If target.ImageId <> Me.ImageId Then
            Return False
        End If
        If target.mFileId <> Me.mFileId Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Unlike SetImage, this neither disposes the previous picture nor changes Bounds.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal value As Object)
        Me.Image = value
    End Sub

End Class
