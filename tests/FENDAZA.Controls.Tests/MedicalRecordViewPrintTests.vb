Imports System.Drawing.Printing
Imports FENDAZA.PrintPreview

''' <summary>
''' The record view's print previews, read back through the preview dialog's document. These need
''' cupsd with a default printer (the README says how).
''' </summary>
Public Class MedicalRecordViewPrintTests

    ''' <summary>
    ''' Two examination dates and record ids, matched by position with the two pages
    ''' AddLongAndShortRecords builds.
    ''' </summary>
    Private Shared ReadOnly Dates As New List(Of DateTime) From {New DateTime(2024, 5, 1), New DateTime(2024, 6, 1)}
    Private Shared ReadOnly Ids As New List(Of Integer) From {11, 12}

    ''' <summary>
    ''' Prints the open preview's document again into page images and closes the preview.
    ''' </summary>
    Private Shared Function PrintAgain(landscape As Boolean) As PreviewPageInfo()
        ' Single fails unless exactly one preview dialog is open, so each preview call must be
        ' followed by this closing step.
        Dim dialog As AcPrintPreviewDialog = Application.OpenForms.OfType(Of AcPrintPreviewDialog)().Single()
        Assert.Equal(landscape, dialog.Document.DefaultPageSettings.Landscape)
        ' Mono reports no printable area; give the one a printer reports, portrait as always.
        AddHandler dialog.Document.QueryPageSettings, Sub(s, e) GetType(PageSettings).GetField("printableArea", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(e.PageSettings, New RectangleF(0, 0, 780, 1070))
        ' Print runs the document's page events through the preview controller, which collects
        ' each sheet as an image returned in page order.
        Dim controller As New PreviewPrintController()
        dialog.Document.PrintController = controller
        dialog.Document.Print()
        dialog.Close()
        Return controller.GetPreviewPageInfo()
    End Function

    ''' <summary>
    ''' Tells, per sheet, whether anything was drawn inside the page frame.
    ''' </summary>
    Private Shared Function PrintedSheets() As Boolean()
        ' A sheet counts as printed when any dark pixel falls in the 700 x 1000 area starting at
        ' (45, 75); each page image is copied into a Bitmap for pixel access.
        Return PrintAgain(False).Select(Function(sheet) CountPixels(New Bitmap(sheet.Image), New Rectangle(45, 75, 700, 1000), AddressOf IsDark) > 0).ToArray()
    End Function

    Private Shared Sub AddLongAndShortRecords(view As MedicalRecordView, pages As PageList)
        Dim longPage As New Page(view, Dates(0))
        longPage.Medicalrecord72Id = 11
        ' The 160 lines joined by line feeds give the first record more text than one sheet holds,
        ' while the second stays short and adds a dosage.
        longPage.Remark.SoapParts.Subject.AppendRtf(Rtf(String.Join(vbLf, Enumerable.Range(1, 160).Select(Function(i) "Line " & i))))
        pages.Add(longPage)
        Dim shortPage As New Page(view, Dates(1))
        shortPage.Medicalrecord72Id = 12
        shortPage.Remark.SoapParts.Subject.AppendRtf(Rtf("Short"))
        AddDosage(shortPage, DosageCategory.DivisionCode_21, "Aspirin", 3, "T")
        pages.Add(shortPage)
        ' Layout is measured once here, before any preview is opened.
        view.Measuring = True
        view.Refresh()
    End Sub

    <Fact>
    Public Sub PrintPreviewContinuesALongRecordOnFurtherSheets()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            AddLongAndShortRecords(view, view.Pages)
            ' Without ids the examination dates find the records.
            For Each medicalIds As List(Of Integer) In {Ids, Nothing}
                view.PrintPreview(Dates, "123", "Taro", medicalIds)
                Dim sheets As Boolean() = PrintedSheets()
                ' Three to five sheets, each with content: the long record continues over several
                ' and the short one adds its own.
                Assert.InRange(sheets.Length, 3, 5)
                Assert.All(sheets, AddressOf Assert.True)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PrintPreview2PrintsEachRecordOnOneSheet()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            AddLongAndShortRecords(view, view.Pages)
            ' Unlike PrintPreview, the two records give exactly two sheets, both printed.
            view.PrintPreview2(Dates, "123", "Taro", Ids, True)
            Assert.Equal({True, True}, PrintedSheets())
        End Using
    End Sub

    <Fact>
    Public Sub PrintPreview73PrintsTheRecordsOfTheGivenList()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            ' The records go into a separate list passed to PrintPreview73, not into view.Pages.
            Dim pages73 As New PageList(view)
            AddLongAndShortRecords(view, pages73)
            view.PrintPreview73(Dates, "123", "Taro", pages73, Ids)
            Dim sheets As Boolean() = PrintedSheets()
            Assert.InRange(sheets.Length, 3, 5)
            Assert.All(sheets, AddressOf Assert.True)
        End Using
    End Sub

    <Fact>
    Public Sub PrintOnlyImagePrintsTheActiveImageOrSaysThereIsNone()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            aPage.Remark.SoapParts.Free.AppendImage(Solid(300, 200, Color.Navy), 1, 2, New Size(150, 100), "")
            view.Measuring = True
            view.Refresh()

            ' With no image selected, PrintOnlyImage shows one message box and opens no preview.
            Assert.Equal(1, CloseMessageBoxes(AddressOf view.PrintOnlyImage))
            Assert.Empty(Application.OpenForms.OfType(Of AcPrintPreviewDialog)())

            Click(view, Center(aPage.Remark.SoapParts.Free.Elements(1).Bounds))
            ' Once the image is clicked, the preview prints in landscape on one sheet, navy in the
            ' middle but not five pixels from the top edge.
            view.PrintOnlyImage()
            Dim sheet As PreviewPageInfo = PrintAgain(True).Single()
            Using bmp As New Bitmap(sheet.Image)
                Assert.Equal(Color.Navy.ToArgb(), bmp.GetPixel(bmp.Width \ 2, bmp.Height \ 2).ToArgb())
                Assert.NotEqual(Color.Navy.ToArgb(), bmp.GetPixel(bmp.Width \ 2, 5).ToArgb())
            End Using
        End Using
    End Sub

End Class
