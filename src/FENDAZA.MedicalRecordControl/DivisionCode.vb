''' <summary>
''' Holds a fixed set of two-digit division codes as string constants, so callers use a named
''' constant instead of repeating the literal. The value of each constant is the digits at the end
''' of its name; for example, DivisionCode_54 is "54". Because the values are strings, they are
''' compared as text, never as numbers.
''' </summary>
Public Class DivisionCode
    Public Const DivisionCode_11 As String = "11"
    Public Const DivisionCode_12 As String = "12"
    Public Const DivisionCode_13 As String = "13"
    Public Const DivisionCode_14 As String = "14"
    Public Const DivisionCode_21 As String = "21"
    Public Const DivisionCode_22 As String = "22"
    Public Const DivisionCode_23 As String = "23"
    Public Const DivisionCode_24 As String = "24"
    Public Const DivisionCode_25 As String = "25"
    Public Const DivisionCode_26 As String = "26"
    Public Const DivisionCode_27 As String = "27"
    Public Const DivisionCode_31 As String = "31"
    Public Const DivisionCode_32 As String = "32"
    Public Const DivisionCode_33 As String = "33"
    Public Const DivisionCode_40 As String = "40"
    Public Const DivisionCode_50 As String = "50"
    Public Const DivisionCode_54 As String = "54"
    Public Const DivisionCode_60 As String = "60"
    Public Const DivisionCode_64 As String = "64"
    Public Const DivisionCode_70 As String = "70"
    Public Const DivisionCode_80 As String = "80"
    Public Const DivisionCode_81 As String = "81"
    Public Const DivisionCode_82 As String = "82"
    Public Const DivisionCode_83 As String = "83"
    Public Const DivisionCode_84 As String = "84"
    Public Const DivisionCode_99 As String = "99"
End Class
