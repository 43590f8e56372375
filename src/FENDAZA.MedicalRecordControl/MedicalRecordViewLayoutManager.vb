''' <summary>
''' Computes the layout of a medical record view when the view is measuring, stacking pages, their
''' headers and sections, then remark parts with their elements or prescription dosage rows. Each
''' level returns its height so the caller can place the next piece below it. Along the way it
''' refills the view's rich text and selectable element lists in display order, numbers the rich
''' text items, and sizes the vertical scroll bar to the total height. In edit mode with exactly one
''' page, it adds a blank text element to empty remark parts and pads prescriptions with blank
''' dosage rows.
''' </summary>
Public Class MedicalRecordViewLayoutManager
    Private mMedicalRecordView As MedicalRecordView
    ''' <summary>
    ''' Remembers the last visibility set, so the scroll bar's Visible is written only when it
    ''' changes.
    ''' </summary>
    Private vScrollVisible As Boolean

    Private mOldSize As Size
    ''' <summary>
    ''' Adds 2 pixels above and below each element.
    ''' </summary>
    Private ElementContentMargin As New Padding(0, 2, 0, 2)
    Private PrescriptionSectionHeaderHeight As Integer = 54
    ''' <summary>
    ''' Gap left below every page, including the last one.
    ''' </summary>
    Private PageTopMargin As Integer = 10
    ''' <summary>
    ''' Number of dosage rows a prescription is padded to while editing a single page.
    ''' </summary>
    Private EditTimeDosageLineNum As Integer = 5
    ''' <summary>
    ''' Added to the bounds of a dosage's last item but not to the height returned for it.
    ''' </summary>
    Private DosageTopMargin As Integer = 0

    Public Sub New(ByVal owner As MedicalRecordView)
        mMedicalRecordView = owner
    End Sub

    ''' <summary>
    ''' Does nothing but record the size unless Measuring is True. Both element lists are emptied
    ''' first, because the layout below adds every item again in display order.
    ''' </summary>
    Public Sub Update(ByVal graphics As Drawing.Graphics)
        If mMedicalRecordView.Measuring = True Then
            Dim totalDisplayRectangle As Rectangle
            If mMedicalRecordView.RichTextElementList Is Nothing Then
                mMedicalRecordView.RichTextElementList = New List(Of MedicalRecordViewRtfItem)
            Else
                mMedicalRecordView.RichTextElementList.Clear()
            End If
            If mMedicalRecordView.SelectableElementList Is Nothing Then
                mMedicalRecordView.SelectableElementList = New List(Of MedicalRecordViewItem)
            Else
                mMedicalRecordView.SelectableElementList.Clear()
            End If
            ' Pages are stacked downward, each followed by a 10 pixel gap. Pages of 400 and 300
            ' end with top at 720.
            Dim top As Integer = 0
            For Each page As Page In mMedicalRecordView.Pages
                Dim height As Integer = UpdatePage(page, top, graphics)
                page.Bounds = New Rectangle(page.Bounds.X, top, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, height)
                top += height
                top += PageTopMargin
            Next
            totalDisplayRectangle = New Rectangle(0, 0, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, top)
            ' The bar is shown only when the content, trailing gap included, is taller than the
            ' client area.
            Dim visible As Boolean = totalDisplayRectangle.Height > mMedicalRecordView.ClientRectangle.Height

            If visible <> vScrollVisible Then
                vScrollVisible = visible
                mMedicalRecordView.vScrollBar.Visible = visible
            End If
            With mMedicalRecordView.vScrollBar
                .Maximum = totalDisplayRectangle.Height + .LargeChange - 1
                .SmallChange = 20
                .LargeChange = 100
                .Minimum = 0
                ' The largest value a scroll bar can reach is Maximum - LargeChange + 1, so this
                ' lets the bar scroll exactly the overflow. Content 1500 and client 600 give
                ' Maximum 999 and a top value of 900.
                .Maximum = totalDisplayRectangle.Height - mMedicalRecordView.ClientRectangle.Height + .LargeChange - 1
                .Left = mMedicalRecordView.ClientRectangle.Right - .Width
                .Top = 0
                .Height = mMedicalRecordView.ClientRectangle.Height
            End With
            ' Rich text items are numbered in the order they were laid out, which is top to
            ' bottom.
            For i = 0 To mMedicalRecordView.RichTextElementList.Count - 1
                mMedicalRecordView.RichTextElementList(i).RowIndex = i
            Next

        End If
        mOldSize = mMedicalRecordView.Size
    End Sub

    ''' <summary>
    ''' Matches on each page's Index, not its list position. The first match wins, and
    ''' Rectangle.Empty is returned when none matches.
    ''' </summary>
    Public Function GetPageBounds(ByVal pageIndex As Integer) As Rectangle
        Dim bounds As Rectangle = Rectangle.Empty
        For Each page As Page In mMedicalRecordView.Pages
            If page.Index = pageIndex Then
                bounds = page.Bounds
                Exit For
            End If
        Next
        Return bounds
    End Function

    ''' <summary>
    ''' The header is 27 pixels when editing and 65 when read-only. The page, top and graphics
    ''' arguments are not used.
    ''' </summary>
    Private Function UpdatePageHeader(ByVal page As Page, ByVal top As Integer, ByVal graphics As Drawing.Graphics) As Integer
        Dim headerHeight As Integer = 27
        If Not mMedicalRecordView.AllowEdit Then
            headerHeight = 65
        End If
        Return headerHeight
    End Function


    ''' <summary>
    ''' The page height is its header plus every laid-out section. Each section's Bounds is replaced
    ''' after UpdateSection returns, so its final height is the one UpdateSection reports.
    ''' </summary>
    Private Function UpdatePage(ByVal page As Page, ByVal pageTop As Integer, ByVal g As Graphics) As Integer
        Dim pageHeight As Integer
        Dim nextSectionTop As Integer
        page.HeaderBounds = New Rectangle(page.Bounds.X, pageTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, UpdatePageHeader(page, pageTop, g))
        pageHeight += page.HeaderBounds.Height
        nextSectionTop = page.HeaderBounds.Bottom
        Dim section As Section
        ' In this mode only remark and prescription sections are laid out. Others keep their old
        ' bounds and add no height.
        If mMedicalRecordView.IsVerite Then
            For Each section In page.Sections
                If section.SectionType = MedicalRecordViewSectionType.Remark OrElse section.SectionType = MedicalRecordViewSectionType.Prescription Then
                    section.Bounds = New Rectangle(section.Bounds.X, nextSectionTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, UpdateSection(section, nextSectionTop, g))
                    pageHeight += section.Bounds.Height
                    nextSectionTop += section.Bounds.Height
                End If
            Next
        Else
            For Each section In page.Sections
                section.Bounds = New Rectangle(section.Bounds.X, nextSectionTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, UpdateSection(section, nextSectionTop, g))
                pageHeight += section.Bounds.Height
                nextSectionTop += section.Bounds.Height
            Next
        End If
        Return pageHeight
    End Function

    ''' <summary>
    ''' Any section other than a remark or prescription section throws. For a prescription, Bounds
    ''' holds only the dosage height while measuring; the header height is added to the returned
    ''' value separately.
    ''' </summary>
    Private Function UpdateSection(ByVal section As Section, ByVal sectionTop As Integer, ByVal g As Graphics) As Integer
        Dim sectionHeight As Integer
        If TypeOf section Is RemarkSection Then
            Dim remarkSection As RemarkSection = DirectCast(section, RemarkSection)
            remarkSection.Bounds = New Rectangle(remarkSection.Bounds.X, sectionTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, UpdateSoap(remarkSection.SoapParts, sectionTop, g))
            sectionHeight += remarkSection.Bounds.Height
        ElseIf TypeOf section Is PrescriptionSection Then
            ' No height, and bounds are left untouched.
            If (mMedicalRecordView.IsVerite AndAlso mMedicalRecordView.IsInsurance = False) Then
                Return sectionHeight
            End If
            Dim prescriptionSection As PrescriptionSection = DirectCast(section, PrescriptionSection)
            ' A read-only prescription with no dosages collapses to zero height, header included.
            If mMedicalRecordView.AllowEdit = False AndAlso prescriptionSection.Dosages.Count = 0 Then
                prescriptionSection.HeaderBounds = New Rectangle(prescriptionSection.Bounds.X, sectionTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, 0)
                prescriptionSection.Bounds = New Rectangle(prescriptionSection.Bounds.X, sectionTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, 0)
            Else
                prescriptionSection.HeaderBounds = New Rectangle(prescriptionSection.Bounds.X, sectionTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, PrescriptionSectionHeaderHeight)
                prescriptionSection.Bounds = New Rectangle(prescriptionSection.Bounds.X, sectionTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, UpdateDosages(prescriptionSection.Dosages, sectionTop + prescriptionSection.HeaderBounds.Height, g))
            End If
            ' With the 54 pixel header and dosages totalling 60, this returns 114, and UpdatePage
            ' then widens the section's Bounds to that height.
            sectionHeight += prescriptionSection.Bounds.Height + prescriptionSection.HeaderBounds.Height
        Else
            Throw New NotImplementedException
        End If
        Return sectionHeight
    End Function

    ''' <summary>
    ''' The height is the sum of the parts' new heights. Each part's own return value is ignored,
    ''' and its Bounds is read instead.
    ''' </summary>
    Private Function UpdateSoap(ByVal soapPart As SoapPartList, ByVal soapTop As Integer, ByVal g As Graphics) As Integer
        Dim soapHeight As Integer
        Dim nextSoapPartTop As Integer
        nextSoapPartTop = soapTop
        Dim remarkPart As SoapPart
        ' In this mode only Free and Subject parts are placed. Other parts keep their old bounds
        ' and take no space.
        If mMedicalRecordView.IsVerite Then
            For Each remarkPart In soapPart
                If remarkPart.SectionType = MedicalRecordViewSoapPart.Free OrElse remarkPart.SectionType = MedicalRecordViewSoapPart.Subject Then
                    UpdateSoapPart(remarkPart, nextSoapPartTop, g)
                    nextSoapPartTop += remarkPart.Bounds.Height
                    soapHeight += remarkPart.Bounds.Height
                End If
            Next
        Else
            For Each remarkPart In soapPart
                UpdateSoapPart(remarkPart, nextSoapPartTop, g)
                nextSoapPartTop += remarkPart.Bounds.Height
                soapHeight += remarkPart.Bounds.Height
            Next
        End If

        Return soapHeight
    End Function

    ''' <summary>
    ''' A part with elements is their total height plus a 2 pixel top margin. A part left empty
    ''' collapses to zero.
    ''' </summary>
    Private Function UpdateSoapPart(ByVal soapPart As SoapPart, ByVal soapPartTop As Integer, ByVal g As Graphics) As Integer
        Dim height As Integer
        ' Measured before the count is read, because editing gives an empty part its first entry.
        Dim elementsHeight As Integer = UpdateElements(soapPart.Elements, soapPartTop, g)
        If soapPart.Elements.Count > 0 Then
            soapPart.Bounds = New Rectangle(soapPart.Bounds.X, soapPartTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, elementsHeight + ElementContentMargin.Top)
        Else
            soapPart.Bounds = New Rectangle(soapPart.Bounds.X, soapPartTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, 0)
        End If
        height += soapPart.Bounds.Height
        Return height
    End Function


    ''' <summary>
    ''' Each element advances the next top by its bounds height plus the 2 pixel bottom margin. A 36
    ''' pixel text item moves the next one down by 38.
    ''' </summary>
    Private Function UpdateElements(ByVal elements As ElementList, ByVal elementsTop As Integer, ByVal g As Graphics) As Integer
        Dim totalHeight As Integer
        Dim nextElementTop As Integer
        nextElementTop = elementsTop
        If elements.Count = 0 Then
            ' Gives an empty part, in single-page edit mode, one blank rich text item to type
            ' into. The item is added to the caller's list, so it persists after layout.
            If mMedicalRecordView.AllowEdit AndAlso mMedicalRecordView.Pages.Count = 1 Then
                elements.Add(New MedicalRecordViewRtfItem(mMedicalRecordView, MedicalRecordViewUtility.ConvertToRtf("", mMedicalRecordView.Font)))
            End If
        End If
        For Each element As MedicalRecordViewItem In elements
            UpdateElement(element, nextElementTop, g)
            totalHeight += element.Bounds.Height + ElementContentMargin.Bottom
            nextElementTop += element.Bounds.Height + ElementContentMargin.Bottom
        Next
        Return totalHeight
    End Function

    ''' <summary>
    ''' Text items are measured, and images keep the height already in their bounds. Every element
    ''' is added to SelectableElementList. The returned height includes both 2 pixel margins, but
    ''' the stored bounds exclude them. For example, view 800, bar 17 and label 80 give content
    ''' width 703. A text item measuring 36 gets bounds (80, top + 2, 703, 36) and returns 40.
    ''' </summary>
    Private Function UpdateElement(ByVal element As MedicalRecordViewItem, ByVal elementTop As Integer, ByVal g As Graphics) As Integer
        Dim elementHeight As Integer = 0
        Dim contentWidth As Integer = mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width - mMedicalRecordView.SoapPartLabelWidth
        If TypeOf element Is MedicalRecordViewRtfItem Then

            Dim rtfElement As MedicalRecordViewRtfItem
            rtfElement = DirectCast(element, MedicalRecordViewRtfItem)

            Dim size As Size = MedicalRecordViewUtility.MeasureRtf(rtfElement.Rtf, contentWidth - ElementContentMargin.Left - ElementContentMargin.Right, g)
            elementHeight = size.Height
            ' A text starting with a line feed gets 18 extra pixels.
            If rtfElement.Text.Length > 0 AndAlso rtfElement.Text(0) = vbLf Then
                elementHeight += 18
            End If
            mMedicalRecordView.RichTextElementList.Add(DirectCast(element, MedicalRecordViewRtfItem))
        ElseIf TypeOf element Is MedicalRecordViewImageItem Then
            Dim imageElement As MedicalRecordViewImageItem = DirectCast(element, MedicalRecordViewImageItem)
            elementHeight = imageElement.Bounds.Height
        End If
        mMedicalRecordView.SelectableElementList.Add(element)
        elementHeight += ElementContentMargin.Top + ElementContentMargin.Bottom
        ' Measuring depends on the runtime type, but placement depends on ItemType. An element
        ' matching neither value keeps its old bounds.
        If element.ItemType = MedicalRecordViewItemType.Rtf Then
            element.Bounds = New Rectangle(0 + mMedicalRecordView.SoapPartLabelWidth + ElementContentMargin.Left, elementTop + ElementContentMargin.Top, contentWidth - ElementContentMargin.Left - ElementContentMargin.Right, elementHeight - ElementContentMargin.Top - ElementContentMargin.Bottom)
        ElseIf element.ItemType = MedicalRecordViewItemType.Image Then
            element.Bounds = New Rectangle(0 + mMedicalRecordView.SoapPartLabelWidth + ElementContentMargin.Left, elementTop + ElementContentMargin.Top, element.Bounds.Width, elementHeight - ElementContentMargin.Top - ElementContentMargin.Bottom)
        End If
        Return elementHeight
    End Function


    ''' <summary>
    ''' Rows are stacked from nextTop at x 0. Each dosage's height is the sum of its items, and the
    ''' total is returned.
    ''' </summary>
    Private Function UpdateDosages(ByVal dosages As DosageList, ByVal nextTop As Integer, ByVal graphics As Graphics) As Integer
        Dim height As Integer
        InsertEmptyDosages(dosages)
        Dim h As Integer = 0
        For Each dosage As Dosage In dosages
            h = UpdateDosageItems(dosage.Items, nextTop, graphics)
            dosage.Bounds = New Rectangle(0, nextTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width, h)
            height += h
            nextTop += h
        Next
        Return height
    End Function

    ''' <summary>
    ''' Only in edit mode with exactly one page. It adds dosages, each holding one blank item, until
    ''' there are 5; two existing dosages get three more.
    ''' </summary>
    Private Sub InsertEmptyDosages(ByVal dosages As DosageList)
        If mMedicalRecordView.AllowEdit = True AndAlso mMedicalRecordView.Pages.Count = 1 Then
            If dosages.Count >= EditTimeDosageLineNum Then
                Exit Sub
            End If
            While dosages.Count < EditTimeDosageLineNum
                Dim dosage As New Dosage(mMedicalRecordView)
                dosage.Items.Add(New DosageItem(dosage))
                dosages.Add(dosage)
            End While
        End If
    End Sub

    ''' <summary>
    ''' Column widths are recomputed for every dosage. Items start to the right of the No and
    ''' Category columns and fill the rest of the width. Heights are rounded with CInt after each
    ''' item, so fractional heights do not accumulate.
    ''' </summary>
    Private Function UpdateDosageItems(ByVal dosageItems As DosageItemList, ByVal top As Integer, ByVal graphics As Graphics) As Integer
        Dim height As Integer
        Dim nextTop As Integer = top
        ResolvePrescriptionColumnWidth()
        Dim left As Integer = 0
        left += mMedicalRecordView.PrescriptionNoColumnWidth
        left += mMedicalRecordView.PrescriptionCategoryColumnWidth
        Dim size As SizeF
        For Each item As DosageItem In dosageItems
            ' A blank name is measured with a single sample character, so an empty row still gets
            ' one line of height.
            If String.IsNullOrEmpty(item.Name) = True Then
                size = MedicalRecordViewUtility.MeasureText("あ", mMedicalRecordView.Font, item.Bounds.Width, graphics)
            Else
                ' Measured against the item's current width, which an earlier layout pass set.
                size = MedicalRecordViewUtility.MeasureText(item.Name, mMedicalRecordView.Font, item.Bounds.Width, graphics)
            End If
            ' Only the last item, by its Index, gets the extra margin in its bounds. Height and
            ' nextTop grow by the measured height alone.
            If item.Index = dosageItems.Count - 1 Then
                item.Bounds = New Rectangle(left, nextTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width - left, CInt(size.Height + DosageTopMargin))
                height = CInt(height + size.Height)
                nextTop = CInt(nextTop + size.Height)
            Else
                item.Bounds = New Rectangle(left, nextTop, mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width - left, CInt(size.Height))
                height = CInt(height + size.Height)
                nextTop = CInt(nextTop + size.Height)
            End If
        Next
        Return height
    End Function

    ''' <summary>
    ''' Fixed columns take their configured widths, and the Name column gets the rest of the view
    ''' width beside the scroll bar. View 800, bar 17 and fixed columns totalling 300 give Name 483.
    ''' Columns of other types keep their width but still count toward the total. Only the first
    ''' Name column is resized.
    ''' </summary>
    Private Sub ResolvePrescriptionColumnWidth()
        Dim totalTikeiWidth As Integer = 0
        For Each header As PrescriptionListColumnHeader In mMedicalRecordView.PrescriptionColumns
            Select Case header.ColumType
                Case PrescriptionListColumnType.No
                    header.Width = mMedicalRecordView.PrescriptionNoColumnWidth
                Case PrescriptionListColumnType.Category
                    header.Width = mMedicalRecordView.PrescriptionCategoryColumnWidth
                Case PrescriptionListColumnType.Quantity
                    header.Width = mMedicalRecordView.PrescriptionQuantityColumnWidth
                Case PrescriptionListColumnType.Unit
                    header.Width = mMedicalRecordView.PrescriptionUnitColumnWidth
            End Select
            If header.ColumType <> PrescriptionListColumnType.Name Then totalTikeiWidth += header.Width
        Next
        For Each header As PrescriptionListColumnHeader In mMedicalRecordView.PrescriptionColumns
            If header.ColumType = PrescriptionListColumnType.Name Then
                header.Width = mMedicalRecordView.Bounds.Width - mMedicalRecordView.vScrollBar.Width - totalTikeiWidth
                Exit For
            End If
        Next
    End Sub

End Class
