' Shows medical record pages on a scrollable control and prints them through a preview dialog.
' Each page holds remark sections, whose SOAP parts hold rich-text and image elements, and
' prescription sections, whose dosages hold items. Mouse, key and drag input goes to the
' navigation manager, and painting goes to the renderer; each of them, and the layout manager, is
' built with a reference back to this control. The Measuring flag is raised whenever text, size or
' a drag may have changed the layout, and each paint clears it. Printing runs through fields: a
' PrintPreview method stores the record keys, BeginPrint resets the counter, and one PrintPage
' handler draws each sheet, keeping a resume position when a record overflows.
Imports FENDAZA.PrintPreview

Public Class MedicalRecordView
    Inherits Control

#Region "Members"
    Private contentsMargin As Integer

    ''' <summary>
    ''' Set to 30 by the constructor. The print layout indents element text by 30 as well, but it
    ''' uses a literal there and never reads this field.
    ''' </summary>
    Friend SoapPartLabelWidth As Integer
    ''' <summary>
    ''' Prescription column widths set by the constructor. Within this class only the category width
    ''' is read, by DrawDosage, for the printed category cell.
    ''' </summary>
    Public PrescriptionNoColumnWidth As Integer
    Public PrescriptionCategoryColumnWidth As Integer
    Public PrescriptionQuantityColumnWidth As Integer
    Public PrescriptionUnitColumnWidth As Integer

    ''' <summary>
    ''' Each event is raised by the matching Friend On... method below. Rendered fires at the end of
    ''' every paint in which a renderer exists.
    ''' </summary>
    Public Event RemarkSectionElementClick As RemarkSectionElementClickEventHandler
    Public Event RemarkSectionElementHover As RemarkSectionElementHoverEventHandler
    Public Event RemarkSectionElementDoubleClick As RemarkSectionElementClickEventHandler
    Public Event PrescriptionDoubleClick As PrescriptionSectionDoubleClickEventHandler
    Public Event PageHeaderClick As PageHeaderClickEventHandler
    Public Event Rendered As EventHandler

    Private mRenderer As MedicalRecordRenderer
    Private mLayoutManager As MedicalRecordViewLayoutManager
    Private mNavigationManager As MedicalRecordViewNavigationManager
    ''' <summary>
    ''' mPages is the list shown on screen and is created in the constructor. mPages73 is assigned
    ''' only by PrintPreview73 and read only by PrintPage73.
    ''' </summary>
    Private mPages As PageList, mPages73 As PageList
    ''' <summary>
    ''' The vertical scroll position. Element and grip bounds are kept in content coordinates, and
    ''' each is shown at its Y minus this value. For example, an element at Y=500 with offset 200
    ''' appears at Y=300.
    ''' </summary>
    Private mViewOffset As Integer
    Private mPrescriptionColumns As PrescriptionListColumnHeaderList
    ''' <summary>
    ''' Created in the constructor but added to Controls only in OnCreateControl, which also hooks
    ''' its Scroll event.
    ''' </summary>
    Friend vScrollBar As VScrollBar
    Friend RichTextElementList As List(Of MedicalRecordViewRtfItem)
    ''' <summary>
    ''' Read by OnLostFocus to clear focus flags. It may still be Nothing, and that case is checked.
    ''' </summary>
    Friend SelectableElementList As List(Of MedicalRecordViewItem)
    Private mAllowEdit As Boolean
    ''' <summary>
    ''' A single editor box that all rich-text elements share. It is moved over and loaded with
    ''' whichever element was clicked, and it must be moved by hand whenever the view offset
    ''' changes.
    ''' </summary>
    Friend mRichTextBox As ExRichTextBox
    ''' <summary>
    ''' Set by the scroll bar and wheel handlers and cleared by the next mouse-up.
    ''' </summary>
    Private mScroll As Boolean
    'グリップサイズ
    Friend mNWRect As Rectangle
    ''' <summary>
    ''' The four grip rectangles are in content coordinates. OnRemarkSectionElementClick shifts them
    ''' up by ViewOffset before testing the click point against them.
    ''' </summary>
    Friend mNERect As Rectangle
    Friend mSWRect As Rectangle
    Friend mSERect As Rectangle
    'グリップ選択状況
    Friend mNWSelected As Boolean
    ''' <summary>
    ''' Set by OnRemarkSectionElementClick, at most one per click. Nothing in this class clears
    ''' them.
    ''' </summary>
    Friend mNESelected As Boolean
    Friend mSWSelected As Boolean
    Friend mSESelected As Boolean

    '印刷用
    Private printRemainFlag As Boolean
    ''' <summary>
    ''' Paging state for printing that carries over between PrintPage calls. needNextPageFlag means
    ''' the current sheet filled up mid-record. printRemainFlag and currentPage make the next call
    ''' continue that record. whichSoapPart and whichItem give the SOAP part and element to resume
    ''' at. strLenMark is the character offset within a rich-text element already printed.
    ''' </summary>
    Private needNextPageFlag As Boolean
    Private whichSoapPart As Integer
    Private whichItem As Integer
    Private strLenMark As Integer

    ''' <summary>
    ''' The record whose printing overflowed, drawn again from the saved position on the next sheet.
    ''' </summary>
    Private currentPage As Page
    Friend mNWxOffset As Integer     '左上のグリップを選択した場合の、マウスの位置と枠の左上の差分値
    Friend mNWyOffset As Integer
    Friend mNExOffset As Integer     '右上のグリップを選択した場合の、マウスの位置と枠の右上の差分値
    Friend mNEyOffset As Integer
    Friend mSExOffset As Integer     '右下のグリップを選択した場合の、マウスの位置と枠の右下の差分値
    Friend mSEyOffset As Integer
    Friend mSWxOffset As Integer     '左下のグリップを選択した場合の、マウスの位置と枠の左下の差分値
    Friend mSWyOffset As Integer
    Friend mCentralXOffset As Integer    '枠の中を選択した場合の、マウスの位置と枠の，差分値
    Friend mCentralYOffset As Integer
    Friend storedOpposite As Point

    Private mDirty As Boolean
    ''' <summary>
    ''' Changed only through ActivePageIndex, which repaints only when the value really changes.
    ''' </summary>
    Private mActivePageIndex As Integer

    '受療ラインの為に
    Private mIsPageHeaderClick As Boolean

    'ポリクリが使用するフォントサイズを合わせるため
    Private fontSmall As Font
    Private mIsVerite As Boolean
    Private mIsInsurance As Boolean
    Private mIsEucaly As Boolean

    ''' <summary>
    ''' Adds a reception row to the printed header, but only when MinorVersion is 2 as well.
    ''' </summary>
    Private mDisplayAndPrintReceptionTime As Boolean
    Private mMinorVersion As Integer
    Private mIsShowVisitTime As Boolean
    Private mIsHideMedicalRecodeVersion As Boolean

    ''' <summary>
    ''' Passed to every PrintForm that DrawPage builds.
    ''' </summary>
    Private mFlgPrint2 As Boolean

    ''' <summary>
    ''' Each preview call builds a new dialog. This field keeps only the latest one.
    ''' </summary>
    Private mPrintPreviewDialog As AcPrintPreviewDialog
    ''' <summary>
    ''' mPrintToPages is the number of records to print, taken from the date count. mPrintToPage
    ''' indexes the current record in mExaminationDates and mMedicalRecordIDs.
    ''' </summary>
    Private mPrintToPages As Integer
    Private mPrintToPage As Integer
    Private mExaminationDates As List(Of DateTime)
    Private mPrintPageRect As Rectangle
    Private mPrintMedicalNo As String
    Private mPrintPatientName As String
    Private mMedicalRecordIDs As List(Of Integer)
    ''' <summary>
    ''' True means the next paint must measure the layout again. OnPaint clears it after rendering.
    ''' </summary>
    Private mMeasuring As Boolean
#End Region

    Public Property IsShowVisitTime() As Boolean
        Get
            Return mIsShowVisitTime
        End Get
        Set(ByVal value As Boolean)
            mIsShowVisitTime = value
        End Set
    End Property
    Public Property IsPageHeaderClick() As Boolean
        Get
            Return mIsPageHeaderClick
        End Get
        Set(ByVal value As Boolean)
            mIsPageHeaderClick = value
        End Set
    End Property
    ''' <summary>
    ''' Passed straight through from the navigation manager, so it fails if that manager has not
    ''' been created.
    ''' </summary>
    Public ReadOnly Property ImageSize() As Size
        Get
            Return mNavigationManager.ImageSize
        End Get
    End Property
    Public Property IsVerite As Boolean
        Get
            Return mIsVerite
        End Get
        Set(value As Boolean)
            mIsVerite = value
        End Set
    End Property

    Public Property IsInsurance As Boolean
        Get
            Return mIsInsurance
        End Get
        Set(value As Boolean)
            mIsInsurance = value
        End Set
    End Property

    Public Property IsEucaly As Boolean
        Get
            Return mIsEucaly
        End Get
        Set(value As Boolean)
            mIsEucaly = value
        End Set
    End Property

    Public Property MinorVersion As Integer
        Get
            Return mMinorVersion
        End Get
        Set(ByVal value As Integer)
            mMinorVersion = value
        End Set
    End Property
    Public Property IsHideMedicalRecodeVersion As Boolean
        Get
            Return (mIsHideMedicalRecodeVersion)
        End Get
        Set(value As Boolean)
            mIsHideMedicalRecodeVersion = value
        End Set
    End Property
    Public Property isDisplayAndPrintReceptionTime() As Boolean
        Get
            Return mDisplayAndPrintReceptionTime
        End Get
        Set(value As Boolean)
            mDisplayAndPrintReceptionTime = value
        End Set
    End Property


    Private Sub StartScroll()
        mScroll = True
    End Sub

    Private Sub EndScroll()
        mScroll = False
    End Sub

    Public ReadOnly Property Renderer() As MedicalRecordRenderer
        Get
            Return mRenderer
        End Get
    End Property

    Public ReadOnly Property LayoutManager() As MedicalRecordViewLayoutManager
        Get
            Return mLayoutManager
        End Get
    End Property

    Public ReadOnly Property NavigationManager() As MedicalRecordViewNavigationManager
        Get
            Return mNavigationManager
        End Get
    End Property

    ''' <summary>
    ''' Bounds is in the parent's coordinates. Only the width shrinks, by the bar's width; for
    ''' example, a width of 400 and a 17-wide bar give 383. With the bar hidden or absent it returns
    ''' Bounds unchanged.
    ''' </summary>
    Public ReadOnly Property BoundsWithoutScrollbar() As Rectangle
        Get
            If vScrollBar IsNot Nothing AndAlso vScrollBar.Visible Then
                Return New Rectangle(Bounds.X, Bounds.Y, Bounds.Width - vScrollBar.Width, Bounds.Height)
            Else
                Return Bounds
            End If
        End Get
    End Property

    Public ReadOnly Property Pages() As PageList
        Get
            Return mPages
        End Get
    End Property

    ''' <summary>
    ''' Setting this neither moves the scroll bar or the editor box nor repaints. Callers that
    ''' change it must do those themselves, as the scroll handlers here do.
    ''' </summary>
    Public Property ViewOffset() As Integer
        Get
            Return mViewOffset
        End Get
        Set(ByVal value As Integer)
            mViewOffset = value
        End Set
    End Property

    Public Property PrescriptionColumns() As PrescriptionListColumnHeaderList
        Get
            Return mPrescriptionColumns
        End Get
        Set(ByVal value As PrescriptionListColumnHeaderList)
            mPrescriptionColumns = value
        End Set
    End Property

    Public Property AllowEdit() As Boolean
        Get
            Return mAllowEdit
        End Get
        Set(ByVal value As Boolean)
            mAllowEdit = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until the navigation manager exists, then whatever that manager reports as
    ''' active.
    ''' </summary>
    Public ReadOnly Property ActiveElement() As MedicalRecordViewItem
        Get
            If mNavigationManager IsNot Nothing Then
                Return mNavigationManager.ActiveElement
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RichTextBox() As RichTextBox
        Get
            Return mRichTextBox
        End Get
    End Property

    ''' <summary>
    ''' A page counts as not empty as soon as any one of these is found: a rich-text element with
    ''' any text, even spaces; an image element with an ImageId above 0; or a dosage item with a
    ''' non-empty name. Other section types are ignored. With no pages at all the result is True.
    ''' </summary>
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            For Each aPage As Page In mPages
                For Each aSection As Section In aPage.Sections
                    If aSection.SectionType = MedicalRecordViewSectionType.Remark Then
                        Dim aRemarkSection As RemarkSection = DirectCast(aSection, RemarkSection)
                        For Each aSoapPart As SoapPart In aRemarkSection.SoapParts
                            For Each aSoapPartElement As MedicalRecordViewItem In aSoapPart.Elements
                                If aSoapPartElement.ItemType = MedicalRecordViewItemType.Rtf Then
                                    If DirectCast(aSoapPartElement, MedicalRecordViewRtfItem).Text.Length > 0 Then
                                        Return False
                                    End If
                                ElseIf aSoapPartElement.ItemType = MedicalRecordViewItemType.Image Then
                                    If DirectCast(aSoapPartElement, MedicalRecordViewImageItem).ImageId > 0 Then
                                        Return False
                                    End If
                                End If
                            Next
                        Next
                    ElseIf aSection.SectionType = MedicalRecordViewSectionType.Prescription Then
                        Dim aPrescriptionSection As PrescriptionSection = DirectCast(aSection, PrescriptionSection)
                        For Each aDosage As Dosage In aPrescriptionSection.Dosages
                            For Each aDosageItem As DosageItem In aDosage.Items
                                If aDosageItem.Name.Length > 0 Then
                                    Return False
                                End If
                            Next
                        Next
                    Else
                        'nanimosinai

                    End If
                Next
            Next
            Return True
        End Get
    End Property

    Public Property Dirty() As Boolean
        Get
            Return mDirty
        End Get
        Set(ByVal value As Boolean)
            mDirty = value
        End Set
    End Property

    Public Property ActivePageIndex() As Integer
        Get
            Return mActivePageIndex
        End Get
        Set(ByVal value As Integer)
            ' There is no range check on the index. Assigning the current value does nothing, so
            ' no repaint happens.
            If mActivePageIndex <> value Then
                mActivePageIndex = value
                Refresh()
            End If
        End Set
    End Property

    Public Property Measuring() As Boolean
        Get
            Return mMeasuring
        End Get
        Set(ByVal value As Boolean)
            mMeasuring = value
        End Set
    End Property

    Public Sub New()
        ' The page and column lists exist before the renderer, layout and navigation managers are
        ' built with this control.
        mPages = New PageList(Me)
        mPrescriptionColumns = New PrescriptionListColumnHeaderList(Me)
        ' Five columns get indexes 0 to 4 in this order, each captioned with its enum name; for
        ' example, index 0 is captioned "No".
        Dim aColumnTypes() As PrescriptionListColumnType = {PrescriptionListColumnType.No, PrescriptionListColumnType.Category, PrescriptionListColumnType.Name, PrescriptionListColumnType.Quantity, PrescriptionListColumnType.Unit}
        For i As Integer = 0 To aColumnTypes.Length - 1
            mPrescriptionColumns.Add(New PrescriptionListColumnHeader(Me, i, aColumnTypes(i), aColumnTypes(i).ToString()))
        Next
        mRenderer = New MedicalRecordRenderer(Me)
        mLayoutManager = New MedicalRecordViewLayoutManager(Me)
        mNavigationManager = New MedicalRecordViewNavigationManager(Me)
        ' Hidden until the layout finds the pages taller than the view.
        vScrollBar = New VScrollBar()
        vScrollBar.Visible = False

        ' The editor starts hidden and is shown only when a rich-text element is clicked.
        mRichTextBox = New ExRichTextBox()
        mRichTextBox.Visible = False
        Controls.Add(mRichTextBox)
        ' Edits in the box set Measuring, and so does a resize, so the next paint lays out again.
        AddHandler mRichTextBox.TextChanged, AddressOf RichTextBox_TextChanged
        AddHandler mRichTextBox.MouseWheel, AddressOf RichTextBox_MouseWheel
        AddHandler Resize, AddressOf MedicalRecordView_Resize

        ' Uses the control's font family as it is at construction, at 7 points. Later Font changes
        ' do not affect it, and all print text is drawn in it.
        fontSmall = New Font(Font.FontFamily, 7.0F)
        SoapPartLabelWidth = 30
        PrescriptionNoColumnWidth = 30
        PrescriptionCategoryColumnWidth = 100
        PrescriptionQuantityColumnWidth = 60
        PrescriptionUnitColumnWidth = 50
        ' The first paint lays the pages out.
        mMeasuring = True
    End Sub

#Region "Draw"
    Protected Overrides Sub OnCreateControl()
        MyBase.OnCreateControl()
        ' This check stops the bar from being added twice, and its Scroll handler from being
        ' hooked twice, if the control is created again.
        If Not Controls.Contains(vScrollBar) Then
            Controls.Add(vScrollBar)
            AddHandler vScrollBar.Scroll, AddressOf vScrollBar_Scroll
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        '背景色をクリア
        e.Graphics.Clear(BackColor)

        If mRenderer IsNot Nothing Then
            mRenderer.Refresh(e.Graphics)

            ' Cleared only after the renderer ran, so the layout measured during this paint is
            ' reused until something sets Measuring again.
            mMeasuring = False

            RaiseEvent Rendered(Me, New EventArgs)
        End If
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)

        ' A size change means the page layout must be measured again on the next paint.
        mMeasuring = True
        Invalidate()
    End Sub

    Private Sub vScrollBar_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        ' mScroll is set even when the value did not change. The next mouse-up clears it.
        StartScroll()

        If e.OldValue <> e.NewValue Then
            mViewOffset = e.NewValue
            ' The editor box is not part of the rendered image, so it is shifted by the opposite
            ' of the scroll delta to stay over its element. For example, going from 100 to 160
            ' moves it up 60.
            mRichTextBox.Location = New Point(mRichTextBox.Location.X, mRichTextBox.Location.Y + e.OldValue - e.NewValue)
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Runs when the wheel turns over the editor box, which would otherwise take the wheel without
    ''' scrolling the view. Unlike OnMouseWheel, it also moves the box.
    ''' </summary>
    Private Sub RichTextBox_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)
        If vScrollBar.Visible Then
            StartScroll()
            ' One notch is a delta of 120, so each notch moves SmallChange pixels. For example,
            ' offset 100, delta 120 and SmallChange 10 give 90, while delta -240 gives 120.
            Dim newValue As Integer = CInt(mViewOffset - (e.Delta / 120) * vScrollBar.SmallChange)

            ' Maximum - LargeChange + 1 is the highest value the user can reach by dragging a
            ' scroll bar. For example, Maximum 3000 and LargeChange 600 cap the value at 2401. The
            ' later bounds also keep it within 0, Minimum and Maximum.
            If newValue > vScrollBar.Maximum - vScrollBar.LargeChange + 1 Then
                newValue = vScrollBar.Maximum - vScrollBar.LargeChange + 1
            End If
            If newValue < 0 Then
                newValue = 0
            End If

            If newValue < vScrollBar.Minimum Then
                newValue = vScrollBar.Minimum
            End If

            If newValue > vScrollBar.Maximum Then
                newValue = vScrollBar.Maximum
            End If
            ' The box moves by the old offset minus the new one, so it is shifted before
            ' mViewOffset is overwritten.
            mRichTextBox.Location = New Point(mRichTextBox.Location.X, mRichTextBox.Location.Y + mViewOffset - newValue)
            mViewOffset = newValue

            vScrollBar.Value = newValue

            Refresh()
            ' Calls the control's own base handler, so this control's MouseWheel event is raised
            ' for wheel turns over the editor too.
            MyBase.OnMouseWheel(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        ' The same clamping as RichTextBox_MouseWheel, but it leaves the editor box in place.
        ' While the bar is hidden, nothing happens and the MouseWheel event is not raised.
        If vScrollBar.Visible Then
            StartScroll()
            Dim newValue As Integer = CInt(mViewOffset - (e.Delta / 120) * vScrollBar.SmallChange)

            If newValue > vScrollBar.Maximum - vScrollBar.LargeChange + 1 Then
                newValue = vScrollBar.Maximum - vScrollBar.LargeChange + 1
            End If
            If newValue < 0 Then
                newValue = 0
            End If

            If newValue < vScrollBar.Minimum Then
                newValue = vScrollBar.Minimum
            End If

            If newValue > vScrollBar.Maximum Then
                newValue = vScrollBar.Maximum
            End If
            mViewOffset = newValue

            vScrollBar.Value = newValue

            Refresh()
            MyBase.OnMouseWheel(e)
        End If

    End Sub

    Public Function EnsureVisible(ByVal pageIndex As Integer) As Boolean
        ' Returns False for -1 or when there are no pages, and True otherwise. It does not change
        ' the scroll position or the active page.
        If pageIndex = -1 Then
            Return False
        End If
        If mPages.Count = 0 Then
            Return False
        End If

        Return True
    End Function

    'Editing
    Public Sub HitTest(ByVal pt As Point, ByRef hitInfo As HitInfo)
        ' Checks pages in order and returns at the first hit. pt is compared with the stored
        ' bounds directly, so it must be given in content coordinates, that is with ViewOffset
        ' added. When nothing contains the point, hitInfo is left as the caller passed it.
        Dim aRemarkSection As RemarkSection = Nothing
        Dim aPrescriptionSection As PrescriptionSection = Nothing
        Dim aRtfItem As MedicalRecordViewRtfItem = Nothing
        Dim aImageItem As MedicalRecordViewImageItem = Nothing

        ' The header flag is cleared on every test and set again only by a header hit.
        IsPageHeaderClick = False

        For Each aPage As Page In mPages
            ' A page's header is tested before its sections, so a point inside the header never
            ' reaches an element below it.
            If aPage.HeaderBounds.Contains(pt) Then
                hitInfo = New HitInfo(aPage.Index)

                IsPageHeaderClick = True
                Return
            End If

            For Each aSection As Section In aPage.Sections
                If aSection.SectionType = MedicalRecordViewSectionType.Remark Then
                    aRemarkSection = DirectCast(aSection, RemarkSection)
                    For Each aSoapPart As SoapPart In aRemarkSection.SoapParts
                        For Each aSoapPartElement As MedicalRecordViewItem In aSoapPart.Elements
                            If aSoapPartElement.ItemType = MedicalRecordViewItemType.Rtf Then
                                ' Rich-text and image elements are matched the same way. Element
                                ' types other than these two can never be hit.
                                If aSoapPartElement.Bounds.Contains(pt) Then
                                    hitInfo = New HitInfo(aPage.Index, aSection.Index)
                                    hitInfo.SoapElementIndex = aSoapPartElement.Index
                                    hitInfo.Element = aSoapPartElement
                                    Return
                                End If
                            ElseIf aSoapPartElement.ItemType = MedicalRecordViewItemType.Image Then
                                If DirectCast(aSoapPartElement, MedicalRecordViewImageItem).Bounds.Contains(pt) Then
                                    hitInfo = New HitInfo(aPage.Index, aSection.Index)
                                    hitInfo.SoapElementIndex = aSoapPartElement.Index
                                    hitInfo.Element = aSoapPartElement
                                    Return
                                End If
                            End If
                        Next
                    Next
                ElseIf aSection.SectionType = MedicalRecordViewSectionType.Prescription Then
                    aPrescriptionSection = DirectCast(aSection, PrescriptionSection)
                    For Each aDosage As Dosage In aPrescriptionSection.Dosages
                        For Each aDosageItem As DosageItem In aDosage.Items
                            If aDosageItem.Bounds.Contains(pt) Then
                                ' A dosage hit records the dosage and item indexes but leaves
                                ' Element unset.
                                hitInfo = New HitInfo(aPage.Index, aSection.Index)
                                hitInfo.DosageIndex = aDosage.Index
                                hitInfo.DosageItemIndex = aDosageItem.Index
                                Return
                            End If
                        Next
                    Next
                Else
                    'nanimosinai

                End If
            Next
        Next
    End Sub

    'ドラッグアンドドロップで必要なメソッドのオーバーライド
    Protected Overrides Sub OnDragOver(e As DragEventArgs)
        ' Each drag and mouse event goes to the navigation manager before the base method raises
        ' the public event, so outside handlers see it after the manager.
        mNavigationManager.DragOver(e)
        MyBase.OnDragOver(e)
    End Sub

    Protected Overrides Sub OnDragEnter(ByVal e As DragEventArgs)
        mNavigationManager.DragEnter(e)
        MyBase.OnDragEnter(e)
    End Sub

    Protected Overrides Sub OnDragLeave(ByVal e As EventArgs)
        mNavigationManager.DragLeave()
        MyBase.OnDragLeave(e)
    End Sub

    'ドラッグされたものがおかれたとき
    Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
        mNavigationManager.DragDrop(e)
        MyBase.OnDragDrop(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' A right-button press takes focus if the control lacks it. Other buttons go to the
        ' navigation manager unchanged.
        If (Not Focused) AndAlso (e.Button And MouseButtons.Right) = MouseButtons.Right Then
            Focus()
        End If

        mNavigationManager.MouseDown(e)
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        ' Every button release ends a scroll and sets Measuring, so the next paint lays out again
        ' after any drag or edit.
        If mScroll Then
            EndScroll()
        End If

        mNavigationManager.MouseUp(e)
        Measuring = True
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        mNavigationManager.MouseMove(e)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        mNavigationManager.MouseLeave()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
        mNavigationManager.MouseDoubleClick(e)
        MyBase.OnMouseDoubleClick(e)
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Arrow keys, including with modifiers held, because the test masks bits, are reported as
        ' input keys. That makes them reach OnKeyDown and the navigation manager instead of moving
        ' focus.
        If (keyData And Keys.Left) = Keys.Left _
            OrElse (keyData And Keys.Right) = Keys.Right _
            OrElse (keyData And Keys.Up) = Keys.Up _
            OrElse (keyData And Keys.Down) = Keys.Down Then
            Return True
        Else
            Return MyBase.IsInputKey(keyData)
        End If
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        mNavigationManager.KeyDown(e)
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnPreviewKeyDown(ByVal e As PreviewKeyDownEventArgs)
        ' Tab goes only to the navigation manager; the base method is skipped, so the
        ' PreviewKeyDown event is not raised for Tab.
        If e.KeyCode = Keys.Tab Then
            mNavigationManager.PreviewKeyDown(e)
        Else
            MyBase.OnPreviewKeyDown(e)
        End If
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        mNavigationManager.KeyUp(e)
        MyBase.OnKeyUp(e)
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        MyBase.OnGotFocus(e)

        ' Repaints so the renderer can show the focused state.
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        MyBase.OnLostFocus(e)

        ' Clears every element's focus flag so the next paint shows no focused element.
        If SelectableElementList IsNot Nothing Then
            For Each aElement As MedicalRecordViewItem In SelectableElementList
                aElement.Focused = False
            Next
        End If

        Invalidate()
    End Sub


    'SOAPの場合
    Friend Overridable Sub OnRemarkSectionElementClick(ByVal e As RemarkSectionElementClickEventArgs)
        ' A rich-text click shows the shared editor over the element, shifted up by ViewOffset.
        ' For example, an element at Y=500 with offset 200 puts the box at Y=300. Setup loads the
        ' element, Select gives the box focus, and BringToFront keeps it above the rendered
        ' content.
        If e.Element.ItemType = MedicalRecordViewItemType.Rtf Then
            mRichTextBox.Visible = True
            mRichTextBox.Bounds = New Rectangle(e.Element.Bounds.X, e.Element.Bounds.Y + ViewOffset * -1, e.Element.Bounds.Width, e.Element.Bounds.Height)
            mRichTextBox.Setup(DirectCast(e.Element, MedicalRecordViewRtfItem))
            mRichTextBox.[Select]()
            mRichTextBox.BringToFront()
        Else
            ' For any other element type, the click location is in screen-side coordinates, which
            ' is why the grips are shifted by ViewOffset before the test.
            Dim pointClickedPosition As Point = e.Location

            Dim rectNWFrame As New Rectangle(mNWRect.X, mNWRect.Y + ViewOffset * -1, mNWRect.Width, mNWRect.Height) 'Gripの位置調整
            Dim rectNEFrame As New Rectangle(mNERect.X, mNERect.Y + ViewOffset * -1, mNERect.Width, mNERect.Height)
            Dim rectSWFrame As New Rectangle(mSWRect.X, mSWRect.Y + ViewOffset * -1, mSWRect.Width, mSWRect.Height)
            Dim rectSEFrame As New Rectangle(mSERect.X, mSERect.Y + ViewOffset * -1, mSERect.Width, mSERect.Height)

            ' Only one grip is taken per click; the first rectangle containing the point wins,
            ' in NW, NE, SW, SE order. storedOpposite keeps the corner opposite the grabbed
            ' grip, in the parent's coordinates.
            If rectNWFrame.Contains(pointClickedPosition) Then
                mNWSelected = True
                mNWxOffset = pointClickedPosition.X
                mNWyOffset = pointClickedPosition.Y
                storedOpposite.X = Me.Location.X + Me.Width
                storedOpposite.Y = Me.Location.Y + Me.Height
            ElseIf rectNEFrame.Contains(pointClickedPosition) Then
                mNESelected = True
                mNExOffset = Me.Width - pointClickedPosition.X 'NEは座標原点から反転座標で測ってるので（内部は正側）符号を反転する必要がある
                mNEyOffset = pointClickedPosition.Y
                storedOpposite.X = Me.Location.X
                storedOpposite.Y = Me.Location.Y + Me.Height
            ElseIf rectSWFrame.Contains(pointClickedPosition) Then
                mSWSelected = True
                mSWxOffset = pointClickedPosition.X
                ' The SW offset is measured from the bottom edge. For example, a height of 400 and
                ' a click at Y=390 give 10.
                mSWyOffset = Me.Height - pointClickedPosition.Y
                storedOpposite.X = Me.Location.X + Me.Width
                storedOpposite.Y = Me.Location.Y
            ElseIf rectSEFrame.Contains(pointClickedPosition) Then
                ' The SE grip records both offsets from the top left and leaves storedOpposite
                ' unchanged.
                mSESelected = True
                mSExOffset = pointClickedPosition.X
                mSEyOffset = pointClickedPosition.Y
            Else
                ' A click inside the element but outside every grip records the offset that a
                ' later move of the frame is measured from.
                mCentralXOffset = pointClickedPosition.X
                mCentralYOffset = pointClickedPosition.Y
            End If

            Me.Refresh()

        End If

        ' The event is raised for both kinds of element, after the editor or grip state is set.
        RaiseEvent RemarkSectionElementClick(Me, e)
    End Sub

    Friend Overridable Sub OnRemarkSectionElementHover(ByVal e As RemarkSectionElementHoverEventArgs)
        RaiseEvent RemarkSectionElementHover(Me, e)
    End Sub

    Friend Overridable Sub OnRemarkSectionElementDoubleClick(ByVal e As RemarkSectionElementClickEventArgs)
        RaiseEvent RemarkSectionElementDoubleClick(Me, e)
    End Sub

    '処方箋の場合
    Friend Overridable Sub OnPrescriptionSectionDoubleClick()
        RaiseEvent PrescriptionDoubleClick(Me, New PrescriptionSectionElementClickEventArgs())
    End Sub

    ''' <summary>
    ''' Places and loads the editor like a rich-text click does, but it neither shows nor focuses
    ''' it. The caret goes to the end of the text.
    ''' </summary>
    Friend Sub SelectRichTextElement(ByVal selectToElement As MedicalRecordViewRtfItem)
        Me.mRichTextBox.Bounds = New Rectangle(selectToElement.Bounds.X, selectToElement.Bounds.Y + ViewOffset * -1, selectToElement.Bounds.Width, selectToElement.Bounds.Height)
        Me.mRichTextBox.Setup(selectToElement)
        Me.mRichTextBox.SelectionStart = Me.mRichTextBox.TextLength
        Me.Refresh()
    End Sub

    Friend Overridable Sub OnPageHeaderClick(ByVal e As PageHeaderClickEventArgs)
        RaiseEvent PageHeaderClick(Me, e)
    End Sub

    ''' <summary>
    ''' Declared Overloads, so only calls through this class's type also pause the renderer; a call
    ''' through a Control reference reaches the base method alone. Each call must be matched by
    ''' ResumeLayout.
    ''' </summary>
    Public Overloads Sub SuspendLayout()
        MyBase.SuspendLayout()
        mRenderer.SuspendPaint()
    End Sub

    Public Overloads Sub ResumeLayout()
        MyBase.ResumeLayout()
        mRenderer.ResumePaint()
    End Sub
    Protected Overrides Sub OnLeave(e As EventArgs)
        ' The editor box is hidden whenever focus leaves the control.
        mRichTextBox.Visible = False
        MyBase.OnLeave(e)
    End Sub

    Public Function GetActiveSoapPart() As SoapPart
        Return Me.mNavigationManager.GetActiveSoapPart
    End Function

    Private Sub RichTextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' An edit can change an element's height, so the layout must be measured again.
        Measuring = True
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Only the navigation manager is disposed here, and only on an explicit dispose.
            mNavigationManager.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "Printing"

    Public Sub PrintPreview(examinationDates As List(Of DateTime), medicalNo As String, patientName As String, Optional medicalIds As List(Of Integer) = Nothing, Optional flg As Boolean = False)
        ' A Nothing or empty date list returns before any dialog is made.
        If examinationDates Is Nothing Then
            Return
        End If
        If examinationDates.Count = 0 Then
            Return
        End If
        ' The print handlers read these fields later, so they stay as stored until another preview
        ' call replaces them.
        mExaminationDates = examinationDates
        mPrintMedicalNo = medicalNo
        mPrintPatientName = patientName
        ' Needs one id per examination date for PrintPage to find every record. Without ids,
        ' each record is found by its examination date.
        mMedicalRecordIDs = medicalIds
        mFlgPrint2 = flg

        mPrintPreviewDialog = New AcPrintPreviewDialog()
        Dim aPrintDoc As New Printing.PrintDocument()
        ' Record sheets are always portrait.
        aPrintDoc.DefaultPageSettings.Landscape = False

        mPrintPreviewDialog.Document = aPrintDoc

        CType(mPrintPreviewDialog, Form).WindowState = FormWindowState.Maximized

        'イベントハンドラ追加
        AddHandler aPrintDoc.BeginPrint, AddressOf BeginPrint
        ' PrintPage draws with paging on, so a record that overflows continues on further sheets.
        AddHandler aPrintDoc.PrintPage, AddressOf PrintPage

        ' The dialog is shown modeless and owned by this control, so the method returns at once.
        ' BeginPrint and the page handler run each time the preview or a real print renders the
        ' document.
        CType(mPrintPreviewDialog, Form).Show(Me)
    End Sub

    ''' <summary>
    ''' The same setup as PrintPreview, but PrintPage2 prints exactly one sheet per record, with no
    ''' overflow continuation.
    ''' </summary>
    Public Sub PrintPreview2(examinationDates As List(Of DateTime), medicalNo As String, patientName As String, Optional lstMedicalId As List(Of Integer) = Nothing, Optional flg As Boolean = False)
        If examinationDates Is Nothing Then
            Return
        End If
        If examinationDates.Count = 0 Then
            Return
        End If
        mExaminationDates = examinationDates
        mPrintMedicalNo = medicalNo
        mPrintPatientName = patientName
        mMedicalRecordIDs = lstMedicalId
        mFlgPrint2 = flg

        mPrintPreviewDialog = New AcPrintPreviewDialog()
        Dim aPrintDoc As New Printing.PrintDocument()
        aPrintDoc.DefaultPageSettings.Landscape = False

        mPrintPreviewDialog.Document = aPrintDoc

        CType(mPrintPreviewDialog, Form).WindowState = FormWindowState.Maximized

        'イベントハンドラ追加
        AddHandler aPrintDoc.BeginPrint, AddressOf BeginPrint
        AddHandler aPrintDoc.PrintPage, AddressOf PrintPage2

        CType(mPrintPreviewDialog, Form).Show(Me)
    End Sub

    ''' <summary>
    ''' The same setup as PrintPreview, but the records are looked up in the page list the caller
    ''' passes, not in the displayed pages.
    ''' </summary>
    Public Sub PrintPreview73(examinationDates As List(Of DateTime), medicalNo As String, patientName As String, pages73 As PageList, Optional medicalIds As List(Of Integer) = Nothing, Optional flg As Boolean = False)
        If examinationDates Is Nothing Then
            Return
        End If
        If examinationDates.Count = 0 Then
            Return
        End If
        mPages73 = pages73
        mExaminationDates = examinationDates
        mPrintMedicalNo = medicalNo
        mPrintPatientName = patientName
        mMedicalRecordIDs = medicalIds
        mFlgPrint2 = flg

        mPrintPreviewDialog = New AcPrintPreviewDialog()
        Dim aPrintDoc As New Printing.PrintDocument()
        aPrintDoc.DefaultPageSettings.Landscape = False

        mPrintPreviewDialog.Document = aPrintDoc

        CType(mPrintPreviewDialog, Form).WindowState = FormWindowState.Maximized

        'イベントハンドラ追加
        AddHandler aPrintDoc.BeginPrint, AddressOf BeginPrint
        AddHandler aPrintDoc.PrintPage, AddressOf PrintPage73

        CType(mPrintPreviewDialog, Form).Show(Me)
    End Sub
    Private Sub BeginPrint(ByVal sender As Object, ByVal e As Printing.PrintEventArgs)
        ' Runs at the start of every rendering, so both the preview and a later real print begin
        ' again at the first record.
        mPrintToPage = 0
        mPrintToPages = mExaminationDates.Count '全部数(制約は今のところ0の部分もあとで)

    End Sub
    Private Sub PrintPage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        ' The first call for a record finds it and draws it from the start. When DrawPage reports
        ' the sheet full, another sheet is requested without advancing, and printRemainFlag stays
        ' set. For example, with 3 dates where record 1 needs two sheets: sheet 1 shows record 0,
        ' sheet 2 the start of record 1, sheet 3 its rest, and sheet 4 record 2.
        If printRemainFlag = False Then
            ' mMedicalRecordIDs, when given, is indexed by mPrintToPage up to mPrintToPages - 1,
            ' so it must hold at least as many ids as there were examination dates; without it
            ' the examination date picks the page. Only the first page with the id or date is
            ' drawn. If no page has it, this sheet stays without notes and the next one follows.
            For Each aPage As Page In (From p As Page In Pages Where IsRecordToPrint(p))
                ' Resets the resume position so a new record starts at its first SOAP part and
                ' element.
                whichSoapPart = 0
                whichItem = 0
                DrawPage(aPage, e, True)
                Exit For
            Next

            If Not needNextPageFlag Then
                mPrintToPage = mPrintToPage + 1
                e.HasMorePages = mPrintToPages > mPrintToPage
            Else
                e.HasMorePages = True
                Return 'ここできるとRTFは最後まで印刷されない
            End If
        Else
            ' Continues the overflowing record from the saved position. When that fills the sheet
            ' again, the same record carries on to one more sheet.
            DrawPage(currentPage, e, True)
            If needNextPageFlag Then
                e.HasMorePages = True
                Return
            End If
            ' After the last record, HasMorePages stays False and the counter is not advanced,
            ' which ends the document.
            If mPrintToPage < mPrintToPages - 1 Then
                e.HasMorePages = True
                mPrintToPage = mPrintToPage + 1
            End If
            needNextPageFlag = False
        End If

        ' Cleared once a record is finished, so the next call looks up the next record instead of
        ' continuing.
        printRemainFlag = False
    End Sub
    ''' <summary>
    ''' True for the page of record mPrintToPage: the one with its id, or without ids the one with
    ''' its examination date.
    ''' </summary>
    Private Function IsRecordToPrint(ByVal p As Page) As Boolean
        ' Dates are compared exactly, including the time. Ids, when given, are matched against
        ' Medicalrecord72Id.
        Return If(mMedicalRecordIDs Is Nothing, p.ExaminationDate = mExaminationDates(mPrintToPage), p.Medicalrecord72Id = mMedicalRecordIDs(mPrintToPage))
    End Function
    Private Sub PrintPage2(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        ' DrawPage without paging lays out the whole record on one sheet, so the sheet count
        ' always equals the date count.
        For Each aPage As Page In (From p As Page In Pages Where IsRecordToPrint(p))
            DrawPage(aPage, e, False)
            Exit For
        Next
        mPrintToPage = mPrintToPage + 1
        e.HasMorePages = mPrintToPages > mPrintToPage
    End Sub
    Private Sub PrintPage73(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        ' The same resume logic as PrintPage, applied to mPages73.
        If printRemainFlag = False Then
            For Each aPage As Page In (From p As Page In mPages73 Where IsRecordToPrint(p))
                whichSoapPart = 0
                whichItem = 0
                DrawPage(aPage, e, True)
                Exit For
            Next
            If Not needNextPageFlag Then
                mPrintToPage = mPrintToPage + 1
                e.HasMorePages = mPrintToPages > mPrintToPage
            Else
                e.HasMorePages = True
                Return 'ここできるとRTFは最後まで印刷されない
            End If
        Else
            DrawPage(currentPage, e, True)
            If needNextPageFlag Then
                e.HasMorePages = True
                Return
            End If
            If mPrintToPage < mPrintToPages - 1 Then
                e.HasMorePages = True
                mPrintToPage = mPrintToPage + 1
            End If
            needNextPageFlag = False
        End If

        printRemainFlag = False
    End Sub

    Private Sub DrawPage(aPage As Page, e As System.Drawing.Printing.PrintPageEventArgs, Optional drawNumberTwo As Boolean = False)
        ' Each sheet gets its own PrintForm, which draws the form overlay and supplies the left
        ' (notes) and right (prescription) column bounds used below.
        Dim aPrintForm As New PrintForm(mPrintMedicalNo, mPrintPatientName, Me.Font, aPage.Category, mFlgPrint2)
        aPrintForm.DrawOverlay(e.Graphics)

        ' The heading sits 5 to the right of and 50 below the page bound's top-left corner. SOAP
        ' text starts 40 below the header block.
        Dim aX As Integer = aPrintForm.PageBound.Left + 5
        Dim aY As Integer = aPrintForm.PageBound.Top + 50

        Dim aHeadingText As New System.Text.StringBuilder
        aHeadingText.Append(aPage.ExaminationDate.ToString("yyyy年M月d日（ddd）HH:mm"))
        aHeadingText.Append("  ")
        aHeadingText.Append(aPage.Doctor)

        '2015.06.17 課題no.62 mod start
        Using fontHeading As New Font(Me.Font.FontFamily, Me.Font.Size + 0.5F, FontStyle.Regular)
            e.Graphics.DrawString(aHeadingText.ToString, fontHeading, Brushes.Black, New Point(aX, aY))
        End Using

        '更新・作成のブロック
        Dim fontHead As Font = New Font(Me.Font.FontFamily, Me.Font.Size + 0.5F, FontStyle.Bold)
        Try
            Dim labelRect As Rectangle = New Rectangle(aPrintForm.PageRightBounds.X + 5, aY, 40, 18)
            Dim dateRect As Rectangle = New Rectangle(labelRect.Right, aY, 160, 18)
            Dim timeRect As Rectangle = New Rectangle(dateRect.Right, aY, 50, 18)
            Dim userRect As Rectangle = New Rectangle(timeRect.Right, aY, 90, 18)
            Dim sf As New StringFormat
            Try
                sf.Alignment = StringAlignment.Near
                sf.FormatFlags = StringFormatFlags.NoWrap
                sf.LineAlignment = StringAlignment.Near

                e.Graphics.DrawString("作成:", fontHead, Brushes.Black, New Rectangle(labelRect.X, aY, labelRect.Width, labelRect.Height), sf)

                sf.LineAlignment = StringAlignment.Near

                e.Graphics.DrawString(aPage.CreateDate.ToString("yyyy年MM月dd日 (ddd)"), fontHead, Brushes.Black, New Rectangle(dateRect.X, aY, dateRect.Width, dateRect.Height), sf)
                e.Graphics.DrawString(aPage.CreateDate.ToString("HH:mm"), fontHead, Brushes.Black, New Rectangle(timeRect.X, aY, timeRect.Width, timeRect.Height), sf)
                e.Graphics.DrawString(aPage.CreateUserName, fontHead, Brushes.Black, New Rectangle(userRect.X, aY, userRect.Width, userRect.Height), sf)

                aY += 18
                sf.LineAlignment = StringAlignment.Near

                e.Graphics.DrawString("更新:", fontHead, Brushes.Black, New Rectangle(labelRect.X, aY, labelRect.Width, labelRect.Height), sf)

                sf.LineAlignment = StringAlignment.Near

                e.Graphics.DrawString(aPage.UpdateDate.ToString("yyyy年MM月dd日 (ddd)"), fontHead, Brushes.Black, New Rectangle(dateRect.X, aY, dateRect.Width, dateRect.Height), sf)
                e.Graphics.DrawString(aPage.UpdateDate.ToString("HH:mm"), fontHead, Brushes.Black, New Rectangle(timeRect.X, aY, timeRect.Width, timeRect.Height), sf)
                e.Graphics.DrawString(aPage.UpdateUserName, fontHead, Brushes.Black, New Rectangle(userRect.X, aY, userRect.Width, userRect.Height), sf)

                ' The reception label is printed whenever the row is enabled, but the date and
                ' time only when VisitTime is set.
                If MinorVersion = 2 AndAlso mDisplayAndPrintReceptionTime Then
                    aY += 18

                    sf.LineAlignment = StringAlignment.Near

                    e.Graphics.DrawString("受付:", fontHead, Brushes.Black, New Rectangle(labelRect.X, aY, labelRect.Width, labelRect.Height), sf)

                    If aPage.VisitTime <> DateTime.MinValue Then
                        sf.LineAlignment = StringAlignment.Near

                        e.Graphics.DrawString(aPage.VisitTime.ToString("yyyy年MM月dd日 (ddd)"), fontHead, Brushes.Black, New Rectangle(dateRect.X, aY, dateRect.Width, dateRect.Height), sf)
                        e.Graphics.DrawString(aPage.VisitTime.ToString("HH:mm"), fontHead, Brushes.Black, New Rectangle(timeRect.X, aY, timeRect.Width, timeRect.Height), sf)

                    End If
                End If
            Finally
                If sf IsNot Nothing Then
                    sf.Dispose()
                End If
            End Try
        Finally
            If fontHead IsNot Nothing Then
                fontHead.Dispose()
            End If

        End Try
        '2015.06.17 課題no.62 mod end

        aY += 40
        ' The top of the SOAP area on this sheet. It is used only to spot images too tall for any
        ' sheet.
        Dim startY As Integer = aY
        ' Without paging, every non-empty part is drawn downward with no bottom check. Each text
        ' block takes its measured height plus a gap of 30. Each image is scaled to the left
        ' column width minus 40; for example, width 400 and a 1000x500 image give 360x180, then Y
        ' moves down 183.
        If drawNumberTwo = False Then '2印刷でないとき
            For Each aSoapPart As SoapPart In aPage.Remark.SoapParts

                ' Parts without elements print no title at all.
                If aSoapPart.Elements.Count = 0 Then
                    Continue For
                End If

                Dim aTitle As String = String.Empty
                If aSoapPart.SectionType = MedicalRecordViewSoapPart.Free Then
                    aTitle = "#"
                ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.Subject Then
                    aTitle = "S)"
                ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.[Object] Then
                    aTitle = "O)"
                ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.Assessment Then
                    aTitle = "A)"
                ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.Plan Then
                    aTitle = "P)"
                End If

                e.Graphics.DrawString(aTitle, Me.fontSmall, Brushes.Black, New Point(aX, aY))

                For Each aElement As MedicalRecordViewItem In aSoapPart.Elements
                    If TypeOf (aElement) Is MedicalRecordViewRtfItem Then
                        Dim strSize As SizeF = e.Graphics.MeasureString(CType(aElement, MedicalRecordViewRtfItem).Text, fontSmall, aPrintForm.PageLeftBounds.Width - 30)

                        e.Graphics.DrawString(CType(aElement, MedicalRecordViewRtfItem).Text, Me.fontSmall, Brushes.Black, New Rectangle(aX + 30, aY, aPrintForm.PageLeftBounds.Width - 30, CInt(strSize.Height + 30)))
                        aY = CInt(aY + (strSize.Height + 30))
                    ElseIf TypeOf (aElement) Is MedicalRecordViewImageItem Then
                        Dim scaleRate As Single = CType(aPrintForm.PageLeftBounds.Width - 40, Single) / CType(CType(aElement, MedicalRecordViewImageItem).Image.Width, Single)
                        Dim imageRect As Rectangle = New Rectangle(aX + 30, aY, CInt(CType(aElement, MedicalRecordViewImageItem).Image.Width * scaleRate), CInt(CType(aElement, MedicalRecordViewImageItem).Image.Height * scaleRate))

                        DrawImage(CType(aElement, MedicalRecordViewImageItem).Image, imageRect, e.Graphics, Color.White)

                        aY += imageRect.Height + 3
                    End If
                Next
            Next
            ' Prescriptions go in the right column, starting 110 below the page top, whatever
            ' height the SOAP text reached. The Y is passed by value, so this local is not
            ' updated.
            aY = aPrintForm.PageBound.Top + 70 + 40
            PrintPrescriptions(aPage, aY, aPrintForm, e)
        Else
            '2印刷のとき
            Dim soapNow As Integer = whichSoapPart
            ' With paging, drawing resumes at whichSoapPart and whichItem. soapNow and partNow
            ' track the next element to draw, so they can be saved as the resume position when the
            ' sheet fills.
            Dim printEnd As Boolean = False 'for文抜け出る用フラグ
            Dim partNow As Integer = whichItem
            Dim soapStringFormat As New StringFormat
            ' LineLimit draws only whole lines that fit the layout rectangle, so a partly fitting
            ' last line is dropped, not cut.
            soapStringFormat.FormatFlags = StringFormatFlags.LineLimit
            ' partNow starts at whichItem only for the part being resumed, and is reset to 0 for
            ' each following part.
            For soapIndex = whichSoapPart To aPage.Remark.SoapParts.Count - 1 'soapPartsの数ずつ

                If aPage.Remark.SoapParts.ElementAt(soapIndex).Elements.Count = 0 Then
                    ' soapNow is advanced even for skipped parts so it stays equal to soapIndex.
                    soapNow += 1
                    Continue For
                End If

                Dim aTitle As String = String.Empty
                If aPage.Remark.SoapParts.ElementAt(soapIndex).SectionType = MedicalRecordViewSoapPart.Free Then
                    aTitle = "#"
                ElseIf aPage.Remark.SoapParts.ElementAt(soapIndex).SectionType = MedicalRecordViewSoapPart.Subject Then
                    aTitle = "S)"
                ElseIf aPage.Remark.SoapParts.ElementAt(soapIndex).SectionType = MedicalRecordViewSoapPart.[Object] Then
                    aTitle = "O)"
                ElseIf aPage.Remark.SoapParts.ElementAt(soapIndex).SectionType = MedicalRecordViewSoapPart.Assessment Then
                    aTitle = "A)"
                ElseIf aPage.Remark.SoapParts.ElementAt(soapIndex).SectionType = MedicalRecordViewSoapPart.Plan Then
                    aTitle = "P)"
                End If

                ' Tracked per part and per sheet, so a continued part prints its title again on
                ' the new sheet. printSOAP draws it at the Y of the first element drawn.
                Dim titlePrinted As Boolean = False 'for文でFreeが二回が一回印刷に修正

                For partItem = partNow To aPage.Remark.SoapParts.ElementAt(soapIndex).Elements.Count - 1
                    ' Cleared for each element, so after the loop it is True only if the sheet
                    ' broke on that element.
                    needNextPageFlag = False
                    Dim soapElement As MedicalRecordViewItem = aPage.Remark.SoapParts.ElementAt(soapIndex).Elements(partItem)
                    ' Blank or whitespace-only text elements print nothing. They are counted as
                    ' done so the resume index stays right.
                    If TypeOf (soapElement) Is MedicalRecordViewRtfItem AndAlso (CType(soapElement, MedicalRecordViewRtfItem).Text.Length = 0 Or CType(soapElement, MedicalRecordViewRtfItem).Text.Trim().Length = 0) Then
                        partNow += 1
                        Continue For                    '段落|改行|空白は「続けて」印刷
                    ElseIf TypeOf (soapElement) Is MedicalRecordViewRtfItem AndAlso strLenMark = 0 Then
                        Dim strSize As SizeF = e.Graphics.MeasureString(CType(soapElement, MedicalRecordViewRtfItem).Text, fontSmall, aPrintForm.PageLeftBounds.Width - 30, soapStringFormat)
                        If aY + strSize.Height + 30 <= aPrintForm.PageBound.Bottom Then

                            titlePrinted = printSOAP(titlePrinted, e, aTitle, aX, aY)

                            strSize = e.Graphics.MeasureString(CType(soapElement, MedicalRecordViewRtfItem).Text, fontSmall, aPrintForm.PageLeftBounds.Width - 30, soapStringFormat)
                            e.Graphics.DrawString(CType(soapElement, MedicalRecordViewRtfItem).Text, Me.fontSmall, Brushes.Black, New Rectangle(aX + 30, aY, aPrintForm.PageLeftBounds.Width - 30, CInt(strSize.Height + 30)), soapStringFormat)
                            aY = CInt(aY + (strSize.Height + 30))
                            partNow += 1        '大きさ採寸用だけど印刷しているから
                        Else
                            '改ページの処理
                            Dim partText As String = BinSearchString(CType(soapElement, MedicalRecordViewRtfItem).Text, e, aPrintForm.PageBound.Bottom - aY)
                            If strLenMark <> 0 Then
                                titlePrinted = printSOAP(titlePrinted, e, aTitle, aX, aY)
                            End If
                            strSize = e.Graphics.MeasureString(partText, fontSmall, aPrintForm.PageLeftBounds.Width - 30, soapStringFormat)
                            e.Graphics.DrawString(partText, Me.fontSmall, Brushes.Black, New Rectangle(aX + 30, aY, aPrintForm.PageLeftBounds.Width - 30, CInt(strSize.Height + 30)), soapStringFormat)

                            ' Saves the record and position, with the element itself still
                            ' pending, then leaves both loops so PrintPage can request another
                            ' sheet.
                            currentPage = aPage
                            printRemainFlag = True
                            needNextPageFlag = True
                            whichSoapPart = soapNow
                            whichItem = partNow
                            printEnd = True     '改ページしたらもう帰る
                            Exit For
                        End If
                    ElseIf TypeOf (soapElement) Is MedicalRecordViewRtfItem AndAlso strLenMark <> 0 Then
                        Dim strSize As SizeF = e.Graphics.MeasureString(CType(soapElement, MedicalRecordViewRtfItem).Text.Substring(strLenMark), fontSmall, aPrintForm.PageLeftBounds.Width - 30)
                        If aY + strSize.Height + 30 <= aPrintForm.PageBound.Bottom Then

                            titlePrinted = printSOAP(titlePrinted, e, aTitle, aX, aY)
                            strSize = e.Graphics.MeasureString(CType(soapElement, MedicalRecordViewRtfItem).Text.Substring(strLenMark), fontSmall, aPrintForm.PageLeftBounds.Width - 30, soapStringFormat)
                            e.Graphics.DrawString(CType(soapElement, MedicalRecordViewRtfItem).Text.Substring(strLenMark), Me.fontSmall, Brushes.Black, New Rectangle(aX + 30, aY, aPrintForm.PageLeftBounds.Width - 30, CInt(strSize.Height + 30)), soapStringFormat)
                            aY = CInt(aY + (strSize.Height + 30))
                            partNow += 1        '大きさ採寸用だけど印刷しているから
                            strLenMark = 0
                        Else
                            '改ページの処理
                            Dim strLenMarkSaved As Integer = strLenMark
                            Dim partText As String = BinSearchString(CType(soapElement, MedicalRecordViewRtfItem).Text.Substring(strLenMark), e, aPrintForm.PageBound.Bottom - aY)

                            If strLenMark <> 0 Then
                                titlePrinted = printSOAP(titlePrinted, e, aTitle, aX, aY)
                            End If
                            strSize = e.Graphics.MeasureString(partText, fontSmall, aPrintForm.PageLeftBounds.Width - 30, soapStringFormat)

                            e.Graphics.DrawString(partText, Me.fontSmall, Brushes.Black, New Rectangle(aX + 30, aY, aPrintForm.PageLeftBounds.Width - 30, CInt(strSize.Height + 30)), soapStringFormat)    'strBoxLimitが最後一行の時、出てる文字が最後一行と、ダブりの不具合
                            strLenMark += strLenMarkSaved

                            currentPage = aPage
                            printRemainFlag = True
                            needNextPageFlag = True
                            whichSoapPart = soapNow
                            whichItem = partNow
                            printEnd = True     '改ページしたらもう帰る
                            Exit For
                        End If
                    ElseIf TypeOf (soapElement) Is MedicalRecordViewImageItem AndAlso
                            aY + (CType(aPage.Remark.SoapParts.ElementAt(soapIndex).Elements(partItem), MedicalRecordViewImageItem).Image.Height * (CType(aPrintForm.PageLeftBounds.Width - 40, Single) / CType(CType(soapElement, MedicalRecordViewImageItem).Image.Width, Single))) <= aPrintForm.PageBound.Bottom Then
                        titlePrinted = printSOAP(titlePrinted, e, aTitle, aX, aY)
                        Dim scaleRate As Single = CType(aPrintForm.PageLeftBounds.Width - 40, Single) / CType(CType(soapElement, MedicalRecordViewImageItem).Image.Width, Single)
                        Dim imageRect As Rectangle = New Rectangle(aX + 30, aY, CInt(CType(soapElement, MedicalRecordViewImageItem).Image.Width * scaleRate), CInt(CType(soapElement, MedicalRecordViewImageItem).Image.Height * scaleRate))

                        DrawImage(CType(soapElement, MedicalRecordViewImageItem).Image, imageRect, e.Graphics, Color.White)

                        aY += imageRect.Height + 3
                        partNow += 1

                    ElseIf TypeOf (soapElement) Is MedicalRecordViewImageItem AndAlso
                        CType(aPage.Remark.SoapParts.ElementAt(soapIndex).Elements(partItem), MedicalRecordViewImageItem).Image.Height * (CType(aPrintForm.PageLeftBounds.Width - 40, Single) / CType(CType(soapElement, MedicalRecordViewImageItem).Image.Width, Single)) > aPrintForm.PageBound.Bottom - startY Then
                        titlePrinted = printSOAP(titlePrinted, e, aTitle, aX, aY)
                        Dim scaleRate As Single = CType(aPrintForm.PageLeftBounds.Width - 40, Single) / CType(CType(soapElement, MedicalRecordViewImageItem).Image.Width, Single)
                        Dim imageRect As Rectangle = New Rectangle(aX + 30, aY, CInt(CType(soapElement, MedicalRecordViewImageItem).Image.Width * scaleRate), CInt(CType(soapElement, MedicalRecordViewImageItem).Image.Height * scaleRate)) '大きい写真の対策
                        DrawImage(CType(soapElement, MedicalRecordViewImageItem).Image, imageRect, e.Graphics, Color.White)
                        aY += imageRect.Height + 3
                        partNow += 1
                    Else
                        ' This image fits a fresh sheet but not the space left, so the sheet
                        ' breaks before it and it stays pending.
                        currentPage = aPage
                        printRemainFlag = True
                        needNextPageFlag = True
                        whichSoapPart = soapNow
                        whichItem = partNow
                        printEnd = True     '改ページしたらもう帰る
                        Exit For
                    End If
                Next
                partNow = 0
                If printEnd Then                '印刷中改ページしたらfor文抜け出る
                    Exit For
                End If
                soapNow += 1 'SOAP1印刷、2印刷の時、次SOAPのためにいる
            Next

            ' Prescriptions are drawn on every sheet of the record, continuation sheets included,
            ' in the right column 110 below the page top.
            aY = aPrintForm.PageBound.Top + 70 + 40 '受診時の時、最初ページの余白を空ける
            PrintPrescriptions(aPage, aY, aPrintForm, e)
        End If
    End Sub

    ''' <summary>
    ''' Draws the title only when it has not been drawn yet, and returns True either way. Callers
    ''' must keep the returned value, because the argument is passed by value.
    ''' </summary>
    Private Function printSOAP(hasPrinted As Boolean, e As Printing.PrintPageEventArgs, txt As String, curX As Integer, curY As Integer) As Boolean
        If hasPrinted = False Then
            e.Graphics.DrawString(txt, Me.fontSmall, Brushes.Black, New Point(curX, curY))
            hasPrinted = True
        End If
        Return hasPrinted
    End Function

    ''' <summary>
    ''' A binary search over prefix lengths, measured at a fixed layout width of 320 with LineLimit.
    ''' lowIndex stays a length whose prefix fits, or 0, and highIndex one that is too tall or the
    ''' upper end. The search stops when the two are adjacent, and an exact fit counts as fitting.
    ''' Strings of 2 characters or fewer skip the loop and return "" with strLenMark 0.
    ''' </summary>
    Private Function BinSearchString(ByVal wantStr As String, ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal paperBlankHeight As Integer) As String
        Dim lowIndex As Integer = 0
        Dim highIndex As Integer = wantStr.Length() - 1
        Dim middle As Integer = 0
        Dim strNow As Integer = 0
        Dim sf As New StringFormat
        sf.FormatFlags = StringFormatFlags.LineLimit

        While (lowIndex + 1 < highIndex)
            middle = (lowIndex + highIndex) \ 2
            strNow = CInt(e.Graphics.MeasureString(wantStr.Substring(0, middle), fontSmall, 320, sf).Height)
            If strNow = paperBlankHeight Then
                lowIndex = middle
            ElseIf strNow < paperBlankHeight Then
                lowIndex = middle
            ElseIf strNow > paperBlankHeight Then
                highIndex = middle
            End If
        End While

        ' The returned prefix length is also stored for DrawPage, which uses it as the resume
        ' offset.
        strLenMark = lowIndex
        Return wantStr.Substring(0, lowIndex)
    End Function

    Private Sub PrintPrescriptions(ByVal aPage As Page, ByVal curY As Integer, ByVal paper As PrintForm, ByVal e As System.Drawing.Printing.PrintPageEventArgs)
        ' The Y is passed by reference through DrawDosage, so each dosage starts below the
        ' previous one's items.
        For Each aDosage As Dosage In aPage.Prescription.Dosages
            DrawDosage(aDosage, e.Graphics, paper.PageRightBounds.X, curY, paper)
        Next
    End Sub

    Private Sub DrawDosage(ByVal aDosage As Dosage, ByVal g As Graphics, ByVal x As Integer, ByRef y As Integer, ByVal paper As PrintForm)
        ' The category label uses the column width and the dosage's on-screen height. The items
        ' start at the same Y, 40 to the right of the column edge. An undefined category prints no
        ' label.
        Dim categoryBounds As New Rectangle(x + 5, y, PrescriptionCategoryColumnWidth, aDosage.Bounds.Height)

        Dim sf As StringFormat = New StringFormat()
        Try
            sf.Alignment = StringAlignment.Near
            sf.FormatFlags = StringFormatFlags.NoWrap
            sf.LineAlignment = StringAlignment.Near
            If aDosage.Category <> DosageCategory.Undefined Then
                g.DrawString(CStr(MedicalRecordViewUtility.GetCategory(aDosage.Category)), fontSmall, Brushes.Black, categoryBounds, sf)
            End If
        Finally
            If sf IsNot Nothing Then
                sf.Dispose()
            End If
        End Try

        Dim sumHeight As Integer = 0
        ' Each item reports its measured height, which moves y down before the next item.
        ' sumHeight holds only the last height, not a total.
        For Each aDosageItem As DosageItem In aDosage.Items
            DrawDosageItem(aDosageItem, x + 40, y, g, paper, sumHeight)
            y += sumHeight
        Next
    End Sub

    Protected Overridable Sub DrawDosageItem(ByVal aDosageItem As DosageItem, ByVal x As Integer, ByRef y As Integer, ByVal g As Graphics, ByVal paper As PrintForm, ByRef drawHeight As Integer)
        ' Formats as "name：quantityunit"; for example, name X, quantity 2 and unit mg give
        ' "X：2mg". Text wraps at the right column width minus 60.
        Dim stringToWrite As String = String.Format("{0}：{1}{2}", aDosageItem.Name, aDosageItem.Quantity, aDosageItem.Unit)

        Dim boundsNeeded As SizeF = g.MeasureString(stringToWrite, fontSmall, paper.PageRightBounds.Width - 60)

        If y + boundsNeeded.Height > paper.PageBound.Height Then
        End If

        Dim layoutRect As New Rectangle(x, y, paper.PageRightBounds.Width - 60, CInt(boundsNeeded.Height))

        Dim sf As StringFormat = StringFormat.GenericTypographic
        Try
            sf.Alignment = StringAlignment.Near
            sf.LineAlignment = StringAlignment.Near
            sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

            g.DrawString(stringToWrite, fontSmall, Brushes.Black, layoutRect, sf)
        Finally
            If sf IsNot Nothing Then
                sf.Dispose()
            End If
        End Try

        ' drawHeight returns the measured height. y is not changed here; DrawDosage advances it.
        drawHeight = CInt(boundsNeeded.Height)
    End Sub

    Private Sub DrawImage(ByVal sourceImage As Image, ByVal destRect As Rectangle, ByVal g As Graphics, ByVal fillColor As Color)
        Using aBrush As New SolidBrush(fillColor)
            ' The fill goes under the image, so transparent areas print in fillColor, which is
            ' white in every call here.
            g.FillRectangle(aBrush, destRect)
        End Using
        g.DrawImage(sourceImage, destRect)
    End Sub

    Public Sub OnViewPage(ByVal index As Integer)
        ' An out-of-range index is ignored. Without a scroll bar, only the active page changes,
        ' and that repaints the view.
        If index < 0 OrElse index > Pages.Count - 1 Then
            Return
        End If

        If vScrollBar.Visible = False Then
            ActivePageIndex = index

            Invalidate()
        Else
            ' The page scrolls to the top of the view. A value past the last reachable
            ' position is pulled back to it.
            mViewOffset = Pages(index).Bounds.Top
            If mViewOffset > vScrollBar.Maximum - vScrollBar.LargeChange + 1 Then
                mViewOffset = vScrollBar.Maximum - vScrollBar.LargeChange + 1
            End If

            ' Setting Value from code does not raise the Scroll event, so vScrollBar_Scroll does
            ' not run and the editor box is not moved here.
            vScrollBar.Value = mViewOffset
            ActivePageIndex = index

            Invalidate()
        End If
    End Sub

    Public Sub ForceScrollZero()
        ' Resets both the offset and the bar, then repaints right away.
        mViewOffset = 0

        vScrollBar.Value = vScrollBar.Minimum

        Refresh()
    End Sub

    Private Sub MedicalRecordView_Resize(sender As System.Object, e As System.EventArgs)
        ' Duplicates the flag that OnResize already sets on each resize.
        Measuring = True

    End Sub

#End Region

    Public Sub PrintOnlyImage()
        ' Needs an active image element; otherwise it only shows a message.
        If ActiveElement Is Nothing OrElse ActiveElement.ItemType <> MedicalRecordViewItemType.Image Then
            MsgBox("イメージが選択されていません")

            Return
        End If

        Dim isHorizontal As Boolean = False
        ' A bitmap copy is made only to read the image size. A wider-than-tall image prints in
        ' landscape, and a square one in portrait.
        Using aBitmap As New Bitmap(CType(ActiveElement, MedicalRecordViewImageItem).Image)
            isHorizontal = aBitmap.Width > aBitmap.Height
        End Using

        mPrintPreviewDialog = New AcPrintPreviewDialog()
        Dim aPrintDoc As New Printing.PrintDocument()
        aPrintDoc.DefaultPageSettings.Landscape = isHorizontal

        mPrintPreviewDialog.Document = aPrintDoc

        CType(mPrintPreviewDialog, Form).WindowState = FormWindowState.Maximized

        'イベントハンドラ追加
        AddHandler aPrintDoc.PrintPage, AddressOf DrawOnlyImage

        CType(mPrintPreviewDialog, Form).Show(Me)
    End Sub

    Private Sub DrawOnlyImage(ByVal sender As Object, ByVal e As Printing.PrintPageEventArgs)
        Dim aPrintForm As New PrintForm(mPrintMedicalNo, mPrintPatientName, Me.Font)

        Dim drawRate As Single

        Dim aX As Integer
        Dim aY As Integer

        ' Works on a fresh copy of the active image. The image is scaled by the smaller of the two
        ' area-to-image ratios, so it fits whole.
        Using aBitmap As New Bitmap(CType(ActiveElement, MedicalRecordViewImageItem).Image)
            '縦の写真(写真の高さのほうが大きい場合、写真の横幅は印刷領域の短い方、写真の高さは印刷領域の長い方、にあわせる）
            If (aBitmap.Height > aBitmap.Width) Then
                ' A tall image is matched with the printable width and height as reported. For
                ' example, an 800x1100 area and a 2000x3000 image give ratios 0.4 and about 0.367.
                ' The smaller one wins, so it prints at about 733x1100.
                Dim aWidthRate As Single = e.PageSettings.PrintableArea.Width / aBitmap.Width
                Dim aHeightRate As Single = e.PageSettings.PrintableArea.Height / aBitmap.Height
                drawRate = If(aWidthRate > aHeightRate, aHeightRate, aWidthRate)
                ' Centered on the full page bounds: half of the space left over on each axis,
                ' rounded down.
                aX = CInt(Math.Floor(e.PageBounds.Width - aBitmap.Width * drawRate) / 2)
                aY = CInt(Math.Floor(e.PageBounds.Height - aBitmap.Height * drawRate) / 2)
            Else
                '横の写真(写真の横の長さが大きい場合、写真の横幅は印刷領域の長い方、写真の高さは印刷領域の短い方、にあわせる）
                Dim aWidthRate As Single = e.PageSettings.PrintableArea.Height / aBitmap.Width
                Dim aHeightRate As Single = e.PageSettings.PrintableArea.Width / aBitmap.Height
                drawRate = If(aWidthRate > aHeightRate, aHeightRate, aWidthRate)
                aX = CInt(Math.Floor(e.PageBounds.Width - aBitmap.Width * drawRate) / 2)
                aY = CInt(Math.Floor(e.PageBounds.Height - aBitmap.Height * drawRate) / 2)
            End If
            e.Graphics.DrawImage(aBitmap, CSng(aX), CSng(aY), aBitmap.Width * drawRate, aBitmap.Height * drawRate)
        End Using
    End Sub

    Public Sub RefreshEx()
        ' Resets the scroll position and repaints while the bar is shown, so during that paint
        ' BoundsWithoutScrollbar leaves out the bar's width. Afterwards the bar's earlier
        ' visibility is restored.
        Dim oldVisible As Boolean = vScrollBar.Visible

        vScrollBar.Visible = True
        ForceScrollZero()
        vScrollBar.Visible = oldVisible
    End Sub
End Class
