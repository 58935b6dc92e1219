' Integer range input. It adds an integer "Input" property, treats Integer.MinValue and
' Integer.MaxValue as unbounded, and shows bounds unformatted.
Namespace Forms
Friend Class InputIntegerBox
    Inherits RangeInputBox(Of Int32)

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Me.Properties.Add("Input", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        m_TypeMinValue = Integer.MinValue
        m_TypeMaxValue = Integer.MaxValue
        m_FormatString = "{0}"
    End Sub

End Class
End Namespace
