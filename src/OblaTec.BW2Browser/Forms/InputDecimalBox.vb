' Decimal range input. It adds a decimal "Input" property, treats Decimal.MinValue and
' Decimal.MaxValue as unbounded, and shows bounds unformatted.
Namespace Forms
Friend Class InputDecimalBox
    Inherits RangeInputBox(Of Decimal)

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.Properties.Add("Input", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        m_TypeMinValue = Decimal.MinValue
        m_TypeMaxValue = Decimal.MaxValue
        m_FormatString = "{0}"
    End Sub

End Class
End Namespace
