''' <summary>
''' Columns of a prescription list; Undefined (0) marks no column.
''' </summary>
Public Enum PrescriptionListColumnType As Integer
    Undefined = 0
    No = 1
    Category = 2
    Name = 3
    Quantity = 4
    Unit = 5
End Enum
