''' <summary>
''' Clicking, typing, resizing and deleting in the record view, with the events a host handles.
''' </summary>
Public Class MedicalRecordViewEditTests

    <Fact>
    Public Sub ClickOpensTheEditingBoxAndTypingAndTabWork()
        Dim view As New MedicalRecordView()
        ' AllowEdit must be set for the editing box to open writable; the next test leaves it at
        ' its default.
        view.AllowEdit = True
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            ' Measuring plus Refresh gives each element its Bounds, which the clicks and location
            ' checks rely on.
            view.Measuring = True
            view.Refresh()
            Dim subject As MedicalRecordViewRtfItem = aPage.Remark.SoapParts.Subject.Elements(0)
            Dim objective As MedicalRecordViewRtfItem = aPage.Remark.SoapParts.Object.Elements(0)

            ' A click places the view's single RichTextBox exactly over the element and makes that
            ' element active.
            Click(view, Center(subject.Bounds))
            Assert.True(view.RichTextBox.Visible)
            Assert.Equal(subject.Bounds.Location, view.RichTextBox.Location)
            Assert.False(view.RichTextBox.ReadOnly)
            Assert.Same(subject, view.ActiveElement)

            ' Text set in the box is written straight through to the active element, with no
            ' separate commit step.
            view.RichTextBox.Text = "Sore throat"
            Assert.StartsWith("Sore throat", subject.Text)

            ' Tab arrives through PreviewKeyDown and moves from the Subject element to the Object
            ' element; Shift+Tab goes back and reloads the box with the earlier element's text.
            Raise(view.RichTextBox, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Tab))
            Assert.Same(objective, view.ActiveElement)
            view.RichTextBox.Text = "Red pharynx"
            Assert.StartsWith("Red pharynx", objective.Text)
            Raise(view.RichTextBox, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Tab Or Keys.Shift))
            Assert.Same(subject, view.ActiveElement)
            Assert.StartsWith("Sore throat", view.RichTextBox.Text)

            ' Scrolled, Tab puts the box over the next element where it is on screen.
            form.ClientSize = New Size(600, 150)
            ' DoEvents lets the resize reach the view before the wheel event; a delta of -120
            ' scrolls down and must leave a non-zero ViewOffset.
            Application.DoEvents()
            Raise(view, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, -120))
            Assert.NotEqual(0, view.ViewOffset)
            Raise(view.RichTextBox, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Tab))
            Assert.Same(objective, view.ActiveElement)
            Assert.Equal(New Point(objective.Bounds.X, objective.Top), view.RichTextBox.Location)
        End Using
    End Sub

    <Fact>
    Public Sub ReadOnlyViewOpensTheEditingBoxReadOnly()
        ' AllowEdit stays at its default here, which opens the box read-only.
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            aPage.Remark.SoapParts.Free.AppendRtf(Rtf("Final note"))
            view.Measuring = True
            view.Refresh()

            Click(view, Center(aPage.Remark.SoapParts.Free.Elements(0).Bounds))
            Assert.True(view.RichTextBox.Visible)
            Assert.True(view.RichTextBox.ReadOnly)
            ' Pasting RTF changes nothing either.
            Dim note As MedicalRecordViewRtfItem = aPage.Remark.SoapParts.Free.Elements(0)
            Dim before As String = note.Rtf
            ' Ctrl+V is raised with RTF on the clipboard, and the element's stored Rtf must stay
            ' identical.
            Clipboard.SetText(Rtf("Pasted"), TextDataFormat.Rtf)
            Raise(view.RichTextBox, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Control Or Keys.V))
            Assert.Equal(before, note.Rtf)

            ' Once editing is allowed, the next click opens the box for typing.
            view.AllowEdit = True
            ' The view is refreshed after switching AllowEdit and before the next click.
            view.Refresh()
            Dim free As MedicalRecordViewRtfItem = aPage.Remark.SoapParts.Free.Elements(0)
            Click(view, Center(free.Bounds))
            Assert.False(view.RichTextBox.ReadOnly)
            view.RichTextBox.Text = "Amended note"
            Assert.StartsWith("Amended note", free.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ImageIsSelectedResizedByItsGripsAndDeleted()
        Dim view As New MedicalRecordView()
        view.AllowEdit = True
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            Dim free As SoapPart = aPage.Remark.SoapParts.Free
            free.AppendRtf(Rtf("Before"))
            ' The image sits between two text elements, at index 1, so deleting it later leaves
            ' text on both sides to merge.
            free.AppendImage(Solid(40, 20, Color.Navy), 3, 9, New Size(200, 100), "")
            free.AppendRtf(Rtf("After"))
            view.Measuring = True
            view.Refresh()
            Dim image As MedicalRecordViewImageItem = free.Elements(1)
            Dim doubleClicked As MedicalRecordViewItem = Nothing
            ' The handler keeps the element of the last double-click for the check further down.
            AddHandler view.RemarkSectionElementDoubleClick, Sub(s, e) doubleClicked = e.Element

            Click(view, Center(image.Bounds))
            Assert.True(image.Focused)
            Assert.Same(image, view.ActiveElement)
            ' Selecting the image places an 8 x 8 grip square inside its bottom-right corner, and
            ' the snapshot shows it drawn white at its centre.
            Assert.Equal(New Rectangle(image.Bounds.Right - 8, image.Bounds.Bottom - 8, 8, 8), view.mSERect)
            Using bmp As Bitmap = Snapshot(view)
                Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(view.mSERect.X + 4, view.mSERect.Y + 4).ToArgb())
            End Using

            ' Dragging the SE grip 50 right and 30 down grows the image by as much.
            Dim grip As Point = Center(view.mSERect)
            ' Down, move and up are raised separately, the move with the left button held, so the
            ' resize runs as a drag.
            Raise(view, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, grip.X, grip.Y, 0))
            Raise(view, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, grip.X + 50, grip.Y + 30, 0))
            Raise(view, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, grip.X + 50, grip.Y + 30, 0))
            ' ImageSize reports the same size the bounds took after the drag.
            Assert.Equal(New Size(246, 126), image.Bounds.Size)
            Assert.Equal(image.Bounds.Size, view.ImageSize)

            ' The SW grip keeps the left edge and, over several moves, narrows by the distance
            ' moved right from the right edge where the drag started.
            Click(view, Center(image.Bounds))
            grip = Center(view.mSWRect)
            Raise(view, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, grip.X, grip.Y, 0))
            ' Each move gives its offset from the same grip point, so dx is the total drag so far
            ' and the last move is 40 to the right; the expected 202 is the 246 width left by the
            ' SE drag minus 44.
            For dx As Integer = 10 To 40 Step 10
                Raise(view, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, grip.X + dx, grip.Y, 0))
            Next
            Raise(view, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, grip.X + 40, grip.Y, 0))
            Assert.Equal(246 - 44, image.Bounds.Width)

            Click(view, Center(image.Bounds))
            ' A double-click near the image's top-left corner raises
            ' RemarkSectionElementDoubleClick with the image as its element.
            Raise(view, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, image.Bounds.X + 5, image.Bounds.Y + 5, 0))
            Assert.Same(image, doubleClicked)

            ' Delete removes the image and merges the two texts around it.
            Raise(view, "OnKeyDown", New KeyEventArgs(Keys.Delete))
            ' Single fails unless exactly one element is left, so the two texts must have become
            ' one element joined by a line feed.
            Dim merged As MedicalRecordViewRtfItem = free.Elements.Single()
            Assert.StartsWith("Before" & vbLf & "After", merged.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RaisesClickHeaderPrescriptionAndHoverEvents()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            AddPage(view, 1)
            ' Two pages let the header click prove it selects the second one by index.
            Dim second As Page = AddPage(view, 2)
            second.Remark.SoapParts.Assessment.AppendRtf(Rtf("Stable"))
            Dim aDosage As Dosage = AddDosage(second, DosageCategory.DivisionCode_60, "Blood test", 1, "")
            view.Measuring = True
            view.Refresh()
            Dim text As MedicalRecordViewItem = second.Remark.SoapParts.Assessment.Elements(0)
            Dim clicked As MedicalRecordViewItem = Nothing
            Dim header As Page = Nothing
            Dim hovered As MedicalRecordViewItem = Nothing
            Dim prescriptionClicks As Integer = 0
            AddHandler view.RemarkSectionElementClick, Sub(s, e) clicked = e.Element
            AddHandler view.PageHeaderClick, Sub(s, e) header = e.Page
            AddHandler view.RemarkSectionElementHover, Sub(s, e) hovered = e.Element
            AddHandler view.PrescriptionDoubleClick, Sub(s, e) prescriptionClicks += 1

            ' A point 10 pixels below the top of the second page's header counts as a header
            ' click: it raises PageHeaderClick, sets ActivePageIndex to 1 and IsPageHeaderClick,
            ' and raises no element click.
            Click(view, New Point(100, second.HeaderBounds.Top + 10))
            Assert.Same(second, header)
            Assert.Equal(1, view.ActivePageIndex)
            Assert.True(view.IsPageHeaderClick)
            Assert.Null(clicked)

            ' A move with no button pressed is enough to raise the hover event.
            Raise(view, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, text.Bounds.X + 5, text.Bounds.Y + 5, 0))
            Assert.Same(text, hovered)

            Click(view, Center(text.Bounds))
            Assert.Same(text, clicked)
            ' An element click clears the header flag left by the earlier header click.
            Assert.False(view.IsPageHeaderClick)

            ' Double-clicking a dosage item raises PrescriptionDoubleClick exactly once.
            Raise(view, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, aDosage.Items(0).Bounds.X + 5, aDosage.Items(0).Bounds.Y + 5, 0))
            Assert.Equal(1, prescriptionClicks)
        End Using
    End Sub

    <Fact>
    Public Sub HitTestFindsHeadersElementsAndDosagesAndKeepsTheOldValueOnAMiss()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            aPage.Remark.SoapParts.Plan.AppendRtf(Rtf("Rest"))
            Dim aDosage As Dosage = AddDosage(aPage, DosageCategory.DivisionCode_21, "Aspirin", 3, "T")
            aDosage.Items.Add(New DosageItem(aDosage, 0, "Antacid", 2, "T"))
            view.Measuring = True
            view.Refresh()

            Dim info As HitInfo = Nothing
            ' HitTest fills info by reference; the point (10, 10) lies on the first page but on no
            ' SOAP element, reported as -1.
            view.HitTest(New Point(10, 10), info)
            Assert.Equal(0, info.PageIndex)
            Assert.Equal(-1, info.SoapElementIndex)

            Dim text As MedicalRecordViewItem = aPage.Remark.SoapParts.Plan.Elements(0)
            view.HitTest(Center(text.Bounds), info)
            Assert.Same(text, info.Element)
            Assert.Equal(0, info.SoapElementIndex)

            ' A dosage-item hit gives the dosage and item indexes while Element stays Nothing, so
            ' a caller must check which kind of hit info holds.
            view.HitTest(Center(aDosage.Items(1).Bounds), info)
            Assert.Equal(0, info.DosageIndex)
            Assert.Equal(1, info.DosageItemIndex)
            Assert.Null(info.Element)

            Dim before As HitInfo = info
            ' Near the bottom of the 500-high host nothing is hit, and info keeps the same object
            ' from the previous call instead of being reset.
            view.HitTest(New Point(10, 490), info)
            Assert.Same(before, info)
        End Using
    End Sub

    <Fact>
    Public Sub IsEmptyCountsTextNamedDosagesAndSavedImagesOnly()
        Dim view As New MedicalRecordView()
        ' A new view with no pages is empty.
        Assert.True(view.IsEmpty)
        Dim aPage As Page = AddPage(view, 1)
        aPage.Remark.SoapParts.Free.AppendImage(Solid(10, 10, Color.Red), 0, 0, Size.Empty, "")
        Dim aDosage As Dosage = AddDosage(aPage, DosageCategory.Undefined, "", 0, "")
        ' An image with ImageId 0 and a dosage item with an empty name still leave the view empty.
        Assert.True(view.IsEmpty)

        aDosage.Items(0).Name = "Aspirin"
        ' A named dosage item alone makes the view non-empty; the name is cleared again so the
        ' next check stands on its own.
        Assert.False(view.IsEmpty)
        aDosage.Items(0).Name = ""
        ' A non-zero ImageId counts as content.
        CType(aPage.Remark.SoapParts.Free.Elements(1), MedicalRecordViewImageItem).ImageId = 4
        Assert.False(view.IsEmpty)
        CType(aPage.Remark.SoapParts.Free.Elements(1), MedicalRecordViewImageItem).ImageId = 0
        ' With the image id back at 0, RTF holding a single space is enough, so whitespace counts
        ' as text.
        aPage.Remark.SoapParts.Free.Elements(0).SetValue(Rtf(" "))
        Assert.False(view.IsEmpty)
    End Sub

    <Fact>
    Public Sub GetActiveSoapPartIsThePartHoldingTheClickedElement()
        Dim view As New MedicalRecordView()
        Using form As Form = Host(view, 600, 500)
            Dim aPage As Page = AddPage(view, 1)
            aPage.Remark.SoapParts.Subject.AppendRtf(Rtf("One"))
            aPage.Remark.SoapParts.Object.AppendRtf(Rtf("Two"))
            view.Measuring = True
            view.Refresh()
            ' Before any click there is no active element, so no active part.
            Assert.Null(view.GetActiveSoapPart())

            Click(view, Center(aPage.Remark.SoapParts.Object.Elements(0).Bounds))
            ' The part returned is the same instance as the page's Object part that holds the
            ' clicked element.
            Assert.Same(aPage.Remark.SoapParts.Object, view.GetActiveSoapPart())
        End Using
    End Sub

End Class
