Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts controls in a shown form, raises their protected event methods as Windows Forms does,
''' and reads what was drawn.
''' </summary>
Module TestSupport

    ''' <summary>
    ''' The control is docked to fill the client area, so it takes the given width and height. The
    ''' form is shown and messages are pumped so that handles exist before the test measures.
    ''' </summary>
    Function Host(ctl As Control, width As Integer, height As Integer) As Form
        Dim form As New Form()
        form.ClientSize = New Size(width, height)
        ctl.Dock = DockStyle.Fill
        form.Controls.Add(ctl)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Sub Raise(target As Object, methodName As String, args As EventArgs)
        ' The method is found by its exact parameter type. NonPublic is included so protected On
        ' methods such as OnMouseWheel can be reached.
        target.GetType().GetMethod(methodName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
    End Sub

    Sub Click(ctl As Control, pt As Point, Optional button As MouseButtons = MouseButtons.Left)
        ' A click is a down then an up at one point, with a click count of 1 and no wheel delta.
        Raise(ctl, "OnMouseDown", New MouseEventArgs(button, 1, pt.X, pt.Y, 0))
        Raise(ctl, "OnMouseUp", New MouseEventArgs(button, 1, pt.X, pt.Y, 0))
    End Sub

    ''' <summary>
    ''' Runs action while a timer closes every message box it opens, and returns how many it closed.
    ''' </summary>
    Function CloseMessageBoxes(action As Action) As Integer
        Dim messages As Integer = 0
        ' This Tick-based timer fires on the UI thread only while messages are pumped, for example
        ' inside a modal dialog's loop.
        Using closer As New Timer()
            closer.Interval = 100
            AddHandler closer.Tick, Sub(s, e)
                                        ' The matches are copied to a list first, since closing a
                                        ' form removes it from OpenForms during the loop.
                                        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                            messages += 1
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
        Return messages
    End Function

    Function Center(r As Rectangle) As Point
        ' Integer division rounds down, so a 5-wide rectangle at 0 gives a centre of 2.
        Return New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
    End Function

    Function Rtf(text As String) As String
        ' Plain text becomes RTF in the system default font, as the view's text elements expect.
        Return MedicalRecordViewUtility.ConvertToRtf(text, SystemFonts.DefaultFont)
    End Function

    Function Solid(width As Integer, height As Integer, c As Color) As Bitmap
        Dim bmp As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(c)
        End Using
        Return bmp
    End Function

    Function AddPage(view As MedicalRecordView, id As Integer) As Page
        ' A fixed time keeps the drawn header text the same on every run.
        Dim aPage As New Page(view, New DateTime(2024, 5, 1, 9, 30, 0))
        aPage.Category = "Visit"
        aPage.Doctor = "Dr Kim"
        aPage.Version = 2
        aPage.CreateUserName = "Alice"
        aPage.UpdateUserName = "Bob"
        aPage.Medicalrecord72Id = id
        view.Pages.Add(aPage)
        Return aPage
    End Function

    Function AddDosage(aPage As Page, category As DosageCategory, name As String, quantity As Decimal, unit As String) As Dosage
        ' The dosage and its single item are both created with index 0.
        Dim aDosage As New Dosage(aPage.Prescription.MedicalRecordView, 0, category)
        aDosage.Items.Add(New DosageItem(aDosage, 0, name, quantity, unit))
        aPage.Prescription.Dosages.Add(aDosage)
        Return aDosage
    End Function

    Function Snapshot(view As MedicalRecordView) As Bitmap
        Dim bmp As New Bitmap(view.Width, view.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            view.Renderer.Refresh(g)
        End Using
        Return bmp
    End Function

    Function CountPixels(bmp As Bitmap, area As Rectangle, test As Func(Of Color, Boolean)) As Integer
        Dim n As Integer = 0
        ' The area is clipped to the bitmap, and Bottom and Right are exclusive, hence the -1 on
        ' both loop limits.
        For y As Integer = Math.Max(area.Top, 0) To Math.Min(area.Bottom, bmp.Height) - 1
            For x As Integer = Math.Max(area.Left, 0) To Math.Min(area.Right, bmp.Width) - 1
                If test(bmp.GetPixel(x, y)) Then n += 1
            Next
        Next
        Return n
    End Function

    Function IsDark(c As Color) As Boolean
        ' Mid-tone colours pass neither test, so a pixel counted as dark is never also counted as
        ' light.
        Return c.R < 100 AndAlso c.G < 100 AndAlso c.B < 100
    End Function

    Function IsLight(c As Color) As Boolean
        Return c.R > 200 AndAlso c.G > 200 AndAlso c.B > 200
    End Function

End Module
