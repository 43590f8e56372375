Imports FENDAZA.Business

''' <summary>
''' The two image viewers as a host program uses them: a form holding the control, pictures set
''' from files or bitmaps, and the mouse.
''' </summary>
Public Class ImageViewerTests

    ''' <summary>
    ''' A 400 x 100 navy picture, which a 200 x 200 viewer fits at scale 0.5 into rows 75 to 124.
    ''' </summary>
    Private Shared Function WidePicture(name As String) As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), name)
        ' Fitting 400 x 100 into 200 x 200 gives scale 200 / 400 = 0.5 and a 200 x 50 picture;
        ' centring puts its top at (200 - 50) / 2 = 75 and its last row at 124.
        Using bmp As Bitmap = Solid(400, 100, Color.Navy)
            bmp.Save(path, Imaging.ImageFormat.Png)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' DrawToBitmap renders the control at its own size into a new bitmap, which the caller must
    ''' dispose.
    ''' </summary>
    Private Shared Function Snap(ctl As Control) As Bitmap
        Dim bmp As New Bitmap(ctl.Width, ctl.Height)
        ctl.DrawToBitmap(bmp, New Rectangle(Point.Empty, ctl.Size))
        Return bmp
    End Function

    Private Shared Function IsNavy(c As Color) As Boolean
        ' ToArgb is compared because Color equality also compares names, and a pixel read by
        ' GetPixel never equals the named Color.Navy even when the channels match.
        Return c.ToArgb() = Color.Navy.ToArgb()
    End Function

    ''' <summary>
    ''' Puts a 40 high panel above the viewer and counts the navy pixels of column 100 in the rows
    ''' given.
    ''' </summary>
    Private Shared Function NavyRowsBelowAPanel(form As Form, viewer As Control, top As Integer, rows As Integer) As Integer
        ' On the 200 high form the panel takes 40 rows; the callers' expected bands assume 160
        ' rows are left to the viewer.
        Dim above As New Panel()
        above.Dock = DockStyle.Top
        above.Height = 40
        form.Controls.Add(above)
        Using bmp As Bitmap = Snap(viewer)
            ' The column is 1 pixel wide at x 100, so the count equals rows only when every row in
            ' the band is navy there.
            Return CountPixels(bmp, New Rectangle(100, top, 1, rows), AddressOf IsNavy)
        End Using
    End Function

    <Fact>
    Public Sub SetPictureShowsTheFileFittedAndCentredWithTheRecordAsTooltip()
        Dim path As String = WidePicture("viewer-set.png")
        Dim viewer As New ImageViewer()
        Using form As Form = Host(viewer, 200, 200)
            Dim record As New Patient_image()
            record.File_name = "chest.png"
            record.Photo_date = New Date(2024, 3, 5)
            record.Tag = "chest"
            record.Memo = "follow up"
            viewer.SetPicture(path, record)

            Assert.Equal(path, viewer.FileName)
            ' The window text is the file path followed by a fixed suffix.
            Assert.Equal(path & " - イメージ ビューアー", viewer.Text)
            Dim nl As String = Environment.NewLine
            ' Each line, the last one included, ends with NewLine, and the memo goes on its own
            ' line under its label.
            Assert.Equal("chest.png" & nl & "撮影日: 2024年3月5日" & nl & "タグ: chest" & nl & "メモ: " & nl & "follow up" & nl, viewer.toolTip1.GetToolTip(viewer))
            Using bmp As Bitmap = Snap(viewer)
                ' 200 * 50 navy pixels is exactly the fitted band, and the two corner pixels below
                ' pin it to rows 75 to 124.
                Assert.Equal(200 * 50, CountPixels(bmp, New Rectangle(0, 0, 200, 200), AddressOf IsNavy))
                Assert.True(IsNavy(bmp.GetPixel(0, 75)) AndAlso IsNavy(bmp.GetPixel(199, 124)))
            End Using

            ' With no record the tooltip is the path alone.
            viewer.SetPicture(path, Nothing)
            Assert.Equal(path, viewer.toolTip1.GetToolTip(viewer))
        End Using
    End Sub

    <Fact>
    Public Sub ZoomsPansAndReportsTheStateChanges()
        Dim viewer As New ImageViewer()
        Using form As Form = Host(viewer, 200, 200)
            viewer.SetPicture(WidePicture("viewer-zoom.png"), Nothing)
            Dim states As New List(Of ImageStateChangedEventArgs)
            AddHandler viewer.ImageStateChanged, Sub(s, e) states.Add(e)

            ' One zoom step from the fitted 0.5 gives 0.6 and leaves fit mode.
            viewer.ZoomIn()
            viewer.Refresh()
            Assert.False(viewer.SizeToFit)
            Assert.Equal(0.6, viewer.Scale, 3)
            ' Two wheel steps up and one down net one step: 0.6 becomes 0.7.
            Raise(viewer, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120))
            Raise(viewer, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120))
            Raise(viewer, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, -120))
            viewer.Refresh()
            Assert.Equal(0.7, viewer.Scale, 3)

            ' 280 wide overflows the control and can be panned; 70 high fits, so Y snaps back.
            Raise(viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 50, 50, 0))
            ' The button-less move at (50, 50) sets the start point, so this left drag asks for
            ' +20 in X and +10 in Y. At 0.7 the picture is 280 x 70: X overflows 200 and keeps 20,
            ' while Y fits and stays 0.
            Raise(viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 70, 60, 0))
            viewer.Refresh()
            Assert.Equal(20, viewer.PanX)
            Assert.Equal(0, viewer.PanY)
            Dim last As ImageStateChangedEventArgs = states.Last()
            Assert.Equal({20, 0}, {last.PanX, last.PanY})
            Assert.Equal(0.7, last.Scale, 3)
            Assert.False(last.SizeToFit)
            ' A repaint that changes nothing must raise no further state event.
            Dim raised As Integer = states.Count
            viewer.Refresh()
            Assert.Equal(raised, states.Count)

            ' Below another control, 40 high, the 70 rows are centred in the 160 left: rows 45 to 114.
            Assert.Equal(70, NavyRowsBelowAPanel(form, viewer, 45, 70))

            ' Zooming out steps back from 0.7 to 0.6, then SizeToFit restores the fitted 0.5.
            viewer.ZoomOut()
            viewer.Refresh()
            Assert.Equal(0.6, viewer.Scale, 3)
            viewer.SizeToFit = True
            viewer.Refresh()
            Assert.Equal(0.5, viewer.Scale, 3)
            viewer.SizeToFit = False
            ' Leaving fit mode resets to scale 1 with no pan.
            Assert.Equal({1.0F, 0, 0}, {viewer.Scale, viewer.PanX, viewer.PanY})
        End Using
    End Sub

    <Fact>
    Public Sub ShowMemoDrawsTheRecordsMemoOrSaysThereIsNone()
        Dim path As String = WidePicture("viewer-memo.png")
        Dim viewer As New ImageViewer()
        Using form As Form = Host(viewer, 200, 200)
            Dim record As New Patient_image()
            record.Memo = "Check again"
            viewer.SetPicture(path, record)
            viewer.ShowMemo = True
            ' The area where the memo text is expected, inside the memo box.
            Dim memoText As New Rectangle(52, 147, 96, 36)
            Using bmp As Bitmap = Snap(viewer)
                ' A pixel of the memo box's pale yellow background.
                Assert.Equal(Color.FromArgb(252, 250, 174).ToArgb(), bmp.GetPixel(45, 140).ToArgb())
                Assert.True(CountPixels(bmp, memoText, AddressOf IsDark) > 10)
            End Using

            viewer.SetPicture(path, Nothing)
            Using bmp As Bitmap = Snap(viewer)
                Assert.Equal(0, CountPixels(bmp, memoText, AddressOf IsDark))
                ' With no record the area holds no dark pixels but still holds bluish ones, which
                ' the test takes as the "no memo" message.
                Assert.True(CountPixels(bmp, memoText, Function(c) c.B < 150) > 10)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CroppingSavesTheDraggedRectangleToTheChosenFile()
        Dim viewer As New ImageViewer()
        Using form As Form = Host(viewer, 200, 200)
            viewer.SetPicture(WidePicture("viewer-crop.png"), Nothing)
            Dim target As String = IO.Path.Combine(IO.Path.GetTempPath(), "viewer-cut.png")
            ' Deleting first keeps a file left by an earlier run from passing the test.
            IO.File.Delete(target)
            Dim dialogTitle As String = Nothing
            ' The save dialog is modal and blocks the MouseUp below, so this WinForms timer, still
            ' ticking in the dialog's message loop, finds it by title every 200 ms, types the path
            ' into its editable combo box and accepts it.
            Dim answer As New Timer()
            answer.Interval = 200
            AddHandler answer.Tick, Sub(s, e)
                                        ' The dialog is found by its exact title, so this string
                                        ' must match the title the viewer sets.
                                        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "切り抜いた画像の保存")
                                        If dialog Is Nothing Then Return
                                        answer.Stop()
                                        dialogTitle = dialog.Text
                                        Dim fileName As ComboBox = Descendants(dialog).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                                        fileName.Text = target
                                        CType(dialog.AcceptButton, Button).PerformClick()
                                    End Sub
            viewer.Cropping = True
            ' The drag runs from (50, 60) to (150, 100), a 100 x 40 rectangle in control
            ' coordinates.
            Raise(viewer, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 50, 60, 0))
            Raise(viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 150, 100, 0))
            ' The timer starts just before MouseUp, which is when the dialog opens.
            answer.Start()
            Raise(viewer, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 150, 100, 0))

            Assert.NotNull(dialogTitle)
            Using cut As New Bitmap(target)
                ' Cut row 5 is control row 65, above the band that starts at 75; cut row 30 is
                ' control row 90, inside it.
                Assert.Equal(New Size(100, 40), cut.Size)
                ' Rows 60 to 74 lie above the picture, 75 to 99 on it.
                Assert.False(IsNavy(cut.GetPixel(50, 5)))
                Assert.True(IsNavy(cut.GetPixel(50, 30)))
            End Using

            ' A later right or plain click, with no drag, saves nothing.
            dialogTitle = Nothing
            IO.File.Delete(target)
            ' The timer runs through both clicks, so a dialog opened by either would set
            ' dialogTitle.
            answer.Start()
            Click(viewer, New Point(20, 20), MouseButtons.Right)
            Click(viewer, New Point(20, 20))
            answer.Stop()
            Assert.Null(dialogTitle)

            ' A save into a folder that takes no files says it failed.
            target = "/proc/viewer-cut.png"
            ' The timer handler captures target itself, so the dialog receives the new path;
            ' exactly one message must be shown for the failed save.
            Dim messages As Integer = CloseMessageBoxes(Sub()
                                                            Raise(viewer, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 50, 60, 0))
                                                            Raise(viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 150, 100, 0))
                                                            answer.Start()
                                                            Raise(viewer, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 150, 100, 0))
                                                        End Sub)
            Assert.NotNull(dialogTitle)
            Assert.Equal(1, messages)
        End Using
    End Sub

    <Fact>
    Public Sub ClearIsOfferedOnlyWhileAPictureIsShown()
        Dim viewer As New ImageViewer()
        Using form As Form = Host(viewer, 200, 200)
            ' Raising Opening directly runs the menu's own handler without showing the menu.
            Raise(viewer.ContextMenuStrip1, "OnOpening", New ComponentModel.CancelEventArgs())
            Assert.False(viewer.tsmiClear.Available)

            viewer.SetPicture(WidePicture("viewer-clear.png"), Nothing)
            Raise(viewer.ContextMenuStrip1, "OnOpening", New ComponentModel.CancelEventArgs())
            Assert.True(viewer.tsmiClear.Available)
            viewer.tsmiClear.PerformClick()
            ' Clear drops the bitmap, and the repaint shows no navy left.
            Assert.Null(viewer.Bitmap)
            Using bmp As Bitmap = Snap(viewer)
                Assert.Equal(0, CountPixels(bmp, New Rectangle(0, 0, 200, 200), AddressOf IsNavy))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DroppingAPatientImageRaisesDropImageWithItAndOtherDataIsRefused()
        Dim viewer As New ImageViewer()
        Using form As Form = Host(viewer, 200, 200)
            Dim record As New Patient_image()
            Dim dropped As Patient_image = Nothing
            AddHandler viewer.DropImage, Sub(s, e) dropped = e.PatientImage

            ' Data holding only a string is refused with effect None.
            Dim text As New DragEventArgs(New DataObject("not an image"), 0, 10, 10, DragDropEffects.All, DragDropEffects.None)
            Raise(viewer, "OnDragEnter", text)
            Assert.Equal(DragDropEffects.None, text.Effect)

            ' A DataObject wrapping a Patient_image is accepted for copy.
            Dim enter As New DragEventArgs(New DataObject(record), 0, 10, 10, DragDropEffects.All, DragDropEffects.None)
            Raise(viewer, "OnDragEnter", enter)
            Assert.Equal(DragDropEffects.Copy, enter.Effect)
            Raise(viewer, "OnDragDrop", New DragEventArgs(New DataObject(record), 0, 10, 10, DragDropEffects.All, DragDropEffects.Copy))
            ' Assert.Same checks that the event carries the dropped instance itself.
            Assert.Same(record, dropped)
        End Using
    End Sub

    <Fact>
    Public Sub ImageViewer2ShowsABitmapFittedZoomsPansAndReportsTheState()
        Dim viewer As New ImageViewer2()
        Using form As Form = Host(viewer, 200, 200)
            Dim states As New List(Of ImageStateChangedEventArgs)
            AddHandler viewer.ImageStateChanged, Sub(s, e) states.Add(e)
            ' ImageViewer2 takes the bitmap directly and raises exactly one state event, at fit
            ' scale 0.5.
            viewer.SetPicture(Solid(400, 100, Color.Navy))
            Assert.Equal(0.5, states.Single().Scale, 3)
            Assert.True(states.Single().SizeToFit)
            Using bmp As Bitmap = Snap(viewer)
                Assert.Equal(200 * 50, CountPixels(bmp, New Rectangle(0, 0, 200, 200), AddressOf IsNavy))
            End Using

            ' One wheel step takes the scale from 0.5 to 0.6.
            Raise(viewer, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 10, 10, 120))
            Raise(viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 50, 50, 0))
            ' The drag asks for +30 in X and +40 in Y. At 0.6 the picture is 240 x 60, so X
            ' overflows by 40 and keeps 30, while Y fits and returns to 0.
            Raise(viewer, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 80, 90, 0))
            viewer.Refresh()
            Dim last As ImageStateChangedEventArgs = states.Last()
            Assert.Equal({30, 0}, {last.PanX, last.PanY})
            Assert.Equal(0.6, last.Scale, 3)
            Assert.False(last.SizeToFit)
            ' Below another control, 40 high, the 60 rows are centred in the 160 left: rows 50 to 109.
            Assert.Equal(60, NavyRowsBelowAPanel(form, viewer, 50, 60))

            viewer.ZoomOut()
            viewer.Refresh()
            Assert.Equal(0.5, states.Last().Scale, 3)
            viewer.SizeToFit = False
            Assert.Equal({1.0F, 0, 0}, {viewer.Scale, viewer.PanX, viewer.PanY})
        End Using
    End Sub

    Private Shared Function Descendants(parent As Control) As IEnumerable(Of Control)
        ' Depth first, each control comes before its children, so controls nested in the dialog's
        ' containers are found too.
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

End Class
