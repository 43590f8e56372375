''' <summary>
''' The record model's copies and comparisons, the utility functions and the debug renderer.
''' </summary>
Public Class MedicalRecordModelTests

    Private Shared Function FilledPage(view As MedicalRecordView) As Page
        Dim aPage As Page = AddPage(view, 5)
        aPage.Remark.SoapParts.Subject.AppendRtf(Rtf("Headache"))
        aPage.Remark.SoapParts.Object.AppendImage(Solid(20, 10, Color.Red), 2, 3, New Size(100, 60), "scan.png")
        ' An image entry that holds no picture yet.
        aPage.Remark.SoapParts.Free.Elements.Add(New MedicalRecordViewImageItem(view))
        ' The prefix is set after AddDosage returns, so the clone test can check that a field not
        ' passed to the constructor is copied too.
        AddDosage(aPage, DosageCategory.DivisionCode_21, "Aspirin", 3, "T").Items(0).Prefix = "Rp "
        Return aPage
    End Function

    <Fact>
    Public Sub PageCloneIsAnEqualDeepCopy()
        Dim view As New MedicalRecordView()
        Dim original As Page = FilledPage(view)
        ' Clone returns Object, hence the cast; Equal compares by content, while the NotSame
        ' checks show the nested remark and dosage objects are new instances, not shared with the
        ' original.
        Dim copy As Page = CType(original.Clone(), Page)

        Assert.Equal(original, copy)
        Assert.NotSame(original.Remark, copy.Remark)
        Assert.NotSame(original.Prescription.Dosages(0), copy.Prescription.Dosages(0))
        ' The image is at index 1 of the Object part's elements; its ExtraPath surviving the clone
        ' shows image-only fields are carried over.
        Assert.Equal("scan.png", CType(copy.Remark.SoapParts.Object.Elements(1), MedicalRecordViewImageItem).ExtraPath)
        Assert.Equal("Rp ", copy.Prescription.Dosages(0).Items(0).Prefix)

        ' The element list, the part list and a plain section copy on their own too.
        Assert.Equal(original.Remark.SoapParts.Object.Elements, original.Remark.SoapParts.Object.Elements.Clone())
        ' The part list clones to five parts, the same count as the named parts used across these
        ' tests.
        Dim parts As SoapPartList = CType(original.Remark.SoapParts.Clone(), SoapPartList)
        Assert.Equal(5, parts.Count)
        Assert.Equal(original.Remark.SoapParts.Subject, parts.Subject)
        ' A section built straight from a type and a view, outside any page, still copies its
        ' Bounds through Clone.
        Dim plain As New Section(MedicalRecordViewSectionType.Remark, view)
        plain.Bounds = New Rectangle(1, 2, 3, 4)
        Assert.Equal(plain.Bounds, CType(plain.Clone(), Section).Bounds)

        ' Each change from here is made on a fresh clone, so every NotEqual isolates one field:
        ' element text, a one-pixel difference in image bounds, a dosage quantity and the doctor.
        copy.Remark.SoapParts.Subject.Elements(0).SetValue(Rtf("Fever"))
        Assert.NotEqual(original, copy)
        copy = CType(original.Clone(), Page)
        copy.Remark.SoapParts.Object.Elements(1).Bounds = New Rectangle(0, 0, 100, 61)
        Assert.NotEqual(original, copy)
        copy = CType(original.Clone(), Page)
        copy.Prescription.Dosages(0).Items(0).Quantity = 4
        Assert.NotEqual(original, copy)
        copy = CType(original.Clone(), Page)
        copy.Doctor = "Dr Lee"
        Assert.NotEqual(original, copy)
        ' A page filled the same way but on a new view still compares unequal, so equality rests
        ' on more than the values FilledPage sets.
        Assert.NotEqual(original, CType(FilledPage(New MedicalRecordView()).Clone(), Page))
    End Sub

    <Fact>
    Public Sub DosageItemsCompareNothingAndEmptyNamesApart()
        Dim view As New MedicalRecordView()
        Dim aDosage As New Dosage(view, 1, DosageCategory.DivisionCode_40)
        ' A Nothing name is accepted and still lets both the item and its dosage equal their
        ' clones.
        Dim item As New DosageItem(aDosage, 0, Nothing, 1, "T")
        aDosage.Items.Add(item)
        Assert.Equal(aDosage, aDosage.Clone())
        Assert.Equal(item, item.Clone())
        Dim emptyName As DosageItem = CType(item.Clone(), DosageItem)
        ' Nothing and the empty string are told apart, so a cleared name does not equal a missing
        ' one.
        emptyName.Name = ""
        Assert.NotEqual(item, emptyName)
        Dim otherCategory As Dosage = CType(aDosage.Clone(), Dosage)
        otherCategory.Category = DosageCategory.DivisionCode_50
        Assert.NotEqual(aDosage, otherCategory)
    End Sub

    <Fact>
    Public Sub VersionListsCompareEveryFieldInOrder()
        ' The two versions share their second and third arguments and differ in all the rest.
        Dim first As New MedicalRecordVersion(1, 10, "Alice", New Date(2024, 1, 1), 11, "Bob", New Date(2024, 1, 2))
        Dim second As New MedicalRecordVersion(2, 10, "Alice", New Date(2024, 2, 1), 12, "Carol", New Date(2024, 2, 2))
        Dim list As New MedicalRecordVersionList()
        list.Add(first)
        list.Add(second)

        Dim copy As MedicalRecordVersionList = CType(list.Clone(), MedicalRecordVersionList)
        Assert.Equal(list, copy)
        Assert.NotSame(first, copy(0))
        ' Changing only the copy's update user name breaks equality and leaves the original's
        ' value as it was, so the list clone copies each version.
        copy(1).UpdateUserName = "Dave"
        Assert.NotEqual(list, copy)
        Assert.Equal("Carol", second.UpdateUserName)

        Dim reversed As New MedicalRecordVersionList()
        reversed.Add(second)
        reversed.Add(first)
        ' The same two versions in reverse order compare unequal, so list equality is positional.
        Assert.NotEqual(list, reversed)
    End Sub

    <Fact>
    Public Sub IndexOfGivesThePositionInTheListOrMinusOne()
        Dim view As New MedicalRecordView()
        Dim versions As New MedicalRecordVersionList()
        Dim second As New MedicalRecordVersion(2, 10, "Alice", New Date(2024, 2, 1), 12, "Carol", New Date(2024, 2, 2))
        versions.Add(second)
        Assert.Equal(0, versions.IndexOf(second))
        ' A default-constructed version is not in the list and gives -1.
        Assert.Equal(-1, versions.IndexOf(New MedicalRecordVersion()))

        Dim aPage As Page = AddPage(view, 1)
        Dim elements As ElementList = aPage.Remark.SoapParts.Plan.Elements
        For Each text As String In {"one", "two", "three"}
            elements.AddRtf(Rtf(text))
        Next
        Dim third As MedicalRecordViewItem = elements(2)
        ' Removing the first element moves the held item from index 2 to 1, so IndexOf reports the
        ' current position, not one fixed when the item was added.
        elements.RemoveAt(0)
        Assert.Equal(1, elements.IndexOf(third))

        Dim items As New SoapSection(aPage, Nothing)
        ' The same item added to a second collection is found at that collection's own index.
        items.Add(third)
        Assert.Equal(0, items.IndexOf(third))

        Dim aDosage As Dosage = AddDosage(aPage, DosageCategory.DivisionCode_21, "Aspirin", 3, "T")
        ' An item built for the dosage but never added to its list gives -1.
        Assert.Equal(-1, aDosage.Items.IndexOf(New DosageItem(aDosage, 0, "Antacid", 2, "T")))

        Dim extra As New PrescriptionListColumnHeader(view, PrescriptionListColumnType.Quantity)
        view.PrescriptionColumns.Add(extra)
        ' The view already holds five prescription columns, so the appended header lands at index
        ' 5.
        Assert.Equal(5, view.PrescriptionColumns.IndexOf(extra))
        Assert.Equal(-1, view.PrescriptionColumns.IndexOf(New PrescriptionListColumnHeader(view, 1, PrescriptionListColumnType.Category, "")))
    End Sub

    <Fact>
    Public Sub UtilityConvertsMeasuresCombinesAndLabels()
        ' StartsWith leaves room for characters the conversion may add after the text.
        Assert.StartsWith("Plain text", MedicalRecordViewUtility.ConvertToText(Rtf("Plain text")))
        Using bmp As New Bitmap(10, 10), g As Graphics = Graphics.FromImage(bmp)
            ' Empty RTF measures zero wide yet 18 high.
            Assert.Equal(New Size(0, 18), MedicalRecordViewUtility.MeasureRtf("", 200, g))
            Dim wide As Size = MedicalRecordViewUtility.MeasureRtf(Rtf("one two three four five six"), 1000, g)
            ' At a 60-pixel limit the same text wraps: the width stays within 60 and the height
            ' exceeds the 1000-pixel measure.
            Dim narrow As Size = MedicalRecordViewUtility.MeasureRtf(Rtf("one two three four five six"), 60, g)
            Assert.True(narrow.Height > wide.Height)
            Assert.True(narrow.Width <= 60)
        End Using

        ' With True the two fragments come out separated by a line feed in the plain text.
        Dim combined As String = MedicalRecordViewUtility.ConvertToText(MedicalRecordViewUtility.RtfComnbine(Rtf("First"), Rtf("Second"), SystemFonts.DefaultFont, True))
        Assert.StartsWith("First" & vbLf & "Second", combined)

        ' An 800 x 600 image fit into 200 x 200 scales by 200 / 800 = 0.25 to 200 x 150, keeping
        ' its aspect ratio; the 100 x 50 image below already fits and keeps its size instead of
        ' being enlarged.
        Using thumb As Image = MedicalRecordViewUtility.ThumbnailFromImage(Solid(800, 600, Color.Green), New Size(200, 200), Color.White)
            Assert.Equal(New Size(200, 150), thumb.Size)
        End Using
        Using thumb As Image = MedicalRecordViewUtility.ThumbnailFromImage(Solid(100, 50, Color.Green), New Size(200, 200), Color.White)
            Assert.Equal(New Size(100, 50), thumb.Size)
        End Using
        ' A missing image or a zero width in the target size throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() MedicalRecordViewUtility.ThumbnailFromImage(Nothing, New Size(1, 1), Color.White))
        Assert.Throws(Of ArgumentException)(Function() MedicalRecordViewUtility.ThumbnailFromImage(Solid(1, 1, Color.Green), New Size(0, 5), Color.White))

        ' Each category maps to a fixed label, and Undefined gets a label of its own.
        Assert.Equal("内服薬剤", MedicalRecordViewUtility.GetCategory(DosageCategory.DivisionCode_21))
        Assert.Equal("不明", MedicalRecordViewUtility.GetCategory(DosageCategory.Undefined))
    End Sub

    <Fact>
    Public Sub DebugRendererOutlinesTheViewAndMarksTheFreePart()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 400, 300)
            Dim aPage As Page = AddPage(view, 1)
            aPage.Remark.SoapParts.Free.AppendRtf(Rtf("Note"))
            ' Measuring followed by Refresh lays the page out, so the Free part's and the page's
            ' Bounds hold positions for the pixel checks.
            view.Measuring = True
            view.Refresh()
            Using bmp As New Bitmap(400, 300), g As Graphics = Graphics.FromImage(bmp)
                ' The renderer draws into the test bitmap rather than the control, so its output
                ' can be read pixel by pixel.
                Call New DebugRenderer(view).Refresh(g)
                Dim free As Rectangle = aPage.Remark.SoapParts.Free.Bounds
                ' Pink must be on the Free part's top edge, and beige five pixels below it further
                ' right.
                Assert.Equal(Color.Pink.ToArgb(), bmp.GetPixel(100, free.Top).ToArgb())
                Assert.Equal(Color.Beige.ToArgb(), bmp.GetPixel(320, free.Top + 5).ToArgb())
                ' A strip one pixel wide and 100 high just below the page must hold more than 20
                ' pink pixels.
                Assert.True(CountPixels(bmp, New Rectangle(0, aPage.Bounds.Bottom + 1, 1, 100), Function(c) c.ToArgb() = Color.Pink.ToArgb()) > 20)
            End Using
        End Using
    End Sub

End Class
