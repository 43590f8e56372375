''' <summary>
''' Delegate signatures for click, double-click and hover events on page headers, prescription
''' sections and remark-section elements. Each passes the sender and a typed argument object.
''' </summary>
Public Delegate Sub PageHeaderClickEventHandler(ByVal sender As Object, ByVal e As PageHeaderClickEventArgs)
Public Delegate Sub PrescriptionSectionDoubleClickEventHandler(ByVal sender As Object, ByVal e As PrescriptionSectionElementClickEventArgs)
Public Delegate Sub RemarkSectionElementClickEventHandler(ByVal sender As Object, ByVal e As RemarkSectionElementClickEventArgs)
''' <summary>
''' Double-click shares its argument type with the single click.
''' </summary>
Public Delegate Sub RemarkSectionElementDoubleClickEventHandler(ByVal sender As Object, ByVal e As RemarkSectionElementClickEventArgs)
Public Delegate Sub RemarkSectionElementHoverEventHandler(ByVal sender As Object, ByVal e As RemarkSectionElementHoverEventArgs)
