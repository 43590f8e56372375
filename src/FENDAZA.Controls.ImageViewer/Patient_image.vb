Namespace Global.FENDAZA.Business

    ''' <summary>
    ''' Stands in for the business layer's record of one patient image, which is not part of this
    ''' source: the four properties the viewers read. The viewers also take it as drag data.
    ''' </summary>
    Public Class Patient_image

        Public Property File_name As String

        Public Property Photo_date As Date

        Public Property Tag As String

        Public Property Memo As String

    End Class

End Namespace
