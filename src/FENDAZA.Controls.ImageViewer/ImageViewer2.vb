' A user control that shows one bitmap, either scaled to fit and centered or at a manual zoom with
' drag panning. SetPicture stores the bitmap and repaints. ZoomIn, ZoomOut and the mouse wheel
' change the scale and turn fitting off, while a left-button drag shifts the pan offsets. All
' drawing happens in the Paint handler, which works out the placement, sets the cursor and raises
' ImageStateChanged when pan or scale differ from those of the previous paint.
Imports FENDAZA.Common

Public Class ImageViewer2
#Region " Properties "
    ' Variables
    Private _Bitmap As System.Drawing.Bitmap
    Private _SizeToFit As Boolean = True
    Private _Scale As Single = 1.0F
    ''' <summary>
    ''' Paint overwrites this centered top-left position before each draw, so the initial value
    ''' matters only until the first paint.
    ''' </summary>
    Private _Point As System.Drawing.PointF = New System.Drawing.Point(320, 240)
    ''' <summary>
    ''' Updated on every move, with or without a button held, so each drag step is measured from the
    ''' previous mouse position.
    ''' </summary>
    Private _LastPoint As Point
    Private _Panning As Boolean = True
    ''' <summary>
    ''' These hold the state seen at the previous paint. _OldScale starts at 0, so the first paint
    ''' of a bitmap raises ImageStateChanged.
    ''' </summary>
    Private _OldPanX As Int32
    Private _OldPanY As Int32
    Private _OldScale As Single
    Public Event ImageStateChanged(sender As Object, e As ImageStateChangedEventArgs)
    ' Variables for properties
    Private _PanX As Int32 = 0
    Private _PanY As Int32 = 0
    ' Properties
    Public Property Scale() As Single
        Get
            Return _Scale
        End Get
        Set(ByVal Value As Single)
            _Scale = Value
        End Set
    End Property
    Public Property PanX() As Int32
        Get
            Return _PanX
        End Get
        Set(ByVal Value As Int32)
            _PanX = Value
        End Set
    End Property
    Public Property PanY() As Int32
        Get
            Return _PanY
        End Get
        Set(ByVal Value As Int32)
            _PanY = Value
        End Set
    End Property
    Public Property SizeToFit() As Boolean
        Get
            Return _SizeToFit
        End Get
        Set(ByVal Value As Boolean)
            _SizeToFit = Value
            ' Leaving fit mode restarts at 1:1 with no pan. Turning fit on keeps the pan values,
            ' but the fit branch of Paint ignores them.
            If _SizeToFit = False Then
                ' Reset
                _Scale = 1.0F
                PanX = 0
                Me.PanY = 0
            End If
            Me.Invalidate()
        End Set
    End Property
#End Region
#Region " Methods "
    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
    End Sub
    Public Sub SetPicture(ByVal bmp As System.Drawing.Bitmap)
        Try
            _Bitmap = bmp
            Me.Refresh()
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Public Sub ZoomIn()
        _SizeToFit = False
        ' The check comes before the 0.1 step, so the scale can pass 50 slightly. ZoomOut likewise
        ' stops below 0.25, for example 0.3 then 0.2.
        If _Scale < 50 Then
            _Scale = _Scale + 0.1F
        End If
        Me.Invalidate()
    End Sub
    Public Sub ZoomOut()
        _SizeToFit = False
        If _Scale > 0.25 Then
            _Scale = _Scale - 0.1F
        End If
        Me.Invalidate()
    End Sub
#End Region
#Region " Events "
    Private Sub ImageViewer_Load(sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.DoubleBuffered = True
        Me.ResizeRedraw = True
        Me.AllowDrop = True
    End Sub
    Private Sub ImageViewer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        Dim pt As Point = e.Location

        ' _Panning is only set at its declaration, so any left-button drag pans. The pan offsets
        ' have no upper bound here.
        If e.Button = MouseButtons.Left AndAlso _Panning = True Then

            If pt.X <> _LastPoint.X Then PanX = PanX + (pt.X - _LastPoint.X)
            If pt.Y <> _LastPoint.Y Then PanY = PanY + (pt.Y - _LastPoint.Y)

            Me.Invalidate()

        End If

        _LastPoint = e.Location

    End Sub
    Private Sub ImageViewer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        If _Bitmap IsNot Nothing Then

            Try
                Dim g As System.Drawing.Graphics = e.Graphics

                If _SizeToFit Then

                    ' The smaller ratio fits both sides. For example, a 800x600 control and a
                    ' 1600x800 bitmap give 0.5 against 0.75, so the scale is 0.5 and the image is
                    ' drawn at (0, 100).
                    If Me.Width / _Bitmap.Width < Me.Height / _Bitmap.Height Then
                        _Scale = Me.Width / _Bitmap.Width
                    Else
                        _Scale = CSng(Me.Height) / CSng(_Bitmap.Height)
                    End If

                    _Point.X = (Me.Width - (_Bitmap.Width * _Scale)) / 2
                    _Point.Y = (Me.Height - (_Bitmap.Height * _Scale)) / 2
                    g.DrawImage(_Bitmap, New RectangleF(_Point.X, _Point.Y, (_Bitmap.Width * _Scale), (_Bitmap.Height * _Scale)))

                    If _Bitmap.Width * _Scale > Me.Width OrElse _Bitmap.Height * _Scale > Me.Height Then
                        Me.Cursor = Cursors.Hand
                    Else
                        Me.Cursor = Cursors.Default
                    End If

                Else

                    _Point.X = (Me.Width - (_Bitmap.Width * _Scale)) / 2
                    _Point.Y = (Me.Height - (_Bitmap.Height * _Scale)) / 2

                    ' On an axis where the scaled image fits, pan is cleared so the image stays
                    ' centered and can't be dragged off.
                    If _Bitmap.Width * _Scale <= Me.Width Then
                        Me.PanX = 0
                    End If

                    If _Bitmap.Height * _Scale <= Me.Height Then
                        Me.PanY = 0
                    End If

                    ' The pan offset is added to the centered position, so pan 0 means centered.
                    g.DrawImage(_Bitmap, _Point.X + PanX, _Point.Y + PanY, (_Bitmap.Width * _Scale), (_Bitmap.Height * _Scale))

                    ' The hand cursor marks an image larger than the control on either axis, that
                    ' is, one that can be panned.
                    If _Bitmap.Width * _Scale > Me.Width OrElse _Bitmap.Height * _Scale > Me.Height Then
                        Me.Cursor = Cursors.Hand
                    Else
                        Me.Cursor = Cursors.Default
                    End If

                End If

                ' The event fires only on a change, so repaints from resizing or refresh alone
                ' don't repeat it.
                If Me.PanX <> _OldPanX OrElse Me.PanY <> _OldPanY OrElse Me.Scale <> _OldScale Then
                    RaiseEvent ImageStateChanged(Me, New ImageStateChangedEventArgs(Me.PanX, Me.PanY, Me.Scale, Me.SizeToFit))
                End If

                _OldPanX = Me.PanX
                _OldPanY = Me.PanY
                _OldScale = Me.Scale
                _SizeToFit = Me.SizeToFit

            Catch ex As Exception
                Throw
            End Try
        End If

    End Sub
#End Region
#Region " Mouse Events "
    Private Sub ImageViewer_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

        ' For an Integer, Nothing is 0, so a zero delta does nothing. Positive deltas, wheel
        ' forward, zoom in.
        If Not e.Delta = Nothing Then
            If e.Delta > 0 Then
                Me.ZoomIn()
            Else
                Me.ZoomOut()
            End If

            Me.Invalidate()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds multi-line text: the file name, the photo date in a Japanese year-month-day pattern,
    ''' the tag, a memo label, and the memo on its own line.
    ''' </summary>
    Private Function GetToolTipText(ByVal biz As FENDAZA.Business.Patient_image) As String
        Dim sbRetVal As New System.Text.StringBuilder()

        With sbRetVal
            .AppendLine(biz.File_name)
            .AppendLine(String.Format("撮影日: {0}", biz.Photo_date.ToString("yyyy年M月d日")))
            .AppendLine(String.Format("タグ: {0}", biz.Tag))
            .AppendLine("メモ: ")
            .AppendLine(biz.Memo)
        End With

        Return sbRetVal.ToString()
    End Function

End Class
