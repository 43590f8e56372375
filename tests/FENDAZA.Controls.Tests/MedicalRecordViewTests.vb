''' <summary>
''' The record view as a host program uses it: a form holding the view, pages filled through
''' Pages.Add, the SOAP parts and the prescription dosages.
''' </summary>
Public Class MedicalRecordViewTests

    <Fact>
    Public Sub ShowsPagesWithHeaderPartsImagesAndPrescriptionRows()
        ' Measuring is set before each Refresh so the layout is recomputed; the assertions below
        ' read the bounds left by the second of the two passes.
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            aPage.Remark.SoapParts.Subject.AppendRtf(Rtf("Cough for three days"))
            ' The element is placed at the requested 120 by 90, not at the 100 by 80 of the bitmap
            ' itself, as the bounds check further down shows.
            aPage.Remark.SoapParts.Object.AppendImage(Solid(100, 80, Color.Black), 1, 7, New Size(120, 90), "")
            Dim aDosage As Dosage = AddDosage(aPage, DosageCategory.DivisionCode_21, "Aspirin", 3, "T")
            Dim rendered As Boolean = False
            AddHandler view.Rendered, Sub(s, e) rendered = True
            ' Adding a Quantity column makes the view shrink the Name column, which the width
            ' check below relies on.
            Dim extra As New PrescriptionListColumnHeader(view, PrescriptionListColumnType.Quantity)
            view.PrescriptionColumns.Add(extra)

            view.Measuring = True
            view.Refresh()
            view.Measuring = True
            view.Refresh()

            Assert.True(rendered)
            Assert.False(view.vScrollBar.Visible)
            ' With no scroll bar shown, the header still spans the client width minus the bar's
            ' width, and is 65 high.
            Assert.Equal(New Rectangle(0, 0, 600 - view.vScrollBar.Width, 65), aPage.HeaderBounds)
            Dim subject As SoapPart = aPage.Remark.SoapParts.Subject
            Assert.Equal(aPage.HeaderBounds.Bottom, subject.Bounds.Top)
            Assert.True(subject.Bounds.Height > 18)
            ' Assessment holds no content here, so it keeps a zero height while Subject grows past
            ' one text line.
            Assert.Equal(0, aPage.Remark.SoapParts.Assessment.Bounds.Height)
            ' An image is never first: an empty text element goes before it.
            Dim image As MedicalRecordViewItem = aPage.Remark.SoapParts.Object.Elements(1)
            ' The image sits right of the part labels, 2 pixels below the bottom of the text
            ' element before it.
            Assert.Equal(New Rectangle(view.SoapPartLabelWidth, aPage.Remark.SoapParts.Object.Elements(0).Bounds.Bottom + 2, 120, 90), image.Bounds)
            Dim item As DosageItem = aDosage.Items(0)
            Assert.Equal(aPage.Prescription.HeaderBounds.Bottom, item.Bounds.Top)
            ' A dosage item begins after the number and category columns, so its left edge is the
            ' sum of their two widths.
            Assert.Equal(view.PrescriptionNoColumnWidth + view.PrescriptionCategoryColumnWidth, item.Bounds.Left)
            Assert.Equal(aPage.Prescription.Bounds.Bottom, aPage.Bounds.Bottom)
            ' Every column takes its type's width, and Name what the others leave beside the bar.
            Assert.Equal(view.PrescriptionQuantityColumnWidth, extra.Width)
            ' Name takes the remainder: for example, with a 17-pixel bar and other columns summing
            ' to 300, Name gets 600 - 17 - 300 = 283.
            Assert.Equal(600 - view.vScrollBar.Width - view.PrescriptionColumns.Where(Function(h) h.ColumType <> PrescriptionListColumnType.Name).Sum(Function(h) h.Width), view.PrescriptionColumns(2).Width)

            ' The snapshot is drawn by the renderer off-screen, so pixel checks do not depend on
            ' the window being on top.
            Using bmp As Bitmap = Snapshot(view)
                ' Header band, page icon and the title, version and create/update lines in it.
                Assert.Equal(Color.FromArgb(66, 85, 121).ToArgb(), bmp.GetPixel(200, 62).ToArgb())
                Assert.True(CountPixels(bmp, New Rectangle(5, 5, 16, 16), AddressOf IsLight) > 20)
                Assert.True(CountPixels(bmp, New Rectangle(30, 4, 200, 16), AddressOf IsLight) > 20)
                Assert.True(CountPixels(bmp, New Rectangle(aPage.HeaderBounds.Right - 60, 4, 50, 16), AddressOf IsLight) > 5)
                Assert.True(CountPixels(bmp, New Rectangle(aPage.HeaderBounds.Right - 312, 25, 300, 36), AddressOf IsLight) > 50)
                ' Part label and text, the image, and the dosage's number, category, name,
                ' quantity and unit columns.
                Assert.True(CountPixels(bmp, New Rectangle(0, subject.Bounds.Top, view.SoapPartLabelWidth, 16), AddressOf IsDark) > 5)
                Assert.True(CountPixels(bmp, New Rectangle(view.SoapPartLabelWidth, subject.Bounds.Top, 300, 16), AddressOf IsDark) > 20)
                ' A point 50 by 40 into the image lies inside the 120 by 90 area, so it must be
                ' the bitmap's solid black.
                Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(image.Bounds.X + 50, image.Bounds.Y + 40).ToArgb())
                Dim row As Integer = item.Bounds.Top
                Assert.True(CountPixels(bmp, New Rectangle(0, row, view.PrescriptionNoColumnWidth, 16), AddressOf IsDark) > 3)
                Assert.True(CountPixels(bmp, New Rectangle(view.PrescriptionNoColumnWidth + 2, row, view.PrescriptionCategoryColumnWidth, 16), AddressOf IsDark) > 10)
                ' The item starts at the Name column, so Name's width is the item's width less the
                ' quantity and unit columns that follow it.
                Dim nameWidth As Integer = item.Bounds.Width - view.PrescriptionQuantityColumnWidth - view.PrescriptionUnitColumnWidth
                Assert.True(CountPixels(bmp, New Rectangle(item.Bounds.X, row, 80, 16), AddressOf IsDark) > 10)
                Assert.True(CountPixels(bmp, New Rectangle(item.Bounds.X + nameWidth, row, view.PrescriptionQuantityColumnWidth, 16), AddressOf IsDark) > 3)
                Assert.True(CountPixels(bmp, New Rectangle(item.Bounds.X + nameWidth + view.PrescriptionQuantityColumnWidth + 5, row, view.PrescriptionUnitColumnWidth, 16), AddressOf IsDark) > 3)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EditModeGivesEveryPartATextElementAndFiveDosageRows()
        Dim view As New MedicalRecordView()
        view.AllowEdit = True
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            AddDosage(aPage, DosageCategory.DivisionCode_21, "Aspirin", 3, "T")
            view.Measuring = True
            view.Refresh()

            ' In edit mode the header is 27 high instead of the 65 seen when reading.
            Assert.Equal(27, aPage.HeaderBounds.Height)
            For Each aPart As SoapPart In aPage.Remark.SoapParts
                ' Every SOAP part, even an empty one, holds exactly one element, and it is an Rtf
                ' element.
                Assert.Equal(MedicalRecordViewItemType.Rtf, aPart.Elements.Single().ItemType)
                Assert.True(aPart.Bounds.Height > 18)
            Next
            ' One dosage was added but five rows exist; the last has index 4 and points back to
            ' the same Dosages collection.
            Assert.Equal(5, aPage.Prescription.Dosages.Count)
            Assert.Equal(4, aPage.Prescription.Dosages(4).Index)
            Assert.Same(aPage.Prescription.Dosages, aPage.Prescription.Dosages(4).DosageList)
        End Using
    End Sub

    <Fact>
    Public Sub VeriteHidesObjectAssessmentPlanAndPrescriptionsUnlessInsured()
        Dim view As New MedicalRecordView()
        view.IsVerite = True
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            aPage.Remark.SoapParts.Subject.AppendRtf(Rtf("shown"))
            aPage.Remark.SoapParts.Plan.AppendRtf(Rtf("hidden"))
            AddDosage(aPage, DosageCategory.DivisionCode_21, "Aspirin", 3, "T")
            view.Measuring = True
            view.Refresh()

            Assert.True(aPage.Remark.SoapParts.Subject.Bounds.Height > 0)
            ' In Verite mode Plan is not laid out at all, so its bounds stay empty rather than
            ' getting a zero-height row.
            Assert.Equal(Rectangle.Empty, aPage.Remark.SoapParts.Plan.Bounds)
            ' Prescriptions take no height, so the page ends where the remark ends.
            Assert.Equal(0, aPage.Prescription.Bounds.Height)
            Assert.Equal(aPage.Remark.Bounds.Bottom, aPage.Bounds.Bottom)

            ' Turning on insurance brings the prescription section back, with a 54-high header,
            ' and the page then ends with it.
            view.IsInsurance = True
            view.Measuring = True
            view.Refresh()
            Assert.Equal(54, aPage.Prescription.HeaderBounds.Height)
            Assert.Equal(aPage.Prescription.Bounds.Bottom, aPage.Bounds.Bottom)
        End Using
    End Sub

    <Fact>
    Public Sub CompactHeaderPutsCreateUpdateAndTimesOnTheLeft()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 300)
            Dim aPage As Page = AddPage(view, 1)
            aPage.CreateUserName = "Al"
            view.Measuring = True
            view.Refresh()
            Dim leftLines As New Rectangle(26, 25, 200, 36)
            Dim rightLines As New Rectangle(aPage.HeaderBounds.Right - 130, 25, 120, 36)
            Using normal As Bitmap = Snapshot(view)
                ' In the normal header the create/update lines sit on the right, so the left area
                ' has no light text pixels.
                Assert.Equal(0, CountPixels(normal, leftLines, AddressOf IsLight))
                Assert.True(CountPixels(normal, rightLines, AddressOf IsLight) > 20)
            End Using

            ' No Refresh is needed here: the next snapshot redraws through the renderer with the
            ' compact header.
            view.IsEucaly = True
            Using compact As Bitmap = Snapshot(view)
                Assert.True(CountPixels(compact, leftLines, AddressOf IsLight) > 50)
                Assert.Equal(0, CountPixels(compact, rightLines, AddressOf IsLight))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ScrollsByBarWheelPageAndReset()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 400, 300)
            For id As Integer = 1 To 3
                ' Each page gets a 200 by 200 image, so three pages overflow the 300-pixel-high
                ' client and force the scroll bar.
                AddPage(view, id).Remark.SoapParts.Subject.AppendImage(Solid(10, 10, Color.Gray), 0, 0, New Size(200, 200), "")
            Next
            view.Measuring = True
            view.Refresh()
            Dim bar As VScrollBar = view.vScrollBar
            Assert.True(bar.Visible)
            ' The highest value a scroll bar reaches by user scrolling is Maximum - LargeChange +
            ' 1; that is the view's last offset.
            Dim lastValue As Integer = bar.Maximum - bar.LargeChange + 1
            ' That last offset equals the third page's bottom plus 10, less the 300-pixel client
            ' height.
            Assert.Equal(view.Pages(2).Bounds.Bottom + 10 - 300, lastValue)

            ' Two notches down move by twice SmallChange; the wheel stops at both ends.
            Raise(view, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, -240))
            ' A delta of -240 is two notches down; an offset of 40 means each notch moves 20.
            Assert.Equal(40, view.ViewOffset)
            Assert.Equal(40, bar.Value)
            ' Scrolling far up clamps at 0, and scrolling far down clamps at the last offset,
            ' never beyond.
            Raise(view, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, 1200))
            Assert.Equal(0, view.ViewOffset)
            Raise(view, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, -12000))
            Assert.Equal(lastValue, view.ViewOffset)

            ' The wheel over the editing box scrolls the view and moves the box with its element.
            view.RichTextBox.Top = 100
            ' One notch up over the editing box scrolls the view back by 20, and the box moves
            ' down by the same 20, from 100 to 120.
            Raise(view.RichTextBox, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120))
            Assert.Equal(lastValue - 20, view.ViewOffset)
            Assert.Equal(120, view.RichTextBox.Top)

            Raise(bar, "OnScroll", New ScrollEventArgs(ScrollEventType.ThumbPosition, lastValue - 20, 50))
            Assert.Equal(50, view.ViewOffset)
            ' The box shifts by the old offset minus the new one: it moves from 120 by (lastValue
            ' - 20) - 50.
            Assert.Equal(120 + lastValue - 20 - 50, view.RichTextBox.Top)

            view.OnViewPage(1)
            ' OnViewPage scrolls so that page's top is at the top of the view, and makes it the
            ' active page.
            Assert.Equal(view.Pages(1).Bounds.Top, view.ViewOffset)
            Assert.Equal(1, view.ActivePageIndex)
            ' The pages scrolled into view keep their white bodies.
            Using shot As Bitmap = Snapshot(view)
                Dim body As New Rectangle(view.Pages(1).Bounds.Right - 40, view.Pages(1).Top + 80, 20, 150)
                Assert.Equal(20 * 150, CountPixels(shot, body, Function(c) c.ToArgb() = Color.White.ToArgb()))
            End Using
            ' Pages run from 0 to 2, so index 3 changes nothing and page 1 stays active.
            view.OnViewPage(3)
            Assert.Equal(1, view.ActivePageIndex)

            view.ForceScrollZero()
            Assert.Equal(0, view.ViewOffset)
            Assert.Equal(0, bar.Value)

            view.ViewOffset = 70
            ' RefreshEx resets the offset to 0, while the pages still overflow and keep the bar
            ' visible.
            view.RefreshEx()
            Assert.Equal(0, view.ViewOffset)
            Assert.True(bar.Visible)
        End Using
    End Sub

End Class
