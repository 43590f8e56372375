' Paints a medical record view onto a Graphics surface. Render clears the background, asks the
' owner's layout manager to update, then draws each page that overlaps the visible height: its
' header, its remark sections (SOAP parts holding RTF or image elements) and its prescription
' sections (dosages and their items). All geometry, fonts and flags come from the
' MedicalRecordView passed to the constructor, and header, image and prescription rows are shifted
' up by its ViewOffset. CustomBackColor and CustomForeColor are per-page state that Render sets
' and the header painters read, and nothing is painted while suspended or after Dispose.
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D

Partial Public Class MedicalRecordRenderer
    Implements IDisposable

    Private mContentsMargin As Integer = 3
    ''' <summary>
    ''' Owning view, set once by the constructor and read by every drawing method for bounds, fonts,
    ''' column widths, scroll offset and display flags.
    ''' </summary>
    Private mMedicalRecordView As MedicalRecordView
    ''' <summary>
    ''' Once true, Render returns before drawing anything.
    ''' </summary>
    Private mDisposed As Boolean
    ''' <summary>
    ''' Toggled by SuspendPaint and ResumePaint. While true, Render returns before clearing, so the
    ''' surface is left as it was.
    ''' </summary>
    Private mSuspended As Boolean

    ''' <summary>
    ''' Render overwrites both custom colors for every visible page before drawing it, so a value
    ''' assigned from outside is replaced on the next paint.
    ''' </summary>
    Public Property CustomForeColor As Color = Color.FromArgb(0)
    Public Property CustomBackColor As Color = Color.FromArgb(0)

    Friend ReadOnly Property MedicalRecordView() As MedicalRecordView
        Get
            Return Me.mMedicalRecordView
        End Get
    End Property

    Public Property Suspended() As Boolean
        Get
            Return Me.mSuspended
        End Get
        Set(ByVal Value As Boolean)
            Me.mSuspended = Value
        End Set
    End Property

    Public Property Disposed() As Boolean
        Get
            Return Me.mDisposed
        End Get
        Set(ByVal Value As Boolean)
            ' The setter ignores Value, so any assignment, including False, marks the renderer
            ' disposed, and this property cannot clear the flag again.
            Me.mDisposed = True
        End Set
    End Property

#Region "Constructors"
    Public Sub New(ByVal owner As MedicalRecordView)
        ' The owner is stored without a null check. Every draw path dereferences it, so a null
        ' owner fails on the first Render that is not suspended or disposed.
        mMedicalRecordView = owner
    End Sub
#End Region

    Public Sub Refresh(ByVal g As Graphics)
        ' Public entry point for painting. It defers to Render, which applies the disposed and
        ' suspended checks.
        Me.Render(g)
    End Sub

    Private Sub Render(ByVal g As Graphics)
        If Me.Disposed Then
            Return
        End If

        If Me.Suspended Then
            Return
        End If

        ' The surface is cleared before the layout update, so anything outside the pages shows the
        ' view's BackColor.
        Me.DrawBackground(g)
        ' Layout runs with the same Graphics before the loop because the culling test and every
        ' rectangle below read page and element bounds that this update sets.
        mMedicalRecordView.LayoutManager.Update(g)

        For Each aPage As Page In mMedicalRecordView.Pages
            ' Pages entirely above the top edge or below the view height are skipped. For example,
            ' with a view Height of 400, a page with Top 500 is skipped, a page with Bottom -10 is
            ' skipped, and a page with Top 350 and Bottom 700 is drawn.
            If (aPage.Bottom < 0) OrElse (aPage.Top > mMedicalRecordView.Height) Then
                Continue For
            End If

            ' Header colors are chosen per page and kept in CustomBackColor and
            ' CustomForeColor, which the header, version and prescription header read
            ' later. They must be assigned before DrawPage. A color whose ToArgb is 0
            ' (fully transparent black) counts as unset and falls back to the page header
            ' background colour with white text.
            Me.CustomBackColor = If(aPage.HeaderBackColor.ToArgb = 0, MedicalRecordRenderer.ColorTable.PageHeaderBackgroundColor, aPage.HeaderBackColor)
            Me.CustomForeColor = If(aPage.HeaderForeColor.ToArgb = 0, Color.White, aPage.HeaderForeColor)
            Me.DrawPage(aPage, g)
        Next
    End Sub

    Protected Overridable Sub DrawBackground(ByVal g As Graphics)
        ' Fills the whole clip area, not just the pages. Subclasses can override it to paint a
        ' different backdrop.
        g.Clear(mMedicalRecordView.BackColor)
    End Sub

    Private Sub DrawPage(ByVal aPage As Page, ByVal g As Graphics)
        ' Order matters: the page fill goes first, so the header, sections and bottom line paint
        ' over it.
        Me.DrawPageBackground(aPage, g)
        Me.DrawPageHeader(aPage, g)

        For Each aSection As Section In aPage.Sections
            Me.DrawSection(aSection, g)
        Next

        '' page bottom line
        Using pen As New Pen(MedicalRecordRenderer.ColorTable.PageBottomLineColor)
            ' The line starts at the page's left edge but runs to the view's right edge, so it
            ' spans the full visible width even when the page is narrower.
            g.DrawLine(pen, aPage.Bounds.Left, aPage.Bottom, mMedicalRecordView.Bounds.Right, aPage.Bottom)
        End Using

        '' draw hot spot
        If mMedicalRecordView.MinorVersion = 3 Then
            ' When the view's MinorVersion is 3, the active page highlight below is never drawn.
            Return
        End If

        ' The red frame appears only on the active page and only when editing is off. The 4-pixel
        ' pen is inset by 2 pixels on each side so the stroke stays inside the page. A 600-wide
        ' page at X 0 gets a rectangle from X 2 with width 596.
        If aPage.Index = mMedicalRecordView.ActivePageIndex AndAlso mMedicalRecordView.AllowEdit = False Then
            Using pen As New Pen(Color.FromArgb(255, 45, 45), 4)
                g.DrawRectangle(pen, New Rectangle(aPage.Bounds.X + 2, aPage.Top + 2, aPage.Bounds.Width - 4, aPage.Bounds.Height - 2))
            End Using
        End If
    End Sub

    Friend Overridable Sub DrawPageBackground(ByVal page As Page, ByVal g As Graphics)
        Using brush As New SolidBrush(MedicalRecordRenderer.ColorTable.PageBackgroundColor)
            ' Uses page.Top for the vertical position instead of adding ViewOffset the way the
            ' header does.
            g.FillRectangle(brush, New Rectangle(page.Bounds.X, page.Top, page.Bounds.Width, page.Bounds.Height))
        End Using
    End Sub

    Private Sub DrawPageHeader(ByVal aPage As Page, ByVal g As Graphics)
        ' The background, icon and title line are drawn in every mode. The dotted rule and
        ' creation/update rows below are added only when editing is off.
        Me.DrawPageHeaderBackground(aPage, g)

        Me.DrawPageIcon(aPage, g)
        Me.DrawPageHeaderText(aPage, g)

        If Not mMedicalRecordView.AllowEdit Then

            Dim y As Integer
            Dim labelRect As Rectangle
            Dim dateRect As Rectangle
            Dim timeRect As Rectangle
            Dim userRect As Rectangle

            Using p As New Pen(Brushes.White)
                p.DashStyle = Drawing2D.DashStyle.Dot
                ' The dotted separator runs 22 pixels below the scrolled header top. It goes from
                ' 28 pixels right of the header's left edge to X = HeaderBounds.Width - 10; that
                ' end point is a width used as a coordinate, not an offset from the left edge.
                g.DrawLine(p, aPage.HeaderBounds.Left + 28, aPage.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1 + 22, aPage.HeaderBounds.Width - 10, aPage.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1 + 22)
            End Using

            ' The metadata rows start 25 pixels below the scrolled header top. With HeaderBounds.Y
            ' 1000 and ViewOffset 900, y is 125 and the dotted line sits at 122.
            y = aPage.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1 + 25

            ' The four columns are placed from the header's right edge. With Right = 800, the
            ' label spans 488–528, the date 530–670, the time 665–710 and the user 700–790, each
            ' 18 pixels tall.
            labelRect = New Rectangle(aPage.HeaderBounds.Right - 312, y, 40, 18)
            dateRect = New Rectangle(aPage.HeaderBounds.Right - 270, y, 140, 18)
            timeRect = New Rectangle(aPage.HeaderBounds.Right - 135, y, 45, 18)
            userRect = New Rectangle(aPage.HeaderBounds.Right - 100, y, 90, 18)

            Using f As New Font(mMedicalRecordView.Font.FontFamily, mMedicalRecordView.Font.Size), fw As New SolidBrush(Me.CustomForeColor), sf As New StringFormat

                ' Far alignment right-aligns each value inside its column rectangle in the column
                ' layout branch. The compact branch draws at a point and does not pass this
                ' format.
                sf.Alignment = StringAlignment.Far
                sf.FormatFlags = StringFormatFlags.NoWrap

                ' Compact layout: both entries are packed into one left-aligned string at X 26,
                ' and a second line shows the three clock times. Otherwise the fixed right-side
                ' columns computed above are used.
                If mMedicalRecordView.IsEucaly OrElse mMedicalRecordView.isDisplayAndPrintReceptionTime Then
                    Dim createText As String = "登:"
                    Dim createDate As String = aPage.CreateDate.ToString("yyyy/MM/dd")
                    Dim createTimeStr As String = aPage.CreateDate.ToString("HH:mm")

                    Dim createUserName As String = aPage.CreateUserName
                    ' User names are cut to their first three characters to keep the combined line
                    ' short. "ABCDE" becomes "ABC", while "AB" is kept whole.
                    If createUserName.Length >= 3 Then
                        createUserName = createUserName.Substring(0, 3)
                    End If

                    Dim updateText As String = "更:"
                    Dim updateDate As String = aPage.UpdateDate.ToString("yyyy/MM/dd")
                    Dim updateTimeStr As String = aPage.UpdateDate.ToString("HH:mm")

                    Dim updateUserName As String = aPage.UpdateUserName
                    If updateUserName.Length >= 3 Then
                        updateUserName = updateUserName.Substring(0, 3)
                    End If

                    ' Drawn at a point with no layout rectangle, so the line is not clipped or
                    ' wrapped to the header width.
                    g.DrawString(createText + createDate + " " + createTimeStr + "  " + createUserName + "   " + updateText + updateDate + " " + updateTimeStr + "  " + updateUserName, f, fw, 26, y)
                    y += 18

                    ' DateTime.MinValue counts as "no time recorded" and shows as the placeholder.
                    ' A VisitTime of MinValue gives "--:--", while 09:05 gives "09:05".
                    Dim visitTimeStr As String = "--:--"
                    Dim startTimeStr As String = "--:--"
                    Dim endTimeStr As String = "--:--"
                    Try
                        If aPage.VisitTime <> DateTime.MinValue Then
                            visitTimeStr = aPage.VisitTime.ToString("HH:mm")
                        End If
                        If aPage.StartTime <> DateTime.MinValue Then
                            startTimeStr = aPage.StartTime.ToString("HH:mm")
                        End If
                        If aPage.EndTime <> DateTime.MinValue Then
                            endTimeStr = aPage.EndTime.ToString("HH:mm")
                        End If
                    Catch ex As Exception

                    End Try
                    g.DrawString("受付 " + visitTimeStr + "  開始 " + startTimeStr + "  終了 " + endTimeStr, f, fw, 26, y)
                Else

                    '' Created Data (first line)
                    '' Date
                    sf.LineAlignment = StringAlignment.Near

                    g.DrawString("作成:", f, fw, New Rectangle(labelRect.X, y, labelRect.Width, labelRect.Height), sf)

                    sf.LineAlignment = StringAlignment.Near
                    g.DrawString(aPage.CreateDate.ToString("yyyy年MM月dd日 (ddd)"), f, fw, New Rectangle(dateRect.X, y, dateRect.Width, dateRect.Height), sf)

                    '' time
                    g.DrawString(aPage.CreateDate.ToString("HH:mm"), f, fw, New Rectangle(timeRect.X, y, timeRect.Width, timeRect.Height), sf)

                    '' user
                    g.DrawString(aPage.CreateUserName, f, fw, New Rectangle(userRect.X, y, userRect.Width, userRect.Height), sf)

                    ' updated data (second line)
                    y += 18
                    sf.LineAlignment = StringAlignment.Near
                    g.DrawString("更新:", f, fw, New Rectangle(labelRect.X, y, labelRect.Width, labelRect.Height), sf)

                    sf.LineAlignment = StringAlignment.Near
                    g.DrawString(aPage.UpdateDate.ToString("yyyy年MM月dd日 (ddd)"), f, fw, New Rectangle(dateRect.X, y, dateRect.Width, dateRect.Height), sf)

                    '' time
                    g.DrawString(aPage.UpdateDate.ToString("HH:mm"), f, fw, New Rectangle(timeRect.X, y, timeRect.Width, timeRect.Height), sf)

                    '' user
                    g.DrawString(aPage.UpdateUserName, f, fw, New Rectangle(userRect.X, y, userRect.Width, userRect.Height), sf)
                End If


            End Using

        End If

    End Sub

    Friend Overridable Sub DrawPageHeaderBackground(ByVal page As Page, ByVal g As Graphics)
        Using brush As New SolidBrush(Me.CustomBackColor)
            ' Uses the view's full width rather than the header width, so the colored band reaches
            ' the right edge of the control.
            g.FillRectangle(brush, New Rectangle(page.HeaderBounds.X, page.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1, mMedicalRecordView.Bounds.Width, page.HeaderBounds.Height))
        End Using
    End Sub

    Friend Overridable Sub DrawPageIcon(ByVal page As Page, ByVal g As Graphics)
        ' The icon sits 5 pixels in from the header's left edge and 5 pixels below its scrolled
        ' top.
        g.DrawImage(My.Resources.page, New Point(page.HeaderBounds.Left + 5, page.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1 + 5))
    End Sub

    Friend Sub DrawPageHeaderText(ByVal page As Page, ByVal g As Graphics)
        ' The leading spaces push the category text right, past the icon drawn at Left + 5. The
        ' examination date uses a single-digit month and day and a 24-hour time without a leading
        ' zero.
        Dim text As String = (("      " & page.Category) + page.ExaminationDate.ToString("  yyyy年M月d日（ddd） H:mm   ") & page.Doctor)
        Using f As StringFormat = New StringFormat, f2 As New Font(mMedicalRecordView.Font.FontFamily, mMedicalRecordView.Font.Size), brush As New SolidBrush(Me.CustomForeColor)
            f.Alignment = StringAlignment.Near
            f.FormatFlags = StringFormatFlags.NoWrap
            f.LineAlignment = StringAlignment.Near
            g.DrawString(text, f2, brush, New Rectangle(page.HeaderBounds.X, page.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1 + 4, page.HeaderBounds.Width, page.HeaderBounds.Height), f)
        End Using

        ' The version label is drawn last, over the same header row, right-aligned, so it shares
        ' the title's top offset of 4.
        Me.DrawVersion(page, g)
    End Sub

    Friend Overridable Sub DrawVersion(ByVal page As Page, ByVal g As Graphics)
        Using f As StringFormat = New StringFormat, f2 As New Font(mMedicalRecordView.Font.FontFamily, mMedicalRecordView.Font.Size), brush As New SolidBrush(Me.CustomForeColor)
            f.Alignment = StringAlignment.Far
            f.FormatFlags = StringFormatFlags.NoWrap
            f.LineAlignment = StringAlignment.Near
            ' The version is hidden when the view's IsHideMedicalRecodeVersion flag is set. The
            ' rectangle is 10 pixels narrower than the header, keeping the text off the right
            ' edge.
            If Not mMedicalRecordView.IsHideMedicalRecodeVersion Then
                g.DrawString(String.Format("{0}版", page.Version), f2, brush, New Rectangle(page.HeaderBounds.X, page.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1 + 4, page.HeaderBounds.Width - 10, page.HeaderBounds.Height), f)
            End If
        End Using
    End Sub

    Private Sub DrawSection(ByVal aSection As Section, ByVal g As Graphics)
        ' Only RemarkSection and PrescriptionSection are handled. Any other Section subtype throws
        ' NotImplementedException and aborts the rest of the paint.
        If TypeOf aSection Is RemarkSection Then
            Dim xSection As RemarkSection = CType(aSection, RemarkSection)
            Me.DrawRemarkSection(xSection, g)
        ElseIf TypeOf aSection Is PrescriptionSection Then
            '' temporary: dont draw prescription if this is verite document
            If mMedicalRecordView.IsVerite AndAlso Not mMedicalRecordView.IsInsurance Then
                Return
            End If

            Dim xSection As PrescriptionSection = CType(aSection, PrescriptionSection)
            ' An empty prescription section draws nothing, not even its header band.
            If xSection.Dosages.Count > 0 Then
                Me.DrawPrescriptionHeader(xSection, g)
                For Each aDosage As Dosage In xSection.Dosages
                    Me.DrawDosage(aDosage, g)
                Next
            End If
        Else
            Throw New NotImplementedException
        End If
    End Sub

    Private Sub DrawRemarkSection(ByVal section As RemarkSection, ByVal g As Graphics)
        ' When IsVerite is set, only Free and Subject parts, with their separators, are drawn.
        ' Other parts keep whatever space the layout gave them but stay blank.
        Dim newlayout As Boolean = mMedicalRecordView.IsVerite
        If newlayout Then
            For Each x As SoapPart In section.SoapParts
                '' temporary: dont draw A or P if this is verite document
                If (x.SectionType = MedicalRecordViewSoapPart.Free OrElse x.SectionType = MedicalRecordViewSoapPart.Subject) Then
                    Me.DrawSoapPart(x, g)
                    Me.DrawSoapPartSeparator(x, g)
                End If
            Next
        Else
            For Each x As SoapPart In section.SoapParts
                Me.DrawSoapPart(x, g)
                Me.DrawSoapPartSeparator(x, g)
            Next
        End If
    End Sub

    Friend Overridable Sub DrawSoapPart(ByVal aSoapPart As SoapPart, ByVal g As Graphics)
        ' The label column is painted before the elements, so elements that overlap the label area
        ' draw over it.
        Me.DrawSoapPartLabel(aSoapPart, g)

        For Each aElement As MedicalRecordViewItem In aSoapPart.Elements
            Me.DrawElement(aElement, g)
        Next
    End Sub

    Protected Overridable Sub DrawSoapPartLabel(ByVal aSoapPart As SoapPart, ByVal g As Graphics)
        Using b As New SolidBrush(MedicalRecordRenderer.ColorTable.SoapPartLabelBackgroundColor)
            ' The label column background is filled even for parts without elements, so its gray
            ' strip stays continuous.
            g.FillRectangle(b, New Rectangle(aSoapPart.Bounds.X, aSoapPart.Top, mMedicalRecordView.SoapPartLabelWidth, aSoapPart.Bounds.Height))
        End Using

        ' Parts with no elements get the background only and no marker text.
        If aSoapPart.Elements.Count = 0 Then
            Return
        End If

        Dim text As String = String.Empty
        ' A SectionType outside these five cases leaves the text empty, so nothing visible is
        ' drawn.
        If aSoapPart.SectionType = MedicalRecordViewSoapPart.Free Then
            text = "#"
        ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.Subject Then
            text = "S)"
        ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.Object Then
            text = "O)"
        ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.Assessment Then
            text = "A)"
        ElseIf aSoapPart.SectionType = MedicalRecordViewSoapPart.Plan Then
            text = "P)"
        End If

        Using aFormat As New StringFormat
            aFormat.Alignment = StringAlignment.Center
            aFormat.FormatFlags = StringFormatFlags.NoWrap
            aFormat.LineAlignment = StringAlignment.Near

            ' The marker is centered horizontally in the label column and drawn in black,
            ' regardless of the page's header colors.
            g.DrawString(text, mMedicalRecordView.Font, Brushes.Black, New Rectangle(aSoapPart.Bounds.X, aSoapPart.Top, mMedicalRecordView.SoapPartLabelWidth, aSoapPart.Bounds.Height), aFormat)
        End Using
    End Sub

    Friend Overridable Sub DrawSoapPartSeparator(ByVal aSoapPart As SoapPart, ByVal g As Graphics)
        Using pen As New Pen(Brushes.LightGray)
            pen.DashStyle = Drawing2D.DashStyle.Dash
            ' The dashed line starts at X 0, not at the part's left edge, so it spans the whole
            ' control width.
            g.DrawLine(pen, 0, aSoapPart.Bottom, mMedicalRecordView.Bounds.Right, aSoapPart.Bottom)
        End Using
    End Sub

    Private Sub DrawElement(ByVal aElement As MedicalRecordViewItem, ByVal g As Graphics)
        ' Only RTF and image items are supported. Any other MedicalRecordViewItem subtype throws
        ' NotImplementedException.
        If TypeOf aElement Is MedicalRecordViewRtfItem Then
            Me.DrawRtfItem(CType(aElement, MedicalRecordViewRtfItem), g)
        ElseIf TypeOf aElement Is MedicalRecordViewImageItem Then
            Me.DrawImageItem(CType(aElement, MedicalRecordViewImageItem), g)
        Else
            Throw New NotImplementedException
        End If
    End Sub

    Friend Overridable Sub DrawRtfItem(ByVal item As MedicalRecordViewRtfItem, ByVal g As Graphics)
        ' Uses item.Top for the vertical position, while image items compute it from Bounds.Y and
        ' ViewOffset.
        MedicalRecordViewUtility.DrawRtf(item.Rtf, New Rectangle(item.Bounds.X, item.Top, item.Bounds.Width, item.Bounds.Height), g)
    End Sub

    Friend Overridable Sub DrawImageItem(ByVal item As MedicalRecordViewImageItem, ByVal g As Graphics)
        Dim rect As New Rectangle(item.Bounds.X, (item.Bounds.Y + mMedicalRecordView.ViewOffset * -1), item.Bounds.Width, item.Bounds.Height)
        ' White fills the item's whole cell before the scaled image is drawn, so any letterbox
        ' margins show white.
        Me.DrawImage(item.Image, rect, g, Color.White)
        If item.Focused Then
            ' Only a focused image gets the hot-spot marker, drawn over the image in the same
            ' scrolled rectangle.
            Me.DrawHotSpot(rect, g, mMedicalRecordView)
        End If
    End Sub

    Private Sub DrawImage(ByVal image As Image, ByVal rectangle As Rectangle, ByVal g As Graphics, ByVal backColor As Color)
        Using b As New SolidBrush(backColor)
            g.FillRectangle(b, rectangle)
        End Using

        If Not (image Is Nothing) Then
            Dim scaleFactor As Single
            ' Uses the smaller of the two width and height ratios so the whole image fits inside
            ' the rectangle with its proportions kept. In VB, / is floating-point division here.
            ' For a 200×100 rectangle and a 400×100 image, the ratios are 0.5 and 1, so the scale
            ' is 0.5.
            If ((rectangle.Width / image.Width) < (rectangle.Height / image.Height)) Then
                scaleFactor = CSng(rectangle.Width / image.Width)
            Else
                scaleFactor = (CSng(rectangle.Height) / CSng(image.Height))
            End If

            Dim location As New Point(rectangle.X, rectangle.Y)
            ' Centers the scaled image. Continuing the example, the image is drawn 200×50, X
            ' offset (200-200)/2 = 0 and Y offset (100-50)/2 = 25.
            location.X = CInt(rectangle.X + ((rectangle.Width - (image.Width * scaleFactor)) / 2.0!))
            location.Y = CInt(rectangle.Y + ((rectangle.Height - (image.Height * scaleFactor)) / 2.0!))

            Dim destinationRectangle As New Rectangle(location.X, location.Y, CInt((image.Width * scaleFactor)), CInt((image.Height * scaleFactor)))
            g.DrawImage(image, destinationRectangle)
        End If
    End Sub

    Protected Overridable Sub DrawPrescriptionHeader(ByVal aPrescriptionSection As PrescriptionSection, ByVal g As Graphics)
        Using brush As New SolidBrush(Me.CustomBackColor)
            ' The band uses the page's CustomBackColor and the full view width, so it matches the
            ' page header set by Render.
            g.FillRectangle(brush, New Rectangle(aPrescriptionSection.HeaderBounds.Left, aPrescriptionSection.HeaderBounds.Top + mMedicalRecordView.ViewOffset * -1, mMedicalRecordView.Width, aPrescriptionSection.HeaderBounds.Height))
        End Using

        Using sf As New StringFormat, f As New Font(mMedicalRecordView.Font.FontFamily, mMedicalRecordView.Font.Size), b As New SolidBrush(Me.CustomForeColor)
            sf.Alignment = StringAlignment.Near
            sf.FormatFlags = StringFormatFlags.NoWrap
            ' The section title is vertically centered in the header band, unlike the page header
            ' text, which is top-aligned.
            sf.LineAlignment = StringAlignment.Center
            g.DrawString("処置・処方", f, b, New Rectangle(aPrescriptionSection.HeaderBounds.X, aPrescriptionSection.HeaderBounds.Y + mMedicalRecordView.ViewOffset * -1, aPrescriptionSection.HeaderBounds.Width, aPrescriptionSection.HeaderBounds.Height), sf)
        End Using
    End Sub

    Private Sub DrawDosage(ByVal aDosage As Dosage, ByVal g As Graphics)
        ' Order matters: white background, then the gray number and category columns, then the
        ' item rows, and finally the number and category text on top.
        Me.DrawDosageBackground(aDosage, g)
        Me.DrawPrescriptionFixedColumnBackground(aDosage, g)

        For Each aDosageItem As DosageItem In aDosage.Items
            Me.DrawDosageItem(aDosageItem, g)
        Next

        Dim numberRect As New Rectangle(aDosage.Bounds.X, (aDosage.Bounds.Y + mMedicalRecordView.ViewOffset * -1), mMedicalRecordView.PrescriptionNoColumnWidth, aDosage.Bounds.Height)

        Using sf As New StringFormat
            sf.Alignment = StringAlignment.Far
            sf.FormatFlags = StringFormatFlags.NoWrap
            sf.LineAlignment = StringAlignment.Near
            If aDosage.Category <> DosageCategory.Undefined Then
                ' Dosages are numbered from one, so Index 0 shows "1". Dosages with an Undefined
                ' category get neither a number nor a category label.
                g.DrawString((aDosage.Index + 1).ToString, mMedicalRecordView.Font, Brushes.Black, numberRect, sf)
            End If
        End Using

        ' The category column starts 2 pixels past the number column, while the gray background
        ' from DrawPrescriptionFixedColumnBackground covers both columns without that gap.
        Dim categoryRect As New Rectangle(((aDosage.Bounds.X + mMedicalRecordView.PrescriptionNoColumnWidth) + 2), (aDosage.Bounds.Top + mMedicalRecordView.ViewOffset * -1), mMedicalRecordView.PrescriptionCategoryColumnWidth, aDosage.Bounds.Height)
        Using sf As New StringFormat
            sf.Alignment = StringAlignment.Near
            sf.FormatFlags = StringFormatFlags.NoWrap
            sf.LineAlignment = StringAlignment.Near
            If aDosage.Category <> DosageCategory.Undefined Then
                g.DrawString(CStr(MedicalRecordViewUtility.GetCategory(aDosage.Category)), mMedicalRecordView.Font, Brushes.Black, categoryRect, sf)
            End If
        End Using
    End Sub

    Protected Overridable Sub DrawDosageBackground(ByVal aDosage As Dosage, ByVal g As Graphics)
        Using b As New SolidBrush(Color.White)
            g.FillRectangle(b, New Rectangle(aDosage.Bounds.X, aDosage.Bounds.Top + mMedicalRecordView.ViewOffset * -1, aDosage.Bounds.Width, aDosage.Bounds.Height))
        End Using
    End Sub

    Protected Overridable Sub DrawPrescriptionFixedColumnBackground(ByVal aDosage As Dosage, ByVal g As Graphics)
        Using b As New SolidBrush(MedicalRecordRenderer.ColorTable.PrescriptionFixedColumnBackgroundColor)
            g.FillRectangle(b, New Rectangle(aDosage.Bounds.X, aDosage.Bounds.Y + mMedicalRecordView.ViewOffset * -1, (mMedicalRecordView.PrescriptionNoColumnWidth + mMedicalRecordView.PrescriptionCategoryColumnWidth), aDosage.Bounds.Height))
        End Using
    End Sub

    Protected Overridable Sub DrawDosageItem(ByVal aDosageItem As DosageItem, ByVal g As Graphics)
        ' Rows alternate by the parent dosage's index: even indexes get white and odd ones Linen,
        ' so all items of one dosage share a color. IIf returns Object, which is why the CType to
        ' Color is needed.
        Using b As New SolidBrush(CType(IIf((aDosageItem.Dosage.Index Mod 2) = 0, Color.White, MedicalRecordRenderer.ColorTable.PrescriptionAlternateBackgroundColor), Color))
            ' The stripe spans from the view's Left across its full Width, not just the item
            ' bounds.
            g.FillRectangle(b, New Rectangle(mMedicalRecordView.Left, (aDosageItem.Bounds.Top + mMedicalRecordView.ViewOffset * -1), mMedicalRecordView.Width, aDosageItem.Bounds.Height))
        End Using

        ' The name column takes what is left after the quantity and unit columns. An item 500 wide
        ' with quantity 60 and unit 50 leaves a 390-wide name column.
        Dim nameRect As New Rectangle(aDosageItem.Bounds.X, (aDosageItem.Bounds.Top + mMedicalRecordView.ViewOffset * -1), ((aDosageItem.Bounds.Width - mMedicalRecordView.PrescriptionQuantityColumnWidth) - mMedicalRecordView.PrescriptionUnitColumnWidth), aDosageItem.Bounds.Height)

        ' GenericTypographic returns a new StringFormat instance each time, so disposing it here
        ' is allowed. Assigning FormatFlags replaces its default flags rather than adding to them.
        Using sf As StringFormat = StringFormat.GenericTypographic
            sf.Alignment = StringAlignment.Near
            sf.LineAlignment = StringAlignment.Near
            sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

            g.DrawString((aDosageItem.Prefix & aDosageItem.Name & aDosageItem.Postfix), mMedicalRecordView.Font, Brushes.Black, nameRect, sf)
        End Using

        ' The quantity sits immediately right of the name column and is right-aligned. The unit
        ' starts 5 pixels after it, so with the example widths it spans 455–505 relative to the
        ' item's X.
        Dim quantityRect As New Rectangle(nameRect.Right, (aDosageItem.Bounds.Top + mMedicalRecordView.ViewOffset * -1), mMedicalRecordView.PrescriptionQuantityColumnWidth, aDosageItem.Bounds.Height)
        Using sf As StringFormat = StringFormat.GenericTypographic
            sf.Alignment = StringAlignment.Far
            sf.LineAlignment = StringAlignment.Near
            sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
            ' A zero quantity hides both the quantity and its unit, leaving only the name.
            If aDosageItem.Quantity <> 0 Then
                g.DrawString(aDosageItem.Quantity.ToString, mMedicalRecordView.Font, Brushes.Black, quantityRect, sf)
            End If
        End Using

        Dim unitRect As New Rectangle((quantityRect.Right + 5), (aDosageItem.Bounds.Top + mMedicalRecordView.ViewOffset * -1), mMedicalRecordView.PrescriptionUnitColumnWidth, aDosageItem.Bounds.Height)
        Using sf As StringFormat = StringFormat.GenericTypographic
            sf.Alignment = StringAlignment.Near
            sf.LineAlignment = StringAlignment.Near
            sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
            If aDosageItem.Quantity <> 0 Then
                g.DrawString(aDosageItem.Unit, mMedicalRecordView.Font, Brushes.Black, unitRect, sf)
            End If
        End Using
    End Sub

    Friend Sub SuspendPaint()
        ' Only sets the flag. Callers must still trigger a repaint after ResumePaint for changes
        ' made while suspended to appear.
        Me.Suspended = True
    End Sub

    Friend Sub ResumePaint()
        Me.Suspended = False
    End Sub

#Region "IDisposable Interface"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call returns at once.
        If Me.Disposed Then
            Return
        End If

        ' Only the flag is set. Every brush, pen, font and format in this class is created and
        ' disposed inside a Using block in each draw call.
        Me.Disposed = True

    End Sub

#End Region

    ''' <summary>
    ''' Shared fields, so a change here applies to every renderer in the process from its next
    ''' paint.
    ''' </summary>
    Public Class ColorTable
        Public Shared PageBackgroundColor As Color = Color.White
        ''' <summary>
        ''' Used as the fallback header background when a page's HeaderBackColor has ToArgb equal to
        ''' 0.
        ''' </summary>
        Public Shared PageHeaderBackgroundColor As Color = Color.FromArgb(66, 85, 121)
        Public Shared PageHeaderForeColor As Color = Color.White
        Public Shared RemarkSectionBackgroundColor As Color = Color.FromArgb(66, 85, 121)
        Public Shared SoapPartLabelBackgroundColor As Color = Color.LightGray
        Public Shared DosageBackgroundColor As Color = Color.White
        Public Shared PrescriptionLabelBackgroundColor As Color = Color.LightGray
        Public Shared PrescriptionHeaderBackgroundColor As Color = Color.FromArgb(66, 85, 121)
        Public Shared PrescriptionHeaderForeColor As Color = Color.White
        Public Shared PrescriptionFixedColumnBackgroundColor As Color = Color.LightGray
        Public Shared MedicalRecordViewBackgroundColor As Color = Color.White
        ''' <summary>
        ''' Fills the rows of odd-indexed dosages in DrawDosageItem.
        ''' </summary>
        Public Shared PrescriptionAlternateBackgroundColor As Color = Color.Linen
        Public Shared PageBottomLineColor As Color = Color.Gray
    End Class
End Class
