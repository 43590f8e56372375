''' <summary>
''' Top and bottom edges, which Section and SoapPart shift by ViewOffset.
''' </summary>
Public Interface IOffsetControllable
    ReadOnly Property Top() As Integer
    ReadOnly Property Bottom() As Integer
End Interface
