' Edits one rich-text element of the medical record view in place and keeps the element and the
' view in step with what is typed. Setup loads an element's RTF and makes it the view's active
' element. After that, text changes are written back to the element and the view is repainted, the
' box height follows its content, and losing focus hides the box. Tab goes to the view's
' navigation manager, and Ctrl+V pastes RTF through a clipboard swap that spans OnPreviewKeyDown
' and OnKeyPress.
Imports System.Windows.Forms

Public Class ExRichTextBox
    Inherits System.Windows.Forms.RichTextBox
    ''' <summary>
    ''' These three fields carry a saved copy of the clipboard from OnPreviewKeyDown to the next
    ''' OnKeyPress; pasteFlag is true only between those two calls.
    ''' </summary>
    Dim clipboardStr As String = String.Empty
    Dim clipboardData As DataObject
    Dim pasteFlag As Boolean = False

    Private mRelatedElement As MedicalRecordViewRtfItem
    Private mSuspend As Boolean
    Public Property RelatedElement() As MedicalRecordViewRtfItem
        Get
            Return mRelatedElement
        End Get
        Set(ByVal value As MedicalRecordViewRtfItem)
            mRelatedElement = value
        End Set
    End Property

    Public Sub Setup(ByVal relatedElement As MedicalRecordViewRtfItem)
        Me.SuspendLayout()
        ' mSuspend is raised while the RTF loads so that OnTextChanged and OnContentsResized
        ' ignore the load. Without it, loading would write the same RTF back to the element and
        ' refresh the view.
        Me.mSuspend = True
        Me.mRelatedElement = relatedElement
        Me.Clear()
        Me.Rtf = Me.mRelatedElement.Rtf
        Me.mRelatedElement.MedicalRecordView.NavigationManager.ActiveElement = Me.mRelatedElement
        ' Editing follows the view's AllowEdit setting, so a view that disallows editing gets a
        ' read-only box.
        Me.ReadOnly = Not Me.mRelatedElement.MedicalRecordView.AllowEdit
        Me.mSuspend = False
        Me.ResumeLayout()
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)
        If Me.mSuspend Then Return

        If Me.mRelatedElement Is Nothing Then Return

        ' Every change copies the whole RTF back to the element and repaints the view, so the
        ' drawn record shows the edit straight away.
        Me.mRelatedElement.Rtf = Me.Rtf
        Me.mRelatedElement.MedicalRecordView.Refresh()
    End Sub
    Protected Overrides Sub OnContentsResized(ByVal e As System.Windows.Forms.ContentsResizedEventArgs)
        MyBase.OnContentsResized(e)

        If Me.mSuspend Then Return

        If Me.mRelatedElement Is Nothing Then Return

        Me.SuspendLayout()
        ' Only the height follows the content; position and width stay the same, and nothing is
        ' applied when the height is unchanged.
        If Me.Bounds.Height <> e.NewRectangle.Height Then
            Me.Bounds = New Rectangle(Me.Bounds.X, Me.Bounds.Y, Me.Bounds.Width, e.NewRectangle.Height)
        End If
        Me.ResumeLayout()
    End Sub
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
    End Sub
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        If Me.mRelatedElement IsNot Nothing Then
            If Me.mRelatedElement.MedicalRecordView.NavigationManager.ActiveElement Is Me.mRelatedElement Then
            End If
        End If
        MyBase.OnLostFocus(e)
        ' The box hides itself each time it loses focus, after the base handler has run.
        Me.Visible = False
    End Sub
    Protected Overrides Sub OnPreviewKeyDown(ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs)
        ' Tab is handed to the navigation manager and marked as an input key, so the form does not
        ' move focus itself. This needs a related element, so Setup must have run first.
        If e.KeyCode = Keys.Tab Then
            mRelatedElement.MedicalRecordView.NavigationManager.PreviewKeyDown(e)
            e.IsInputKey = True
        Else
            If e.Control AndAlso e.KeyCode = Keys.V Then
                ' The RTF is inserted directly, when the box is editable, and the clipboard is
                ' then cleared, so the base paste has nothing to insert a second time. OnKeyPress
                ' puts the clipboard back.
                If Not Me.ReadOnly AndAlso Clipboard.ContainsText(TextDataFormat.Rtf) Then
                    clipboardStr = Clipboard.GetText(TextDataFormat.Rtf)
                    SelectedRtf = clipboardStr
                    ' Every format is copied first, so OnKeyPress puts all of them back.
                    Dim pasted As IDataObject = Clipboard.GetDataObject()
                    clipboardData = New DataObject()
                    For Each aFormat As String In pasted.GetFormats(False)
                        clipboardData.SetData(aFormat, pasted.GetData(aFormat, False))
                    Next
                    Clipboard.Clear()
                    pasteFlag = True
                    e.IsInputKey = True

                    Return
                End If
            End If
            MyBase.OnPreviewKeyDown(e)
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
        ' Marking the tab character as handled keeps it out of the text, because Tab is used for
        ' navigation.
        If e.KeyChar = vbTab Then
            e.Handled = True
        End If
        ' This restores the clipboard cleared in OnPreviewKeyDown.
        If pasteFlag Then
            Clipboard.SetDataObject(clipboardData, True)
            pasteFlag = False
        End If
        MyBase.OnKeyPress(e)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        '防止貼上其他格式
        If e.Control AndAlso e.KeyCode = Keys.V Then
            Dim iData As IDataObject = Clipboard.GetDataObject()
            If iData IsNot Nothing AndAlso (Not iData.GetDataPresent(DataFormats.Text)) Then
                e.Handled = True
            End If
        End If
        MyBase.OnKeyDown(e)
    End Sub


End Class
