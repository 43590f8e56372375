' Turns raw mouse and key events from one MedicalRecordView into focus changes, view events and
' edits on that view's items. Each mouse handler shifts the pointer into document space and calls
' the view's HitTest. MouseDown then focuses the hit element, records it as the active element and
' raises page-header or remark-element events; MouseUp clears the resize-handle state and runs
' MouseDown again. MouseMove resizes a focused image through its SW and SE handles while the left
' button is held, keeping the drag state in shared fields until MouseUp. KeyDown deletes the
' active image and merges the text around it, and PreviewKeyDown steps the selection through the
' view's rich-text list.
Imports System.Drawing
Imports System.Windows.Forms

' The mouse and keyboard handling code is centralized here,
' one instance of this navigation manager per control.
''' <summary>
''' Centralizes mouse and keyboard handling for one MedicalRecordView. Mouse points are moved into
''' document space by adding ViewOffset to Y; X is never shifted.
''' </summary>
Public Class MedicalRecordViewNavigationManager
    Implements IDisposable

    Private Const SelectionTolerance As Integer = 5
    Private mMedicalRecordView As MedicalRecordView
    Private mActiveElement As MedicalRecordViewItem

    Private m_LeftButton As Boolean
    Private m_RightButton As Boolean
    Private m_ShiftKey As Boolean
    Private m_ControlKey As Boolean
    Private m_MouseSelecting As Boolean
    Private m_DraggingSeperator As Boolean
    Private m_DropToRight As Boolean
    Private m_SelectionRectangle As Rectangle

    Public Property LeftButton As Boolean
        Get
            Return m_LeftButton
        End Get
        Private Set(value As Boolean)
            m_LeftButton = value
        End Set
    End Property

    Public Property RightButton As Boolean
        Get
            Return m_RightButton
        End Get
        Private Set(value As Boolean)
            m_RightButton = value
        End Set
    End Property

    Public Property ShiftKey As Boolean
        Get
            Return m_ShiftKey
        End Get
        Private Set(value As Boolean)
            m_ShiftKey = value
        End Set
    End Property

    Public Property ControlKey As Boolean
        Get
            Return m_ControlKey
        End Get
        Private Set(value As Boolean)
            m_ControlKey = value
        End Set
    End Property

    Public Property MouseSelecting As Boolean
        Get
            Return m_MouseSelecting
        End Get
        Private Set(value As Boolean)
            m_MouseSelecting = value
        End Set
    End Property

    Public Property DraggingSeperator As Boolean
        Get
            Return m_DraggingSeperator
        End Get
        Private Set(value As Boolean)
            m_DraggingSeperator = value
        End Set
    End Property

    Public Property DropToRight As Boolean
        Get
            Return m_DropToRight
        End Get
        Private Set(value As Boolean)
            m_DropToRight = value
        End Set
    End Property

    Public Property SelectionRectangle As Rectangle
        Get
            Return m_SelectionRectangle
        End Get
        Private Set(value As Rectangle)
            m_SelectionRectangle = value
        End Set
    End Property

    ''' <summary>
    ''' Set by MouseDown to the focused hit element and cleared by a Delete in KeyDown; it can also
    ''' be set from outside. GetActiveSoapPart, KeyDown and PreviewKeyDown all work from this value.
    ''' </summary>
    Public Property ActiveElement As MedicalRecordViewItem
        Get
            Return mActiveElement
        End Get
        Set(value As MedicalRecordViewItem)
            mActiveElement = value
        End Set
    End Property

    Private inItemArea As Boolean
    Private inHeaderArea As Boolean
    Private lastViewOffset As Point
    Private lastSeparatorDragLocation As Point

    Private lastMouseDownLocation As Point
    Private lastMouseMoveLocation As Point

    Private suppressClick As Boolean

    Private lastMouseDownInItemArea As Boolean
    Private lastMouseDownInColumnHeaderArea As Boolean
    Private lastMouseDownOverItem As Boolean
    Private lastMouseDownOverColumn As Boolean
    Private lastMouseDownOverSeparator As Boolean
    Private selfDragging As Boolean
    Private scrollTimer As Timer

    Private mLastFocusedElement As MedicalRecordViewItem
    Private mPageHeaderClick As Boolean

    ''' <summary>
    ''' Everything starts cleared. The scroll timer is created here at 100 ms but left disabled, and
    ''' only Dispose releases it, so the owner should dispose this manager along with the control.
    ''' </summary>
    Public Sub New(owner As MedicalRecordView)
        mMedicalRecordView = owner

        ' Initialize for clean control state.
        DraggingSeperator = False
        LeftButton = False
        RightButton = False
        ShiftKey = False
        ControlKey = False
        MouseSelecting = False
        DropToRight = False
        selfDragging = False

        scrollTimer = New Timer()
        scrollTimer.Interval = 100
        scrollTimer.Enabled = False
        AddHandler scrollTimer.Tick, AddressOf scrollTimer_Tick
        suppressClick = False
    End Sub

    ''' <summary>
    ''' Scans pages, then sections, then soap parts in order, and returns the first soap part whose
    ''' Elements holds the active element by reference, or Nothing when no remark section has it.
    ''' Prescription sections are passed over, but a section of any other type reached before a
    ''' match throws NotImplementedException.
    ''' </summary>
    Public Function GetActiveSoapPart() As SoapPart
        For Each lpage In mMedicalRecordView.Pages
            For Each lsection In lpage.Sections
                If TypeOf lsection Is RemarkSection Then
                    For Each lsoap In CType(lsection, RemarkSection).SoapParts
                        For Each item In lsoap.Elements
                            If item Is mActiveElement Then
                                Return lsoap
                            End If
                        Next
                    Next
                ElseIf TypeOf lsection Is PrescriptionSection Then
                    For Each ldosage In CType(lsection, PrescriptionSection).Dosages
                    Next
                Else
                    Throw New NotImplementedException
                End If
            Next
        Next
        Return Nothing
    End Function

#Region "    IDisposable Members"

    Public Sub Dispose() Implements IDisposable.Dispose
        scrollTimer.Dispose()
    End Sub

#End Region

    Public Sub MouseDown(e As System.Windows.Forms.MouseEventArgs)
        'Validation State
        If mMedicalRecordView.SelectableElementList Is Nothing Then
            Return
        End If

        If e.Button = MouseButtons.Left Then
            LeftButton = True
        End If

        If e.Button = MouseButtons.Right Then
            RightButton = True
        End If

        ' Subtracting ViewOffset times -1 adds it: with ViewOffset 120, a click at Y 30 is tested
        ' at document Y 150.
        Dim pt As Point = New Point(e.Location.X, e.Location.Y - (mMedicalRecordView.ViewOffset * -1))
        Dim hitInfo As HitInfo = Nothing
        mMedicalRecordView.HitTest(pt, hitInfo)

        ' A click on nothing unfocuses every selectable item but leaves mActiveElement as it was,
        ' so Delete and the previous/next selection still act on the last hit element.
        If hitInfo Is Nothing Then
            For Each item In mMedicalRecordView.SelectableElementList
                item.Focused = False
            Next

            ' Measuring is forced on for the Invalidate call and then put back, so the caller's
            ' Measuring state is unchanged afterwards.
            Dim f As Boolean = mMedicalRecordView.Measuring

            mMedicalRecordView.Measuring = True
            mMedicalRecordView.Invalidate()
            mMedicalRecordView.Measuring = f
        Else
            Dim item = hitInfo.Element
            ' Focus is given by reference. Only the hit element, if it is in the selectable list,
            ' becomes focused and active; if it is not in the list, every item is unfocused and
            ' mActiveElement keeps its old value.
            For Each i In mMedicalRecordView.SelectableElementList
                If i Is item Then
                    i.Focused = True
                    mActiveElement = i
                Else
                    i.Focused = False
                End If
            Next

            ' The remark-element event gets the document-space point, not the client point.
            If hitInfo.SoapElementIndex > -1 Then
                mMedicalRecordView.OnRemarkSectionElementClick(New RemarkSectionElementClickEventArgs(hitInfo.Element, pt, e.Button))
            ElseIf hitInfo.DosageIndex > -1 Then
            End If

            ' Both branches store PageIndex, so a hit outside any page header sets ActivePageIndex
            ' to -1; only a header hit raises OnPageHeaderClick first.
            If hitInfo.PageIndex > -1 Then
                mMedicalRecordView.OnPageHeaderClick(New PageHeaderClickEventArgs(mMedicalRecordView.Pages.Item(hitInfo.PageIndex), pt, e.Button))
                mMedicalRecordView.ActivePageIndex = hitInfo.PageIndex
            Else
                mMedicalRecordView.ActivePageIndex = hitInfo.PageIndex
            End If

            Dim f As Boolean = mMedicalRecordView.Measuring

            mMedicalRecordView.Measuring = True
            mMedicalRecordView.Invalidate()
            mMedicalRecordView.Measuring = f
        End If
    End Sub


    ''' <summary>
    ''' Raises the hover event over any remark element. The rest acts only when the first focused
    ''' selectable element is an image: it sets the resize cursor over the corner handles and
    ''' resizes while the left button is held.
    ''' </summary>
    Public Sub MouseMove(e As System.Windows.Forms.MouseEventArgs)
        ' Hover is raised for any hit element, before and regardless of the image-resize logic
        ' below.
        Dim pt As Point = New Point(e.Location.X, e.Location.Y - (mMedicalRecordView.ViewOffset * -1))
        Dim hitInfo As HitInfo = Nothing
        mMedicalRecordView.HitTest(pt, hitInfo)
        If hitInfo IsNot Nothing AndAlso hitInfo.Element IsNot Nothing Then
            mMedicalRecordView.OnRemarkSectionElementHover(New RemarkSectionElementHoverEventArgs(hitInfo.Element, pt, e.Button))
        End If

        Dim ActiveItem As MedicalRecordViewItem = Nothing

        ' The first focused item in list order is treated as the one being resized.
        If mMedicalRecordView.SelectableElementList IsNot Nothing Then
            For Each item In mMedicalRecordView.SelectableElementList
                If item.Focused Then
                    ActiveItem = item
                    Exit For
                End If
            Next
        End If

        If ActiveItem Is Nothing OrElse Not ActiveItem.ItemType = MedicalRecordViewItemType.Image Then
            Return
        End If

        Dim nwRect As Rectangle = New Rectangle
        Dim neRect As Rectangle = New Rectangle
        Dim swRect As Rectangle = New Rectangle
        Dim seRect As Rectangle = New Rectangle

        ' The view's corner handle rectangles are shifted by ViewOffset like pt, so both are
        ' compared in document space. When the view lacks focus the handles stay empty and the
        ' cursor is reset.
        If mMedicalRecordView.Focused Then
            With mMedicalRecordView
                nwRect = New Rectangle(.mNWRect.X, .mNWRect.Y - (mMedicalRecordView.ViewOffset * -1), .mNWRect.Width, .mNWRect.Height)
                neRect = New Rectangle(.mNERect.X, .mNERect.Y - (mMedicalRecordView.ViewOffset * -1), .mNERect.Width, .mNERect.Height)
                swRect = New Rectangle(.mSWRect.X, .mSWRect.Y - (mMedicalRecordView.ViewOffset * -1), .mSWRect.Width, .mSWRect.Height)
                seRect = New Rectangle(.mSERect.X, .mSERect.Y - (mMedicalRecordView.ViewOffset * -1), .mSERect.Width, .mSERect.Height)
            End With

            If nwRect.Contains(pt) Then
            ElseIf neRect.Contains(pt) Then
            ElseIf swRect.Contains(pt) Then
                mMedicalRecordView.Cursor = Cursors.SizeNESW
            ElseIf seRect.Contains(pt) Then
                mMedicalRecordView.Cursor = Cursors.SizeNWSE
            Else
                mMedicalRecordView.Cursor = Cursors.Default
            End If
        Else
            mMedicalRecordView.Cursor = Cursors.Default
        End If

        ' Resizing needs the left button held and AllowEdit. A handle is chosen by the view's
        ' handle-selected flags or by the pointer being over it, and an active drag on the other
        ' handle blocks it. A drag therefore stays with one corner until MouseUp, even if the
        ' pointer leaves the handle.
        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso mMedicalRecordView.AllowEdit Then
            If mMedicalRecordView.mNWSelected Then
            ElseIf mMedicalRecordView.mNESelected Then
            ElseIf mMedicalRecordView.mSWSelected OrElse (Not draggingSE AndAlso (draggingSW OrElse swRect.Contains(pt))) Then

                ' The right edge is captured only on the first move of a drag, so later moves
                ' measure against a fixed edge even as the width changes.
                If Not draggingSW Then
                    dragStartRight = ActiveItem.Bounds.Right
                End If
                draggingSW = True

                ' Dragging the SW handle keeps X and changes only the width, measured from the
                ' right edge where the drag started. Example: width 200, left 100 at the start,
                ' e.X 130 gives width 170. The minimum is 50.
                Dim width As Integer = dragStartRight - e.X

                If width < 50 Then
                    width = 50
                End If

                System.Console.WriteLine(String.Format("{0} - {1} - {2}", ActiveItem.Bounds.Width, e.X, ActiveItem.Bounds.Left))

                ' Height is measured from the item top to the document-space pointer: top 400,
                ' ViewOffset 100 and e.Y 380 give pt.Y 480 and height 80. Anything under 50 is
                ' raised to 50.
                Dim height As Integer = pt.Y - ActiveItem.Bounds.Top

                If height < 50 Then
                    height = 50
                End If

                ActiveItem.Bounds = New Rectangle(ActiveItem.Bounds.X, ActiveItem.Bounds.Y, width, height)
                mMedicalRecordView.Refresh()

                ' The last resized image size is kept for the ImageSize property.
                If TypeOf ActiveItem Is MedicalRecordViewImageItem Then
                    mImageSize = ActiveItem.Bounds.Size
                End If
            ElseIf mMedicalRecordView.mSESelected OrElse (Not draggingSW AndAlso (draggingSE OrElse seRect.Contains(pt))) Then

                draggingSE = True

                ' The SE handle grows from the fixed left edge: left 100 and e.X 260 give width
                ' 160, while e.X 120 gives 20, which is raised to 50. X uses e.X directly because
                ' only Y is shifted into document space.
                Dim width As Integer = e.X - ActiveItem.Bounds.Left

                If width < 50 Then
                    width = 50
                End If

                Dim height As Integer = pt.Y - ActiveItem.Bounds.Top

                If height < 50 Then
                    height = 50
                End If

                ActiveItem.Bounds = New Rectangle(ActiveItem.Bounds.X, ActiveItem.Bounds.Y, width, height)
                mMedicalRecordView.Refresh()

                If TypeOf ActiveItem Is MedicalRecordViewImageItem Then
                    mImageSize = ActiveItem.Bounds.Size
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' These are Shared, so one drag state serves every manager instance. MouseMove sets them when
    ''' a resize starts and MouseUp clears them.
    ''' </summary>
    Private Shared draggingSW As Boolean = False
    Private Shared draggingSE As Boolean = False
    Private Shared dragStartRight As Integer
    Public ReadOnly Property ImageSize As Size
        Get
            Return mImageSize
        End Get
    End Property
    ''' <summary>
    ''' Stays Size.Empty until an image has been resized through a handle.
    ''' </summary>
    Private mImageSize As Size = Size.Empty

    ''' <summary>
    ''' Clears both drag flags and the view's four handle-selected flags, then repeats the MouseDown
    ''' hit test, focus change and events at the release point.
    ''' </summary>
    Public Sub MouseUp(e As System.Windows.Forms.MouseEventArgs)
        draggingSW = False
        draggingSE = False
        mMedicalRecordView.mNWSelected = False
        mMedicalRecordView.mNESelected = False
        mMedicalRecordView.mSWSelected = False
        mMedicalRecordView.mSESelected = False

        MouseDown(e)
    End Sub

    Public Sub MouseDoubleClick(e As System.Windows.Forms.MouseEventArgs)
        Dim pt As Point = New Point(e.Location.X, e.Location.Y - (mMedicalRecordView.ViewOffset * -1))
        Dim hitInfo As HitInfo = Nothing

        mMedicalRecordView.HitTest(pt, hitInfo)

        ' A double-click on a dosage goes to the prescription event and stops there, before any
        ' image check.
        If hitInfo IsNot Nothing Then
            If hitInfo.DosageIndex > -1 Then
                mMedicalRecordView.OnPrescriptionSectionDoubleClick()
                Return
            End If
        End If

        Dim ActiveItem As MedicalRecordViewItem = Nothing

        If mMedicalRecordView.SelectableElementList IsNot Nothing Then
            For Each item In mMedicalRecordView.SelectableElementList
                If item.Focused Then
                    ActiveItem = item
                    Exit For
                End If
            Next
        End If

        ' Otherwise only a focused image raises the double-click event, and it gets the unshifted
        ' client location, unlike MouseDown.
        If ActiveItem Is Nothing OrElse Not ActiveItem.ItemType = MedicalRecordViewItemType.Image Then
            ' NOP
        Else

            mMedicalRecordView.OnRemarkSectionElementDoubleClick(New RemarkSectionElementClickEventArgs(ActiveItem, e.Location, e.Button))
        End If
    End Sub

    Public Sub MouseLeave()

    End Sub

    Public Sub KeyDown(e As System.Windows.Forms.KeyEventArgs)
        ' Delete removes only the active image, and only when editing is allowed; other items and
        ' a Nothing active element are ignored.
        If e.KeyCode = Keys.Delete Then

            If mMedicalRecordView.AllowEdit = False Then
                Return
            End If

            If mActiveElement Is Nothing OrElse Not TypeOf mActiveElement Is MedicalRecordViewImageItem Then
                Return
            End If

            ' Sections are searched in order. Prescription sections are skipped, and any other
            ' non-remark section type throws NotImplementedException if it is reached before the
            ' image is found.
            For Each lpage In mMedicalRecordView.Pages
                For Each lsection In lpage.Sections
                    If TypeOf lsection Is RemarkSection Then
                        For Each lsoap In CType(lsection, RemarkSection).SoapParts
                            Dim Removed As Boolean = False
                            For Each item In lsoap.Elements
                                If item Is mActiveElement Then
                                    ' Exit For right after the removal stops enumerating the list
                                    ' that was just changed. A soap part left with no elements
                                    ' gets an empty rich-text element appended.
                                    lsoap.Elements.Remove(item)
                                    mActiveElement = Nothing
                                    Removed = True
                                    If lsoap.Elements.Count = 0 Then
                                        lsoap.AppendRichText("")
                                    End If
                                    Exit For
                                End If
                            Next
                            ' After removal, the first pair of adjacent rich-text items is joined
                            ' into one: the empty one is dropped, or else the second's RTF is
                            ' combined into the first and the second is removed. For example,
                            ' [text A, image, text B] minus the image gives [A, B], which becomes
                            ' [AB]. Only the first such pair is handled, and i tracks the index
                            ' that For Each does not give.
                            If Removed Then
                                If lsoap.Elements.Count > 1 Then
                                    Dim i As Integer = 0
                                    For Each item In lsoap.Elements
                                        If i > 0 AndAlso TypeOf item Is MedicalRecordViewRtfItem AndAlso TypeOf lsoap.Elements(i - 1) Is MedicalRecordViewRtfItem Then
                                            If CType(item, MedicalRecordViewRtfItem).IsEmpty Then
                                                lsoap.Elements.Remove(item)
                                            ElseIf CType(lsoap.Elements(i - 1), MedicalRecordViewRtfItem).IsEmpty Then
                                                lsoap.Elements.Remove(lsoap.Elements(i - 1))
                                            Else
                                                CType(lsoap.Elements(i - 1), MedicalRecordViewRtfItem).Rtf = MedicalRecordViewUtility.RtfComnbine(CType(lsoap.Elements(i - 1), MedicalRecordViewRtfItem).Rtf, CType(item, MedicalRecordViewRtfItem).Rtf, mMedicalRecordView.Font, True)
                                                lsoap.Elements.Remove(item)
                                            End If
                                            Exit For
                                        End If
                                        i += 1
                                    Next
                                End If
                                ' Measuring is set before Refresh so the layout is redone for the
                                ' changed element list. The method then returns after the first
                                ' soap part that held the image.
                                mMedicalRecordView.Measuring = True
                                mMedicalRecordView.Refresh()
                                Return
                            End If
                        Next
                    ElseIf TypeOf lsection Is PrescriptionSection Then
                    Else
                        Throw New NotImplementedException
                    End If
                Next
            Next
        ElseIf e.KeyCode = Keys.Enter Then

        End If
    End Sub

    Public Sub KeyUp(e As System.Windows.Forms.KeyEventArgs)

    End Sub

    Public Sub PreviewKeyDown(e As System.Windows.Forms.PreviewKeyDownEventArgs)
        ' No key code is checked: with an active element, each previewed key moves the selection,
        ' backward with Shift held and forward otherwise.
        If mActiveElement Is Nothing Then
            Return
        End If

        If e.Shift Then
            SelectPreviousElement(mActiveElement)
        Else
            SelectNextElement(mActiveElement)
        End If


    End Sub

    ''' <summary>
    ''' RowIndex is used as the position in RichTextElementList: with 5 items, RowIndex 2 selects
    ''' index 3 and RowIndex 4 returns False. An empty or Nothing list, or RowIndex -1, also returns
    ''' False. activeElement must not be Nothing.
    ''' </summary>
    Public Function SelectNextElement(activeElement As MedicalRecordViewItem) As Boolean
        If mMedicalRecordView.RichTextElementList Is Nothing OrElse mMedicalRecordView.RichTextElementList.Count = 0 Then
            Return False
        End If

        Dim n As Integer = activeElement.RowIndex

        If n = -1 Then
            Return False
        End If

        If n + 1 > mMedicalRecordView.RichTextElementList.Count - 1 Then
            Return False
        End If

        Dim itm = mMedicalRecordView.RichTextElementList(n + 1)

        mMedicalRecordView.SelectRichTextElement(itm)

        Return True
    End Function

    ''' <summary>
    ''' Mirror of SelectNextElement: RowIndex 3 selects index 2, while RowIndex 0 or -1 returns
    ''' False without changing the selection.
    ''' </summary>
    Public Function SelectPreviousElement(activeElement As MedicalRecordViewItem) As Boolean
        If mMedicalRecordView.RichTextElementList Is Nothing OrElse mMedicalRecordView.RichTextElementList.Count = 0 Then
            Return False
        End If

        Dim n As Integer = activeElement.RowIndex

        If n = -1 Then
            Return False
        End If

        If n = 0 Then
            Return False
        End If

        Dim itm = mMedicalRecordView.RichTextElementList(n - 1)

        mMedicalRecordView.SelectRichTextElement(itm)

        Return True
    End Function


    Public Sub DragDrop(e As System.Windows.Forms.DragEventArgs)

    End Sub

    Public Sub DragEnter(e As System.Windows.Forms.DragEventArgs)

    End Sub

    Public Sub DragOver(e As System.Windows.Forms.DragEventArgs)

    End Sub

    Public Sub DragLeave()

    End Sub

    ''' <summary>
    ''' Runs the view's hit test at pt and discards the result by passing Nothing.
    ''' </summary>
    Friend Sub DoHitTest(pt As Point)
        mMedicalRecordView.HitTest(pt, Nothing)
    End Sub

    Private Sub scrollTimer_Tick(sender As Object, e As EventArgs)

    End Sub
End Class
