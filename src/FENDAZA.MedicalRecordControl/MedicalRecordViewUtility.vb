' Converts between plain text and RTF, draws and measures RTF one character at a time on a
' Graphics, merges two RTF strings, builds thumbnails and reads enum Description attributes.
' ConvertToRtf, ConvertToText, DrawRtf and MeasureRtf all work through one shared hidden
' RichTextBox held in mRichTextBox. Each call creates that box on first use or clears it, then
' loads its own input, so no content carries over from one call to the next. Because the box is
' shared, calls must not overlap. DrawRtf and MeasureRtf walk the text with the same per-character
' wrap rules, and ThumbnailFromImage relies on GetSizedImageBounds for the fitted size.
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.ComponentModel

''' <summary>
''' カルテ記録用Utlityクラス
''' </summary>
Public Class MedicalRecordViewUtility
    ''' <summary>
    ''' プレーンテキストをRtf形式に変換します
    ''' </summary>
    Public Shared Function ConvertToRtf(ByVal sourceText As String, ByVal font As Font) As String
        If mRichTextBox Is Nothing = True Then
            mRichTextBox = New RichTextBox
        Else
            mRichTextBox.Clear()
        End If
        With mRichTextBox
            .LanguageOption = System.Windows.Forms.RichTextBoxLanguageOptions.UIFonts
            .Text = sourceText
            ' Font is set after Text, so the one font applies to the whole text and the returned
            ' RTF carries it.
            .Font = font
        End With
        Return mRichTextBox.Rtf
    End Function
    ''' <summary>
    ''' RTF形式からプレーンテキストに変換します
    ''' </summary>
    Public Shared Function ConvertToText(ByVal rtf As String) As String
        If mRichTextBox Is Nothing = True Then
            mRichTextBox = New RichTextBox
        Else
            mRichTextBox.Clear()
        End If
        With mRichTextBox
            .LanguageOption = System.Windows.Forms.RichTextBoxLanguageOptions.UIFonts
            ' Loading through Rtf replaces the cleared content; Text then yields only the
            ' characters, with all formatting dropped.
            .Rtf = rtf
        End With
        Return mRichTextBox.Text
    End Function

    ''' <summary>
    ''' RTF形式をGraphicsオブジェクトに描画します
    ''' </summary>
    Public Shared Sub DrawRtf(ByVal rtf As String, ByVal layoutRectangle As Rectangle, ByVal graphics As System.Drawing.Graphics)
        If mRichTextBox Is Nothing = True Then
            mRichTextBox = New RichTextBox
        Else
            mRichTextBox.Clear()
        End If
        mRichTextBox.LanguageOption = System.Windows.Forms.RichTextBoxLanguageOptions.UIFonts
        mRichTextBox.Rtf = rtf

        ' Drawing starts at the rectangle's top-left corner; offsetLeft and offsetTop are the pen
        ' position as each character is placed.
        Dim offsetLeft As Integer = layoutRectangle.X
        Dim offsetTop As Integer = layoutRectangle.Y
        Using sText As StringFormat = StringFormat.GenericTypographic()
            sText.Alignment = StringAlignment.Near
            sText.LineAlignment = StringAlignment.Near
            ' GenericTypographic with MeasureTrailingSpaces gives a lone space its real width
            ' instead of zero, so spaces advance the pen.
            sText.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
            ' Each character is selected on its own so that its SelectionFont and SelectionColor,
            ' the formatting of that single character, drive both measuring and drawing.
            For i As Integer = 0 To mRichTextBox.TextLength - 1
                mRichTextBox.SelectionStart = i
                mRichTextBox.SelectionLength = 1
                Dim sz As SizeF = graphics.MeasureString(mRichTextBox.SelectedText, mRichTextBox.SelectionFont, layoutRectangle.Width, sText)
                If mRichTextBox.SelectedText = ControlChars.Lf Then
                    ' A line feed draws nothing; the line advance uses the height measured for
                    ' this break character, not the tallest character on the line.
                    offsetTop = CInt(offsetTop + sz.Height)
                    offsetLeft = layoutRectangle.Left
                    Continue For
                End If
                ' Wraps before drawing when the character would pass the right edge; e.g. with
                ' X=10 and Width=100 (Right 110), a character 8 wide at offsetLeft 105 would end
                ' at 113, so it moves down a line and starts at 10.
                If sz.Width + offsetLeft > layoutRectangle.Right Then
                    'if next level
                    offsetTop = CInt(offsetTop + sz.Height)
                    offsetLeft = layoutRectangle.Left
                End If
                Using bch As New SolidBrush(mRichTextBox.SelectionColor)
                    graphics.DrawString(mRichTextBox.SelectedText, mRichTextBox.SelectionFont, bch, New Point(offsetLeft, offsetTop), sText)
                End Using
                ' CInt rounds each advance, so rounding of per-character widths accumulates along
                ' a line.
                offsetLeft = CInt(offsetLeft + sz.Width)
            Next i
        End Using
    End Sub

    ''' <summary>
    ''' txt を出力した際のサイズを取得する
    ''' </summary>
    Public Shared Function MeasureRtf(ByVal rtf As String, ByVal layoutWidth As Integer, ByVal graphics As System.Drawing.Graphics) As Size
        If mRichTextBox Is Nothing = True Then
            mRichTextBox = New RichTextBox
        Else
            mRichTextBox.Clear()
        End If
        mRichTextBox.LanguageOption = System.Windows.Forms.RichTextBoxLanguageOptions.UIFonts
        mRichTextBox.Rtf = rtf

        ' Measuring starts at 0,0; offsetTop ends as the total height and width as the largest
        ' right edge reached on any line.
        Dim offsetLeft As Integer = 0
        Dim offsetTop As Integer = 0
        Dim width As Integer = 0
        Using sText As StringFormat = StringFormat.GenericTypographic()
            sText.Alignment = StringAlignment.Near
            sText.LineAlignment = StringAlignment.Near
            sText.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
            For i As Integer = 0 To mRichTextBox.TextLength - 1
                mRichTextBox.SelectionStart = i
                mRichTextBox.SelectionLength = 1
                Dim sz As SizeF = graphics.MeasureString(mRichTextBox.SelectedText, mRichTextBox.SelectionFont, layoutWidth, sText)
                ' The first character, a line break too, sets the height of the first line. Later
                ' lines add their height at each break.
                If offsetTop = 0 Then offsetTop = CInt(sz.Height)
                If mRichTextBox.SelectedText = ControlChars.Lf Then
                    offsetTop = CInt(offsetTop + sz.Height)
                    offsetLeft = 0
                    Continue For
                End If
                ' Same wrap rule as DrawRtf, measured against layoutWidth instead of a rectangle's
                ' right edge.
                If sz.Width + offsetLeft > layoutWidth Then
                    offsetTop = CInt(offsetTop + sz.Height)
                    offsetLeft = 0
                End If
                ' Example: two characters 10 wide with layoutWidth 15 give width 10 and two lines,
                ' because the second character wraps back to left 0.
                If offsetLeft + sz.Width > width Then width = CInt(offsetLeft + sz.Width)
                offsetLeft = CInt(offsetLeft + sz.Width)
            Next i
        End Using
        ' offsetTop is still 0 only when there was no text or every character measured zero
        ' height; the result then has width 0 and a fixed height of 18.
        If offsetTop = 0 Then
            offsetTop = 18
        End If
        Return New Size(width, offsetTop)
    End Function

    ''' <summary>
    ''' テキストのサイズを計測します
    ''' </summary>
    Public Shared Function MeasureText(ByVal text As String, _
                                   ByVal font As Font, _
                                   ByVal layoutWidth As Integer, _
                                   ByVal graphics As System.Drawing.Graphics) _
                                   As SizeF
        Dim sz As SizeF
        Using sText As StringFormat = StringFormat.GenericTypographic()
            sText.Alignment = StringAlignment.Near
            sText.LineAlignment = StringAlignment.Near
            sText.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
            ' Uses the same StringFormat settings as DrawRtf and MeasureRtf, but measures the
            ' whole string in one call with a single font and lets GDI+ wrap at layoutWidth.
            sz = graphics.MeasureString(text, font, layoutWidth, sText)
        End Using
        Return sz
    End Function

    ''' <summary>
    ''' rt2 を rt1 に結合してRtfで返します.
    ''' </summary>
    Public Shared Function RtfComnbine(ByVal rt1 As String, ByVal rt2 As String, ByVal fnt As Font, Optional ByVal appendLf As Boolean = False) As String
        ' A private RichTextBox is used here, not the shared one, because ConvertToRtf below
        ' clears and reloads the shared box.
        Dim tb As New RichTextBox
        Dim beforeLen As Integer
        With tb
            .Rtf = rt1
            ' beforeLen is the 0-based index at which appended text begins.
            beforeLen = .TextLength
            If appendLf = True Then
                ' Selecting an empty range at the end and assigning SelectedRtf inserts RTF there
                ' while leaving rt1's formatting intact.
                .Select(.TextLength, 0)
                .SelectedRtf = ConvertToRtf(ControlChars.Lf, fnt)
            End If
            .Select(.TextLength, 0)
            .SelectedRtf = rt2
            ' Mid is 1-based, so Mid(.Text, .TextLength, 1) is the last character; a trailing line
            ' feed of the combined text is deleted.
            If .TextLength > 0 AndAlso Mid(.Text, .TextLength, 1) = ControlChars.Lf Then
                .SelectionStart = .TextLength - 1
                .SelectionLength = 1
                .SelectedText = ""
            End If
            ' Mid at beforeLen + 1 reads the 0-based character beforeLen, the first one added
            ' after rt1; if it is a line feed, from the appendLf break or from the start of rt2,
            ' it is removed. If nothing was added, Mid returns an empty string and nothing is
            ' removed.
            If Mid(.Text, beforeLen + 1, 1) = ControlChars.Lf Then
                .SelectionStart = beforeLen
                .SelectionLength = 1
                .SelectedText = ""
            End If
        End With
        Dim result As String = tb.Rtf
        tb.Dispose()
        Return result
    End Function


    ''' <summary>
    ''' 画像からサムネイルを生成します
    ''' </summary>
    ''' <param name="thumbnailSize">サムネイルサイズ</param>
    ''' <returns>成功した場合Image。失敗した場合はNothing</returns>
    Public Shared Function ThumbnailFromImage(ByVal sourceImage As Image, _
                                            ByVal thumbnailSize As Size, _
                                            ByVal backColor As Color) As Image

        ' These argument checks throw outside the Try, so they reach the caller rather than the
        ' message box path below.
        If sourceImage Is Nothing Then Throw New ArgumentException("sourceImage")
        If (thumbnailSize.Width > 0 _
            AndAlso thumbnailSize.Height > 0) = False Then Throw New ArgumentException("thumbnailSize")
        Dim thumbnail As Image = Nothing

        Try
            ' The bitmap is exactly the fitted size, so the background fill shows only through
            ' transparent pixels of the source; there is no margin around the image.
            Dim newSize As Size = GetSizedImageBounds(sourceImage, thumbnailSize)
            thumbnail = New Bitmap(newSize.Width, newSize.Height)

            Using g As Graphics = Graphics.FromImage(thumbnail)
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

                Using br As Brush = New SolidBrush(backColor)
                    g.FillRectangle(br, 0, 0, newSize.Width, newSize.Height)
                End Using

                ' The Bitmap constructor resizes the source first, and it is then drawn at that
                ' same size, so DrawImage does no further scaling.
                Using bm As New Bitmap(sourceImage, New Size(newSize.Width, newSize.Height))
                    g.DrawImage(bm, 0, 0, newSize.Width, newSize.Height)
                End Using
            End Using
        Catch ex As Exception
            ' Any failure is shown to the user in a message box; the partial bitmap is disposed
            ' and Nothing is returned.
            MessageBox.Show("イメージの描写に失敗しました。" + ControlChars.CrLf + ex.Message, "FENDAZA Exception error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            If thumbnail Is Nothing = False Then thumbnail.Dispose()
            thumbnail = Nothing
        End Try
        Return thumbnail
    End Function

    ''' <summary>
    ''' 引数で指定されている大きさにおさまるように、
    ''' 元の画像の大きさを変更するのに必要な高さと幅を計算する
    ''' </summary>
    ''' <param name="sourceImage">変更する元の画像</param>
    ''' <param name="fitSize">おさまる大きさ</param>
    ''' <returns>変更後の大きさ</returns>
    Private Shared Function GetSizedImageBounds(ByVal sourceImage As Image, ByVal fitSize As Size) As Size
        Dim ratioX As Single = CSng(sourceImage.Width) / CSng(fitSize.Width)
        Dim ratioY As Single = CSng(sourceImage.Height) / CSng(fitSize.Height)
        ' The larger ratio belongs to the axis that must shrink most, and clamping to 1 means
        ' small images are never enlarged. E.g. 400x200 into 100x100 gives ratios 4 and 2, ratio
        ' 4, result 100x50; 50x30 into 100x100 gives ratio 0.5, raised to 1, result 50x30.
        Dim ratio As Single = Math.Max(ratioX, ratioY)
        If ratio < 1.0F Then ratio = 1.0F
        ' Math.Round rounds .5 to even here, so Truncate receives an already whole value.
        Dim newWidth As Integer = CInt(Math.Truncate(Math.Round(sourceImage.Width / ratio)))
        Dim newHeight As Integer = CInt(Math.Truncate(Math.Round(sourceImage.Height / ratio)))
        Return New Size(newWidth, newHeight)
    End Function

    Public Shared Function GetCategory(ByVal category As DosageCategory) As Object
        ' Returns the Description text of the DosageCategory value, typed as Object.
        Return MedicalRecordViewUtility.GetEnumDescription(category)
    End Function

    Public Shared Function GetEnumDescription(ByVal value As [Enum]) As String

        ' Finds the enum field whose name equals ToString; for an undefined number or a flags
        ' combination there is no such field, fi is Nothing, and the call below throws, which the
        ' Catch rethrows unchanged.
        Dim fi As FieldInfo = value.GetType().GetField(value.ToString())

        Try
            Dim attributes As DescriptionAttribute() = _
            (DirectCast(fi.GetCustomAttributes( _
            GetType(DescriptionAttribute), False), _
            DescriptionAttribute()))

            ' The first DescriptionAttribute is used; a field without one yields its own name.
            Return If(attributes.Length > 0, attributes(0).Description, value.ToString())
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "フィールド"
    ''' <summary>
    ''' ContolConvertToRtfを参考のこと
    ''' </summary>
    Private Shared mRichTextBox As RichTextBox
#End Region

End Class
