Partial Public Class MedicalRecordRenderer

    Private Const GripSize As Integer = 8

    ''' <summary>
    ''' Frames the focused image and draws a grip inside each corner of rect, the image's
    ''' on-screen rectangle. The grips are kept in the view for the resize hit tests.
    ''' </summary>
    Friend Sub DrawHotSpot(ByVal rect As Rectangle, ByVal g As Graphics, ByVal view As MedicalRecordView)
        view.mNWRect = New Rectangle(rect.Left, rect.Top, GripSize, GripSize)
        view.mNERect = New Rectangle(rect.Right - GripSize, rect.Top, GripSize, GripSize)
        view.mSWRect = New Rectangle(rect.Left, rect.Bottom - GripSize, GripSize, GripSize)
        view.mSERect = New Rectangle(rect.Right - GripSize, rect.Bottom - GripSize, GripSize, GripSize)

        Using pen As New Pen(Color.DodgerBlue)
            pen.DashStyle = Drawing2D.DashStyle.Dash
            g.DrawRectangle(pen, rect)
        End Using
        For Each grip As Rectangle In New Rectangle() {view.mNWRect, view.mNERect, view.mSWRect, view.mSERect}
            g.FillRectangle(Brushes.White, grip)
            g.DrawRectangle(Pens.DodgerBlue, grip)
        Next
    End Sub

End Class
