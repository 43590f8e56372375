''' <summary>
''' Draws the fixed frame of a printed chart page onto a Graphics. The frame has the patient number
''' and name above its right half and, optionally, a chart-name label above its left half. Below
''' that comes a two-column box with a centered heading over each column. The constructor fixes
''' every layout rectangle once, and DrawOverlay only reads them and the stored texts and font.
''' </summary>
Public Class PrintForm
    Dim _pageBounds As Rectangle
    Dim _pageLeftBounds As Rectangle
    Dim _pageRightBounds As Rectangle
    Dim _nameBounds As Rectangle
    Dim _no, _name As String
    Dim _font As Font
    Dim _medicalCategory As String
    ''' <summary>
    ''' When True, DrawOverlay also prints the chart-name label built from _medicalCategory.
    ''' </summary>
    Dim _flgPrint2 As Boolean
    ReadOnly Property PageBound() As Rectangle
        Get
            Return _pageBounds
        End Get
    End Property
    ReadOnly Property PageLeftBounds() As Rectangle
        Get
            Return _pageLeftBounds
        End Get
    End Property

    ReadOnly Property PageRightBounds() As Rectangle
        Get
            Return _pageRightBounds
        End Get
    End Property

    ''' <summary>
    ''' Lays out an A4 portrait sheet in hundredths of an inch (827 x 1169): the frame with a 40
    ''' margin, 70 from the top, split in two halves, and the name line on the right half just above
    ''' the frame.
    ''' </summary>
    Public Sub New(ByVal no As String, ByVal name As String, ByVal font As Font, ByVal category As String, ByVal flgPrint2 As Boolean)
        _no = no
        _name = name
        _font = font
        _medicalCategory = category
        _flgPrint2 = flgPrint2
        _pageBounds = New Rectangle(40, 70, 827 - 80, 1169 - 70 - 40)
        ' _pageBounds is (40, 70, 747, 1059). The left half is therefore 747 \ 2 = 373 wide and
        ' ends at x 413.
        _pageLeftBounds = New Rectangle(_pageBounds.X, _pageBounds.Y, _pageBounds.Width \ 2, _pageBounds.Height)
        ' Taking the width as the frame's Right minus the left half's Right gives 787 − 413 = 374.
        ' The odd unit goes to this half, so the two halves exactly fill the frame.
        _pageRightBounds = New Rectangle(_pageLeftBounds.Right, _pageBounds.Y, _pageBounds.Right - _pageLeftBounds.Right, _pageBounds.Height)
        ' Name strip: x 413, y 70 − 40 = 30, 374 wide and 35 high. Its underline at y 65 sits 5
        ' above the frame.
        _nameBounds = New Rectangle(_pageRightBounds.X, _pageBounds.Y - 40, _pageRightBounds.Width, 35)
    End Sub

    Public Sub New(ByVal no As String, ByVal name As String, ByVal font As Font)
        ' Short form: the chart-name label is not printed.
        Me.New(no, name, font, String.Empty, False)
    End Sub

    Public Sub DrawOverlay(ByVal g As Graphics)

        If _flgPrint2 = True Then
            Dim strCategory As String = String.Format("カルテ名 {0}　", _medicalCategory)
            ' Drawn at the frame's left edge with the same vertical offset as the name, so both
            ' labels share one line in the strip above the frame.
            g.DrawString(strCategory, _font, Brushes.Black, New PointF(_pageBounds.X, _nameBounds.Y + 7))
        End If


        Dim strName As String = String.Format("No.{0}  {1} 様", _no, _name)
        g.DrawString(strName, _font, Brushes.Black, New PointF(_nameBounds.X, _nameBounds.Y + 7))
        g.DrawLine(Pens.Black, New Point(_nameBounds.Left, _nameBounds.Bottom), New Point(_nameBounds.Right, _nameBounds.Bottom))

        Using pen As New Pen(Brushes.Black, 1.5)
            g.DrawRectangle(pen, _pageBounds)
        End Using
        g.DrawLine(Pens.Black, _pageLeftBounds.Right, _pageBounds.Top, _pageLeftBounds.Right, _pageBounds.Bottom)

        ' Height of the heading band at the top of the frame. The rule under it lands at y 70 + 30
        ' = 100.
        Dim height As Integer = 30

        Dim headingFont As New Font("メイリオ", 9, FontStyle.Regular)
        Dim leftHeading As String = "既往歴・原因・主要症状・経過等"

        ' CInt(747 / 2) rounds 373.5 to the even 374, so each heading cell is 374 wide. The right
        ' cell starts at x 414.
        Dim leftRect As Rectangle = New Rectangle(_pageBounds.Left,
                                            _pageBounds.Top,
                                            CInt(_pageBounds.Width / 2),
                                            height)

        Using fm1 As New StringFormat()
            fm1.Alignment = StringAlignment.Center
            fm1.LineAlignment = StringAlignment.Center
            '描画
            g.DrawString(leftHeading, headingFont, Brushes.Black, leftRect, fm1)
        End Using

        Dim rightHeading As String = "処方・手術・処置等"
        Dim rightRect As Rectangle = New Rectangle(leftRect.Right,
                                            _pageBounds.Top,
                                            CInt(_pageBounds.Width / 2),
                                            height)


        Using fm2 As New StringFormat()
            fm2.Alignment = StringAlignment.Center
            fm2.LineAlignment = StringAlignment.Center
            g.DrawString(rightHeading, headingFont, Brushes.Black, rightRect, fm2)
        End Using

        ' headingFont is not in a Using block, so it is disposed here, after both headings are
        ' drawn.
        headingFont.Dispose()

        Using PN As New Pen(Color.Black, 0.5)
            ' Full-width rule that separates the two headings from the body of the frame.
            g.DrawLine(Pens.Black, _pageBounds.Left, _pageBounds.Y + height, _pageBounds.Right, _pageBounds.Y + height)
        End Using

    End Sub

End Class
