' Defines the argument objects passed with clicks and hovers on record content and page headers.
' The click arguments capture the element or page that was hit, the point and the mouse buttons,
' and expose X and Y as shortcuts into that point. The hover arguments keep only the element. Each
' argument class is marked serializable and COM-visible.
#Region "RemarkSection"
<Serializable>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class RemarkSectionElementClickEventArgs
    Private mElement As MedicalRecordViewItem
    Private mLocation As Point
    Private mButtons As MouseButtons

    Public ReadOnly Property Element() As MedicalRecordViewItem
        Get
            Return mElement
        End Get
    End Property
    Public ReadOnly Property Location() As Point
        Get
            Return mLocation
        End Get
    End Property
    ''' <summary>
    ''' X and Y are read straight from the stored Location, so they always agree with it.
    ''' </summary>
    Public ReadOnly Property X() As Integer
        Get
            Return mLocation.X
        End Get
    End Property
    Public ReadOnly Property Y() As Integer
        Get
            Return mLocation.Y
        End Get
    End Property
    Public ReadOnly Property Buttons() As MouseButtons
        Get
            Return mButtons
        End Get
    End Property

    Public Sub New(ByVal element As MedicalRecordViewItem, ByVal location As Drawing.Point, ByVal buttons As System.Windows.Forms.MouseButtons)
        mElement = element
        mLocation = location
        mButtons = buttons
    End Sub
End Class

<Serializable>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class RemarkSectionElementHoverEventArgs
    Private mElement As MedicalRecordViewItem

    Public ReadOnly Property Element() As MedicalRecordViewItem
        Get
            Return mElement
        End Get
    End Property

    ''' <summary>
    ''' Location and buttons are accepted but not stored, so only the element reaches handlers.
    ''' </summary>
    Public Sub New(ByVal element As MedicalRecordViewItem, ByVal location As Drawing.Point, ByVal buttons As System.Windows.Forms.MouseButtons)
        mElement = element
    End Sub
End Class
#End Region


#Region "PrescriptionSection"
<Serializable>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class PrescriptionSectionElementClickEventArgs
    Inherits EventArgs

End Class
#End Region

Public Class Events

End Class


#Region "PageHeaderElementClick"
<Serializable>
<System.Runtime.InteropServices.ComVisible(True)>
Public Class PageHeaderClickEventArgs
    Private mPage As Page
    Private mLocation As Point
    Private mButtons As MouseButtons

    Public ReadOnly Property Page() As Page
        Get
            Return mPage
        End Get
    End Property
    Public ReadOnly Property Location() As Point
        Get
            Return mLocation
        End Get
    End Property
    Public ReadOnly Property X() As Integer
        Get
            Return mLocation.X
        End Get
    End Property
    Public ReadOnly Property Y() As Integer
        Get
            Return mLocation.Y
        End Get
    End Property
    Public ReadOnly Property Buttons() As MouseButtons
        Get
            Return mButtons
        End Get
    End Property

    ''' <summary>
    ''' Captures the page, point and buttons once; the properties are read-only, so the values stay
    ''' as constructed.
    ''' </summary>
    Public Sub New(ByVal page As Page, ByVal location As Drawing.Point, ByVal buttons As System.Windows.Forms.MouseButtons)
        mPage = page
        mLocation = location
        mButtons = buttons
    End Sub

End Class

#End Region
