Namespace Global.FENDAZA.PrintPreview

    ''' <summary>
    ''' Stands in for the product's own print-preview window, which is not part of this source: a
    ''' plain PrintPreviewDialog that the record view fills, maximises and shows.
    ''' </summary>
    Public Class AcPrintPreviewDialog
        Inherits PrintPreviewDialog
    End Class

End Namespace
