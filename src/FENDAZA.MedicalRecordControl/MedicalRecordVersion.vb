''' <summary>
''' Holds one version number of a medical record, along with who created and last updated it and
''' when, as seven public read-write properties over private fields. The seven-argument constructor
''' sets every field, and the parameterless one chains to it. Clone and Equals both work over the
''' same seven fields, so a clone always equals its source until one of them is changed. GetHashCode
''' mixes only the fields that Equals compares exactly, so equal instances hash alike.
''' </summary>
Public Class MedicalRecordVersion
    Implements ICloneable
    Private mVersion As Integer, mCreateUserID As Integer, mCreateUserName As String, mCreateDate As Date, mUpdateUserID As Integer, mUpdateUserName As String, mUpdateDate As Date

    Public Property Version As Integer
        Get
            Return mVersion
        End Get
        Set(ByVal value As Integer)
            mVersion = value
        End Set
    End Property

    Public Property CreateUserID As Integer
        Get
            Return mCreateUserID
        End Get
        Set(ByVal value As Integer)
            mCreateUserID = value
        End Set
    End Property

    Public Property CreateUserName As String
        Get
            Return mCreateUserName
        End Get
        Set(ByVal value As String)
            mCreateUserName = value
        End Set
    End Property

    Public Property CreateDate As Date
        Get
            Return mCreateDate
        End Get
        Set(ByVal value As Date)
            mCreateDate = value
        End Set
    End Property

    Public Property UpdateUserID As Integer
        Get
            Return mUpdateUserID
        End Get
        Set(ByVal value As Integer)
            mUpdateUserID = value
        End Set
    End Property

    Public Property UpdateUserName As String
        Get
            Return mUpdateUserName
        End Get
        Set(ByVal value As String)
            mUpdateUserName = value
        End Set
    End Property

    Public Property UpdateDate As Date
        Get
            Return mUpdateDate
        End Get
        Set(ByVal value As Date)
            mUpdateDate = value
        End Set
    End Property

    Public Sub New()
        ' Defaults are -1 for the version and both user IDs, empty names, and DateTime.MinValue
        ' for both dates, so two default-built instances compare equal.
        Me.New(-1, -1, String.Empty, DateTime.MinValue, -1, String.Empty, DateTime.MinValue)
    End Sub

    ''' <summary>
    ''' Stores each argument as given with no checks, so a Nothing name stays Nothing.
    ''' </summary>
    Public Sub New(ByVal version As Integer, ByVal createUserID As Integer, ByVal createUserName As String, ByVal createDate As Date, ByVal updateUserID As Integer, ByVal updateUserName As String, ByVal updateDate As Date)
        mVersion = version
        mCreateUserID = createUserID
        mCreateUserName = createUserName
        mCreateDate = createDate
        mUpdateUserID = updateUserID
        mUpdateUserName = updateUserName
        mUpdateDate = updateDate
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Every field is a value type or an immutable String, so copying the seven property values
        ' gives a fully independent object. The result is typed Object, so callers must cast it
        ' back.
        Return New MedicalRecordVersion(Me.Version, Me.CreateUserID, Me.CreateUserName, Me.CreateDate, Me.UpdateUserID, Me.UpdateUserName, Me.UpdateDate)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If
        ' TypeOf also accepts subclasses, so a derived instance with the same seven values counts
        ' as equal.
        If Not TypeOf obj Is MedicalRecordVersion Then
            Return False
        End If
        Dim other As MedicalRecordVersion = CType(obj, MedicalRecordVersion)
        ' The first field that differs returns False, and all seven must match for True.
        If Not (other.Version = Me.Version) Then
            Return False
        End If
        If Not (other.CreateUserID = Me.CreateUserID) Then
            Return False
        End If
        If Not ((other.CreateUserName) = Me.CreateUserName) Then
            Return False
        End If
        ' Date equality compares the full value including time of day, so two updates one second
        ' apart are unequal.
        If Not (other.CreateDate = Me.CreateDate) Then
            Return False
        End If
        If Not (other.UpdateUserID = Me.UpdateUserID) Then
            Return False
        End If
        If Not ((other.UpdateUserName) = Me.UpdateUserName) Then
            Return False
        End If
        If Not (other.UpdateDate = Me.UpdateDate) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Built from the fields Equals compares, leaving out the names, which Equals compares with
    ''' Nothing and "" as equal.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' XOR lets equal values cancel out. For example, Version 3 with CreateUserID 3 gives 3 Xor
        ' 3 = 0, so swapping two integer fields leaves the hash unchanged. Since the setters are
        ' public, changing a field of an instance used as a dictionary key changes its hash.
        Return mVersion Xor mCreateUserID Xor mCreateDate.GetHashCode() Xor mUpdateUserID Xor mUpdateDate.GetHashCode()
    End Function
End Class
