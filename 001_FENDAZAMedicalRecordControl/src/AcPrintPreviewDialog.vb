Namespace Global.FENDAZA.PrintPreview

    ''' <summary>
    ''' Print preview window of the record view: a plain PrintPreviewDialog.
    ''' </summary>
    Public Class AcPrintPreviewDialog
        Inherits PrintPreviewDialog
    End Class

End Namespace
