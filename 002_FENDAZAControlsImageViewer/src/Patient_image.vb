Namespace Global.FENDAZA.Business

    ''' <summary>
    ''' The record of one patient image that the viewers show and take as drag data.
    ''' </summary>
    Public Class Patient_image

        Public Property File_name As String

        Public Property Photo_date As Date

        Public Property Tag As String

        Public Property Memo As String

    End Class

End Namespace
