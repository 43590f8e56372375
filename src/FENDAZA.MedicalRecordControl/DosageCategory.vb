' Numbers clinical item categories by their two-digit division codes. Each member's value equals
' the code in its name, and its Description attribute holds the Japanese label shown for it.
Imports System.ComponentModel

Public Enum DosageCategory As Integer
    ''' <summary>
    ''' Zero is the fallback for an unknown category. An integer code such as 21 converts straight
    ''' to DivisionCode_21 with CType, and an unlisted code such as 15 still converts, to a value
    ''' with no name.
    ''' </summary>
    <Description("不明")> Undefined = 0
    <Description("初診")> DivisionCode_11 = 11
    <Description("再診")> DivisionCode_12 = 12
    <Description("医学管理")> DivisionCode_13 = 13
    <Description("在宅料")> DivisionCode_14 = 14
    <Description("内服薬剤")> DivisionCode_21 = 21
    <Description("頓服薬剤")> DivisionCode_22 = 22
    <Description("外用薬剤")> DivisionCode_23 = 23
    <Description("調剤料")> DivisionCode_24 = 24
    <Description("処方料")> DivisionCode_25 = 25
    <Description("麻毒加算")> DivisionCode_26 = 26
    <Description("調剤技術基本料")> DivisionCode_27 = 27
    <Description("皮下筋肉注射")> DivisionCode_31 = 31
    <Description("静脈注射")> DivisionCode_32 = 32
    <Description("点滴注射")> DivisionCode_33 = 33
    <Description("処置")> DivisionCode_40 = 40
    <Description("手術")> DivisionCode_50 = 50
    <Description("麻酔")> DivisionCode_54 = 54
    <Description("検査")> DivisionCode_60 = 60
    <Description("病理診断")> DivisionCode_64 = 64
    <Description("画像")> DivisionCode_70 = 70
    <Description("その他")> DivisionCode_80 = 80
    <Description("リハビリ")> DivisionCode_81 = 81
    <Description("処方箋料")> DivisionCode_82 = 82
    <Description("精神科専門療法")> DivisionCode_83 = 83
    <Description("放射線")> DivisionCode_84 = 84
    ''' <summary>
    ''' 99 carries the comment label rather than a billed item.
    ''' </summary>
    <Description("コメント")> DivisionCode_99 = 99
End Enum
