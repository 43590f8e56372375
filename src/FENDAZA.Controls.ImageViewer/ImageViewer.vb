Imports System.Drawing.Drawing2D

Public Class ImageViewer

    '==================================================
    '   define
    '==================================================
#Region "Define"

#Region "Private Variables"

    Private _Bitmap As Bitmap

    ' Whether we're scaling the image to fit the control's client area
    Private _SizeToFit As Boolean = True

    ' Store the scale value that's used to shrink the image
    ' to fill the client area
    Private _Scale As Single = 1.0F

    ' Upper-left corner of image
    Private _Point As PointF = New Point(320, 240)

    ' This keeps track of whether the user has left-clicked,
    private _LastPoint As Point ' and where they clicked

    ' Whether the user has clicked and started dragging after zooming in
    Private _Panning As Boolean = True

    ' Used to determine whether values have changed and trigger the 
    ' ImageStateChanged event
    Private _OldPanX As Integer
    Private _OldPanY As Integer
    Private _OldScale As Single

    Private _Cropping As Boolean

    ' Keep track of cropping rectangle coords
    Private cropX As Integer
    Private cropY As Integer
    Private cropWidth As Integer
    Private cropHeight As Integer

    ' Drawing
    Private cropPen As Pen
    Private cropPenSize As Integer = 1
    Private cropDashStyle As Drawing2D.DashStyle = DashStyle.Solid
    Private cropPenColor As Color = Color.Yellow

    ' Bitmap of sub-images
    Private cropBitmap As Bitmap

#End Region


#Region "Public Properties"

    ' Pan position
    Private _PanX As Integer = 0
    Private _PanY As Integer = 0

    Private _ShowMemo As Boolean = False
    Public Property ShowMemo() As Boolean
        Get
            Return _ShowMemo
        End Get
        Set(ByVal value As Boolean)
            _ShowMemo = value
            ' Repaints at once so the memo panel appears or disappears without waiting for another
            ' change.
            Invalidate()
        End Set
    End Property

#End Region


#Region "Events"

    Public Event DropImage(sender As Object, e As DropImageEventArgs)
    Public Event ImageStateChanged(sender As Object, e As ImageStateChangedEventArgs)

#End Region

#End Region


    '==================================================
    '   Constructor
    '==================================================
#Region "Constructor"

    ' Constructor
    Public Sub New()
        InitializeComponent()
    End Sub

#End Region


    '==================================================
    '   Getter / Setter
    '==================================================
#Region "Getter / Setter"

    Public Property FileName As String

    Public ReadOnly Property Bitmap() As Bitmap
        Get
            Return Me._Bitmap
        End Get
    End Property


    ' Public Property Scale accessor
    Public Property Scale() As Single
        Get
            Return Me._Scale
        End Get
        Set(ByVal value As Single)
            ' Takes effect on the next paint, and only while SizeToFit is off, since fit mode
            ' recomputes the scale there.
            Me._Scale = value
        End Set
    End Property

    Public Property PanX() As Integer
        Get
            Return Me._PanX
        End Get
        Set(ByVal value As Integer)
            Me._PanX = value
        End Set
    End Property

    Public Property PanY() As Integer
        Get
            Return Me._PanY
        End Get
        Set(ByVal value As Integer)
            Me._PanY = value
        End Set
    End Property

    Public Property SizeToFit() As Boolean
        Get
            Return Me._SizeToFit
        End Get
        Set(ByVal value As Boolean)
            Me._SizeToFit = value
            ' Leaving fit mode returns to 1:1 with no pan offset; entering it lets Paint compute
            ' the scale again.
            If Me._SizeToFit = False Then
                Me._Scale = 1.0F
                Me.PanX = 0
                Me.PanY = 0
            End If
            Me.Invalidate()
        End Set
    End Property

    Public Property Cropping() As Boolean
        Get
            Return Me._Cropping
        End Get
        Set(ByVal value As Boolean)
            Me._Cropping = value
            cropWidth = 0
        End Set
    End Property

#End Region


    '==================================================
    '   Method
    '==================================================
#Region "Methods"

    'Public Method  Set Image
    Public Sub SetPicture(fn As String, biz As Business.Patient_image)

        Try
            Me._FileName = fn
            Me.Text = Me._FileName + " - " + "イメージ ビューアー"

            If Me._Bitmap IsNot Nothing Then
                Me._Bitmap.Dispose()
            End If
            ' The previous bitmap is disposed first because this control owns it; a Bitmap built
            ' from a path keeps that file open until it is disposed.
            Me._Bitmap = New Bitmap(Me._FileName)

            Me.m_Biz = biz
            If Me.m_Biz IsNot Nothing Then
                Me.toolTip1.SetToolTip(Me, GetToolTipText(Me.m_Biz))
            Else
                Me.toolTip1.SetToolTip(Me, fn)
            End If

            Me.Refresh()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    'Public Method Zoom In
    Public Sub ZoomIn()
        Me._SizeToFit = False
        ' Leaving fit mode first makes the current fit scale the starting point for stepping; the
        ' upper bound lets the scale reach a little over 50.
        If Me._Scale < 50 Then
            Me._Scale += 0.1F
        End If
        Me.Invalidate()
    End Sub

    'Public Method Zoom Out
    Public Sub ZoomOut()
        Me._SizeToFit = False
        ' Steps of 0.1 while above 0.25, so the smallest reachable scale lies above 0.15 and at
        ' most 0.25, depending on where stepping began.
        If Me._Scale > 0.25F Then
            Me._Scale -= 0.1F
        End If

        Me.Invalidate()
    End Sub

    Private m_Biz As Business.Patient_image
#End Region


    '==================================================
    '   Event Listener
    '==================================================
#Region "Event Listener"

    Private Sub ImageViewer_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.DoubleBuffered = True 'イベントを処理する前に通常の描画が実行されます。
        ' Forces a repaint on resize so the fit scale and centring follow the control size.
        Me.ResizeRedraw = True
        Me.AllowDrop = True
    End Sub

    Private Sub ImageViewer_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        Dim currentPoint As Point = e.Location

        'Dragging
        If e.Button = MouseButtons.Left AndAlso _Panning AndAlso _Cropping = False Then
            ' Has the mouse moved?
            If currentPoint.X <> _LastPoint.X Then
                ' The delta is measured from _LastPoint, which is updated on every move, including
                ' moves with no button held.
                PanX += (currentPoint.X - _LastPoint.X)
            End If
            If currentPoint.Y <> _LastPoint.Y Then
                PanY += (currentPoint.Y - _LastPoint.Y)
            End If
            Invalidate()
        ElseIf _Cropping AndAlso _Bitmap IsNot Nothing Then
            Try
                If e.Button = MouseButtons.Left Then
                    ' Draw the cropping rectangle
                    Refresh()
                    cropWidth = e.X - cropX
                    cropHeight = e.Y - cropY
                    ' Drawn straight to the screen after Refresh erased the previous rectangle, so
                    ' it is never part of Paint and disappears on the next repaint.
                    Using g As Graphics = CreateGraphics()
                        g.DrawRectangle(cropPen, cropX, cropY, cropWidth, cropHeight)
                    End Using
                End If
            Catch err As Exception
                Console.WriteLine(err.Message)
            End Try
        End If

        ' Set _LastPoint to the current position
        _LastPoint = e.Location
    End Sub

    Private Sub ImageViewer_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If Me._Bitmap IsNot Nothing Then
            Try
                Dim g As Graphics = e.Graphics
                If Me._SizeToFit Then  ' we're sizing the image to fit the client area
                    ' Figure out the appropriate scale to fill the client area -
                    ' take the smaller of the two scale values
                    If Me.Width / Me._Bitmap.Width < Me.Height / Me._Bitmap.Height Then
                        ' Picks the smaller ratio so the whole image fits. Example: 640x480
                        ' control, 1280x720 image gives 0.5 against 0.667, so 0.5; drawn 640x360
                        ' with offsets X 0 and Y 60.
                        Me._Scale = CType(Me.Width / Me._Bitmap.Width, Single)
                    Else
                        Me._Scale = CType(Me.Height, Single) / CType(Me._Bitmap.Height, Single)
                    End If

                    ' Draw centered -- calculate offsets
                    Me._Point.X = (Me.Width - (Me._Bitmap.Width * Me._Scale)) / 2.0F
                    Me._Point.Y = (Me.Height - (Me._Bitmap.Height * Me._Scale)) / 2.0F

                    ' Fit mode draws without PanX/PanY, so panning has no visible effect until fit
                    ' is turned off.
                    g.DrawImage(Me._Bitmap, New RectangleF(Me._Point.X, Me._Point.Y, Me._Bitmap.Width * Me._Scale, Me._Bitmap.Height * Me._Scale))

                    If Me._Bitmap.Width * Me._Scale > Me.Width OrElse Me._Bitmap.Height * Me._Scale > Me.Height Then
                        Me.Cursor = Cursors.Hand
                    Else
                        Me.Cursor = Cursors.Default
                    End If

                Else ' not sizing - set scale 1
                    ' draw the image centered and offset
                    Me._Point.X = (Me.Width - (Me._Bitmap.Width * Me._Scale)) / 2.0F

                    ' Centred on the control's own height, as in fit mode
                    Me._Point.Y = (Me.Height - (Me._Bitmap.Height * Me._Scale)) / 2.0F

                    ' Ensure that we don't pan off the page when we are smaller
                    ' than the client
                    If Me._Bitmap.Width * Me._Scale <= Me.Width Then PanX = 0
                    ' Panning is only kept on an axis where the scaled image is larger than the
                    ' control; otherwise the offset snaps back to 0.
                    If Me._Bitmap.Height * Me._Scale <= Me.Height Then PanY = 0

                    g.DrawImage(Me._Bitmap, Me._Point.X + Me.PanX, Me._Point.Y + Me.PanY, Me._Bitmap.Width * Me._Scale, Me._Bitmap.Height * Me._Scale)

                    If Me._Bitmap.Width * Me._Scale > Me.Width OrElse Me._Bitmap.Height * Me._Scale > Me.Height Then
                        Me.Cursor = Cursors.Hand
                    Else
                        Me.Cursor = Cursors.Default
                    End If
                End If  ' If Me._SizeToFit

                ' Drawn after the image so the memo panel overlays it.
                If Me.ShowMemo Then
                    DrawMemo(g)
                End If

                ' Test to see if we need to fire the ImageChangedEvent
                If Me.PanX <> Me._OldPanX OrElse Me.PanY <> Me._OldPanY OrElse Me.Scale <> Me._OldScale Then
                    ' Fire the ImageStateChanged event
                    RaiseEvent ImageStateChanged(Me, New ImageStateChangedEventArgs(Me.PanX, Me.PanY, Me.Scale, Me.SizeToFit))
                End If
                ' The old values are refreshed on every paint, so the event fires once per actual
                ' change, not once per repaint.
                Me._OldPanX = Me.PanX
                Me._OldPanY = Me.PanY
                Me._OldScale = Me.Scale
                Me._SizeToFit = Me.SizeToFit
            Catch ex As Exception
                Throw
            End Try
        End If  ' If not bitmap is nothing
    End Sub

    Private Const m_Memo_height As Integer = 60
    Private Sub DrawMemo(g As Graphics)
        ''前景部分
        Dim memo_width As Integer = ClientRectangle.Width - 80
        Dim memo_height As Integer = m_Memo_height
        ' Centred with a 40 px margin each side, 5 px above the bottom edge. Example: 640x480
        ' client gives (40, 415, 560, 60); after the 12 px inset the text area is 536x36.
        Dim memo_rect As New Rectangle(CInt((ClientRectangle.Width - memo_width) / 2), ClientRectangle.Bottom - 65, memo_width, memo_height)

        Using b As New SolidBrush(Color.FromArgb(252, 250, 174))
            g.FillRectangle(b, memo_rect)
        End Using

        Dim textRect As Rectangle = memo_rect
        textRect.Inflate(-12, -12)
        If Me.m_Biz Is Nothing OrElse String.IsNullOrEmpty(Me.m_Biz.Memo) Then
            Using sf As New StringFormat
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                g.DrawString("メモはありません。", Me.Font, Brushes.Gray, textRect, sf)
            End Using
        Else
            g.DrawString(Me.m_Biz.Memo, Me.Font, Brushes.Black, textRect)
        End If

        g.DrawRectangle(Pens.Gray, memo_rect)
    End Sub

    Private Sub ImageViewer_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        If e.Delta <> 0 Then
            If e.Delta > 0 Then
                'Zoom in
                Me.ZoomIn()
            Else
                'Zoom out
                Me.ZoomOut()
            End If
            Me.Invalidate()
        End If
    End Sub

    Private Sub ImageViewer_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter

        ' ドラッグされているデータの型を調べ、copyとする。
        If e.Data.GetDataPresent(GetType(Business.Patient_image)) Then e.Effect = DragDropEffects.Copy
    End Sub

    Private Sub ImageViewer_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop

        ' The control does not load the dropped record itself; a DropImage handler has to call
        ' SetPicture.
        RaiseEvent DropImage(Me, New DropImageEventArgs(CType(e.Data.GetData(GetType(Business.Patient_image)), Business.Patient_image)))
    End Sub

    Private Function GetToolTipText(biz As Business.Patient_image) As String
        Dim sb As New Text.StringBuilder
        With sb
            ' One line each for name, photo date, tag and memo; an empty memo leaves a blank line
            ' after the label.
            .AppendLine(biz.File_name)
            .AppendLine(String.Format("撮影日: {0}", biz.Photo_date.ToString("yyyy年M月d日")))
            .AppendLine(String.Format("タグ: {0}", biz.Tag))

            .AppendLine("メモ: ")
            .AppendLine(biz.Memo)
        End With

        Return sb.ToString
    End Function

#Region "CROP"

    ''' <summary>
    ''' Runs on every press, not only in crop mode, and drops the previous selection's size; a
    ''' left press also records the anchor corner of the selection.
    ''' </summary>
    Private Sub ImageViewer_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        'Cropping
        Try
            cropWidth = 0
            If e.Button = MouseButtons.Left Then
                cropX = e.X
                cropY = e.Y
                ' Set up pen for cropping rectangle
                If cropPen IsNot Nothing Then cropPen.Dispose()
                cropPen = New Pen(cropPenColor, cropPenSize)
                cropPen.DashStyle = DashStyle.DashDotDot
                Cursor = Cursors.Cross
            End If
            Refresh()
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    Private Sub ImageViewer_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Try
            Me.Cursor = Cursors.Default
            Try
                ' Only a drag right and down since the last press saves: each press and the
                ' Cropping setter zero cropWidth, so a plain click or a leftward or upward drag
                ' leaves a side below 1 and nothing happens.
                If cropWidth < 1 OrElse cropHeight < 1 Then Exit Sub
                Dim cropRect As Rectangle = New Rectangle(cropX, cropY, cropWidth, cropHeight)
                ' The crop source is the control as rendered, at the displayed scale and with the
                ' memo panel if shown, so crop coordinates are control pixels and not source-image
                ' pixels.
                Dim bmpImage As Bitmap = New Bitmap(Me.Width, Me.Height)
                Using g As Graphics = Graphics.FromImage(bmpImage)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality
                    g.CompositingQuality = CompositingQuality.HighQuality
                    Draw(g)
                End Using

                If cropBitmap IsNot Nothing Then cropBitmap.Dispose()
                cropBitmap = New Bitmap(cropWidth, cropHeight)
                Using g As Graphics = Graphics.FromImage(cropBitmap)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality
                    g.CompositingQuality = CompositingQuality.HighQuality
                    g.DrawImage(bmpImage, 0, 0, cropRect, GraphicsUnit.Pixel)
                End Using
                bmpImage.Dispose()

                Using sfd As New SaveFileDialog
                    With sfd
                        .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                        .Filter = "すべての画像ファイル (*.bmp, *.gif, *.jpg, *.jepg, *.jpe, *.jif, *.png, *.tif, *.tiff, *.tga)|*.bmp;*.gif;*.jpg;*.jepg;*.jpe;*.jif;*.png;*.tif;*.tiff;*.tga" & _
    "|BMP (*.bmp)|*.bmp" & _
    "|GIF (*.gif)|*.gif" & _
    "|JPEG (*.jpg, *.jepg, *.jpe, *.jif)|*.jpg;*.jepg;*.jpe;*.jif" & _
    "|PNG (*.png)|*.png" & _
    "|TIFF (*.tif, *.tiff)|*.tif;*.tiff" & _
    "|TGA (*.tga)|*.tga" & _
    "|All files (*.*)|*.*"
                        .FilterIndex = 1
                        .Title = "切り抜いた画像の保存"
                        If Me.m_Biz IsNot Nothing Then
                            .FileName = Me.m_Biz.File_name
                        End If
                        .RestoreDirectory = True
                        .OverwritePrompt = True
                        .CheckPathExists = True

                        If .ShowDialog = DialogResult.OK Then
                            ' Save with only a path does not choose the encoder from the
                            ' extension, so the format follows the chosen name; PNG for the
                            ' rest, TGA included, which has no encoder.
                            Dim format As Imaging.ImageFormat = Imaging.ImageFormat.Png
                            Select Case IO.Path.GetExtension(.FileName).ToLower()
                                Case ".bmp" : format = Imaging.ImageFormat.Bmp
                                Case ".gif" : format = Imaging.ImageFormat.Gif
                                Case ".jpg", ".jepg", ".jpe", ".jif" : format = Imaging.ImageFormat.Jpeg
                                Case ".tif", ".tiff" : format = Imaging.ImageFormat.Tiff
                            End Select
                            cropBitmap.Save(.FileName, format)
                        End If
                    End With
                End Using
                Refresh()
            Catch ex As Exception
                ' A failed crop or save is told, so nobody takes it as saved.
                MessageBox.Show(ex.Message, "切り抜いた画像の保存", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Catch ex As Exception
            ' Ignore errors
        End Try
    End Sub

    Private Sub Draw(g As Graphics)
        ' Paint runs against an offscreen Graphics here, so its side effects also happen: the fit
        ' scale and offsets are recomputed, the cursor is set, and ImageStateChanged can be
        ' raised.
        ImageViewer_Paint(Me, New System.Windows.Forms.PaintEventArgs(g, Rectangle.Empty))
    End Sub

#End Region

    Private Sub tsmiClear_Click(sender As Object, e As EventArgs) Handles tsmiClear.Click
        ' The bitmap was built from a file by SetPicture; disposing it releases that file.
        If Me._Bitmap IsNot Nothing Then Me._Bitmap.Dispose()
        Me._Bitmap = Nothing
        Me.Refresh()
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As EventArgs) Handles ContextMenuStrip1.Opening
        ' Clear is only offered while an image is loaded.
        If Me._Bitmap IsNot Nothing Then
            Me.tsmiClear.Visible = True
        Else
            Me.tsmiClear.Visible = False
        End If
    End Sub

#End Region

End Class

#Region "Event Classes"

' Raised by DropImage with the dropped patient image record.
Public Class DropImageEventArgs
    Inherits EventArgs

    Private ReadOnly _PatientImage As Business.Patient_image

    Public Sub New(patientImage As Business.Patient_image)
        Me._PatientImage = patientImage
    End Sub

    Public ReadOnly Property PatientImage() As Business.Patient_image
        Get
            Return Me._PatientImage
        End Get
    End Property
End Class

' Raised by ImageStateChanged with the pan and scale of the paint that changed them.
Public Class ImageStateChangedEventArgs
    Inherits EventArgs

    Private ReadOnly _PanX As Integer
    Private ReadOnly _PanY As Integer
    Private ReadOnly _Scale As Single
    Private ReadOnly _SizeToFit As Boolean

    Public Sub New(panX As Integer, panY As Integer, scale As Single, sizeToFit As Boolean)
        Me._PanX = panX
        Me._PanY = panY
        Me._Scale = scale
        Me._SizeToFit = sizeToFit
    End Sub

    Public ReadOnly Property PanX() As Integer
        Get
            Return Me._PanX
        End Get
    End Property

    Public ReadOnly Property PanY() As Integer
        Get
            Return Me._PanY
        End Get
    End Property

    Public ReadOnly Property Scale() As Single
        Get
            Return Me._Scale
        End Get
    End Property

    Public ReadOnly Property SizeToFit() As Boolean
        Get
            Return Me._SizeToFit
        End Get
    End Property
End Class

#End Region
