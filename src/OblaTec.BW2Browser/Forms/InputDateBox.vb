' Date range input. It adds a date "Input" property and uses Date.MinValue and Date.MaxValue as
' the "no limit" markers. Bounds are shown in messages as short dates.
Namespace Forms

Friend Class InputDateBox
    Inherits RangeInputBox(Of Date)


    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.Properties.Add("Input", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
        m_TypeMinValue = Date.MinValue
        m_TypeMaxValue = Date.MaxValue
        m_FormatString = "{0:d}"
    End Sub


End Class
End Namespace
