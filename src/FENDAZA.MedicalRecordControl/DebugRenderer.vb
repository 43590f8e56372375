' Draws the medical record view with debugging overlays in place of, or on top of, the normal look
' inherited from MedicalRecordRenderer. Each override either calls the base drawing first and then
' adds marks, or replaces it outright with colored fills and the element's Bounds printed as text.
' This makes the layout rectangles that the view computes for pages, SOAP parts, items and
' prescription columns visible on screen. All text uses the owning view's Font.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D

'''<summary>
'''	Renderer for debugging purposes
'''</summary>
Public Class DebugRenderer
	Inherits MedicalRecordRenderer

	''' <summary>
	''' 	Constructor
	''' </summary>
	Public Sub New(ByVal owner As MedicalRecordView)
		MyBase.New(owner)
	End Sub

	''' <summary>
	''' The base background is drawn first so that the dashed pink outline of the area without the
	''' scrollbar stays visible on top of it.
	''' </summary>
	Protected Overrides Sub DrawBackground(ByVal g As Graphics)
		MyBase.DrawBackground(g)

		Using lPen As New Pen(Brushes.Pink)
			lPen.DashStyle = DashStyle.Dash
			g.DrawRectangle(lPen, MedicalRecordView.BoundsWithoutScrollbar)
		End Using

	End Sub

	''' <summary>
	''' Prints the page's Bounds in its bottom-right corner. NoWrap keeps the rectangle text on a
	''' single line.
	''' </summary>
	Friend Overrides Sub DrawPageBackground(ByVal page As Page, ByVal g As Graphics)
		MyBase.DrawPageBackground(page, g)
		Using lFormat As New StringFormat()
			lFormat.Alignment = StringAlignment.Far
			lFormat.FormatFlags = StringFormatFlags.NoWrap
			lFormat.LineAlignment = StringAlignment.Far
			g.DrawString(page.Bounds.ToString(), MedicalRecordView.Font, Brushes.Gray, page.Bounds, lFormat)
		End Using

	End Sub

	Friend Overrides Sub DrawPageHeaderBackground(ByVal page As Page, ByVal g As Graphics)
		MyBase.DrawPageHeaderBackground(page, g)
	End Sub

	''' <summary>
	''' Free sections get a pink fill and their bounds text before the base call, so the normal SOAP
	''' part drawing is painted over both.
	''' </summary>
	Friend Overrides Sub DrawSoapPart(ByVal aSoapPart As SoapPart, ByVal g As Graphics)

		If aSoapPart.SectionType = MedicalRecordViewSoapPart.Free Then
			Using lBrush As New SolidBrush(Color.Pink)
				g.FillRectangle(lBrush, aSoapPart.Bounds)
			End Using
		End If

		Using lFormat As New StringFormat()
			lFormat.Alignment = StringAlignment.Far
			lFormat.FormatFlags = StringFormatFlags.NoWrap
			lFormat.LineAlignment = StringAlignment.Far
			g.DrawString(aSoapPart.Bounds.ToString(), MedicalRecordView.Font, Brushes.Gray, aSoapPart.Bounds, lFormat)
		End Using

		' Calling the base last keeps the real content above the debug marks.
		MyBase.DrawSoapPart(aSoapPart, g)
	End Sub

	''' <summary>
	''' The base method is not called here, so the image itself is replaced by a beige box with its
	''' bounds in the top-left corner.
	''' </summary>
	Friend Overrides Sub DrawImageItem(ByVal item As MedicalRecordViewImageItem, ByVal g As Graphics)
		g.FillRectangle(Brushes.Beige, item.Bounds)
		Using lFormat As New StringFormat()
			lFormat.Alignment = StringAlignment.Near
			lFormat.LineAlignment = StringAlignment.Near
			g.DrawString(item.Bounds.ToString(), MedicalRecordView.Font, Brushes.Gray, item.Bounds, lFormat)
		End Using
	End Sub

	''' <summary>
	''' This works like DrawImageItem: the RTF content is not drawn, only a beige box and its
	''' bounds.
	''' </summary>
	Friend Overrides Sub DrawRtfItem(ByVal item As MedicalRecordViewRtfItem, ByVal g As Graphics)
		g.FillRectangle(Brushes.Beige, item.Bounds)
		Using lFormat As New StringFormat()
			lFormat.Alignment = StringAlignment.Near
			lFormat.LineAlignment = StringAlignment.Near
			g.DrawString(item.Bounds.ToString(), MedicalRecordView.Font, Brushes.Gray, item.Bounds, lFormat)
		End Using
	End Sub

	''' <summary>
	''' Fills only the fixed leading columns, whose width is the No column width plus the Category
	''' column width. For example, widths of 30 and 70 give a 100-pixel-wide pink band that is as
	''' tall as the dosage.
	''' </summary>
	Protected Overrides Sub DrawPrescriptionFixedColumnBackground(ByVal aDosage As Dosage, ByVal g As Graphics)
		Using lBrush As New SolidBrush(Color.Pink)
			g.FillRectangle(lBrush, New Rectangle(aDosage.Bounds.X, aDosage.Bounds.Y, _
								MedicalRecordView.PrescriptionNoColumnWidth + MedicalRecordView.PrescriptionCategoryColumnWidth, _
								aDosage.Bounds.Height))
		End Using

	End Sub

	''' <summary>
	''' Each dosage item is split into three side-by-side colored cells for drug name, quantity and
	''' unit. The row background alternates by the owning Dosage's Index: even indexes get white,
	''' odd ones get the alternate prescription color.
	''' </summary>
	Protected Overrides Sub DrawDosageItem(ByVal aDosageItem As DosageItem, ByVal g As Graphics)
		Using lBackgroundBrush As New SolidBrush(CType(IIf(aDosageItem.Dosage.Index Mod 2 = 0, Color.White, ColorTable.PrescriptionAlternateBackgroundColor), Color))
			g.FillRectangle(lBackgroundBrush, aDosageItem.Bounds)
		End Using

		' The drug cell takes what is left after the quantity and unit widths. With bounds X=10
		' and Width=300, a quantity width of 40 and a unit width of 60, it spans X 10 to 210.
		Dim lDrugItemRect As New Rectangle(aDosageItem.Bounds.X, aDosageItem.Bounds.Y, _
				aDosageItem.Bounds.Width - MedicalRecordView.PrescriptionQuantityColumnWidth - MedicalRecordView.PrescriptionUnitColumnWidth, _
				aDosageItem.Bounds.Height)
		Using lBrush As New SolidBrush(Color.Pink)
			g.FillRectangle(lBrush, lDrugItemRect)
		End Using
		Using lFormat As StringFormat = StringFormat.GenericTypographic
			lFormat.Alignment = StringAlignment.Near
			lFormat.LineAlignment = StringAlignment.Near
			lFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
			g.DrawString(aDosageItem.Name, MedicalRecordView.Font, Brushes.Black, lDrugItemRect, lFormat)
		End Using

		' The quantity cell starts where the drug cell ends, at X 210 to 250 in the example above,
		' and its text is right-aligned.
		Dim lQuantityRect As New Rectangle(lDrugItemRect.Right, aDosageItem.Bounds.Y, _
				MedicalRecordView.PrescriptionQuantityColumnWidth, _
				aDosageItem.Bounds.Height)
		Using lBrush As New SolidBrush(Color.Yellow)
			g.FillRectangle(lBrush, lQuantityRect)
		End Using
		Using lFormat As StringFormat = StringFormat.GenericTypographic
			lFormat.Alignment = StringAlignment.Far
			lFormat.LineAlignment = StringAlignment.Near
			lFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces
			' A zero quantity leaves the cell empty instead of showing "0".
			If Not aDosageItem.Quantity = 0 Then
				g.DrawString(aDosageItem.Quantity.ToString(), MedicalRecordView.Font, Brushes.Black, lQuantityRect, lFormat)
			End If
		End Using

		' The unit cell starts 5 pixels after the quantity cell, at X 255 in the example, with the
		' unit column width.
		Dim lUnitRect As New Rectangle(lQuantityRect.Right + 5, aDosageItem.Bounds.Y, _
				MedicalRecordView.PrescriptionUnitColumnWidth, _
				aDosageItem.Bounds.Height)
		Using lBrush As New SolidBrush(Color.YellowGreen)
			g.FillRectangle(lBrush, lUnitRect)
		End Using
		Using lFormat As StringFormat = StringFormat.GenericTypographic
			lFormat.Alignment = StringAlignment.Near
			lFormat.LineAlignment = StringAlignment.Near
			lFormat.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

			' The unit text is tied to the quantity and not to the unit string, so a zero quantity
			' hides both.
			If Not aDosageItem.Quantity = 0 Then
				g.DrawString(aDosageItem.Unit, MedicalRecordView.Font, Brushes.Black, lUnitRect, lFormat)
			End If
		End Using

	End Sub

End Class
